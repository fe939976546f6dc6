// Stands in for the ManageAmerica DCC API and its token service, as Alvinex.Core's Dcc* services and DccApiTokenManager
// call them: batches (list, and one batch's documents page by page), documents (list, one file, a batch's files as a
// zip), notes on a document (form field "notes", optional "file"), templates, users, managers and communities.
// The token service hands out Bearer tokens for a user key to the configured client; every API request needs a live
// token and the "UserKey" header it was issued for. Everything answered comes from an in-memory store, filled through
// the seed routes under {PathPrefix}/_seed. Settings (section "ManageAmerica"): PathPrefix (default "/manageamerica"),
// AuthPathPrefix (default "/manageamerica-auth"), ClientId, ClientSecret, TokenMinutes (default 60).
using System.Collections.Concurrent;
using System.Globalization;
using System.IO.Compression;
using System.Text.Json.Nodes;

public static class ManageAmerica
{
    private const int DefaultPageSize = 50;

    // Seeded collections and the field holding each record's id.
    private static readonly Dictionary<string, string> RecordIds = new()
    {
        ["batches"] = "batchId",
        ["documents"] = "documentId",
        ["templates"] = "templateId",
        ["users"] = "userKey",
        ["managers"] = "userKey",
        ["communities"] = "communityId",
        ["notes"] = "noteId",
    };

