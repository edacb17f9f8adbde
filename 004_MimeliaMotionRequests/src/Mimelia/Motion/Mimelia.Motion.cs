/*
 * Declares a motion-library exception whose constructors pass message and cause straight to
 * System.Exception.
 */
namespace Mimelia.Motion
{
    public class MotionLibException : System.Exception
    {
        public MotionLibException() { }
        public MotionLibException(string message) : base(message) { }
        /// <summary>
        /// Wraps another failure, which stays reachable through InnerException.
        /// </summary>
        public MotionLibException(string message, System.Exception innerException) : base(message, innerException) { }
    }
}
