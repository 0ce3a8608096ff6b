/*
 * Obsolete serializable record of six string properties with snake_case names, including
 * issued_at, which is kept as text.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    [Obsolete]
    public class OAuth2TokenResponse
    {
        public string id { get; set; }
        public string issued_at { get; set; }
        public string refresh_token { get; set; }
        public string instance_url { get; set; }
        public string signature { get; set; }
        public string access_token { get; set; }
    }
}
