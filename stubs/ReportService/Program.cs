// Stand-in for SolroTia's report service, for runs and tests on this machine only: the real
// service can't be had here. One Kestrel server on 127.0.0.1 answers both of the program's
// clients: the REST API of PatientSafety's ReportManagerHttpClient and the SOAP service of
// PatientSafetyServicesPatientSafe's proxy (any path ending in .asmx). Data comes from seed.json
// into an in-memory store written through to <data>/store.json; uploaded EDFs and produced PDFs lie beside it.
// Usage: dotnet run --project stubs/ReportService -- --port 5080 --data <folder> [--seed <file>]
using ReportService;

var options = new Dictionary<string, string>();
for (int i = 0; i + 1 < args.Length; i += 2)
    options[args[i].TrimStart('-')] = args[i + 1];
int port = int.Parse(options.GetValueOrDefault("port", "5080"));
var store = new Store(options.GetValueOrDefault("data", "data"), options.GetValueOrDefault("seed", Path.Combine(AppContext.BaseDirectory, "seed.json")));
var rest = new Rest(store);
var soap = new Soap(store);
var gate = new SemaphoreSlim(1);

var builder = WebApplication.CreateSlimBuilder();
builder.WebHost.ConfigureKestrel(kestrel => kestrel.Listen(System.Net.IPAddress.Loopback, port));
builder.Logging.ClearProviders();
var app = builder.Build();
app.Run(async context => {
    await gate.WaitAsync();
    try {
        if (context.Request.Path.Value!.EndsWith(".asmx", StringComparison.OrdinalIgnoreCase))
            await soap.Handle(context);
        else
            await rest.Handle(context);
    } finally {
        gate.Release();
    }
});
app.Lifetime.ApplicationStarted.Register(() => Console.WriteLine($"Report service stand-in listening on http://127.0.0.1:{port}/"));
app.Run();
