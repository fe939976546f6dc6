// Stands in for the Rentvine API: the /api/manager routes Alvinex.Core's Rentvine services call (leases, lease tenants,
// owners and owner search, bulk ("mass") letters with their recipients, preview and download, letters and their
// download, notes, file upload, contact addresses). Requests need HTTP Basic auth with the configured key and secret.
// Everything answered comes from an in-memory store, filled through the API itself (files, notes) or through the seed
// routes under {prefix}/_seed. Settings (section "Rentvine"): PathPrefix (default "/rentvine"), ApiKey, ApiSecret.
// Records are kept as the JSON the API returns (e.g. {"lease": {...}, "unit": {...}}); ids and values are strings.
using System.Collections.Concurrent;
using System.Globalization;
using System.Text;
using System.Text.Json.Nodes;

/// <summary>
/// Serves a fake Rentvine manager API from state held in locals of MapRentvine, so each mapped app
/// gets its own store, file bytes, fault queue and id counter. Every route in the group passes the
/// endpoint filter first, and that filter answers a queued fault before it checks credentials, so
/// an injected status arrives even without a valid Authorization header. Reads go through Find or
/// Where, which hand back deep clones, so handlers can strip or add fields (the bulk list drops
/// "file", WithFile adds it) without changing what is stored. Uploaded bytes are kept in contents
/// under the same id as their file record, and Download needs both the letter's fileID and those
/// bytes. New file, note and attachment ids share one counter that starts at 1000 and is
/// incremented before use, so the first id issued is 1001.
/// </summary>
public static class Rentvine
{
    // Collections kept as whole records, and where each record holds its id.
    private static readonly Dictionary<string, (string Part, string Id)> RecordIds = new()
    {
        ["leases"] = ("lease", "leaseID"),
        ["leaseTenants"] = ("leaseTenant", "leaseTenantID"),
        ["owners"] = ("contact", "contactID"),
        ["bulkLetters"] = ("bulkLetter", "bulkLetterID"),
        ["letters"] = ("letter", "letterID"),
        ["notes"] = ("note", "noteID"),
        ["files"] = ("file", "fileID"),
    };

    // Collections kept as one list per owning id (seeded as {prefix}/_seed/{collection}/{id}).
    private static readonly string[] Lists = { "bulkLetterRecipients", "contactAddresses" };

    public static void MapRentvine(this WebApplication app)
    {
        var settings = app.Configuration.GetSection("Rentvine");
        var expectedAuth = Convert.ToBase64String(Encoding.UTF8.GetBytes($"{settings["ApiKey"]}:{settings["ApiSecret"]}"));
        var store = new ConcurrentDictionary<string, ConcurrentDictionary<string, JsonNode>>();
        var contents = new ConcurrentDictionary<string, byte[]>();
        var faults = new FaultQueue();
        int nextId = 1000;

        ConcurrentDictionary<string, JsonNode> Of(string collection) => store.GetOrAdd(collection, _ => new());
        JsonNode? Find(string collection, object id) => Of(collection).TryGetValue(id.ToString()!, out var node) ? node.DeepClone() : null;
        string NewId() => Interlocked.Increment(ref nextId).ToString(CultureInfo.InvariantCulture);
        string Now() => DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);

        var api = app.MapGroup(settings["PathPrefix"] ?? "/rentvine");
        api.AddEndpointFilter(async (context, next) =>
        {
            var http = context.HttpContext;
            if (faults.Take(http.Request.Path.Value!) is int status)
            {
                return Error(status, "Injected failure");
            }
            var header = http.Request.Headers.Authorization.ToString();
            if (!header.StartsWith("Basic ", StringComparison.Ordinal) || header[6..].Trim() != expectedAuth)
            {
                http.Response.Headers.WWWAuthenticate = "Basic realm=\"rentvine\"";
                return Error(401, "Invalid API credentials");
            }
            return await next(context);
        });

