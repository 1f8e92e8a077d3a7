/*
 * Carries the outcome of a request as a status code, JSON text and an error message; -999 with
 * null text marks a result not yet filled in.
 */
namespace WebRequest2
{
    public class ResultData
    {
        public int StatusCode;
        public string Json;
        public string ErrorMessage;

        public ResultData()
        {
            StatusCode = -999;
            Json = null;
            ErrorMessage = null;
        }

        public ResultData(int code, string j, string msg)
        {
            StatusCode = code;
            Json = j;
            ErrorMessage = msg;
        }
    }
}
