/*
 * Builds one HTTP request through chained calls that store a URL, body, headers and cookies on the
 * instance, then sends it with CallAsync and returns status, reason and body text. The URL must be
 * set first, since adding query text, adding cookies and sending all read it. Headers and cookies
 * sit on the instance's own HttpClient.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Threading;
using System.Net.Http;
using EvvaVio.Exceptions;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using EvvaVio.Model.Responses;
using System.Net;

namespace EvvaVio.Utils
{
    public class HttpCall
    {
        private StringBuilder _url;
        private HttpContent _content;

        private readonly HttpClient _httpClient;
        private readonly CookieContainer _cookieContainer;

        /// <summary>
        /// Cookies added by AddCookie or set by responses go with this instance's later requests,
        /// because the container is attached to the handler.
        /// </summary>
        public HttpCall()
        {
            _cookieContainer = new CookieContainer();

            var handler = new HttpClientHandler
            {
                CookieContainer = this._cookieContainer
            };

            this._httpClient = new HttpClient(handler);
        }

        public static HttpCall CreateNewHttpCall()
        {
            return new HttpCall();
        }

        public static HttpCall CreateNewHttpCallWithSsl()
        {
            return (new HttpCall()).AddSsl();
        }

        public HttpCall AddSsl()
        {
            // These are static ServicePointManager values, so the setting is process-wide. The
            // callback accepts a certificate only when no policy errors are reported.
            System.Net.ServicePointManager.ServerCertificateValidationCallback =
               (sender, cert, chain, sslPolicyErrors) => { return sslPolicyErrors == System.Net.Security.SslPolicyErrors.None; };

            System.Net.ServicePointManager.SecurityProtocol |= System.Net.SecurityProtocolType.Tls12;

            return this;
        }

        public HttpCall AddUrl(string url)
        {
            this._url = new StringBuilder(url);
            return this;
        }

        public HttpCall AddParams(Dictionary<string, string> param)
        {
            HttpContent content = new FormUrlEncodedContent(param);
            var query = content.ReadAsStringAsync().Result;

            this._url.Append(query);

            return this;
        }

        public HttpCall AddCookie(string name, string value)
        {
            _cookieContainer.Add(new Uri(this._url.ToString()), new Cookie(name, value));
            return this;
        }

        public HttpCall AddToken(string token, string tokenType = "Bearer")
        {
            // For token abc the header becomes Authorization: Bearer abc.
            AddHeader(HttpRequestHeader.Authorization.ToString(), $"{tokenType} {token}");
            return this;
        }
        public HttpCall AddHeader(string name, string value)
        {
            // Default headers apply to every request this client sends. Adding the same name again
            // adds another value rather than replacing it.
            _httpClient.DefaultRequestHeaders.Add(name, value);

            return this;
        }

        public HttpCall AddContent(object content, string contentType = "application/json")
        {
            string httpContent;

            switch (content)
            {
                case string str:
                    httpContent = str;
                    break;

                // A Dictionary<string, string> is form-url-encoded, so a=1 and b=2 become a=1&b=2,
                // yet it is still sent under the given content type.
                case object _ when content.GetType().IsGenericType && content.GetType().GetGenericTypeDefinition() == typeof(Dictionary<,>):
                    HttpContent _content = new FormUrlEncodedContent(content as IEnumerable<KeyValuePair<string, string>>);
                    httpContent = _content.ReadAsStringAsync().Result;
                    break;

                default:
                    // cho phep thg nao dung cung duoc
                    if ((content.GetType().IsClass || IsAnonymousType(contentType.GetType())))
                    {
                        // Other class instances become indented JSON with camel-cased names, so a
                        // property UserName is written as userName.
                        httpContent = JsonConvert.SerializeObject(content, Formatting.Indented, new JsonSerializerSettings
                        {
                            ContractResolver = new CamelCasePropertyNamesContractResolver()
                        });

                        break;
                    }

                    throw new UnsupportedConvertHttpContentException(content.GetType().Name);
            }

            this._content = new StringContent(httpContent, Encoding.UTF8, contentType);

            return this;
        }

        public async Task<HttpResponseData> CallAsync(HttpMethod httpMethod, int timeOut = 30 * 1000, CancellationToken cancellationToken = new CancellationToken())
        {
            var httpRequestMessage = new HttpRequestMessage
            {
                RequestUri = new Uri(this._url.ToString()),
                Content = this._content,
                Method = httpMethod,
            };

            // timeOut is in milliseconds, so the default 30 * 1000 allows 30 seconds.
            this._httpClient.Timeout = TimeSpan.FromMilliseconds(timeOut);

            Console.WriteLine(JsonConvert.SerializeObject(httpRequestMessage));

            HttpResponseMessage response;

            try
            {
                response = await this._httpClient.SendAsync(httpRequestMessage, cancellationToken);
            }
            catch (Exception ex)
            {
                // A timeout or cancellation surfaces as TaskCanceledException and gets the same
                // fixed connection-failure message as a WebException.
                if (ex is WebException || ex is TaskCanceledException)
                {
                    throw new HttpCallException("Không thể kết nối tới bên cung cấp api tích hợp");
                }

                // Other failures keep their message and append the inner exception's message after
                // | Inner:.
                throw new HttpCallException(ex.InnerException != null ? $"{ex.Message} | Inner: {ex.InnerException.Message}" : ex.Message);
            }

            // Non-success status codes do not throw. They come back with IsSuccess false, along
            // with the status code, reason phrase and body text.
            var httpResponseData = new HttpResponseData
            {
                StatusCode = response.StatusCode,
                IsSuccess = response.IsSuccessStatusCode,
                Content = await response.Content.ReadAsStringAsync(),
                Message = response.ReasonPhrase
            };

            return httpResponseData;
        }

        private static bool IsAnonymousType(Type type)
        {
            // Both checks must hold, since the compiler also generates non-anonymous types such as
            // closures.
            var isCompilerGenerated = type.GetCustomAttributes(typeof(System.Runtime.CompilerServices.CompilerGeneratedAttribute), false).Any();
            var hasAnonymousInName = type.FullName != null && type.FullName.Contains("AnonymousType");

            return isCompilerGenerated && hasAnonymousInName;
        }
    }
}