    public static void MapManageAmerica(this WebApplication app)
    {
        var settings = app.Configuration.GetSection("ManageAmerica");
        var prefix = settings["PathPrefix"] ?? "/manageamerica";
        var store = new ConcurrentDictionary<string, ConcurrentDictionary<string, JsonObject>>();
        var contents = new ConcurrentDictionary<string, byte[]>();
        var tokens = new ConcurrentDictionary<string, (string UserKey, DateTime Expires)>();
        var faults = new FaultQueue();
        int nextId = 1000;

        ConcurrentDictionary<string, JsonObject> Of(string collection) => store.GetOrAdd(collection, _ => new());
        List<JsonObject> All(string collection) => Of(collection).OrderBy(p => int.TryParse(p.Key, out var n) ? n : int.MaxValue).ThenBy(p => p.Key).Select(p => (JsonObject)p.Value.DeepClone()).ToList();

        // The token service: client credentials and the user key the token is for.
        var auth = app.MapGroup(settings["AuthPathPrefix"] ?? "/manageamerica-auth");
        auth.MapPost("/connect/token", async (HttpRequest request) =>
        {
            var fields = await ReadFields(request);
            string? Field(string name) => fields.TryGetValue(name, out var value) ? value : null;
            if ((Field("client_id") ?? Field("clientId")) != settings["ClientId"] || (Field("client_secret") ?? Field("clientSecret")) != settings["ClientSecret"])
            {
                return Rentvine.Error(401, "invalid_client");
            }
            if ((Field("userKey") ?? request.Headers["UserKey"].FirstOrDefault()) is not { Length: > 0 } userKey)
            {
                return Rentvine.Error(400, "userKey is required");
            }
            var minutes = int.TryParse(settings["TokenMinutes"], out var m) ? m : 60;
            var token = Convert.ToHexString(System.Security.Cryptography.RandomNumberGenerator.GetBytes(24));
            tokens[token] = (userKey, DateTime.UtcNow.AddMinutes(minutes));
            return Results.Json(new { access_token = token, token_type = "Bearer", expires_in = minutes * 60 });
        });

        var api = app.MapGroup(prefix);
        api.AddEndpointFilter(async (context, next) =>
        {
            var http = context.HttpContext;
            if (faults.Take(http.Request.Path.Value!) is int status)
            {
                return Rentvine.Error(status, "Injected failure");
            }
            var header = http.Request.Headers.Authorization.ToString();
            var userKey = http.Request.Headers["UserKey"].ToString();
            if (!header.StartsWith("Bearer ", StringComparison.Ordinal) || !tokens.TryGetValue(header[7..].Trim(), out var issued)
                || issued.Expires < DateTime.UtcNow || issued.UserKey != userKey)
            {
                http.Response.Headers.WWWAuthenticate = "Bearer error=\"invalid_token\"";
                return Rentvine.Error(401, "Invalid or expired token for this UserKey");
            }
            return await next(context);
        });

        // Seeding (a document carries its file as base64 "content" and "fileName"), reading back, faults.
        api.MapPost("/_seed/{collection}", async (string collection, HttpRequest request) =>
        {
            if (!RecordIds.TryGetValue(collection, out var idField))
            {
                return Rentvine.Error(404, $"Unknown collection {collection}");
            }
            var body = await JsonNode.ParseAsync(request.Body);
            foreach (var record in (body is JsonArray array ? array.ToList() : new List<JsonNode?> { body }).OfType<JsonObject>())
            {
                if (record[idField]?.ToString() is not { Length: > 0 } id)
                {
                    return Rentvine.Error(400, $"A {collection} record needs {idField}");
                }
                var copy = (JsonObject)record.DeepClone();
                if (copy.Remove("content", out var content))
                {
                    contents[id] = Convert.FromBase64String(content!.ToString());
                }
                Of(collection)[id] = copy;
            }
            return Results.Ok();
        });
        api.MapGet("/_seed/{collection}", (string collection) => Json(All(collection)));
        api.MapPost("/_faults", async (HttpRequest request) =>
        {
            var body = await JsonNode.ParseAsync(request.Body);
            faults.Add(prefix + "/" + body!["path"]!.ToString().TrimStart('/'), (int?)body["status"] ?? 503, (int?)body["count"] ?? 1);
            return Results.Ok();
        });

        // Batches: filtered list; one batch with one page of its documents.
        api.MapGet("/api/v1/Batch", (string? sinceDate, int? ofCommunity, string? ofUser, int? templateID) =>
            Json(All("batches").Where(b => Since(b, sinceDate) && OfUser(b, ofUser)
                                         && (ofCommunity is null || (int?)b["communityId"] == ofCommunity)
                                         && (templateID is null || (int?)b["templateId"] == templateID))
                .Select(b => { b["documentCount"] = DocumentsOf((int)b["batchId"]!).Count; return b; })));
        api.MapGet("/api/v1/Batch/{batchId:int}", (int batchId, HttpRequest request) =>
        {
            if (!Of("batches").TryGetValue(batchId.ToString(), out var stored))
            {
                return Rentvine.Error(404, $"Batch {batchId} not found");
            }
            var pageNumber = QueryInt(request, "pageNumber", "page") ?? 1;
            var pageSize = QueryInt(request, "pageSize", "docsPerPage", "perPage") ?? DefaultPageSize;
            if (pageNumber < 1 || pageSize < 1)
            {
                return Rentvine.Error(400, "pageNumber and pageSize start at 1");
            }
            var documents = DocumentsOf(batchId);
            var batch = (JsonObject)stored.DeepClone();
            batch["documentCount"] = documents.Count;
            batch["pageNumber"] = pageNumber;
            batch["docsPerPage"] = pageSize;
            batch["domainEvents"] = new JsonArray();
            batch["documents"] = new JsonArray(documents.Skip((pageNumber - 1) * pageSize).Take(pageSize).Select(d => (JsonNode)d).ToArray());
            return Json(batch);
        });

        // Documents: list (filtered by their batch's date and user), one file, a batch's files as one zip.
        api.MapGet("/api/v1/Document", (string? sinceDate, string? ofUser) =>
            Json(All("documents").Where(d => Of("batches").TryGetValue(d["batchId"]?.ToString() ?? "", out var b) && Since(b, sinceDate) && OfUser(b, ofUser))
                .Select(PublicDocument)));
        api.MapGet("/api/v1/Document/{batchId:int}/{documentId:int}", (int batchId, int documentId) =>
        {
            if (!Of("documents").TryGetValue(documentId.ToString(), out var document) || (int?)document["batchId"] != batchId
                || !contents.TryGetValue(documentId.ToString(), out var bytes))
            {
                return Rentvine.Error(404, $"Document {documentId} not found in batch {batchId}");
            }
            return Results.File(bytes, "application/pdf", FileName(document));
        });
        api.MapGet("/api/v1/Document/{batchId:int}", (int batchId) =>
        {
            if (!Of("batches").ContainsKey(batchId.ToString()))
            {
                return Rentvine.Error(404, $"Batch {batchId} not found");
            }
            using var zip = new MemoryStream();
            using (var archive = new ZipArchive(zip, ZipArchiveMode.Create, leaveOpen: true))
            {
                foreach (var document in Of("documents").Values.Where(d => (int?)d["batchId"] == batchId).OrderBy(d => (int?)d["documentId"]))
                {
                    if (contents.TryGetValue(document["documentId"]!.ToString(), out var bytes))
                    {
                        using var entry = archive.CreateEntry(FileName(document)).Open();
                        entry.Write(bytes);
                    }
                }
            }
            return Results.File(zip.ToArray(), "application/zip", $"batch-{batchId}.zip");
        });

        // A note on a document: multipart form with "notes" and an optional "file".
        api.MapPost("/api/v1/Document/notes/{documentId:int}", async (int documentId, HttpRequest request) =>
        {
            if (!Of("documents").ContainsKey(documentId.ToString()))
            {
                return Rentvine.Error(404, $"Document {documentId} not found");
            }
            var form = request.HasFormContentType ? await request.ReadFormAsync() : null;
            if (form is null || string.IsNullOrEmpty(form["notes"]))
            {
                return Rentvine.Error(400, "The form field notes is required");
            }
            var note = new JsonObject
            {
                ["noteId"] = Interlocked.Increment(ref nextId),
                ["documentId"] = documentId,
                ["notes"] = form["notes"].ToString(),
                ["createdDate"] = DateTime.UtcNow.ToString("s", CultureInfo.InvariantCulture),
            };
            if (form.Files.GetFile("file") is { } file)
            {
                note["fileName"] = file.FileName;
                note["fileSize"] = file.Length;
            }
            Of("notes")[note["noteId"]!.ToString()] = note;
            return Json(note.DeepClone());
        });

        // Templates, users (optionally of one community), managers, communities (optionally of one user).
        api.MapGet("/api/v1/Template", (string? sinceDate, string? ofUser) =>
            Json(All("templates").Where(t => Since(t, sinceDate) && OfUser(t, ofUser))));
        api.MapGet("/api/v1/Users", (int? communityID) =>
            Json(All("users").Where(u => communityID is null || (u["communities"] as JsonArray)?.Any(c => (int?)c == communityID) == true)));
        api.MapGet("/api/v1/Managers", () => Json(All("managers")));
        api.MapGet("/api/v1/Community", (string? ofUser) =>
            Json(All("communities").Where(c => ofUser is null
                || (c["members"] as JsonArray)?.Any(m => string.Equals(m?.ToString(), ofUser, StringComparison.OrdinalIgnoreCase)) == true)));

        List<JsonObject> DocumentsOf(int batchId) =>
            All("documents").Where(d => (int?)d["batchId"] == batchId).Select(PublicDocument).ToList();
    }

