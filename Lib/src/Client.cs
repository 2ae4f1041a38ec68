using System.Runtime.InteropServices;

namespace Lib
{
    /// <summary>
    /// The registered clients as worm_tse_listRegisteredClients fills them: their count, then up
    /// to 16 ids of at most 30 characters.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public class Client
    {
        public int amount;

        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
        public ClientId[] clientIds = new ClientId[16];
    }

    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi)]
    public struct ClientId
    {
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 31)]
        public string id;
    }
}
