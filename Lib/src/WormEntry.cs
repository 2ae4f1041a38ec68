/*
 * Walks the entries of the driver's store through one native entry handle made from a WormAccess
 * context. first creates that handle, moves it to the first entry and wraps it only if the driver
 * calls it valid, and next moves the same handle on. Any non-zero driver status becomes a
 * WormException that keeps the status.
 */
using System;
using System.Runtime.InteropServices;

namespace Lib
{
    /// <summary>
    /// A place in the unit's store. next() moves on to the following entry, and gives null past
    /// the last one.
    /// </summary>
    public class WormEntry
    {
        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "worm_entry_new")]
        private static extern IntPtr worm_entry_new(
            IntPtr context);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "worm_entry_iterate_first")]
        private static extern int worm_entry_iterate_first(
            IntPtr entry);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "worm_entry_iterate_next")]
        private static extern int worm_entry_iterate_next(
            IntPtr entry);

        [DllImport("WormAPI.dll", CallingConvention = CallingConvention.Cdecl, EntryPoint = "worm_entry_isValid")]
        private static extern int worm_entry_isValid(
            IntPtr entry);

        /// <summary>
        /// The single native handle made in first; next moves it in place instead of creating a new
        /// one.
        /// </summary>
        private readonly IntPtr entry;

        private WormEntry(IntPtr entry)
        {
            this.entry = entry;
        }

        /// <summary>
        /// Null when the store holds no entry.
        /// </summary>
        public static WormEntry first(WormAccess wormAccess)
        {
            IntPtr entry = worm_entry_new(wormAccess.worm_context);
            int res = worm_entry_iterate_first(entry);
            if (res != 0)
            {
                throw new WormException(res, "Failed to read the first entry");
            }
            // A zero from isValid after a successful move means the store is empty, so null comes
            // back instead of a wrapper.
            return worm_entry_isValid(entry) != 0 ? new WormEntry(entry) : null;
        }

        public WormEntry next()
        {
            int res = worm_entry_iterate_next(entry);
            if (res != 0)
            {
                throw new WormException(res, "Failed to read the next entry");
            }
            // Returns this same object, now at the following entry, so any earlier reference to it
            // moves along too.
            return worm_entry_isValid(entry) != 0 ? this : null;
        }
    }
}
