using System;

namespace Cybevex.Model
{
    /// <summary>
    /// A stored sign-off block of a user, offered by sign-off questions.
    /// </summary>
    [Serializable]
    public class SignOff
    {
        public int SignOffId { get; set; }
        public int UserId { get; set; }
        public string Name { get; set; }
        public string OtherDetail { get; set; }
    }
}
