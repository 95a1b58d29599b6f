namespace BelviTroApi
{
    /// <summary> Sends a request to a web service and returns the body of its answer. </summary>
    public interface IRequestHandler
    {
        string Request(string uri, string method, string version, string body, int timeout = ApiRequestHandler.DEFAULT_TIMEOUT, string appKey = ApiRequestHandler.APPLICATION_KEY, bool useGzip = true);
    }
}