    // A document as the API lists it: its stored fields less the file name kept for downloads.
    private static JsonObject PublicDocument(JsonObject document)
    {
        document.Remove("fileName");
        return document;
    }

    private static string FileName(JsonObject document) => document["fileName"]?.ToString() ?? $"{document["documentId"]}.pdf";

    // sinceDate comes as MM-dd-yyyy and keeps records created on or after it (a sinceDate in another form keeps none).
    private static bool Since(JsonObject record, string? sinceDate) =>
        sinceDate is null || (DateTime.TryParse(record["createdDate"]?.ToString(), CultureInfo.InvariantCulture, out var created)
                              && DateTime.TryParseExact(sinceDate, "MM-dd-yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out var since)
                              && created.Date >= since);

    private static bool OfUser(JsonObject record, string? ofUser) =>
        string.IsNullOrEmpty(ofUser) || record["userKey"]?.ToString() == ofUser || record["createdBy"]?.ToString() == ofUser;

    private static int? QueryInt(HttpRequest request, params string[] names) =>
        names.Select(n => int.TryParse(request.Query[n], out var v) ? v : (int?)null).FirstOrDefault(v => v is not null);

    private static async Task<Dictionary<string, string>> ReadFields(HttpRequest request)
    {
        if (request.HasFormContentType)
        {
            return (await request.ReadFormAsync()).ToDictionary(f => f.Key, f => f.Value.ToString());
        }
        var body = await JsonNode.ParseAsync(request.Body) as JsonObject;
        return body?.Where(p => p.Value is not null).ToDictionary(p => p.Key, p => p.Value!.ToString()) ?? new();
    }

    private static IResult Json(JsonNode node) => Results.Text(node.ToJsonString(), "application/json");

    private static IResult Json(IEnumerable<JsonObject> nodes) => Json(new JsonArray(nodes.Select(n => (JsonNode)n).ToArray()));
}
