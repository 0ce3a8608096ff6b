using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum ValidationType
    {
        /// <summary>
        /// Validation for answers with text based
        /// conditions.
        /// </summary>
        Text = 0,
        /// <summary>
        /// Validation for answers with date based
        /// conditions.
        /// </summary>
        DateType = 1,
        /// <summary>
        /// Validation for answers with numeric based
        /// conditions.
        /// </summary>
        Numeric = 2,
        /// <summary>
        /// Validation for answers which are images.
        /// </summary>
        Image = 3,
        /// <summary>
        /// Validation for email
        /// </summary>
        Email = 4,
        /// <summary>
        /// Validation for Password
        /// </summary>
        Password = 5,
        /// <summary>
        /// Validation for currency
        /// </summary>
        Currency = 6,
        /// <summary>
        /// Validation for phone numbers
        /// </summary>
        PhoneNumber = 7,
        Time = 8
    }
}
