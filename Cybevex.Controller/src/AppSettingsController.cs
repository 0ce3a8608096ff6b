/*
 * Reads two values from the "AppSettings" section of the configuration root, which it gets from
 * the service locator, and applies a fallback to each when the value is absent.
 */
using Microsoft.Extensions.Configuration;
using Microsoft.Practices.ServiceLocation;
using System;

namespace Cybevex.Controller
{
    public class AppSettingsController
    {
        public static string HelpURL()
        {
            var config = ServiceLocator.Current.GetInstance<IConfigurationRoot>();
            var setting = config.GetSection("AppSettings")["KnowledgeBaseURL"];

            // Only a missing key (null) uses the fallback; an empty string configured for the key
            // is returned unchanged.
            if (setting == null)
            {
                return "https://knowledgebase.example/";
            }
            else
            {
                return setting;
            }
        }

        public static bool EnableDesignOfficeEdit()
        {
            var config = ServiceLocator.Current.GetInstance<IConfigurationRoot>();
            var setting = config.GetSection("AppSettings")["EnableDesignOfficeEdit"];

            // A missing or empty value enables the feature. Otherwise only a case-insensitive
            // "true" does, so "false" or "yes" both disable it.
            return (string.IsNullOrEmpty(setting) || string.Equals(setting, "true", StringComparison.OrdinalIgnoreCase));
        }

    }
}
