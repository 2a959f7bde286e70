// Part of the report service stand-in (stubs/ReportService, see Program.cs), not the real service.
using System.Text.Json;
using System.Text.Json.Nodes;

namespace ReportService;

/// <summary>
/// Collections of JSON rows by name, loaded from store.json in the data folder (or from the seed
/// file on a first start) and written through to it after every change.
/// </summary>
class Store {
    public readonly string DataFolder;
    readonly string file;
    readonly JsonObject collections;

    public Store(string dataFolder, string seed) {
        DataFolder = dataFolder;
        Directory.CreateDirectory(dataFolder);
        file = Path.Combine(dataFolder, "store.json");
        collections = JsonNode.Parse(File.ReadAllText(File.Exists(file) ? file : seed))!.AsObject();
    }

    public IEnumerable<JsonObject> Rows(string collection) => Array(collection).OfType<JsonObject>();

    public JsonObject? Find(string collection, int id) => Rows(collection).FirstOrDefault(row => (int?)row["id"] == id);

    /// <summary>Assigns the next id and the creation time, keeps the row and saves.</summary>
    public JsonObject Add(string collection, JsonObject row) {
        row["id"] = Rows(collection).Select(r => (int)r["id"]!).DefaultIfEmpty().Max() + 1;
        row["createdAt"] = DateTime.Now.ToString("s");
        row["updatedAt"] = DateTime.Now.ToString("s");
        Array(collection).Add(row);
        Save();
        return row;
    }

    /// <summary>The active user with this name (any case) and password, or null.</summary>
    public JsonObject? SignIn(string? username, string? password) =>
        Rows("user").FirstOrDefault(u => (bool?)u["active"] == true && password != null && (string?)u["password"] == password &&
                                         string.Equals((string?)u["username"], username, StringComparison.OrdinalIgnoreCase));

    public JsonObject? UserByEmail(string email) =>
        Rows("user").FirstOrDefault(u => string.Equals((string?)u["email"], email, StringComparison.OrdinalIgnoreCase));

    public void Save() {
        File.WriteAllText(file + ".tmp", collections.ToJsonString(new JsonSerializerOptions { WriteIndented = true }));
        File.Move(file + ".tmp", file, true);
    }

    JsonArray Array(string collection) {
        if (collections[collection] is not JsonArray rows)
            collections[collection] = rows = new JsonArray();
        return rows;
    }
}
