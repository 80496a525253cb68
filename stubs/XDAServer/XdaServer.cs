// Stand-in for an openXDA server, for running the program here: an HTTP listener on 127.0.0.1
// that does the work of the data-loader calls the program makes. Meters are stored by asset key
// and get an ID; uploaded files are stored under their paths. What it receives is kept in memory
// and written to its data folder (meters/<asset key>.json, files/<path>) to be read afterwards.
// It is not openXDA: no analysis, no database, and the credentials are only required, not checked.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace XDAServerStandIn
{
    public class XdaServer : IDisposable
    {
        private const string Prefix = "/api/DataLoader/";
        private readonly HttpListener m_listener = new HttpListener();
        private readonly string m_dataFolder;
        private readonly object m_lock = new object();

        /// <summary>Meters by asset key: the uploaded descriptor with its ID added.</summary>
        public Dictionary<string, JObject> Meters { get; } = new Dictionary<string, JObject>();

        /// <summary>File contents by path, as last uploaded.</summary>
        public Dictionary<string, byte[]> Files { get; } = new Dictionary<string, byte[]>();

        /// <summary>Every uploaded path, in upload order.</summary>
        public List<string> Uploads { get; } = new List<string>();

        public XdaServer(int port, string dataFolder)
        {
            Port = port;
            m_dataFolder = dataFolder;
            m_listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
        }

        public int Port { get; }

        public void Start()
        {
            m_listener.Start();
            new Thread(Listen) { IsBackground = true }.Start();
        }

        private void Listen()
        {
            while (m_listener.IsListening)
            {
                HttpListenerContext context;
                try
                {
                    context = m_listener.GetContext();
                }
                catch (Exception) when (!m_listener.IsListening)
                {
                    return;
                }
                ThreadPool.QueueUserWorkItem(_ => Answer(context));
            }
        }

        private void Answer(HttpListenerContext context)
        {
            HttpListenerResponse response = context.Response;
            try
            {
                string path = context.Request.Url.AbsolutePath;
                string body = new StreamReader(context.Request.InputStream, Encoding.UTF8).ReadToEnd();
                if (context.Request.Headers["Authorization"] == null)
                    response.StatusCode = 401;
                else if (!path.StartsWith(Prefix, StringComparison.OrdinalIgnoreCase))
                    response.StatusCode = 404;
                else
                    lock (m_lock)
                        Route(path.Substring(Prefix.Length), body, response);
            }
            catch (Exception ex)
            {
                response.StatusCode = 500;
                Write(response, "text/plain", Encoding.UTF8.GetBytes(ex.Message));
            }
            response.Close();
        }

        private void Route(string action, string body, HttpListenerResponse response)
        {
            if (action.StartsWith("GetMeter/", StringComparison.OrdinalIgnoreCase))
            {
                string assetKey = Uri.UnescapeDataString(action.Substring("GetMeter/".Length));
                if (Meters.TryGetValue(assetKey, out JObject meter))
                    WriteJson(response, meter);
                else
                    response.StatusCode = 404;
                return;
            }

            switch (action.ToLowerInvariant())
            {
                case "getdatafile":
                case "getfiledata":
                    string filePath = JToken.Parse(body).Value<string>();
                    if (!Files.TryGetValue(filePath, out byte[] data))
                        response.StatusCode = 404;
                    else if (action.Equals("GetDataFile", StringComparison.OrdinalIgnoreCase))
                        WriteJson(response, new JObject { ["ID"] = Uploads.LastIndexOf(filePath) + 1, ["FilePath"] = filePath });
                    else
                        Write(response, "application/octet-stream", data);
                    break;

                case "uploadmeter":
                    JObject descriptor = JObject.Parse(body);
                    string key = (string)descriptor["AssetKey"];
                    descriptor["ID"] = Meters.TryGetValue(key, out JObject known) ? known["ID"] : Meters.Count + 1;
                    Meters[key] = descriptor;
                    Save(Path.Combine("meters", key + ".json"), Encoding.UTF8.GetBytes(descriptor.ToString()));
                    WriteJson(response, descriptor);
                    break;

                case "uploadfilegroup":
                    foreach (JToken file in JObject.Parse(body)["DataFiles"])
                    {
                        string uploadPath = (string)file["FilePath"];
                        Files[uploadPath] = file["FileData"].ToObject<byte[]>();
                        Uploads.Add(uploadPath);
                        Save(Path.Combine("files", uploadPath.TrimStart('/', '\\')), Files[uploadPath]);
                    }
                    break;

                default:
                    response.StatusCode = 404;
                    break;
            }
        }

        private void Save(string relativePath, byte[] data)
        {
            string path = Path.Combine(m_dataFolder, relativePath);
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllBytes(path, data);
        }

        private static void WriteJson(HttpListenerResponse response, JToken json)
        {
            Write(response, "application/json", Encoding.UTF8.GetBytes(json.ToString(Formatting.None)));
        }

        private static void Write(HttpListenerResponse response, string contentType, byte[] data)
        {
            response.ContentType = contentType;
            response.ContentLength64 = data.Length;
            response.OutputStream.Write(data, 0, data.Length);
        }

        public void Dispose()
        {
            m_listener.Close();
        }

        public static int Main(string[] args)
        {
            if (args.Length < 2)
            {
                Console.Error.WriteLine("usage: mono XDAServerStandIn.exe <port> <data folder>");
                return 2;
            }
            using (XdaServer server = new XdaServer(int.Parse(args[0]), args[1]))
            {
                server.Start();
                Console.WriteLine("openXDA stand-in listening on http://127.0.0.1:" + server.Port + "/, data in " + Path.GetFullPath(args[1]));
                Thread.Sleep(Timeout.Infinite);
            }
            return 0;
        }
    }
}