        // Seeding and reading back the store; a fault queue for the retry tests.
        api.MapPost("/_seed/{collection}", async (string collection, HttpRequest request) =>
        {
            if (!RecordIds.TryGetValue(collection, out var where))
            {
                return Error(404, $"Unknown collection {collection}");
            }
            var body = await JsonNode.ParseAsync(request.Body);
            var records = body is JsonArray array ? array.ToList() : new List<JsonNode?> { body };
            foreach (var record in records)
            {
                var id = record?[where.Part]?[where.Id]?.ToString();
                if (string.IsNullOrEmpty(id))
                {
                    return Error(400, $"A {collection} record needs {where.Part}.{where.Id}");
                }
                Of(collection)[id] = record!.DeepClone();
            }
            return Results.Ok();
        });
        api.MapPost("/_seed/{collection}/{id}", async (string collection, string id, HttpRequest request) =>
        {
            if (!Lists.Contains(collection))
            {
                return Error(404, $"Unknown collection {collection}");
            }
            Of(collection)[id] = await JsonNode.ParseAsync(request.Body) as JsonArray ?? new JsonArray();
            return Results.Ok();
        });
        api.MapGet("/_seed/{collection}", (string collection) => JsonList(Of(collection).Values.Select(v => v.DeepClone())));
        api.MapPost("/_faults", async (HttpRequest request) =>
        {
            var body = await JsonNode.ParseAsync(request.Body);
            faults.Add((settings["PathPrefix"] ?? "/rentvine") + "/" + body!["path"]!.ToString().TrimStart('/'),
                (int?)body["status"] ?? 503, (int?)body["count"] ?? 1);
            return Results.Ok();
        });

        // Leases and their tenants.
        api.MapGet("/api/manager/leases/{leaseID:int}", (int leaseID) =>
            Find("leases", leaseID) is { } lease ? Json(lease) : Error(404, $"Lease {leaseID} not found"));
        api.MapGet("/api/manager/leases/{leaseID:int}/tenants", (int leaseID) =>
        {
            if (!Of("leases").ContainsKey(leaseID.ToString()))
            {
                return Error(404, $"Lease {leaseID} not found");
            }
            return JsonList(Where("leaseTenants", r => r["leaseTenant"]?["leaseID"]?.ToString() == leaseID.ToString()));
        });

        // Owners: search with isActive (-1 all, 0 inactive, 1 active) and paging; one owner by contact id.
        api.MapGet("/api/manager/owners/search", (int? isActive, int? page, int? pageSize) =>
        {
            var owners = Where("owners", r => isActive is null or -1 || IsYes(r["contact"]?["isActive"]) == (isActive == 1));
            return JsonList(Page(owners, page, pageSize));
        });
        api.MapGet("/api/manager/owners/search/{contactID:int}", (int contactID) =>
            Find("owners", contactID) is { } owner ? Json(owner) : Error(404, $"Owner {contactID} not found"));

        // Bulk letters.
        api.MapGet("/api/manager/letters/bulk", (int? page, int? pageSize, string? dateTimeCreatedMin, string? objectTypeIDs, string? letterTemplateIDs) =>
        {
            DateTime? since = null;
            if (dateTimeCreatedMin is not null)
            {
                if (!DateTime.TryParse(dateTimeCreatedMin, CultureInfo.InvariantCulture, out var min))
                {
                    return Error(400, $"dateTimeCreatedMin '{dateTimeCreatedMin}' is not a date");
                }
                since = min;
            }
            var letters = Where("bulkLetters", r =>
            {
                var letter = r["bulkLetter"]!;
                return (since is null || (DateTime.TryParse(letter["dateTimeCreated"]?.ToString(), CultureInfo.InvariantCulture, out var created) && created >= since))
                    && InList(objectTypeIDs, letter["objectTypeID"]) && InList(letterTemplateIDs, letter["letterTemplateID"]);
            });
            foreach (var letter in letters)
            {
                letter.AsObject().Remove("file");
            }
            return JsonList(Page(letters, page, pageSize));
        });
        api.MapGet("/api/manager/letters/bulk/{bulkLetterID:int}", (int bulkLetterID) =>
            Find("bulkLetters", bulkLetterID) is { } letter ? Json(WithFile(letter, "bulkLetter")) : Error(404, $"Bulk letter {bulkLetterID} not found"));
        api.MapGet("/api/manager/letters/bulk/{bulkLetterID:int}/recipients", (int bulkLetterID) =>
        {
            if (!Of("bulkLetters").ContainsKey(bulkLetterID.ToString()))
            {
                return Error(404, $"Bulk letter {bulkLetterID} not found");
            }
            return Json(Find("bulkLetterRecipients", bulkLetterID) ?? new JsonArray());
        });
        api.MapGet("/api/manager/letters/bulk/{bulkLetterID:int}/preview", (int bulkLetterID) =>
            Download(Find("bulkLetters", bulkLetterID)?["bulkLetter"], $"Bulk letter {bulkLetterID}"));
        api.MapGet("/api/manager/letters/bulk/{bulkLetterID:int}/download", (int bulkLetterID) =>
        {
            var letter = Find("bulkLetters", bulkLetterID)?["bulkLetter"];
            return letter is not null && !IsYes(letter["isProcessed"])
                ? Error(409, $"Bulk letter {bulkLetterID} is not processed yet")
                : Download(letter, $"Bulk letter {bulkLetterID}");
        });

