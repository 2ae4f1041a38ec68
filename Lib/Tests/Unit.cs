using System.Text;
using Lib;

namespace Lib.Tests
{
    /// <summary>
    /// A unit on its own drive letter, reset and set up through WormAccess with its initial
    /// credentials and the client "Kasse-1".
    /// </summary>
    internal static class Unit
    {
        internal static WormAccess SetUp(char drive, out string puk, out string adminPin, out string timeAdminPin)
        {
            WormAccess worm = new WormAccess(drive);
            worm.TseFactoryReset();
            worm.DeriveInitialCredentials(out puk, out adminPin, out timeAdminPin);
            int res = worm.TseSetup(worm.Info().GetSerialNumBytes(), Bytes(puk), Bytes(adminPin), Bytes(timeAdminPin), "Kasse-1");
            Xunit.Assert.Equal(0, res);
            return worm;
        }

        internal static byte[] Bytes(string text) => Encoding.ASCII.GetBytes(text);
    }
}
