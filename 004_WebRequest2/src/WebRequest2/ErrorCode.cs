/*
 * Declares two negative public integer constants, grouped under one class.
 */
namespace WebRequest2
{
    public class ErrorCode
    {
        public const int WEB_ERROR = -1;
        public const int GENERIC_EXC = -999;
    }
}
