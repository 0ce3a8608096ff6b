using System;
using System.Runtime.Caching;
using Cybevex.Model;
using Talrarix.Encryption;
using Xunit;

namespace Cybevex.Controller.Tests
{
    public class LicenseTests
    {
        [Fact]
        public void ASiteWithNoStoredLicenceHasALicenceThatIsNotValid()
        {
            // The data layer answers from the SQL Server stand-in: no licence file is stored.
            FormEngine.Join();
            var businessUnit = Guid.NewGuid();
            MemoryCache.Default.Set(businessUnit + "TenantKey", Security.AppEncrypt(Guid.NewGuid().ToString()), DateTimeOffset.MaxValue);

            Model.License license = LicenseController.GetLicense(businessUnit);

            Assert.False(license.IsValid);
        }
    }
}
