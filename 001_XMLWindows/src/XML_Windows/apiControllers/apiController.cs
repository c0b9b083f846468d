/*
 * Static HTTP helper built on one shared HttpClient; every request URL is baseUrl plus a path. The
 * get and post overloads build a message, add an optional captcha or bearer header and hand it to
 * doRequest, which waits synchronously and deserializes the body as T, or returns default(T) on a
 * non-success status. getImage skips doRequest and turns the raw body into a Bitmap.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Net.Http.Formatting;
using System.Net.Http.Headers;
using System.IO;
using System.Drawing;

namespace XML_Windows.apiControllers
{
    class apiController
    {
        /// <summary>
        /// One static client serves all requests; headers go on each message, not on
        /// DefaultRequestHeaders, so a captcha or bearer header never carries over to later calls.
        /// </summary>
        private static HttpClient _client = new HttpClient();

        /// <summary>
        /// Public and mutable, so a value set by one caller applies to every later request from any
        /// caller.
        /// </summary>
        public static string baseUrl = "https://localhost:44376";

        private static HttpRequestMessage postRequest(string url, object body)
        {
            // StringContent marks the body "text/plain; charset=utf-8"; only the media type is
            // replaced next, giving "application/json; charset=utf-8".
            var data = new StringContent(JsonConvert.SerializeObject(body));
            data.Headers.ContentType.MediaType = "application/json";

            return new HttpRequestMessage()
            {
                RequestUri = new Uri(baseUrl + url),
                Method = new HttpMethod("POST"),
                Content = data
            };
        }

        private static HttpRequestMessage getRequest(string url)
        {
            return new HttpRequestMessage()
            {
                RequestUri = new Uri(baseUrl + url),
                Method = new HttpMethod("GET")
            };
        }

        public static T get<T>(string url)
        {
            var requestMessage = getRequest(url);
            return doRequest<T>(requestMessage);
        }

        public static T get<T>(string url, string captchaToken, string response)
        {
            var requestMessage = getRequest(url);
            // Token and answer travel in a single header as "token:response", for example
            // "abc:XYZ12".
            requestMessage.Headers.Add("captcha_token", captchaToken + ":" + response);
            return doRequest<T>(requestMessage);
        }

        public static T get<T>(string url, string bearerToken)
        {
            HttpRequestMessage requestMessage = getRequest(url);
            requestMessage.Headers.Add("Authorization", "Bearer " + bearerToken);
            return doRequest<T>(requestMessage);
        }

        public static T post<T>(string url, string captchaToken, string response, object body)
        {
            var requestMessage = postRequest(url, body);
            requestMessage.Headers.Add("captcha_token", captchaToken + ":" + response);
            return doRequest<T>(requestMessage);
        }

        public static Bitmap getImage(string url)
        {
            // The status code is not checked, so an error body also goes on to Bitmap, which
            // throws ArgumentException when the bytes are not an image.
            using (var stream = _client.GetAsync(baseUrl + url)
                .Result.Content.ReadAsStreamAsync().Result)
            {  //read stream into memory

                // The network stream is closed when the using ends, but a Bitmap needs its source
                // stream kept open for the image's lifetime, so the bytes are copied into a
                // MemoryStream that is left undisposed.
                MemoryStream ms = new MemoryStream();
                stream.CopyTo(ms);
                ms.Position = 0;
                return new Bitmap(ms);
            }
        }
        private static T doRequest<T>(HttpRequestMessage request)
        {
            var result = _client.SendAsync(request).Result;
            if (result.IsSuccessStatusCode)
            {
                // ReadAsAsync picks a formatter from the response content type, which here is
                // JSON.
                return result.Content.ReadAsAsync<T>().Result;
            }
            // Callers rely on this default, null for string and false for bool, to detect failure;
            // network errors instead surface as an AggregateException from .Result.
            return default(T);
        }
    }
}
