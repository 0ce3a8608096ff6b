/*
 * Lists every question type a wizard can hold, with an explicit number fixed to each member. Some
 * members are marked obsolete and hidden from editors, and a few more are only hidden, so old
 * values still exist while new code is steered away from them.
 */
using System;
using System.Data;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public class QuestionType
    {
        /// <summary>
        /// The numbers are assigned explicitly, so adding or reordering members does not shift
        /// existing values. Append new types with the next unused number.
        /// </summary>
        public enum QuestionTypeEnum
        {
            /// <summary>
            /// None is 0, the value an unset field of this enum type holds.
            /// </summary>
            None = 0,
            AddressPrompt = 1,
            [Obsolete, System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
            DataField = 2,
            GroupLogic = 3,
            [Obsolete, System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
            Image = 4,
            SignOff = 5,
            /// <summary>
            /// SimpleLogic and ConstantValue are hidden from editors but not obsolete, so using
            /// them gives no compiler warning.
            /// </summary>
            [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
            SimpleLogic = 6,
            UserPrompt = 7,
            Variable = 8,
            [Obsolete, System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
            DataTable = 9,
            [Obsolete, System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
            ExternalDocument = 10,
            ContentLibrary = 11,
            [Obsolete, System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
            DataList = 12,
            [System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)]
            ConstantValue = 13,
            Datasource = 14,
            Label = 15,
            AutoLogic = 16,
            Chart = 17,
            Barcode = 18,
            RichText = 19,
            Ink = 20,
            Validator = 21,
            Custom = 22,
            Geolocation = 23,
            Numeric = 24,
            Button = 25,
            Summary = 26,
            RunActionButton = 27
        }
    }
}
