// Stand-in hosts for trying and testing the libraries here: one web app on 127.0.0.1 that serves the HTTP stand-ins
// (each in its own file, saying at its top what it stands in for). The address is the setting "Urls"
// (appsettings.json, or --urls on the command line).
var builder = WebApplication.CreateBuilder(args);
var app = builder.Build();

app.MapGet("/", () => "stand-in hosts");
app.MapClick2Mail();
app.MapDbBridge();
app.MapRentManager();
app.MapRentvine();
app.MapManageAmerica();

app.Run();
