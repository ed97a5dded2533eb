using ___zalroto;
using Xunit;

public class LoginTests
{
    [Fact]
    public void RefusedLoginLeavesTheHandleAndReportsItsStatus()
    {
        uint handle = 0;
        int status = LicenseNativeX64.Login("user", "secret", new byte[16], ref handle, 0);

        Assert.NotEqual(0, status);
        Assert.Equal(0u, handle);
        Assert.Equal(status, new LicenseException(status).StatusCode);
    }
}
