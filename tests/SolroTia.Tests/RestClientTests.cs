using System;
using System.Collections.Generic;
using System.Configuration;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using PatientSafety.HttpClient;
using PatientSafety.HttpClient.Models;
using Xunit;

namespace SolroTiaTests {
    /// <summary>
    /// The REST client against the report service stand-in that tests/run.sh starts at the
    /// address App.config names, signed in as the stand-in's seed user.
    /// </summary>
    public class RestClientTests {
        const string User = "demo", Password = "demo123";

        static Patient NewPatient(string lastName) {
            return ReportManagerHttpClientWrapper.Post<Patient>(User, Password, "api/Patients",
                new Patient { organizationId = 1, firstName = "Ada", lastName = lastName, birthDate = new DateTime(1980, 1, 2) });
        }

        /// <summary>The body of the service's own answer to a GET that it refuses.</summary>
        static string Answer(string action, string password) {
            var request = WebRequest.Create(ConfigurationManager.AppSettings["ReportManagerApiBaseAddress"] + action);
            request.Headers["Authorization"] = "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(User + ":" + password));
            var refused = Assert.Throws<WebException>(() => request.GetResponse());
            using (var reader = new StreamReader(refused.Response.GetResponseStream()))
                return reader.ReadToEnd();
        }

        [Fact]
        public void PostLoginChecksTheCredentials() {
            Assert.True(ReportManagerHttpClientWrapper.PostLogin(User, Password));
            Assert.False(ReportManagerHttpClientWrapper.PostLogin(User, "wrong"));
        }

        [Fact]
        public void GetFollowsEveryPageOfAFilteredCollection() {
            var lastName = "Paged" + Guid.NewGuid().ToString("N");
            var posted = new[] { NewPatient(lastName).id, NewPatient(lastName).id, NewPatient(lastName).id };
            NewPatient("Other" + lastName);
            var query = new Dictionary<string, object> { { "lastName", lastName }, { "birthDate", new DateTime(1980, 1, 2) } };

            var rows = ReportManagerHttpClientWrapper.Get<Patient>(User, Password, "api/Patients", query, 2, 0);

            Assert.Equal(posted, rows.Select(row => row.id));
        }

        [Fact]
        public void PostPutAndTheirConditionalForms() {
            var address = ReportManagerHttpClientWrapper.Post<Address>(User, Password, "api/Addresses", new Address { line1 = "1 Main St", city = "Albany" });
            var moved = ReportManagerHttpClientWrapper.Put<Address>(User, Password, "api/Addresses", address.id.Value, new Address { city = "Troy" });
            var patient = NewPatient("Linked" + Guid.NewGuid().ToString("N"));
            var link = new Dictionary<string, object> { { "patientId", patient.id }, { "addressId", address.id } };
            var first = ReportManagerHttpClientWrapper.PostIfNotExists<PatientAddress>(User, Password, "api/PatientAddresses", link,
                new PatientAddress(address.id) { patientId = patient.id, typeId = (int)Types.Billing, primary = true });
            var again = ReportManagerHttpClientWrapper.PostIfNotExists<PatientAddress>(User, Password, "api/PatientAddresses",
                new Dictionary<string, object>(link), new PatientAddress(address.id) { patientId = patient.id, description = "second" });
            var byRequest = new Dictionary<string, object> { { "requestNumber", "REQ-" + patient.id } };
            var created = ReportManagerHttpClientWrapper.PostOrPut<Patient>(User, Password, "api/Patients", byRequest,
                new Patient { organizationId = 1, lastName = "Created", requestNumber = "REQ-" + patient.id });
            var updated = ReportManagerHttpClientWrapper.PostOrPut<Patient>(User, Password, "api/Patients",
                new Dictionary<string, object>(byRequest), new Patient { phone = "555-0199" });

            Assert.Equal(new object[] { address.id, "1 Main St", "Troy" }, new object[] { moved.id, moved.line1, moved.city });
            Assert.Equal(first.id, again.id);
            Assert.Null(again.description);
            Assert.NotEqual(patient.id, created.id);
            Assert.Equal(new object[] { created.id, "Created", "555-0199" }, new object[] { updated.id, updated.lastName, updated.phone });
        }

        [Fact]
        public void AStudyUploadedAsEdfComesBackAsAReport() {
            var patient = NewPatient("Study" + Guid.NewGuid().ToString("N"));
            var path = Path.GetTempFileName();
            TestEdf.Write(path, ("SpO2", 100, new double[] { 96, 96, 94, 88, 0, 98 }), ("Pulse", 300, new double[] { 60, 62, 64, 0, 70, 66 }));
            var start = new DateTime(2024, 5, 6, 22, 0, 0);

            // Sent while another reader holds the file open, under a culture with another calendar.
            var culture = Thread.CurrentThread.CurrentCulture;
            Thread.CurrentThread.CurrentCulture = new CultureInfo("th-TH");
            Report report;
            try {
                using (new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read))
                    report = ReportManagerHttpClientWrapper.PostReports(User, Password, path, start, start.AddSeconds(6), 1, patient.id.Value);
            } finally {
                Thread.CurrentThread.CurrentCulture = culture;
            }
            var found = ReportManagerHttpClientWrapper.Get<Report>(User, Password, "api/Reports", new Dictionary<string, object> { { "guid", report.guid } });
            Assert.Throws<WebException>(() => ReportManagerHttpClientWrapper.GetPdf(User, Password, report.id.Value));
            ReportManagerHttpClientWrapper.PostPdf(User, Password, report.id.Value);
            var pdf = Encoding.ASCII.GetString(ReportManagerHttpClientWrapper.GetPdf(User, Password, report.id.Value));

            Assert.Equal(report.id, Assert.Single(found).id);
            Assert.Equal(start, report.startTime);
            Assert.StartsWith("%PDF-", pdf);
        }

        [Fact]
        public void ServiceRefusalsBecomeWebExceptionsWithTheServiceMessage() {
            var notEdf = Path.GetTempFileName();
            File.WriteAllText(notEdf, "not a recording");

            var signedOut = Assert.Throws<WebException>(() => ReportManagerHttpClientWrapper.Get<Organization>(User, "wrong", "api/Organizations"));
            var rejected = Assert.Throws<WebException>(() => ReportManagerHttpClientWrapper.PostReports(User, Password, notEdf, DateTime.Now, DateTime.Now, 1, 1));
            // The SOAP side answers an empty request with a fault, which is not JSON.
            var notJson = Assert.Throws<WebException>(() => ReportManagerHttpClientWrapper.Get<Organization>(User, Password, "PatientSafety/Service.asmx"));

            Assert.Contains(signedOut.Message, Answer("api/Organizations", "wrong"));
            Assert.NotEqual(signedOut.Message, rejected.Message);
            Assert.Contains("soap:Fault", notJson.Message);
        }
    }
}
