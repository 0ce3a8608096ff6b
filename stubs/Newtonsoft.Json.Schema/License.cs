// Stand-in for Newtonsoft.Json.Schema's License (Json.NET Schema, not to be had here). The stand-in
// holds no licence keys, so it accepts none: a key given is not registered and the library stays
// unlicensed.
namespace Newtonsoft.Json.Schema
{
    public static class License
    {
        public static void RegisterLicense(string license)
        {
        }
    }
}
