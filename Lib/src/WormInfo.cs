/*
 * Holds a native info handle made from a driver context and filled by worm_info_read, which the
 * constructor runs once and Refresh runs again on demand. The state checks and the serial number
 * read from that handle, so they reflect the last successful read. A non-zero status from a read
 * throws WormException with that status.
 */
using System;
using System.Runtime.InteropServices;

namespace Lib
{
    /// <summary>
    /// The unit's state and facts as the driver last read them. It is read on creation and again
    /// by each Refresh.
    /// </summary>
    public class WormInfo
    {
        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "worm_info_new")]
        private static extern IntPtr worm_info_new(
            IntPtr context);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "worm_info_read")]
        private static extern int worm_info_read(
            IntPtr info);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "worm_info_isDecommissioned")]
        private static extern int worm_info_isDecommissioned(
            IntPtr info);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "worm_info_hasPassedSelfTest")]
        private static extern int worm_info_hasPassedSelfTest(
            IntPtr info);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "worm_info_isInitialized")]
        private static extern int worm_info_isInitialized(
            IntPtr info);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "worm_info_tseSerialNumber")]
        private static extern int worm_info_tseSerialNumber(
            IntPtr info,
            out IntPtr serialNumber,
            out int serialNumberLength);

        /// <summary>
        /// Native info handle, created once per instance and reused by every Refresh.
        /// </summary>
        private readonly IntPtr info;

        public WormInfo(IntPtr context)
        {
            this.info = worm_info_new(context);
            // Reading here gives the getters data as soon as the object exists; a failed read
            // throws out of the constructor.
            this.Refresh();
        }

        public void Refresh()
        {
            int res = worm_info_read(info);
            if (res != 0)
            {
                throw new WormException(res, "Failed to read info");
            }
        }

        /// <summary>
        /// A non-zero flag from the driver means true and zero means false; unlike Refresh, no
        /// status is checked here.
        /// </summary>
        public bool IsDecommisioned() => worm_info_isDecommissioned(info) != 0;

        public bool HasPassedSelftest() => worm_info_hasPassedSelfTest(info) != 0;

        public bool IsInitialized() => worm_info_isInitialized(info) != 0;

        public byte[] GetSerialNumBytes()
        {
            int res = worm_info_tseSerialNumber(info, out IntPtr serialNumber, out int serialNumberLength);
            if (res != 0)
            {
                throw new WormException(res, "Failed to read the serial number");
            }
            // The driver gives a pointer and a length, and the bytes are copied into a managed
            // array of that length: a length of 4 copies 4 bytes from offset 0, and a length of 0
            // gives an empty array.
            byte[] bytes = new byte[serialNumberLength];
            Marshal.Copy(serialNumber, bytes, 0, serialNumberLength);
            return bytes;
        }
    }
}
