// Part of the report service stand-in (stubs/ReportService, see Program.cs), not the real service.
using System.Globalization;
using System.Text;
using System.Text.Json.Nodes;

namespace ReportService;

/// <summary>A failed call: answered with its status and {"error":{"message":...}}.</summary>
class Failure(int status, string message) : Exception(message) {
    public int Status => status;
}

/// <summary>
/// The REST side. Every path names a collection by its last segment, lower case and without a
/// final "s" (api/Patients and Patient both name "patient"); the reports collection adds the
/// study upload and the report's PDF.
/// </summary>
class Rest(Store store) {
    public async Task Handle(HttpContext context) {
        var request = context.Request;
        var path = request.Path.Value!.Trim('/');
        try {
            if (request.Method == "POST" && path.Equals("api/AccountCredentials/Verify", StringComparison.OrdinalIgnoreCase)) {
                var body = await ReadJson(request);
                var user = store.SignIn((string?)body["Username"], (string?)body["Password"]) ?? throw new Failure(401, "Invalid username or password");
                await Answer(context, new JsonObject { ["message"] = "Valid credentials", ["id"] = (int)user["id"]! });
            } else if (request.Method == "POST" && path.Equals("api/AccountCredentials/ResetPassword", StringComparison.OrdinalIgnoreCase)) {
                var email = (string?)(await ReadJson(request))["email"] ?? "";
                if (store.UserByEmail(email) == null)
                    throw new Failure(404, "No account uses the e-mail address " + email);
                store.Add("passwordreset", new JsonObject { ["email"] = email });
                await Answer(context, new JsonObject { ["message"] = "Password reset instructions were sent to " + email });
            } else {
                var user = SignedIn(request) ?? throw new Failure(401, "Invalid username or password");
                await Dispatch(context, path, user);
            }
        } catch (Failure failure) {
            await Answer(context, Error(failure.Message), failure.Status);
        } catch (Exception e) when (e is FormatException or InvalidOperationException or System.Text.Json.JsonException) {
            await Answer(context, Error(e.Message), 400);
        }
    }

    async Task Dispatch(HttpContext context, string path, JsonObject user) {
        var segments = path.Split('/');
        int? id = int.TryParse(segments[^1], out var number) ? number : null;
        var collection = segments[id == null ? ^1 : ^2].ToLowerInvariant();
        collection = collection.EndsWith('s') ? collection[..^1] : collection;
        switch (context.Request.Method, id, collection) {
            case ("GET", null, _):
                await Answer(context, List(collection, context.Request.Query));
                break;
            case ("GET", int key, "report"):
                var report = store.Find("report", key) ?? throw new Failure(404, $"Report {id} not found");
                if (report["pdf"] == null)
                    throw new Failure(404, $"The report {id} has not been produced yet");
                context.Response.ContentType = "application/pdf";
                await context.Response.Body.WriteAsync(await File.ReadAllBytesAsync(Path.Combine(store.DataFolder, (string)report["pdf"]!)));
                break;
            case ("POST", null, "report"):
                await Answer(context, await Upload(context.Request, user));
                break;
            case ("POST", int key, "report"):
                Produce(key);
                await Answer(context, new JsonObject { ["message"] = $"Report {id} produced" });
                break;
            case ("POST", null, _):
                var row = await ReadJson(context.Request);
                row.Remove("id");
                foreach (var name in row.Where(field => field.Value == null).Select(field => field.Key).ToList())
                    row.Remove(name);
                await Answer(context, Public(store.Add(collection, row)));
                break;
            case ("PUT", int key, _):
                var stored = store.Find(collection, key) ?? throw new Failure(404, $"No {collection} {id}");
                foreach (var (name, value) in await ReadJson(context.Request))
                    if (value != null && name != "id")
                        stored[name] = value.DeepClone();
                stored["updatedAt"] = DateTime.Now.ToString("s");
                store.Save();
                await Answer(context, Public(stored));
                break;
            default:
                throw new Failure(404, $"No route for {context.Request.Method} {path}");
        }
    }

    /// <summary>One page of the rows whose fields equal every query value but limit and offset;
    /// a value matches a field's plain text (any case) or its JSON text.</summary>
    JsonObject List(string collection, IQueryCollection query) {
        int limit = query.TryGetValue("limit", out var l) ? int.Parse(l!) : 100;
        int offset = query.TryGetValue("offset", out var o) ? int.Parse(o!) : 0;
        var rows = store.Rows(collection).Where(row => query.All(q => q.Key is "limit" or "offset" || Matches(row[q.Key], q.Value!))).ToList();
        return new JsonObject {
            ["count"] = rows.Count, ["limit"] = limit, ["offset"] = offset,
            ["rows"] = new JsonArray(rows.Skip(offset).Take(limit).Select(row => (JsonNode)Public(row)).ToArray())
        };
    }

    static bool Matches(JsonNode? field, string value) =>
        field != null && (string.Equals(field is JsonValue v && v.TryGetValue(out string? text) ? text : field.ToJsonString(), value, StringComparison.OrdinalIgnoreCase)
                          || field.ToJsonString() == value);

