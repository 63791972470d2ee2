namespace ixvarel
{
    /// <summary>
    /// Class with methods for Assertion and Debugging
    /// </summary>
    public class Diagnostics
    {
        /// <summary>
        /// Assert a condition. If cond is false and throw an AssertException.
        /// The exception short circuits "processing" -- if an assertion fails
        /// we should bail out of a try block or function.
        /// Example of use: Diagnostics.Assert(productID != null);
        /// </summary>
        /// <param name="cond"></param>
        public static void Assert(bool cond)
        {
            // Uses a fixed default message, so callers cannot tell which assertion failed from the
            // text alone.
            Assert(cond, "assertion failed");
        }


        /// <summary>
        /// Similar to Assert(bool cond) but includes an additional message
        /// which will be prepended to the message of the exception.
        /// </summary>
        /// <param name="cond"></param>
        /// <param name="message"></param>
        public static void Assert(bool cond, string message)
        {
            // Throws whether the build is Debug or Release, unlike
            // System.Diagnostics.Debug.Assert.
            if (!cond)
            {
                throw new AssertException(message);
            }
        }
    }
}
