/*
 * Calls Main's static entry points, each of which takes strOut by ref and returns a status. The
 * tests expect 0 on success and -1 on failure, or 1 from a failed Init, with the error JSON left
 * in strOut. Most tests set up a unit on a drive letter of their own through Unit.SetUp before
 * calling Init. Main keeps its WormAccess in static state that all tests share.
 */
using System.Reflection;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Lib.Tests
{
    /// <summary>
    /// Main's entry points as the calling program uses them: a status, and the error JSON in strOut.
    /// </summary>
    public class MainTests
    {
        /// <summary>
        /// JObject.Parse throws when strOut is not JSON, for example the empty string left by a
        /// successful call, so this is only used after a failing call.
        /// </summary>
        private static string ErrorText(string strOut) => (string)JObject.Parse(strOut)["Error"]["ErrorText"];

        [Fact]
        public void InitOpensTheUnitAndDisposeClosesIt()
        {
            // Disposing the setup context at once leaves only the context that Main.Init opens on
            // the drive.
            Unit.SetUp('M', out _, out string adminPin, out _).Dispose();
            string strOut = "";
            Assert.Equal(0, Main.Init("M:\\", ref strOut));
            Assert.Equal(0, Main.AdminLogin(adminPin, ref strOut));
            Assert.Equal(0, Main.Dispose(ref strOut));
            Assert.Equal("", strOut);
            // The same login now fails with -1 and error JSON, so Dispose left Main without its
            // unit.
            Assert.Equal(-1, Main.AdminLogin(adminPin, ref strOut));
            Assert.NotNull(ErrorText(strOut));
        }

        [Fact]
        public void InitWithAnEmptyDriveReturnsOneAndTheErrorJson()
        {
            string strOut = "";
            Assert.Equal(1, Main.Init("", ref strOut));
            Assert.Equal(0, (int)JObject.Parse(strOut)["Error"]["WormErrorCode"]);
            Assert.NotEmpty(ErrorText(strOut));
        }

        [Fact]
        public void ACallBeforeInitReturnsTheErrorJson()
        {
            // Sets Main's non-public static WormAccess to null, so this test sees Main as it is
            // before any Init, whatever earlier tests left behind; xUnit does not fix the order in
            // which tests run.
            typeof(Main).GetProperty("WormAccess", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, null);
            string strOut = "";
            Assert.Equal(-1, Main.RegisterClient("Kasse-2", ref strOut));
            Assert.NotEmpty(ErrorText(strOut));
        }

        [Fact]
        public void AdminLoginChecksThePin()
        {
            Unit.SetUp('N', out _, out string adminPin, out _).Dispose();
            string strOut = "";
            Main.Init("N", ref strOut);
            Assert.Equal(-1, Main.AdminLogin("00000", ref strOut));
            Assert.Equal("Failed to log in, error: 4352", ErrorText(strOut));
            // Reset so that the empty-string check below sees only what the successful login left.
            strOut = "";
            Assert.Equal(0, Main.AdminLogin(adminPin, ref strOut));
            Assert.Equal("", strOut);
        }

        [Fact]
        public void RegisterClientNeedsTheAdmin()
        {
            Unit.SetUp('O', out _, out string adminPin, out _).Dispose();
            string strOut = "";
            Main.Init("O", ref strOut);
            Assert.Equal(-1, Main.RegisterClient("Kasse-2", ref strOut));
            Assert.Equal("Failed to register Client", ErrorText(strOut));
            Main.AdminLogin(adminPin, ref strOut);
            Assert.Equal(0, Main.RegisterClient("Kasse-2", ref strOut));
            using (WormAccess worm = new WormAccess('O'))
            {
                Client clients = worm.GetClient();
                // Two clients: Kasse-1 from Unit.SetUp in slot 0 and Kasse-2, just registered, in
                // slot 1.
                Assert.Equal(2, clients.amount);
                Assert.Equal("Kasse-2", clients.clientIds[1].id);
            }
        }

        [Fact]
        public void UpdateTimeLogsInAsTimeAdminFirst()
        {
            Unit.SetUp('P', out _, out string adminPin, out string timeAdminPin).Dispose();
            string strOut = "";
            Main.Init("P", ref strOut);
            // The admin PIN is refused here, so UpdateTime logs in as TimeAdmin with the PIN it is
            // given.
            Assert.Equal(-1, Main.UpdateTime(adminPin, ref strOut));
            Assert.Equal("Failed to log in, error: 4352", ErrorText(strOut));
            strOut = "";
            Assert.Equal(0, Main.UpdateTime(timeAdminPin, ref strOut));
            Assert.Equal("", strOut);
        }

        [Fact]
        public void TestEntryPointsAnswer()
        {
            string strOut = "";
            Assert.Equal(0, Main.Test(ref strOut));
            Assert.Equal("teststr", strOut);
            Assert.Equal(2, Main.Test2(ref strOut));
            Assert.Equal("Bar", (string)JObject.Parse(strOut)["Foo"]);
            strOut = "Hallo";
            // Test3 reads strOut as its input, so strOut is set before the call, and the test
            // expects " From c#" to be appended to it.
            Assert.Equal(3, Main.Test3(ref strOut));
            Assert.Equal("Hallo From c#", strOut);
        }
    }
}
