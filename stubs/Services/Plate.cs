// Stand-in for the licence-plate recognition service that 003 EvvaVio's LicensePlateRecognitionService calls at the
// address it names, http://localhost:5000/license-plate-recognition/base64 (this machine): POST {"image_base64"}.
// It answers the plate it was given for that image (Images: base64 text -> plate, set by a test or a run) as
// {"success": true, "message": "OK", "data": {"plate", "color": "white", "bbox": [0, 0, 0, 0]}}, and
// {"success": false, "message": "Không nhận diện được biển số", "data": null} for any other image.
// Plate.Start() listens on port 5000 (ServicesStandIn.exe starts it too).
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Net;
using System.Text;
using System.Threading;
using Newtonsoft.Json.Linq;

namespace ServicesStandIn
{
    public static class Plate
    {
        public static readonly ConcurrentDictionary<string, string> Images = new ConcurrentDictionary<string, string>();
        private static HttpListener listener;

        public static void Start()
        {
            lock (Images)
            {
                if (listener != null) return;
                listener = new HttpListener();
                listener.Prefixes.Add("http://localhost:5000/license-plate-recognition/");
                listener.Start();
            }

            new Thread(() =>
            {
                while (listener.IsListening)
                {
                    HttpListenerContext ctx;
                    try { ctx = listener.GetContext(); } catch (Exception) { return; }
                    string image;
                    try
                    {
                        using (var reader = new StreamReader(ctx.Request.InputStream, Encoding.UTF8)) image = (string)JObject.Parse(reader.ReadToEnd())["image_base64"] ?? "";
                    }
                    catch (Exception)
                    {
                        ctx.Response.StatusCode = 400;
                        ctx.Response.Close();
                        continue;
                    }

                    JObject answer = Images.TryGetValue(image, out string plate)
                        ? new JObject { ["success"] = true, ["message"] = "OK", ["data"] = new JObject { ["plate"] = plate, ["color"] = "white", ["bbox"] = new JArray(0, 0, 0, 0) } }
                        : new JObject { ["success"] = false, ["message"] = "Không nhận diện được biển số", ["data"] = null };
                    byte[] bytes = Encoding.UTF8.GetBytes(answer.ToString());
                    ctx.Response.ContentType = "application/json; charset=utf-8";
                    ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
                    ctx.Response.Close();
                }
            }) { IsBackground = true }.Start();
        }
    }
}
