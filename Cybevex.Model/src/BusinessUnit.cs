/*
 * A settings bag for a business unit. It holds default culture, language and time zone, SAML
 * settings with certificates and entity ids, tenancy key and type, and licence text. The class has
 * no logic of its own.
 */
using System;
using System.Xml.Serialization;

namespace Cybevex.Model
{
    [Serializable()]
    public class BusinessUnit
    {
        public Guid BusinessUnitGuid { get; set; }
        public string Name { get; set; }
        public string DefaultCulture { get; set; }
        public string DefaultLanguage { get; set; }
        public string DefaultTimezone { get; set; }
        public bool SamlEnabled { get; set; }
        public string SamlIssuer { get; set; }
        public string SamlLoginUrl { get; set; }
        public string SamlLogoutUrl { get; set; }
        public CertificateType SamlCertificateType { get; set; }
        public string SamlCertificate { get; set; }
        public bool SamlCreateUsers { get; set; }
        public string SamlLastLoginFail { get; set; }
        public string SamlManageEntityId { get; set; }
        public string SamlProduceEntityId { get; set; }
        public int IdentifyBusinessUnit { get; set; }
        public bool Disabled { get; set; }
        /// <summary>
        /// Stored as a byte array reference, so assigning it to another object shares the same
        /// buffer rather than copying it.
        /// </summary>
        public byte[] TenantKey { get; set; }
        public TenantType TenantType { get; set; }
        public string Eula { get; set; }
        public bool EnforceEula { get; set; }
        public int Tracker { get; set; }
        public DateTime TenancyKeyDateUtc { get; set; }
        public bool SamlLog { get; set; }
        public CertificateType SamlSpCertificateType { get; set; }
        public string SamlSpCertificate { get; set; }
    }
}
