/*
 * Reading License.LicenseInfo throws LicenseException with LicenseServiceUnavailable; after
 * ClearLicense it fails with the same code.
 */
using Xunit;

namespace WebLinkCommon.Tests
{
    public class LicenseTests
    {
        [Fact]
        public void TheLicenceIsRefusedWithTheLicenceManagersErrorCode()
        {
            var first = Assert.Throws<LicenseException>(() => License.LicenseInfo);
            Assert.Equal(LicenseManager.LicenseManagerException.LicenseServiceUnavailable, first.ErrorCode);

            // Reading again after a clear is refused the same way.
            License.ClearLicense();
            var second = Assert.Throws<LicenseException>(() => License.LicenseInfo);
            Assert.Equal(first.ErrorCode, second.ErrorCode);
        }
    }
}