        // Letters of one object, and one letter's file.
        api.MapGet("/api/manager/letters/{templateObjectTypeID:int}/{objectID:int}", (int templateObjectTypeID, int objectID) =>
            JsonList(Where("letters", r => r["letter"]?["templateObjectTypeID"]?.ToString() == templateObjectTypeID.ToString()
                                      && r["letter"]?["objectID"]?.ToString() == objectID.ToString())
                .Select(r => WithFile(r, "letter"))));
        api.MapGet("/api/manager/letters/{letterID:int}/download", (int letterID) =>
            Download(Find("letters", letterID)?["letter"], $"Letter {letterID}"));

        // Files: multipart upload of "file"; objectTypeID/objectID/pathID in the query are kept with it.
        api.MapPost("/api/manager/files", async (HttpRequest request) =>
        {
            if (!request.HasFormContentType || (await request.ReadFormAsync()).Files.GetFile("file") is not { } upload)
            {
                return Error(400, "A multipart field named file is required");
            }
            using var buffer = new MemoryStream();
            await upload.CopyToAsync(buffer);
            var fileID = NewId();
            var file = new JsonObject
            {
                ["fileID"] = fileID,
                ["fileSourceID"] = "1",
                ["isAttachable"] = "1",
                ["title"] = Path.GetFileNameWithoutExtension(upload.FileName),
                ["fileName"] = upload.FileName,
                ["fileType"] = upload.ContentType,
                ["fileSize"] = buffer.Length.ToString(CultureInfo.InvariantCulture),
                ["userID"] = "1",
                ["isImage"] = upload.ContentType.StartsWith("image/", StringComparison.Ordinal) ? "1" : "0",
                ["isPublic"] = "0",
                ["previewFileName"] = null,
                ["dateTimeCreated"] = Now(),
            };
            contents[fileID] = buffer.ToArray();
            Of("files")[fileID] = new JsonObject
            {
                ["file"] = file,
                ["objectTypeID"] = request.Query["objectTypeID"].ToString(),
                ["objectID"] = request.Query["objectID"].ToString(),
                ["pathID"] = request.Query["pathID"].ToString(),
            };
            return Json(new JsonObject { ["file"] = file.DeepClone() });
        });

        // Notes: JSON body with note, objectID, objectTypeID, tags and fileAttachments (file ids).
        api.MapPost("/api/manager/notes", async (HttpRequest request) =>
        {
            var body = await JsonNode.ParseAsync(request.Body);
            var text = body?["note"]?.ToString();
            var objectID = body?["objectID"]?.ToString();
            var objectTypeID = body?["objectTypeID"]?.ToString();
            if (string.IsNullOrEmpty(text) || string.IsNullOrEmpty(objectID) || string.IsNullOrEmpty(objectTypeID))
            {
                return Error(400, "note, objectID and objectTypeID are required");
            }
            var fileIDs = body!["fileAttachments"]?.AsArray().Select(f => f!.ToString()).ToList() ?? new List<string>();
            if (fileIDs.FirstOrDefault(id => !Of("files").ContainsKey(id)) is { } missing)
            {
                return Error(404, $"File {missing} not found");
            }
            var noteID = NewId();
            var now = Now();
            var attachments = new JsonArray(fileIDs.Select(fileID => (JsonNode)new JsonObject
            {
                ["fileAttachment"] = new JsonObject
                {
                    ["fileAttachmentID"] = NewId(),
                    ["fileID"] = fileID,
                    ["objectTypeID"] = objectTypeID,
                    ["objectID"] = objectID,
                    ["isSharedWithOwner"] = "0",
                    ["isSharedWithTenant"] = "0",
                    ["isSharedWithVendor"] = "0",
                    ["isSharedWithApplicant"] = "0",
                    ["pathID"] = null,
                    ["portalTypeID"] = null,
                    ["contactID"] = null,
                    ["subObjectTypeID"] = null,
                },
                ["file"] = Of("files")[fileID]["file"]!.DeepClone(),
            }).ToArray());
            var note = new JsonObject
            {
                ["note"] = new JsonObject
                {
                    ["noteID"] = noteID,
                    ["createdByUserID"] = "1",
                    ["modifiedByUserID"] = "1",
                    ["objectTypeID"] = objectTypeID,
                    ["objectID"] = objectID,
                    ["roleTypeID"] = null,
                    ["note"] = text,
                    ["mentionedUsers"] = null,
                    ["isPinned"] = "0",
                    ["dateTimeCreated"] = now,
                    ["dateTimeModified"] = now,
                    ["isSharedWithOwner"] = "0",
                    ["isSharedWithTenant"] = "0",
                    ["isSharedWithVendor"] = "0",
                    ["datePosted"] = now[..10],
                    ["noteRaw"] = text,
                },
                ["fileAttachments"] = attachments,
                ["tags"] = body["tags"]?.DeepClone() ?? new JsonArray(),
            };
            Of("notes")[noteID] = note;
            return Json(note.DeepClone());
        });

