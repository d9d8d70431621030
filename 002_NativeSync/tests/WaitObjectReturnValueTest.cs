/*
 * Checks that casting uint.MaxValue, read as a native wait result, yields WAIT_FAILED.
 */
using NativeSync;
using Xunit;

public class WaitObjectReturnValueTest
{
    [Fact]
    public void NativeFailureReadsAsWaitFailed()
    {
        // Equals uint.MaxValue, with all 32 bits set.
        uint native = 4294967295;
        Assert.Equal(WaitObjectReturnValue.WAIT_FAILED, (WaitObjectReturnValue)native);
    }
}
