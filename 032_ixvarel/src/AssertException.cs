using System;

namespace ixvarel
{
    /// <summary>
    /// Custom exception used with Diagnostics.Assert class
    /// </summary>
    public class AssertException : SystemException
    {
        /// <summary>
        /// Derives from SystemException so callers catching Exception also catch failed assertions.
        /// </summary>
        public AssertException(string msg)
            : base(msg) // call SystemException's constructor
        {
        }
    }
}
