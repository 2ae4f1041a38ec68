using System;

namespace Lib
{
    /// <summary>
    /// Thrown on a non-zero driver status, which Status keeps.
    /// </summary>
    public class WormException : Exception
    {
        public int Status { get; }

        public WormException(int status, string message) : base(message)
        {
            this.Status = status;
        }
    }
}
