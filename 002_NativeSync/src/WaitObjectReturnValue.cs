/*
 * Names the status codes that Win32 wait functions return.
 */
namespace NativeSync {
    public enum WaitObjectReturnValue: long {
        WAIT_OBJECT_0 = 0,
        WAIT_TIMEOUT = 258,
        WAIT_ABANDONED = 128,
        /// <summary>
        /// This value exceeds the int range, so the enum is based on long.
        /// </summary>
        WAIT_FAILED = 4294967295
    }
}
