/*
 * Turns raw HTTP responses from ReportManagerHttpClient into typed records, lists and byte arrays.
 * Each public method makes one or more requests and passes every response through HandleError,
 * which throws unless the status is 200. Only then does it read the body with GetResponseText and
 * deserialize it with Json.NET. Get follows the server's paging fields by calling itself until
 * HasMoreRows reports no further page. PostIfNotExists and PostOrPut first query for a match, then
 * reuse, update or create the record. Credentials are passed through on every call, and each
 * response is disposed by a using block.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using Newtonsoft.Json;
using PatientSafety.HttpClient.Models;
using StringResources;

namespace PatientSafety.HttpClient
{
    public class ReportManagerHttpClientWrapper
    {
        private static readonly string BaseAddress = System.Configuration.ConfigurationManager.AppSettings[StringTable.GetString53()];
        /// <summary>
        /// Read from app settings once, when the class is first used; the keys come from
        /// StringTable entries 64 and 65.
        /// </summary>
        public static readonly string SuperAdminUsername = System.Configuration.ConfigurationManager.AppSettings[StringTable.GetString64()];
        public static readonly string SuperAdminPassword = System.Configuration.ConfigurationManager.AppSettings[StringTable.GetString65()];

        /// <summary>
        /// Returns every row across all pages, one request per page. With count 250 and limit 100
        /// it requests offsets 0, 100 and 200, then stops because 300 is not below 250. Each
        /// earlier response stays open until the later pages have returned.
        /// </summary>
        public static List<T> Get<T>(string username, string password, string action, Dictionary<string, object> queryStringParams = null, int limit = 100, int offset = 0)
        {
            var records = new List<T>();
            using (var response = ReportManagerHttpClient.Get(username, password, action, queryStringParams, limit, offset))
            {
                HandleError(response);

                var responseObject = ParseJsonResponseList<T>(response);
                // If the body has no rows, rows stays null and AddRange throws
                // ArgumentNullException.
                records.AddRange(responseObject.rows);

                if (HasMoreRows(responseObject))
                {
                    // The next offset is built from the local limit, while HasMoreRows judged from
                    // the offset and limit the server sent back.
                    offset += limit;
                    records.AddRange(Get<T>(username, password, action, queryStringParams, limit, offset));
                }
            }
            return records;
        }

        public static T Put<T>(string username, string password, string action, int id, object obj)
        {
            T record;
            using (var response = ReportManagerHttpClient.Put(username, password, action, id, obj))
            {
                HandleError(response);
                record = ParseJsonResponseObject<T>(response);
            }
            return record;
        }

        public static T Post<T>(string username, string password, string action, object obj)
        {
            T record;
            using (var response = ReportManagerHttpClient.Post(username, password, action, obj))
            {
                HandleError(response);
                record = ParseJsonResponseObject<T>(response);
            }
            return record;
        }

        /// <summary>
        /// Looks only at the first page of up to 100 matches and returns the first match unchanged.
        /// obj is posted only when that page is empty.
        /// </summary>
        public static T PostIfNotExists<T>(string username, string password, string action, Dictionary<string, object> queryStringParams, object obj)
        {
            T record;
            ResponseList<T> responseObject;
            bool recordExists;
            using (var response = ReportManagerHttpClient.Get(username, password, action, queryStringParams, 100, 0))
            {
                HandleError(response);
                responseObject = ParseJsonResponseList<T>(response);
                recordExists = responseObject.rows.Count > 0;
            }
            if (recordExists)
            {
                record = responseObject.rows[0];
            }
            else
            {
                using (var response = ReportManagerHttpClient.Post(username, password, action, obj))
                {
                    HandleError(response);
                    record = ParseJsonResponseObject<T>(response);
                }
            }
            return record;
        }

        /// <summary>
        /// If a match exists, obj is sent by PUT to the first match's id; otherwise obj is posted.
        /// Either way the parsed response body is returned.
        /// </summary>
        public static T PostOrPut<T>(string username, string password, string action, Dictionary<string, object> queryStringParams, object obj)
        {
            T record;
            ResponseList<T> responseObject;
            bool recordExists;
            using (var response = ReportManagerHttpClient.Get(username, password, action, queryStringParams, 100, 0))
            {
                HandleError(response);
                responseObject = ParseJsonResponseList<T>(response);
                recordExists = responseObject.rows.Count > 0;
            }
            if (recordExists)
            {
                // T must implement IId, or this cast throws InvalidCastException; a null id makes
                // the int cast throw InvalidOperationException.
                var id = (int)((IId)responseObject.rows[0]).id;
                using (var response = ReportManagerHttpClient.Put(username, password, action, id, obj))
                {
                    HandleError(response);
                    record = ParseJsonResponseObject<T>(response);
                }
            }
            else
            {
                using (var response = ReportManagerHttpClient.Post(username, password, action, obj))
                {
                    HandleError(response);
                    record = ParseJsonResponseObject<T>(response);
                }
            }
            return record;
        }

        /// <summary>
        /// Collects the userId of each Shared row from all pages and joins them into one filter
        /// value. It then fetches the matching users from all pages and maps each one to a
        /// Physician.
        /// </summary>
        public static List<Physician> GetPhysicians(string username, string password)
        {
            var sharedReports = Get<Shared>(username, password, StringTable.GetString58());

            var userIds = new List<int>();
            foreach (var sharedReport in sharedReports)
            {
                // A Shared row with a null userId makes this cast throw. Repeated ids are kept, so
                // the filter can list one id more than once.
                userIds.Add((int)sharedReport.userId);
            }
            // With no Shared rows the joined string is empty, and the filter value holds only its
            // prefix and suffix.
            var userIdsStr = string.Join(StringTable.GetString59(), userIds);

            var queryStringParams = new Dictionary<string, object> {{ StringTable.GetString60(), StringTable.GetString61() + userIdsStr + StringTable.GetString62() }};
            var users = Get<Models.User>(username, password, StringTable.GetString63(), queryStringParams);
            var result = new List<Physician>();
            foreach (var user in users)
            {
                result.Add(user.PatientSafetyPhysician());
            }
            return result;
        }

        /// <summary>
        /// referringId and interpretingId default to -1 and are passed to the client unchanged.
        /// </summary>
        public static Report PostReports(string username, string password, string filename, DateTime startTime, DateTime endTime, int organizationId, int patientId, int referringId = -1, int interpretingId = -1)
        {
            Report record;
            using (var response = ReportManagerHttpClient.PostReports(username, password, filename, startTime, endTime, organizationId, patientId, referringId, interpretingId))
            {
                HandleError(response);
                record = ParseJsonResponseObject<Report>(response);
            }
            return record;
        }

        /// <summary>
        /// Returns true on 200 and false on 401. Any other status reaches HandleError, which
        /// throws, so false only ever means 401.
        /// </summary>
        public static bool PostLogin(string username, string password)
        {
            bool success = false;
            using (var response = ReportManagerHttpClient.PostLogin(username, password))
            {
                if (response.StatusCode == HttpStatusCode.OK)
                {
                    success = true;
                }
                else if (response.StatusCode == HttpStatusCode.Unauthorized)
                {
                    success = false;
                }
                else
                {
                    HandleError(response);
                }
            }
            return success;
        }

        /// <summary>
        /// Copies the whole response body into a byte array; the PDF content itself is not
        /// inspected here.
        /// </summary>
        public static byte[] GetPdf(string username, string password, int id)
        {
            byte[] pdf = null;
            using (var response = ReportManagerHttpClient.GetPdf(username, password, id))
            {
                HandleError(response);
                using (var stream = response.GetResponseStream())
                using (var memoryStream = new MemoryStream())
                {
                    stream.CopyTo(memoryStream);
                    pdf = memoryStream.ToArray();
                }
            }
            return pdf;
        }

        /// <summary>
        /// Only the status is checked; on success the body is not read.
        /// </summary>
        public static void PostPdf(string username, string password, int reportId)
        {
            using (var response = ReportManagerHttpClient.PostPdf(username, password, reportId))
            {
                HandleError(response);
            }
        }

        /// <summary>
        /// Reads the body to its end as text. The stream can be consumed only once; HandleError
        /// reads it only on the error path, and it throws there before any parse would read it
        /// again.
        /// </summary>
        private static string GetResponseText(HttpWebResponse response)
        {
            string text;
            using (var stream = response.GetResponseStream())
            using (var reader = new StreamReader(stream))
            {
                text = reader.ReadToEnd();
            }
            return text;
        }

        /// <summary>
        /// Only 200 OK counts as success; 201, 204 and every other code raise WebException. The
        /// exception message is error.message from a JSON error body, or else the body's text.
        /// </summary>
        private static void HandleError(HttpWebResponse response)
        {
            if (response.StatusCode != HttpStatusCode.OK)
            {
                string text = GetResponseText(response);
                try
                {
                    // An empty body, or the literal null, deserializes to null, so the ?? falls
                    // back to the raw text. The WebException thrown here is not a JsonException,
                    // so the catch below lets it pass.
                    var responseObj = JsonConvert.DeserializeObject<ErrorWrapper>(text);
                    throw new WebException(responseObj?.error?.message ?? text);
                }
                catch (JsonException)
                {
                    // Fallback when the error body is not JSON: the raw body text becomes the
                    // exception message.
                    throw new WebException(text);
                }
            }
        }

        /// <summary>
        /// Uses lifted nullable arithmetic: if offset, limit or count is null, the sum or the
        /// comparison yields null or false, and paging stops. With offset 100, limit 100 and count
        /// 200 the test is 200 &lt; 200, which is false.
        /// </summary>
        private static bool HasMoreRows<T>(ResponseList<T> responseObject)
        {
            var nextOffset = responseObject.offset + responseObject.limit;
            var count = responseObject.count;
            if (nextOffset < count)
            {
                return true;
            }
            return false;
        }

        private static ResponseList<T> ParseJsonResponseList<T>(HttpWebResponse response)
        {
            // A null JSON value leaves the field at its default, and JSON properties with no
            // matching field are skipped.
            var serializerSettings = new JsonSerializerSettings
            {
                NullValueHandling = NullValueHandling.Ignore,
                MissingMemberHandling = MissingMemberHandling.Ignore
            };
            return JsonConvert.DeserializeObject<ResponseList<T>>(GetResponseText(response), serializerSettings);
        }

        private static T ParseJsonResponseObject<T>(HttpWebResponse response)
        {
            // Same settings as ParseJsonResponseList, applied to a body holding a single object.
            var serializerSettings = new JsonSerializerSettings
            {
                NullValueHandling = NullValueHandling.Ignore,
                MissingMemberHandling = MissingMemberHandling.Ignore
            };
            return JsonConvert.DeserializeObject<T>(GetResponseText(response), serializerSettings);
        }
    }

}
