/*
 * Holds a single response string as a struct, set by its constructor.
 */
namespace OBVOTIX.ITS
{
    public struct CallbackResponseStruct
    {
        public string Response;
        public CallbackResponseStruct(string response)
        {
            this.Response = response;
        }
    }
}
