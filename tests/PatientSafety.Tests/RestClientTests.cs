using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using PatientSafety.HttpClient;
using PatientSafety.HttpClient.Models;
using Xunit;

namespace PatientSafetyTests {
    /// <summary>
    /// Drives the REST client against a listener on the loopback address that App.config names,
    /// answering each request with the next canned response and recording its request line.
    /// </summary>
    public class RestClientTests {
        static async Task<List<string>> Serve(params string[] responses) {
            var requestLines = new List<string>();
            var listener = new TcpListener(IPAddress.Loopback, 5091);
            listener.Start();
            try {
                foreach (var response in responses) {
                    using (var client = await listener.AcceptTcpClientAsync())
                    using (var stream = client.GetStream()) {
                        var reader = new StreamReader(stream, Encoding.ASCII);
                        requestLines.Add(reader.ReadLine());
                        while (!string.IsNullOrEmpty(reader.ReadLine())) { }
                        var bytes = Encoding.ASCII.GetBytes(response);
                        stream.Write(bytes, 0, bytes.Length);
                    }
                }
            } finally {
                listener.Stop();
            }
            return requestLines;
        }

        static string Answer(string status, string json) {
            return "HTTP/1.1 " + status + "\r\nContent-Type: application/json\r\nContent-Length: " + json.Length +
                   "\r\nConnection: close\r\n\r\n" + json;
        }

        [Fact]
        public async Task GetSendsFiltersWithPagingAndFollowsEveryPage() {
            var server = Serve(
                Answer("200 OK", "{\"count\":3,\"limit\":2,\"offset\":0,\"rows\":[{\"id\":1},{\"id\":2}]}"),
                Answer("200 OK", "{\"count\":3,\"limit\":2,\"offset\":2,\"rows\":[{\"id\":3}]}"));
            var query = new Dictionary<string, object> { { "name", "North" }, { "ids", new[] { 1, 2 } } };

            var rows = ReportManagerHttpClientWrapper.Get<Organization>("u", "p", "api/Organizations", query, 2, 0);

            Assert.Equal(new int?[] { 1, 2, 3 }, rows.ConvertAll(r => r.id).ToArray());
            Assert.Equal(new[] {
                "GET /api/Organizations?name=North&ids=[1,2]&limit=2&offset=0 HTTP/1.1",
                "GET /api/Organizations?name=North&ids=[1,2]&limit=2&offset=2 HTTP/1.1" }, await server);
        }

        [Fact]
        public async Task ServiceErrorsBecomeWebExceptionsAndRejectedSignInIsFalse() {
            var server = Serve(
                Answer("404 Not Found", "{\"error\":{\"message\":\"Report not found\"}}"),
                Answer("401 Unauthorized", "{\"error\":{\"message\":\"Invalid username or password\"}}"));

            var error = Assert.Throws<WebException>(() => ReportManagerHttpClientWrapper.GetPdf("u", "p", 9));
            var signedIn = ReportManagerHttpClientWrapper.PostLogin("u", "wrong");

            Assert.Equal("Report not found", error.Message);
            Assert.False(signedIn);
            Assert.Equal("POST /api/AccountCredentials/Verify HTTP/1.1", (await server)[1]);
        }
    }
}
