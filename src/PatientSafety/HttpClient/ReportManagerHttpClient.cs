/*
 * A static client for a REST API. The base address and the timeouts, in milliseconds, are read
 * from app settings once, when the type is first used. Each public method sets a Basic
 * Authorization header (except PostLogin) and fills a parameter object. It then hands off to
 * HttpRequest for JSON calls or to HttpPostMultipartFormData for file uploads. Both paths pass
 * failures to HandleWebException, so an HTTP error status comes back as a normal HttpWebResponse.
 * Only failures with no response at all propagate. Nothing here disposes the returned response, so
 * that is left to the caller.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Net;
using System.Configuration;
using Newtonsoft.Json;

namespace PatientSafety.HttpClient {
    public static class ReportManagerHttpClient {
        /// <summary>
        /// The value is concatenated with each action with no separator. For actions such as
        /// "api/Reports" it must therefore end with a slash.
        /// </summary>
        private static readonly string BaseAddress = ConfigurationManager.AppSettings["ReportManagerApiBaseAddress"];
        /// <summary>
        /// Int32.Parse runs during type initialization. A missing or non-numeric setting therefore
        /// makes the first use of the class fail with a TypeInitializationException.
        /// </summary>
        private static readonly int HttpRequestTimeout = Int32.Parse(ConfigurationManager.AppSettings["HttpRequestTimeout"]);
        private static readonly int HttpPostMultipartFormDataTimeout = Int32.Parse(ConfigurationManager.AppSettings["HttpPostMultipartFormDataTimeout"]);
        /// <summary>
        /// GetPdf and PostPdf use their own timeouts instead of the default HttpRequestTimeout.
        /// </summary>
        private static readonly int GetPdfTimeout = Int32.Parse(ConfigurationManager.AppSettings["GetPdfTimeout"]);
        private static readonly int PostPdfTimeout = Int32.Parse(ConfigurationManager.AppSettings["PostPdfTimeout"]);


        /// <summary>
        /// Paged GET; limit and offset are always appended. A caller's dictionary is changed in
        /// place: its "limit" and "offset" are set to this page's, so the next page can reuse it.
        /// </summary>
        public static HttpWebResponse Get(string username, string password, string action, Dictionary<string, object> queryStringParams = null, int limit = 100, int offset = 0) {
            // Build headers
            System.Net.WebHeaderCollection headers = new System.Net.WebHeaderCollection();
            SetBasicAuthHeader(headers, username, password);

            // Add limit/offset
            AddLimitAndOffsetToQueryStringParams(limit, offset, ref queryStringParams);

            // Build query string
            string query = QueryStringify(queryStringParams);
 
            // Make request
            var args = new HttpRequestParams {
                HttpMethod = "GET",
                ApiAction = action + query,
                Headers = headers
            };

            // With action "api/Patients", no dictionary and the default paging, the request goes
            // to "api/Patients?limit=100&offset=0".
            return HttpRequest(args);
        }

        /// <summary>
        /// The id is appended as a path segment, so "api/Patients" with id 5 becomes
        /// "api/Patients/5". The object is serialized to JSON as the body.
        /// </summary>
        public static HttpWebResponse Put(string username, string password, string action, int id, object obj) {
            // Build headers
            System.Net.WebHeaderCollection headers = new System.Net.WebHeaderCollection();
            SetBasicAuthHeader(headers, username, password);

            // Make request
            var args = new HttpRequestParams {
                HttpMethod = "PUT",
                ApiAction = action + "/" + id,
                Headers = headers,
                JsonBody = JsonConvert.SerializeObject(obj)
            };

            return HttpRequest(args);
        }

        /// <summary>
        /// Sends obj serialized to JSON as the body to the action exactly as given, with no id or
        /// query string.
        /// </summary>
        public static HttpWebResponse Post(string username, string password, string action, object obj) {
            // Build headers
            System.Net.WebHeaderCollection headers = new System.Net.WebHeaderCollection();
            SetBasicAuthHeader(headers, username, password);


            //Make request
            var args = new HttpRequestParams {
                HttpMethod = "POST",
                ApiAction = action,
                Headers = headers,
                JsonBody = JsonConvert.SerializeObject(obj)
            };

            return HttpRequest(args);
        }

        /// <summary>
        /// Uploads a local file as multipart form data to api/Reports. The times use invariant
        /// culture with milliseconds and no time-zone offset. referringId and interpretingId are
        /// sent only when positive, so passing 0 omits them.
        /// </summary>
        public static HttpWebResponse PostReports(string username, string password, string filename, DateTime startTime, DateTime endTime,int organizationId, int patientId, int referringId, int interpretingId) {
            // Build headers
            System.Net.WebHeaderCollection headers = new System.Net.WebHeaderCollection();
            SetBasicAuthHeader(headers, username, password);

            // Add parameter values
            Dictionary<string, string> parameters = new Dictionary<string, string>() {
                { "startTime", startTime.ToString("yyyy-MM-ddTHH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture) },
                { "endTime", endTime.ToString("yyyy-MM-ddTHH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture) },
                { "organizationId", organizationId.ToString() },
                { "patientId", patientId.ToString() }
            };

            // Add optionals to params
            if (referringId > 0)
                parameters.Add("referringId", referringId.ToString());
            if (interpretingId > 0)
                parameters.Add("interpretingId", interpretingId.ToString());

            //Make request
            var args = new HttpPostMultipartFormDataParams {
                ApiAction = "api/Reports",
                Headers = headers,
                Parameters = parameters,
                FileName = filename,
                ContentType = "application/octet-stream"
            };

            // The filename is both the path opened for reading and the filename reported in the
            // file part's header.
            return HttpPostMultipartFormData(args);
        }

        /// <summary>
        /// No Authorization header is set: the credentials travel only inside the JSON body. The
        /// default timeout applies.
        /// </summary>
        public static HttpWebResponse PostLogin(string username, string password) {
            //Make request
            var args = new HttpRequestParams {
                HttpMethod = "POST",
                ApiAction = "api/AccountCredentials/Verify",
                JsonBody = JsonConvert.SerializeObject(new { Username = username, Password = password })
            };

            return HttpRequest(args);
        }

        /// <summary>
        /// JsonBody is left null, so HttpRequest writes no request body for this POST.
        /// </summary>
        public static HttpWebResponse PostPdf(string username, string password, int id) {
            // Build headers
            System.Net.WebHeaderCollection headers = new System.Net.WebHeaderCollection();
            SetBasicAuthHeader(headers, username, password);

            //Make request
            var args = new HttpRequestParams {
                HttpMethod = "POST",
                ApiAction = "api/Reports/" + id,
                Headers = headers,
                Timeout = ReportManagerHttpClient.PostPdfTimeout
            };

            return HttpRequest(args);
        }

        /// <summary>
        /// A plain GET by id with no paging parameters, so it does not go through Get.
        /// </summary>
        public static HttpWebResponse GetPdf(string username, string password, int id) {
            // Build headers
            System.Net.WebHeaderCollection headers = new System.Net.WebHeaderCollection();
            SetBasicAuthHeader(headers, username, password);

            //Make request
            var args = new HttpRequestParams {
                HttpMethod = "GET",
                ApiAction = "api/Reports/" + id,
                Headers = headers,
                Timeout = ReportManagerHttpClient.GetPdfTimeout
            };

            return HttpRequest(args);
        }

        /// <summary>
        /// Timeout defaults to HttpPostMultipartFormDataTimeout when the caller does not set it.
        /// </summary>
        class HttpPostMultipartFormDataParams {
            public string ApiAction;
            public string FileName;
            public string ContentType;
            public WebHeaderCollection Headers = new System.Net.WebHeaderCollection();
            public Dictionary<string, string> Parameters = new Dictionary<string, string>();
            public int Timeout = ReportManagerHttpClient.HttpPostMultipartFormDataTimeout;
        }

        /// <summary>
        /// A null or empty JsonBody means no request body is written. Timeout defaults to
        /// HttpRequestTimeout.
        /// </summary>
        class HttpRequestParams {
            public string HttpMethod;
            public string ApiAction;
            public string JsonBody;
            public int Timeout = ReportManagerHttpClient.HttpRequestTimeout;
            public WebHeaderCollection Headers = new System.Net.WebHeaderCollection();
        } 

        /// <summary>
        /// Writes the multipart body by hand. It starts with a CRLF and a boundary line. Each
        /// parameter part ends with a boundary line, the file part comes last, then the closing
        /// boundary. With one parameter the body begins "\r\n--B\r\nContent-Disposition: form-data;
        /// name=\"patientId\"\r\n\r\n42\r\n--B\r\n".
        /// </summary>
        private static HttpWebResponse HttpPostMultipartFormData(HttpPostMultipartFormDataParams args)
        {
            // Multipart/Form-data stuff
            string boundary = System.Guid.NewGuid().ToString();
            string formItem = "--" + boundary;
            string endFormItem = "--" + boundary + "--";
            string lineBreak = "\r\n";
            string itemHeaderTemplate = "Content-Disposition: form-data; name=\"{0}\"";
            string fileHeaderTemplate = "Content-Disposition: form-data; name=\"file\"; filename=\"{0}\"";
            string fileContentTypeTemplate = "Content-Type: {0}";
           

            // Create request
            var request = (HttpWebRequest)System.Net.WebRequest.Create(new Uri(ReportManagerHttpClient.BaseAddress + args.ApiAction));
            request.ContentType = "multipart/form-data; boundary=" + boundary;
            request.Method = "POST";
            request.Headers.Add(args.Headers);
            // Sends TCP keep-alive probes after 10000 ms idle, then every 1000 ms, so a long
            // upload or server wait is not dropped as idle.
            request.ServicePoint.SetTcpKeepAlive(true, 10000, 1000);
            // Without the Expect: 100-continue handshake, the body is sent at once rather than
            // after an interim reply.
            request.ServicePoint.Expect100Continue = false;
            request.KeepAlive = false;
            // Timeout bounds GetRequestStream and GetResponse, while ReadWriteTimeout bounds each
            // write to and read from the streams.
            request.Timeout = args.Timeout;
            request.ReadWriteTimeout = args.Timeout;

            

            // Add params to request
            try {
                // A WebException while connecting or writing is caught here. Errors from opening
                // the file are not WebExceptions, so they propagate to the caller.
                using (System.IO.Stream requestStream = request.GetRequestStream()) {
                    // Add form data
                    UTF8Encoding encoding = new UTF8Encoding();
                    Byte[] data = null;

                    data = encoding.GetBytes(lineBreak + formItem + lineBreak);
                    requestStream.Write(data, 0, data.Length);

                    // Each part ends with a boundary line, so the file part that follows needs no
                    // boundary of its own.
                    foreach (KeyValuePair<string, string> parameter in args.Parameters) {
                        data = encoding.GetBytes(string.Format(itemHeaderTemplate, parameter.Key) + lineBreak + lineBreak);
                        requestStream.Write(data, 0, data.Length);

                        data = encoding.GetBytes(parameter.Value + lineBreak);
                        requestStream.Write(data, 0, data.Length);

                        data = encoding.GetBytes(formItem + lineBreak);
                        requestStream.Write(data, 0, data.Length);
                    }

                    // Add file
                    data = encoding.GetBytes(string.Format(fileHeaderTemplate, args.FileName) + lineBreak);
                    requestStream.Write(data, 0, data.Length);

                    // A blank line after the Content-Type header separates the part headers from
                    // the raw file bytes.
                    data = encoding.GetBytes(string.Format(fileContentTypeTemplate, args.ContentType) + lineBreak + lineBreak);
                    requestStream.Write(data, 0, data.Length);

                    // The whole file is copied into memory before it is written, so memory use
                    // grows with the file size.
                    using (FileStream fileStream = new System.IO.FileStream(args.FileName, FileMode.Open, FileAccess.Read)) {
                        using (MemoryStream memStream = new System.IO.MemoryStream()) {
                            fileStream.CopyTo(memStream);

                            data = memStream.ToArray();
                            requestStream.Write(data, 0, data.Length);
                            
                        }
                    }

                    // End form data
                    data = encoding.GetBytes(lineBreak + endFormItem + lineBreak);
                    // The leading CRLF ends the file content, and the trailing "--" marks the
                    // final boundary.
                    requestStream.Write(data, 0, data.Length);

                }
            } catch (WebException e) {
                return HandleWebException(e);
            }


            // Get response
            try {
                // The response is requested only after the using block has closed the request
                // stream, which completes the body.
                return (HttpWebResponse)request.GetResponse();
            }
            catch (WebException e) {
                return HandleWebException(e);
            }
        }

        /// <summary>
        /// The JSON content type and Accept header are set on every request, including GETs that
        /// send no body.
        /// </summary>
        private static HttpWebResponse HttpRequest(HttpRequestParams args) {

            // Create request
            var request = (HttpWebRequest)System.Net.WebRequest.Create(new Uri(ReportManagerHttpClient.BaseAddress + args.ApiAction));
            request.Accept = "application/json; charset=utf-8";
            request.ContentType = "application/json; charset=utf-8";
            request.Method = args.HttpMethod;
            request.Headers.Add(args.Headers);
            request.ServicePoint.SetTcpKeepAlive(true, 10000, 1000);
            request.ServicePoint.Expect100Continue = false;
            request.KeepAlive = false;
            request.Timeout = args.Timeout;
            request.ReadWriteTimeout = args.Timeout;

            // Add json to request
            try {
                // A body is written only for a non-empty JsonBody. GET, GetPdf and PostPdf never
                // open a request stream.
                if (args.JsonBody != null && args.JsonBody.Length > 0) {
                    byte[] data = new UTF8Encoding().GetBytes(args.JsonBody);

                    using (Stream dataStream = request.GetRequestStream()) {
                        dataStream.Write(data, 0, data.Length);
                    }
                }
            } catch (WebException e) {
                return HandleWebException(e);
            }

            // Get response
            try {
                return (HttpWebResponse)request.GetResponse();
            } catch (WebException e) {
                return HandleWebException(e);
            }
        }

        /// <summary>
        /// An error such as an HTTP 404 or 500 carries a response, which is returned so callers can
        /// check StatusCode. A failure with no response, such as a timeout or a refused connection,
        /// is rethrown.
        /// </summary>
        private static HttpWebResponse HandleWebException(WebException e) {
            if (e.Response == null) {
                throw e;
            }

            return (HttpWebResponse)e.Response;
        }

        /// <summary>
        /// "user" and "pass" become "user:pass", encoded in UTF-8 and Base64 as "dXNlcjpwYXNz",
        /// giving "Basic dXNlcjpwYXNz". The indexer replaces any existing Authorization value.
        /// </summary>
        private static void SetBasicAuthHeader(System.Net.WebHeaderCollection headers, string username, string password) {
            string combined = username + ":" + password;
            combined = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(combined));
            headers["Authorization"] = "Basic " + combined;
        }

        /// <summary>
        /// The ref parameter lets a null input be replaced by a new dictionary that Get then uses.
        /// The indexer overwrites existing limit and offset keys instead of throwing on duplicates.
        /// </summary>
        private static void AddLimitAndOffsetToQueryStringParams(int limit, int offset, ref Dictionary<string, object> queryStringParams) {
            if (queryStringParams == null) {
                queryStringParams = new Dictionary<string, object>();
            }

            queryStringParams["limit"] = limit;
            queryStringParams["offset"] = offset;
        } 

        /// <summary>
        /// Returns an empty string for a null or empty dictionary. Otherwise it returns "?"
        /// followed by key=value pairs, such as "?limit=100&amp;offset=0".
        /// </summary>
        private static string QueryStringify(Dictionary<string, object> queryParams) {
            StringBuilder sb = new StringBuilder();

            if (queryParams != null) {

                if (queryParams.Count > 0) {
                    sb.Append("?");
                }

                int count = 0;
                foreach (KeyValuePair<string, object> param in queryParams) {

                    // Primitives, strings and decimals are written with their ToString text, so
                    // true becomes "True". Any other value, such as a DateTime or a list, is
                    // written as JSON; a list of 1 and 2 becomes "[1,2]".
                    if (IsSimpleType(param.Value.GetType())) {
                        sb.Append(param.Key + "=" + param.Value);
                    } else {
                        sb.Append(param.Key + "=" + JsonConvert.SerializeObject(param.Value));
                    }

                    // count tracks the position so that "&" goes between pairs but not after the
                    // last one.
                    if (count != queryParams.Count - 1) {
                        sb.Append("&");
                    }

                    count++;
                }

            }

            return sb.ToString();
        }

        /// <summary>
        /// Only primitive types, string and decimal count as simple. DateTime, Guid and enums are
        /// not, so they are JSON-serialized.
        /// </summary>
        private static Boolean IsSimpleType(System.Type type) {
            return
                type.IsPrimitive ||
                type.Equals(typeof(String)) ||
                type.Equals(typeof(Decimal));
        }
    }
}
