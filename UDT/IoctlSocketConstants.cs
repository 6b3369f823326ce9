/*
 * Holds fixed integer control codes for socket ioctl calls, one constant per named request.
 */
namespace UDT
{
    internal static class IoctlSocketConstants
    {
        public const int FIONBIO = -2147195266;
        public const int FIONREAD = 1074030207;
        public const int FIOASYNC = -2147195267;
        public const int SIOGETEXTENSIONFUNCTIONPOINTER = -939524090;
    }
}
