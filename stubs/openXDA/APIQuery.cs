// Stand-in for openXDA's authenticated API client (not served by any registry here): sends each
// request to the host's URL plus the relative one, carrying the API key and token as basic
// credentials. A request that can't be sent becomes an APIQueryException naming the host.
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading.Tasks;

namespace openXDA.APIAuthentication
{
    public class APIQuery
    {
        private static readonly HttpClient s_client = new HttpClient();
        private readonly string m_apiKey;
        private readonly string m_apiToken;
        private readonly string m_host;

        public APIQuery(string apiKey, string apiToken, string host)
        {
            m_apiKey = apiKey;
            m_apiToken = apiToken;
            m_host = host;
        }

        public async Task<HttpResponseMessage> SendWebRequestAsync(Action<HttpRequestMessage> configure, string relativeURL)
        {
            using (HttpRequestMessage request = new HttpRequestMessage())
            {
                request.RequestUri = new Uri(new Uri(m_host.TrimEnd('/') + "/"), relativeURL);
                request.Headers.Authorization = new AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.UTF8.GetBytes(m_apiKey + ":" + m_apiToken)));
                configure(request);
                try
                {
                    return await s_client.SendAsync(request);
                }
                catch (HttpRequestException ex)
                {
                    throw new APIQueryException(m_host, ex.Message, ex);
                }
            }
        }
    }
}
