/*
 * Defines the envelope that the entry points serialize to JSON with Newtonsoft. FromError and
 * FromOk each set one member and leave the other null, and the null member is written as null in
 * the JSON.
 */
using Newtonsoft.Json;

namespace Lib
{
    public class Error
    {
        public int WormErrorCode { get; set; }

        public string ErrorText { get; set; }

        public Error(int wormErrorCode, string text)
        {
            this.WormErrorCode = wormErrorCode;
            this.ErrorText = text;
        }
    }

    public class Result
    {
        public Error Error { get; set; }

        public object Data { get; set; }

        public static Result FromError(Error err) => new Result() { Error = err };

        public static Result FromOk(object data) => new Result() { Data = data };

        public string AsJson() => JsonConvert.SerializeObject(this);
    }
}
