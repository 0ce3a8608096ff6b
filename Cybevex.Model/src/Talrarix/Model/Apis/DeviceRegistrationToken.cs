using Cybevex.Model;

namespace Talrarix.Model.Apis
{
    /// <summary>
    /// A push notification token of a user's device; ToRemove asks for the token to be dropped.
    /// </summary>
    public class DeviceRegistrationToken
    {
        public string Token { get; set; }
        public DeviceType DeviceType { get; set; }
        public DeviceEnvironment DeviceEnvironment { get; set; }
        public bool ToRemove { get; set; }
    }
}
