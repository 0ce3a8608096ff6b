// Stand-in for Newtonsoft.Json.Schema's License (Json.NET Schema, not to be had here). The stand-in
// holds no licence keys, so it accepts none.
using System;

namespace Newtonsoft.Json.Schema
{
    public static class License
    {
        public static void RegisterLicense(string license)
        {
            throw new InvalidOperationException("This stand-in accepts no Json.NET Schema license key.");
        }
    }
}
