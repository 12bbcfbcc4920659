/*
 * Adds a GetResponse overload that, when throwExceptions is false, returns the HTTP response
 * attached to a WebException, such as 404 or 500. Failures without a response are always rethrown.
 */
using System.Net;

namespace BrasaVik.API.Utils
{
    public static class HttpWebResponseExt
    {
        public static HttpWebResponse GetResponse(this HttpWebRequest req, bool throwExceptions = true)
        {
            try
            {
                return (HttpWebResponse) req.GetResponse();
            }
            catch (WebException ex)
            {
                if (throwExceptions)
                {
                    throw;
                }

                if (ex.Response is HttpWebResponse httpWebResponse)
                {
                    return httpWebResponse;
                }

                throw;
            }
        }
    }
}
