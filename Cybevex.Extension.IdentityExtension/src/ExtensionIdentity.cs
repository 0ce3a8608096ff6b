/*
 * Id and display name of an identity extension, used as its default global setting label.
 */
using System;

namespace Cybevex.Extension.IdentityExtension
{
    public class ExtensionIdentity
    {
        public Guid Id { get; set; }
        public string Name { get; set; }
    }
}
