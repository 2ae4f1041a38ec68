/*
 * Gives the current UTC time as whole seconds since the Unix epoch; the cast drops fractions.
 */
using System;

namespace Lib
{
    public static class MainHelper
    {
        public static ulong Now() => (ulong) DateTime.UtcNow.Subtract(new DateTime(1970, 1, 1)).TotalSeconds;
    }
}