        // A contact's addresses.
        api.MapGet("/api/manager/contacts/{contactID:int}/addresses", (int contactID) =>
            Find("contactAddresses", contactID) is { } addresses ? Json(addresses) : Error(404, $"Contact {contactID} not found"));

        List<JsonNode> Where(string collection, Func<JsonNode, bool> match) =>
            Of(collection).OrderBy(p => long.TryParse(p.Key, out var n) ? n : long.MaxValue).Select(p => p.Value)
                .Where(match).Select(r => r.DeepClone()).ToList();

        // Adds the stored file record next to a letter, as the API returns it.
        JsonNode WithFile(JsonNode record, string part)
        {
            var fileID = record[part]?["fileID"]?.ToString();
            record["file"] = fileID is not null && Of("files").TryGetValue(fileID, out var file) ? file["file"]!.DeepClone() : null;
            return record;
        }

        IResult Download(JsonNode? letter, string what)
        {
            if (letter is null)
            {
                return Error(404, $"{what} not found");
            }
            var fileID = letter["fileID"]?.ToString();
            if (fileID is null || !contents.TryGetValue(fileID, out var bytes))
            {
                return Error(404, $"{what} has no file");
            }
            var file = Of("files")[fileID]["file"]!;
            return Results.File(bytes, file["fileType"]?.ToString() ?? "application/pdf", file["fileName"]?.ToString());
        }
    }

    private static bool IsYes(JsonNode? value) => value?.ToString() is "1" or "true" or "True";

    private static bool InList(string? list, JsonNode? value) =>
        string.IsNullOrEmpty(list) || list.Split(',').Contains(value?.ToString());

    private static IEnumerable<JsonNode> Page(List<JsonNode> records, int? page, int? pageSize) =>
        pageSize is > 0 ? records.Skip(((page ?? 1) - 1) * pageSize.Value).Take(pageSize.Value) : records;

    private static IResult Json(JsonNode node) => Results.Text(node.ToJsonString(), "application/json");

    private static IResult JsonList(IEnumerable<JsonNode> nodes) => Json(new JsonArray(nodes.ToArray()));

    internal static IResult Error(int status, string message) =>
        Results.Text(new JsonObject { ["error"] = message }.ToJsonString(), "application/json", statusCode: status);
}

/// <summary>
/// Failures asked for by a test: the next Count requests to Path answer Status (e.g. a 503 to show a retry).
/// </summary>
internal sealed class FaultQueue
{
    private readonly ConcurrentDictionary<string, (int Status, int Count)> _faults = new(StringComparer.OrdinalIgnoreCase);

    public void Add(string path, int status, int count) => _faults[path.TrimEnd('/')] = (status, count);

    public int? Take(string path)
    {
        path = path.TrimEnd('/');
        // A fault whose count has reached zero stays in the dictionary and gives null. If
        // TryUpdate fails because another request changed the entry first, the loop reads it
        // again, so two concurrent requests never use the same count. For example, with count 2
        // the first two requests get the status, and every request after that gets null.
        while (_faults.TryGetValue(path, out var fault))
        {
            if (fault.Count <= 0)
            {
                return null;
            }
            if (_faults.TryUpdate(path, (fault.Status, fault.Count - 1), fault))
            {
                return fault.Status;
            }
        }
        return null;
    }
}
