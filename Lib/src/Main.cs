/*
 * Exposes static entry points marshalled for native callers, each returning an int status and, on
 * failure, putting a JSON error into the by-ref BStr. Init opens the single shared WormAccess for
 * a drive, and RegisterClient, UpdateTime and AdminLogin call into that instance. Dispose releases
 * it. The Test methods only build or echo strings, to check the interop path.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;
using Newtonsoft.Json;

namespace Lib
{
    public class Main
    {
        /// <summary>
        /// Shared by every entry point and replaced on each Init call.
        /// </summary>
        private static WormAccess WormAccess { get; set; }

        [return: MarshalAs(UnmanagedType.I4)]
        public static int Init([MarshalAs(UnmanagedType.BStr)] string drive, [MarshalAs(UnmanagedType.BStr)] ref string strOut)
        {
            try
            {
                // Only the first character of drive is used, so "E:\" and "E" open the same
                // device; an empty string throws and is reported as an error. An instance still
                // open from an earlier Init is released first.
                WormAccess?.Dispose();
                WormAccess = new WormAccess(drive.ToCharArray()[0]);
            }
            catch (Exception exception)
            {
                // Init reports failure as 1, while the other entry points return -1. The error
                // code is always 0 because only the exception message is carried.
                strOut = Result.FromError(new Error(0, exception.Message)).AsJson();
                return 1;
            }

            return 0;
        }

        [return: MarshalAs(UnmanagedType.I4)]
        public static int Dispose([MarshalAs(UnmanagedType.BStr)] ref string strOut)
        {
            try
            {
                // Does nothing if Init never ran. The property is not cleared afterwards, so it
                // still refers to the disposed instance.
                WormAccess?.Dispose();
            }
            catch (Exception exception)
            {
                strOut = Result.FromError(new Error(0, exception.Message)).AsJson();
                return -1;
            }
            return 0;
        }

        [return: MarshalAs(UnmanagedType.I4)]
        public static int RegisterClient([MarshalAs(UnmanagedType.BStr)] string clientId, [MarshalAs(UnmanagedType.BStr)] ref string strOut)
        {
            try
            {
                WormAccess.RegisterClient(clientId);
            }
            catch (Exception exception)
            {
                strOut = Result.FromError(new Error(0, exception.Message)).AsJson();
                return -1;
            }
            return 0;
        }

        [return: MarshalAs(UnmanagedType.I4)]
        public static int UpdateTime([MarshalAs(UnmanagedType.BStr)] string pin, [MarshalAs(UnmanagedType.BStr)] ref string strOut)
        {
            try
            {
                // Logs in as the time-admin user with the PIN's ASCII bytes before the current
                // Unix time is written. Non-ASCII characters become '?' bytes, and a null PIN
                // throws and is reported as an error.
                WormAccess.Login(WormAccess.WormUserId.TimeAdmin, Encoding.ASCII.GetBytes(pin));
                WormAccess.UpdateTime(MainHelper.Now());
            }
            catch (Exception exception)
            {
                strOut = Result.FromError(new Error(0, exception.Message)).AsJson();
                return -1;
            }
            return 0;
        }


        [return: MarshalAs(UnmanagedType.I4)]
        public static int AdminLogin([MarshalAs(UnmanagedType.BStr)] string pin, [MarshalAs(UnmanagedType.BStr)] ref string strOut)
        {
            try
            {
                // The PIN is encoded as ASCII bytes, the same way UpdateTime encodes it.
                WormAccess.Login(WormAccess.WormUserId.Admin, Encoding.ASCII.GetBytes(pin));
            }
            catch (Exception exception)
            {
                strOut = Result.FromError(new Error(0, exception.Message)).AsJson();
                return -1;
            }
            return 0;
        }

        [return: MarshalAs(UnmanagedType.I4)]
        public static int Test([MarshalAs(UnmanagedType.BStr)] ref string strout)
        {
            strout = "teststr";
            return 0;
        }

        [return: MarshalAs(UnmanagedType.I4)]
        public static int Test2([MarshalAs(UnmanagedType.BStr)] ref string strout)
        {
            // Returns 2 with a JSON object holding a fresh GUID, so a caller can check that the
            // status and the string both came through.
            strout = JsonConvert.SerializeObject(new { Foo = "Bar", Guid = Guid.NewGuid().ToString() });
            return 2;
        }

        [return: MarshalAs(UnmanagedType.I4)]
        public static int Test3([MarshalAs(UnmanagedType.BStr)] ref string strout)
        {
            // Appends to the caller's own string, which exercises the by-ref BStr in both
            // directions. A null input yields just " From c#".
            strout = strout + " From c#";
            return 3;
        }

    }
}
