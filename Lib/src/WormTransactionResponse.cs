using System;
using System.Runtime.InteropServices;

namespace Lib
{
    /// <summary>
    /// The native response that the driver fills for a transaction step.
    /// </summary>
    public class WormTransactionResponse
    {
        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "worm_transaction_response_new")]
        private static extern IntPtr worm_transaction_response_new(
            IntPtr context);

        internal readonly IntPtr ptr;

        public WormTransactionResponse(IntPtr context)
        {
            this.ptr = worm_transaction_response_new(context);
        }
    }
}
