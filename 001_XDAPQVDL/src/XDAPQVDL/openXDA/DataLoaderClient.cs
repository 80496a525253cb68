/*
 * Sends requests to the data loader's HTTP API and turns the responses into model objects or raw
 * bytes. Each method gives APIQuery.SendWebRequestAsync the relative endpoint path and a callback
 * that sets the HTTP method, the Accept header and, for posts, a UTF-8 JSON body. Each response is
 * disposed when its method returns, and JSON bodies are streamed through a Newtonsoft reader
 * instead of being read into a string first. The three lookup methods map 404 to null. Any other
 * non-success status becomes a DataLoaderRequestException that keeps the status code. The only
 * state is the APIQuery passed to the constructor.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using openXDA.APIAuthentication;
using openXDA.Model;
using openXDA.Model.DataLoader;
using System;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading.Tasks;

namespace XDAPQVDL.openXDA
{
    /// <summary>
    /// Represents an exception that is thrown when a request to the data loader fails.
    /// </summary>
    public class DataLoaderRequestException : HttpRequestException
    {
        /// <summary>
        /// Gets the status code of the request that failed.
        /// </summary>
        public HttpStatusCode StatusCode { get; }

        /// <summary>
        /// Creates a new instance of the <see cref="DataLoaderRequestException"/> class with
        /// the specified <paramref name="statusCode"/>.
        /// </summary>
        /// <param name="statusCode">The status code of the response that caused this exception.</param>
        public DataLoaderRequestException(HttpStatusCode statusCode) =>
            StatusCode = statusCode;

        /// <summary>
        /// Creates a new instance of the <see cref="DataLoaderRequestException"/> class with
        /// the specified arguments.
        /// </summary>
        /// <param name="statusCode">The status code of the response that caused this exception.</param>
        /// <param name="message">The message describing the reason for this exception.</param>
        public DataLoaderRequestException(HttpStatusCode statusCode, string message)
            : base(message) =>
            StatusCode = statusCode;

        /// <summary>
        /// Creates a new instance of the <see cref="DataLoaderRequestException"/> class with
        /// the specified arguments.
        /// </summary>
        /// <param name="statusCode">The status code of the response that caused this exception.</param>
        /// <param name="message">The message describing the reason for this exception.</param>
        /// <param name="inner">An optional inner exception that was the cause of this exception.</param>
        public DataLoaderRequestException(HttpStatusCode statusCode, string message, Exception inner)
            : base(message, inner) =>
            StatusCode = statusCode;
    }

    public class DataLoaderClient
    {
        #region [ Constructors ]

        /// <summary>
        /// Every request goes through this APIQuery instance. The client never disposes it, so its
        /// lifetime stays with the caller.
        /// </summary>
        public DataLoaderClient(APIQuery apiQuery) =>
            APIQuery = apiQuery;

        #endregion

        #region [ Properties ]

        private APIQuery APIQuery { get; }

        #endregion

        #region [ Methods ]

        public async Task<Meter> GetMeterAsync(string assetKey)
        {
            // assetKey is appended without URL encoding, so it must already be valid as a path
            // segment; a value containing '/' or '?' would change the route or add a query.
            string query = "api/DataLoader/GetMeter/" + assetKey;

            using HttpResponseMessage response = await APIQuery.SendWebRequestAsync(request =>
            {
                MediaTypeWithQualityHeaderValue mimeType = new MediaTypeWithQualityHeaderValue(MIME.ApplicationJson);

                request.Method = HttpMethod.Get;
                request.Headers.Accept.Add(mimeType);
            }, query);

            // This check runs before EnsureSuccessStatusCode, so an unknown key returns null
            // instead of throwing; any other failure status still throws.
            if (response.StatusCode == HttpStatusCode.NotFound)
                return null;

            EnsureSuccessStatusCode(response);

            using Stream responseStream = await response.Content.ReadAsStreamAsync();
            using TextReader streamReader = new System.IO.StreamReader(responseStream);
            using JsonReader jsonReader = new JsonTextReader(streamReader);

            // A default serializer is used, so no custom converters or settings apply when reading
            // the Meter.
            JsonSerializer serializer = new JsonSerializer();

            return serializer.Deserialize<Meter>(jsonReader);
        }

        public async Task<DataFile> GetDataFileAsync(string filePath)
        {
            using HttpResponseMessage response = await APIQuery.SendWebRequestAsync(request =>
            {
                MediaTypeWithQualityHeaderValue mimeType = new MediaTypeWithQualityHeaderValue(MIME.ApplicationJson);
                // The path is sent as a bare JSON string literal, not an object: C:\data\a.dat is
                // serialized as "C:\\data\\a.dat", quoted and with backslashes escaped.
                string requestString = JToken.FromObject(filePath).ToString(Formatting.None);

                request.Method = HttpMethod.Post;
                request.Headers.Accept.Add(mimeType);

                request.Content = new StringContent(requestString, Encoding.UTF8, "application/json");
            }, "api/DataLoader/GetDataFile");

            if (response.StatusCode == HttpStatusCode.NotFound)
                return null;

            EnsureSuccessStatusCode(response);

            using Stream responseStream = await response.Content.ReadAsStreamAsync();
            using TextReader streamReader = new System.IO.StreamReader(responseStream);
            using JsonReader jsonReader = new JsonTextReader(streamReader);

            JsonSerializer serializer = new JsonSerializer();

            return serializer.Deserialize<DataFile>(jsonReader);
        }

        public async Task<byte[]> GetFileDataAsync(string filePath)
        {
            using HttpResponseMessage response = await APIQuery.SendWebRequestAsync(request =>
            {
                // Only the Accept header differs from GetDataFileAsync, because this response is
                // read as raw bytes rather than JSON.
                MediaTypeWithQualityHeaderValue mimeType = new MediaTypeWithQualityHeaderValue(MIME.ApplicationOctetStream);
                string requestString = JToken.FromObject(filePath).ToString(Formatting.None);

                request.Method = HttpMethod.Post;
                request.Headers.Accept.Add(mimeType);

                request.Content = new StringContent(requestString, Encoding.UTF8, "application/json");
            }, "api/DataLoader/GetFileData");

            if (response.StatusCode == HttpStatusCode.NotFound)
                return null;

            EnsureSuccessStatusCode(response);

            using Stream responseStream = await response.Content.ReadAsStreamAsync();
            using MemoryStream memoryStream = new MemoryStream();
            // The whole file is buffered in memory, and ToArray then copies it, so two full copies
            // exist briefly before the MemoryStream is disposed.
            await responseStream.CopyToAsync(memoryStream);
            return memoryStream.ToArray();
        }

        public async Task<Meter> UploadMeterAsync(MeterDescriptor meterDescriptor)
        {
            using HttpResponseMessage response = await APIQuery.SendWebRequestAsync(request =>
            {
                MediaTypeWithQualityHeaderValue mimeType = new MediaTypeWithQualityHeaderValue(MIME.ApplicationJson);
                string requestString = JObject.FromObject(meterDescriptor).ToString(Formatting.None);

                request.Method = HttpMethod.Post;
                request.Headers.Accept.Add(mimeType);

                request.Content = new StringContent(requestString, Encoding.UTF8, "application/json");
            }, "api/DataLoader/UploadMeter");

            // Unlike the lookups, this method has no 404 case: every non-success status, 404
            // included, throws.
            EnsureSuccessStatusCode(response);

            using Stream responseStream = await response.Content.ReadAsStreamAsync();
            using TextReader streamReader = new System.IO.StreamReader(responseStream);
            using JsonReader jsonReader = new JsonTextReader(streamReader);

            JsonSerializer serializer = new JsonSerializer();

            return serializer.Deserialize<Meter>(jsonReader);
        }

        public async Task UploadFileGroupAsync(FileGroupDescriptor fileGroupDescriptor)
        {
            using HttpResponseMessage response = await APIQuery.SendWebRequestAsync(request =>
            {
                // No Accept header is set because the response body is never read; only its status
                // is checked.
                string requestString = JObject.FromObject(fileGroupDescriptor).ToString(Formatting.None);

                request.Method = HttpMethod.Post;

                request.Content = new StringContent(requestString, Encoding.UTF8, "application/json");
            }, "api/DataLoader/UploadFileGroup");

            EnsureSuccessStatusCode(response);
        }

        /// <summary>
        /// HttpResponseMessage.EnsureSuccessStatusCode throws HttpRequestException for any status
        /// outside 200–299. Rewrapping it exposes the status in StatusCode and keeps the original
        /// exception as InnerException.
        /// </summary>
        private static void EnsureSuccessStatusCode(HttpResponseMessage response)
        {
            try
            {
                response.EnsureSuccessStatusCode();
            }
            catch (HttpRequestException ex)
            {
                throw new DataLoaderRequestException(response.StatusCode, ex.Message, ex);
            }
        }

        #endregion

        #region [Inner Class]

        /// <summary>
        /// These values are used only for Accept headers; request bodies pass the
        /// "application/json" literal directly to StringContent.
        /// </summary>
        private class MIME
        {
            public const string ApplicationJson = "application/json";
            public const string ApplicationOctetStream = "application/octet-stream";
        }

        #endregion
    }
}
