// Part of the report service stand-in (stubs/ReportService, see Program.cs), not the real service.
using System.Text.Json.Nodes;
using System.Xml;
using System.Xml.Linq;

namespace ReportService;

/// <summary>
/// The SOAP 1.1 side (document/literal, wrapped, namespace http://www.solrotia.com/): the
/// operation is the first element of the Body, its arguments the children of that element, a
/// missing child being null. Faults are HTTP 500 with a soap:Fault.
/// </summary>
class Soap(Store store) {
    static readonly XNamespace Ns = "http://www.solrotia.com/";
    static readonly XNamespace Envelope = "http://schemas.xmlsoap.org/soap/envelope/";

    public async Task Handle(HttpContext context) {
        XElement body;
        int status = 200;
        try {
            var call = (await XDocument.LoadAsync(context.Request.Body, LoadOptions.None, default)).Root!.Element(Envelope + "Body")!.Elements().First();
            if (call.Name.Namespace != Ns)
                throw new Failure(400, "Unknown namespace " + call.Name.NamespaceName);
            body = Call(call.Name.LocalName, name => call.Element(Ns + name)?.Value);
        } catch (Exception e) when (e is Failure or XmlException or NullReferenceException or InvalidOperationException or FormatException) {
            status = 500;
            body = new XElement(Envelope + "Fault", new XElement("faultcode", e is Failure ? "soap:Client" : "soap:Server"),
                                new XElement("faultstring", e.Message), new XElement("detail"));
        }
        context.Response.StatusCode = status;
        context.Response.ContentType = "text/xml; charset=utf-8";
        var envelope = new XElement(Envelope + "Envelope", new XAttribute(XNamespace.Xmlns + "soap", Envelope), new XElement(Envelope + "Body", body));
        await context.Response.WriteAsync("<?xml version=\"1.0\" encoding=\"utf-8\"?>" + envelope.ToString(SaveOptions.DisableFormatting));
    }

    XElement Call(string operation, Func<string, string?> argument) {
        string Required(string name) => argument(name) ?? throw new Failure(400, name + " is required");
        var response = new XElement(Ns + operation + "Response");
        switch (operation) {
            case "Reset":
                store.Add("soapreset", new JsonObject());
                break;
            case "ReportException":
                store.Add("exceptionreport", new JsonObject {
                    ["stackTrace"] = argument("exception_stacktrace"), ["username"] = argument("username"), ["time"] = argument("time"),
                    ["computerName"] = argument("computer_name"), ["comments"] = argument("comments")
                });
                break;
            case "Authenticate":
                response.Add(new XElement(Ns + "AuthenticateResult", store.SignIn(Required("username"), argument("password")) != null));
                break;
            case "UserByEmail":
                // An unknown address leaves the result out, which the proxy reads as Nothing.
                if (store.UserByEmail(Required("email")) is JsonObject user)
                    response.Add(new XElement(Ns + "UserByEmailResult", Fields(user, ("IdUser", "id"), ("IsRegisteredUser", null), ("NameFirst", "firstName"),
                        ("NameLast", "lastName"), ("Phone", "phone"), ("Email", "email"), ("City", "city"), ("NPI", "npi"))));
                break;
            case "GetNPIBySearchName":
                bool Like(JsonObject user, string field, string name) =>
                    string.IsNullOrEmpty(argument(name)) || ((string?)user[field] ?? "").StartsWith(argument(name)!, StringComparison.OrdinalIgnoreCase);
                var found = store.Rows("user").Where(u => u["npi"] != null && Like(u, "firstName", "fname") && Like(u, "lastName", "lname") && Like(u, "state", "state_code")).ToList();
                var returned = found.Take(int.Parse(argument("max_rows_returned") ?? "10")).ToList();
                response.Add(new XElement(Ns + "GetNPIBySearchNameResult",
                    new XElement(Ns + "TotalCount", found.Count), new XElement(Ns + "ReturnedListCount", returned.Count),
                    new XElement(Ns + "ReturnedList", returned.Select(u => new XElement(Ns + "NPIData", Fields(u, ("PatientSafetyUserId", "id"),
                        ("PatientSafetyRegisteredUser", null), ("PatientSafetyEmailAddress", "email"), ("NPI", "npi"), ("ProviderLastName", "lastName"),
                        ("ProviderFirstName", "firstName"), ("ProviderPracticeCity", "city"), ("ProviderPracticeState", "state"), ("ProviderPracticePhone", "phone")))))));
                break;
            default:
                throw new Failure(400, "Unknown operation " + operation);
        }
        return response;
    }

    /// <summary>The user's fields as elements, those it lacks left out; a null field name stands
    /// for "registered": active and holding a password.</summary>
    static IEnumerable<XElement> Fields(JsonObject user, params (string Element, string? Field)[] fields) =>
        fields.Where(f => f.Field == null || user[f.Field] != null)
              .Select(f => new XElement(Ns + f.Element, f.Field == null ? (bool?)user["active"] == true && user["password"] != null : user[f.Field]!.ToString()));
}