    /// <summary>The multipart study upload: the EDF file with the case's times and ids.</summary>
    async Task<JsonObject> Upload(HttpRequest request, JsonObject user) {
        var form = await request.ReadFormAsync();
        var file = form.Files["file"] ?? throw new Failure(400, "No file was uploaded");
        using var memory = new MemoryStream();
        await file.CopyToAsync(memory);
        var bytes = memory.ToArray();
        if (Edf.Read(bytes) == null)
            throw new Failure(400, "The uploaded file is not an EDF file");
        int organizationId = int.Parse(form["organizationId"]!), patientId = int.Parse(form["patientId"]!);
        if (store.Find("organization", organizationId) == null)
            throw new Failure(400, $"No organization {organizationId}");
        if (store.Find("patient", patientId) == null)
            throw new Failure(400, $"No patient {patientId}");
        var report = new JsonObject {
            ["guid"] = Guid.NewGuid().ToString(), ["organizationId"] = organizationId, ["patientId"] = patientId,
            ["startTime"] = DateTime.Parse(form["startTime"]!, CultureInfo.InvariantCulture).ToString("s"),
            ["endTime"] = DateTime.Parse(form["endTime"]!, CultureInfo.InvariantCulture).ToString("s"),
            ["type"] = "Oximetry", ["uploadedBy"] = (string?)user["username"], ["valid"] = true
        };
        foreach (var optional in new[] { "referringId", "interpretingId" })
            if (form.ContainsKey(optional))
                report[optional] = int.Parse(form[optional]!);
        store.Add("report", report);
        report["edf"] = $"report-{report["id"]}.edf";
        await File.WriteAllBytesAsync(Path.Combine(store.DataFolder, (string)report["edf"]!), bytes);
        store.Save();
        return report;
    }

    /// <summary>Computes the report's figures from its stored EDF and writes them as a PDF.</summary>
    void Produce(int id) {
        var report = store.Find("report", id) ?? throw new Failure(404, $"Report {id} not found");
        var (signals, seconds) = Edf.Read(File.ReadAllBytes(Path.Combine(store.DataFolder, (string)report["edf"]!)))!.Value;
        var patient = store.Find("patient", (int)report["patientId"]!);
        var organization = store.Find("organization", (int)report["organizationId"]!);
        var lines = new List<string> {
            "Oximetry report",
            $"Report {id}, {report["guid"]}",
            $"Organization: {organization?["name"]}",
            $"Patient: {patient?["firstName"]} {patient?["lastName"]}, born {patient?["birthDate"]}, request {patient?["requestNumber"]}",
            $"Study: {report["startTime"]} to {report["endTime"]}, uploaded by {report["uploadedBy"]}",
            FormattableString.Invariant($"Recorded: {seconds / 3600:0.00} h")
        };
        var spo2 = Valid(signals, 50, 100, "spo2", "sao2");
        lines.Add(spo2.Length == 0 ? "SpO2: no valid samples" : FormattableString.Invariant(
            $"SpO2 mean {spo2.Average():0.0} %, minimum {spo2.Min():0.0} %, time below 90 %: {100.0 * spo2.Count(v => v < 90) / spo2.Length:0.0} % of the valid samples"));
        var pulse = Valid(signals, 20, 300, "pulse", "pr", "hr", "heart");
        lines.Add(pulse.Length == 0 ? "Pulse: no valid samples" : FormattableString.Invariant(
            $"Pulse mean {pulse.Average():0} bpm, minimum {pulse.Min():0} bpm, maximum {pulse.Max():0} bpm"));
        report["pdf"] = $"report-{id}.pdf";
        File.WriteAllBytes(Path.Combine(store.DataFolder, (string)report["pdf"]!), Pdf.Render(lines));
        store.Save();
    }

    /// <summary>The samples above low and at most high of the first signal whose label starts
    /// with one of the names (any case); padding zeros and dropouts fall outside.</summary>
    static double[] Valid(List<EdfSignal> signals, double low, double high, params string[] names) =>
        signals.FirstOrDefault(s => names.Any(n => s.Label.StartsWith(n, StringComparison.OrdinalIgnoreCase)))?.Values
               .Where(v => v > low && v <= high).ToArray() ?? [];

    JsonObject? SignedIn(HttpRequest request) {
        var header = request.Headers.Authorization.ToString();
        if (!header.StartsWith("Basic "))
            return null;
        var pair = Encoding.UTF8.GetString(Convert.FromBase64String(header[6..])).Split(':', 2);
        return pair.Length == 2 ? store.SignIn(pair[0], pair[1]) : null;
    }

    static JsonObject Public(JsonObject row) {
        var copy = row.DeepClone().AsObject();
        copy.Remove("password");
        return copy;
    }

    static JsonObject Error(string message) => new() { ["error"] = new JsonObject { ["message"] = message } };

    static async Task<JsonObject> ReadJson(HttpRequest request) =>
        (await JsonNode.ParseAsync(request.Body))?.AsObject() ?? throw new Failure(400, "The body is not a JSON object");

    static Task Answer(HttpContext context, JsonObject body, int status = 200) {
        context.Response.StatusCode = status;
        context.Response.ContentType = "application/json; charset=utf-8";
        return context.Response.WriteAsync(body.ToJsonString());
    }
}
