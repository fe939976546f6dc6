// Stand-in for the Rent Manager REST API (Rent Manager is a whole host program; this is not a rebuild of it).
// It serves what RenriBex's RentManagerAPIHelper and the entity classes call, under the path prefix
// RentManager:Prefix (default /rentmanager), so the base URL the code is given is e.g.
// http://127.0.0.1:5080/rentmanager. /Authentication/AuthorizeUser is also answered at the root, because the code
// builds that address from the root of the base URL.
// - Every resource (Tenants, Units, Properties, Leases, Charges, Bills, History, ...) is an in-memory store of JSON
//   objects keyed by the <Singular>ID field: GET list / by id, POST upsert (new ids assigned, nested lists get ids
//   and the parent's id), DELETE, /Search and /GetByPost, the filters / filterExpression, fields, embeds,
//   orderingOptions, ids and pagesize / pagenumber the code sends; paged answers carry X-Total-Results and Link.
// - /{Resource}/{id}/{Sub} answers the list the parent holds, else the items of store Sub linked to the parent.
// - Tokens: X-RM12Api-ApiToken or X-RM12Api-PartnerToken must be one of RentManager:Tokens or one issued by
//   AuthorizeUser for a user stored in Users (Username + Password). Errors use Rent Manager's error shape.
// - RunLetterTemplates, MergeLetterTemplate, RunReport, RunReportSeparate answer PDFs made with PDFsharp from the
//   stored data and the request; generated and uploaded files are served at /Files/{id}/Download. RunReport answers
//   its JSON grids when asked (ReturnJSONStream) or when no GetOptions is sent; the system reports the code runs by
//   number (10, 70, 85, 116, 644) are there without being stored, each computing its grids from the stored entities
//   and the report parameters.
using System.Globalization;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using PdfSharp.Drawing;
using PdfSharp.Fonts;
using PdfSharp.Pdf;

public static class RentManager
{
    public static void MapRentManager(this WebApplication app)
    {
        var section = app.Configuration.GetSection("RentManager");
        var prefix = "/" + (section["Prefix"] ?? "rentmanager").Trim('/');
        var api = new RentManagerApi(prefix, section.GetSection("Tokens").Get<string[]>() ?? []);
        var methods = new[] { "GET", "POST", "DELETE", "HEAD", "PUT" };
        Func<HttpContext, Task<IResult>> authorize = api.Authorize;
        app.MapPost("/Authentication/AuthorizeUser", authorize);
        app.MapPost(prefix + "/Authentication/AuthorizeUser", authorize);
        app.MapMethods(prefix + "/{**path}", methods, (HttpContext ctx, string? path) => api.Handle(ctx, path ?? ""));
    }
}

file sealed class RentManagerApi(string prefix, string[] configuredTokens)
{
    const StringComparison IC = StringComparison.OrdinalIgnoreCase;
    static readonly JsonSerializerOptions Plain = new() { PropertyNameCaseInsensitive = true };

    readonly object gate = new();
    /// <summary>
    /// Everything saved, uploaded or issued lives in these in-memory collections, so all of it is
    /// gone when the host stops; Rent Manager keeps its data in its database.
    /// </summary>
    readonly Dictionary<string, SortedDictionary<int, JsonObject>> tables = new(StringComparer.OrdinalIgnoreCase)
    {
        // The system reports the code runs by number are there without being stored first.
        ["Reports"] = new(SystemReports.ToDictionary(r => r.Key, r => new JsonObject { ["ReportID"] = r.Key, ["Name"] = r.Value, ["IsSystemReport"] = true })),
    };

    static readonly Dictionary<int, string> SystemReports = new()
    {
        [10] = "Unit Availability", [70] = "Rent Roll Analysis", [85] = "Delinquency", [116] = "Available Cash Balance", [644] = "Invoice",
    };
    readonly Dictionary<int, (string Name, byte[] Bytes, string Type)> files = new();
    readonly Dictionary<string, int> issuedTokens = new();
    readonly HashSet<string> tokens = new(configuredTokens);

    // ---------------------------------------------------------------- names

    static readonly Dictionary<string, string> Aliases = new(StringComparer.OrdinalIgnoreCase)
    {
        ["History"] = "History", ["HistoryNotes"] = "History", ["HistoryNote"] = "History", ["HistoryCategory"] = "HistoryCategories",
        ["InventoryItem"] = "InventoryItems", ["WorkOrders"] = "ServiceManagerIssueWorkOrders",
        ["CreateUser"] = "Users", ["UpdateUser"] = "Users", ["PrimaryOwner"] = "Owners", ["SystemReport"] = "Reports",
        ["CurrentOccupants"] = "Tenants", ["Attachment"] = "Files", ["File"] = "Files", ["Lease"] = "Leases",
        ["AssignMakeReadyProcess"] = "MakeReadyPosts", ["TextMessagingConversations"] = "OutgoingTexts",
    };

    static string Canon(string name) => Aliases.TryGetValue(name, out var a) ? a : IsPlural(name) ? name : Plural(name);
    static bool IsCollection(string n) => IsPlural(n) || Canon(n) == "History";
    static bool IsPlural(string n) => n.EndsWith("s", IC) && !n.EndsWith("ss", IC) && !n.EndsWith("us", IC);

    static string Singular(string n) =>
        n.Equals("History", IC) ? "History" :
        n.EndsWith("ies", IC) ? n[..^3] + "y" :
        n.EndsWith("sses", IC) || n.EndsWith("uses", IC) ? n[..^2] :
        n.EndsWith("s", IC) ? n[..^1] : n;

    static string Plural(string n) =>
        n.EndsWith("y", IC) && !n.EndsWith("ay", IC) && !n.EndsWith("ey", IC) ? n[..^1] + "ies" :
        n.EndsWith("s", IC) || n.EndsWith("x", IC) ? n + "es" : n + "s";

    static string IdField(string res) => Canon(res).Equals("Credits", IC) ? "ID" : Singular(Canon(res)) + "ID"; // a credit's key is ID, as Credit sends it

    SortedDictionary<int, JsonObject> Table(string res)
    {
        res = Canon(res);
        if (!tables.TryGetValue(res, out var t)) tables[res] = t = new SortedDictionary<int, JsonObject>();
        return t;
    }

    // Tenants, owners, prospects and vendors are accounts in Rent Manager and share one run of ids, so an AccountID
    // names one of them only.
    static readonly string[] AccountResources = ["Tenants", "Owners", "Prospects", "Vendors"];
    int NextId(string res)
    {
        var group = AccountResources.Contains(Canon(res), StringComparer.OrdinalIgnoreCase) ? AccountResources : [Canon(res)];
        return group.Select(Table).Where(t => t.Count > 0).Select(t => t.Keys.Max()).DefaultIfEmpty(0).Max() + 1;
    }

    // Ids of items held inside their parent (BillDetails, HistoryAttachments, Addresses, ...), counted per list name.
    readonly Dictionary<string, int> childIds = new(StringComparer.OrdinalIgnoreCase);
    int NextChildId(string list)
    {
        var n = Math.Max(childIds.GetValueOrDefault(list), NextId(list) - 1) + 1;
        childIds[list] = n;
        return n;
    }

    // ---------------------------------------------------------------- JSON helpers

    static JsonNode? Get(JsonObject o, string key)
    {
        foreach (var kv in o) if (kv.Key.Equals(key, IC)) return kv.Value;
        return null;
    }

    static string? KeyOf(JsonObject o, string key) => o.Select(kv => kv.Key).FirstOrDefault(k => k.Equals(key, IC));

    static void Set(JsonObject o, string key, JsonNode? value) => o[KeyOf(o, key) ?? key] = value;

    static string? Str(JsonNode? n) => n switch
    {
        null => null,
        JsonValue v when v.TryGetValue<string>(out var s) => s,
        JsonValue v => v.ToJsonString(),
        _ => n.ToJsonString(),
    };

    static int Int(JsonNode? n) => int.TryParse(Str(n), NumberStyles.Any, CultureInfo.InvariantCulture, out var i) ? i : 0;
    static decimal Dec(JsonNode? n) => decimal.TryParse(Str(n), NumberStyles.Any, CultureInfo.InvariantCulture, out var d) ? d : 0m;

    static JsonObject Clone(JsonObject o) => (JsonObject)o.DeepClone();

    static IEnumerable<string> SplitTop(string s, char sep)
    {
        int depth = 0, start = 0;
        for (int i = 0; i < s.Length; i++)
        {
            if (s[i] == '(') depth++;
            else if (s[i] == ')') depth--;
            else if (s[i] == sep && depth == 0) { yield return s[start..i]; start = i + 1; }
        }
        yield return s[start..];
    }

    // A path list such as "Leases.Unit,Property,Contact(ContactID,Name),Contacts.ContactType.Name" as a tree.
    sealed class Tree : Dictionary<string, Tree> { public Tree() : base(StringComparer.OrdinalIgnoreCase) { } }

    static Tree ParseTree(string? spec, Tree? into = null)
    {
        var tree = into ?? new Tree();
        if (string.IsNullOrWhiteSpace(spec)) return tree;
        foreach (var raw in SplitTop(spec, ','))
        {
            var item = raw.Trim();
            if (item.Length == 0) continue;
            var node = tree;
            while (item.Length > 0)
            {
                int dot = item.IndexOf('.'), par = item.IndexOf('(');
                if (par >= 0 && (dot < 0 || par < dot))
                {
                    var name = item[..par];
                    if (!node.TryGetValue(name, out var child)) node[name] = child = new Tree();
                    ParseTree(item[(par + 1)..item.LastIndexOf(')')], child);
                    break;
                }
                var head = dot < 0 ? item : item[..dot];
                if (!node.TryGetValue(head, out var next)) node[head] = next = new Tree();
                node = next;
                item = dot < 0 ? "" : item[(dot + 1)..];
            }
        }
        return tree;
    }

    // ---------------------------------------------------------------- request options

    sealed class Options
    {
        public string? Filters, Embeds, Fields, Ordering, Ids;
        public int PageSize, PageNumber;
        public Dictionary<string, string> Query = new(StringComparer.OrdinalIgnoreCase);
    }

    static Options ReadOptions(HttpRequest req, JsonNode? body, bool bodyIsOptions)
    {
        var o = new Options();
        foreach (var kv in req.Query) o.Query[kv.Key] = kv.Value.ToString();
        string? Q(string k) => o.Query.TryGetValue(k, out var v) ? v : null;
        o.Filters = Join(Q("filters"), Q("filterExpression"));
        o.Embeds = Q("embeds"); o.Fields = Q("fields"); o.Ordering = Q("orderingOptions"); o.Ids = Q("ids");
        o.PageSize = int.TryParse(Q("pagesize"), out var ps) ? ps : 0;
        o.PageNumber = int.TryParse(Q("pagenumber"), out var pn) ? pn : 1;
        if (bodyIsOptions && body is JsonObject b)
        {
            o.Filters = Join(o.Filters, Join(Str(Get(b, "Filters")), Str(Get(b, "FilterExpression"))));
            o.Embeds = Join(o.Embeds, Str(Get(b, "Embeds")), ',');
            o.Fields = Str(Get(b, "Fields")) ?? o.Fields;
            o.Ordering = Str(Get(b, "OrderingOptions")) ?? o.Ordering;
            if (Int(Get(b, "PageSize")) > 0) { o.PageSize = Int(Get(b, "PageSize")); o.PageNumber = Math.Max(1, Int(Get(b, "PageNumber"))); }
        }
        return o;
    }

    static string? Join(string? a, string? b, char sep = ';') =>
        string.IsNullOrWhiteSpace(a) ? (string.IsNullOrWhiteSpace(b) ? null : b) : string.IsNullOrWhiteSpace(b) ? a : a.TrimEnd(sep) + sep + b;

    // ---------------------------------------------------------------- responses

    static IResult Error(int status, string message) => JsonOut(new JsonObject
    {
        ["ErrorCode"] = status, ["DeveloperMessage"] = message, ["UserMessage"] = message,
        ["MoreInfoUri"] = "", ["Exception"] = "", ["Message"] = message,
    }, status);

    static IResult JsonOut(JsonNode? node, int status = 200) =>
        Results.Content(node?.ToJsonString() ?? "null", "application/json", Encoding.UTF8, status);

    string BaseUrl(HttpRequest req) => $"{req.Scheme}://{req.Host}{prefix}";

    // ---------------------------------------------------------------- tokens

    bool TokenOk(HttpRequest req)
    {
        var t = req.Headers["X-RM12Api-ApiToken"].FirstOrDefault() ?? req.Headers["X-RM12Api-PartnerToken"].FirstOrDefault();
        if (string.IsNullOrEmpty(t)) return false;
        lock (gate) return tokens.Contains(t) || issuedTokens.ContainsKey(t);
    }

    public async Task<IResult> Authorize(HttpContext ctx)
    {
        JsonObject? body;
        try { body = await JsonNode.ParseAsync(ctx.Request.Body) as JsonObject; }
        catch (JsonException) { body = null; }
        if (body is null) return Error(400, "The request body is not a user authorization model.");
        var user = Str(Get(body, "UserName")) ?? Str(Get(body, "Username"));
        var password = Str(Get(body, "Password"));
        lock (gate)
        {
            var found = Table("Users").Values.FirstOrDefault(u =>
                string.Equals(Str(Get(u, "Username")) ?? Str(Get(u, "UserName")), user, StringComparison.OrdinalIgnoreCase)
                && Str(Get(u, "Password")) == password && password != null);
            if (found is null) return Error(401, "Invalid username or password.");
            var token = Convert.ToHexString(Guid.NewGuid().ToByteArray());
            issuedTokens[token] = Int(Get(found, "UserID"));
            return JsonOut(JsonValue.Create(token));
        }
    }

    // ---------------------------------------------------------------- dispatch

    public async Task<IResult> Handle(HttpContext ctx, string path)
    {
        var req = ctx.Request;
        if (!TokenOk(req)) return Error(401, "The API token is missing or not valid.");

        var segs = path.Split('/', StringSplitOptions.RemoveEmptyEntries).ToList();
        if (segs.Count > 0 && segs[0].Equals("Current", IC)) segs.RemoveAt(0);
        if (segs.Count == 0) return Error(404, "No resource named.");

        JsonNode? body = null;
        IFormCollection? form = null;
        if (req.Method is "POST" or "PUT")
        {
            if (req.HasFormContentType && req.ContentType!.StartsWith("multipart", IC)) form = await req.ReadFormAsync();
            else
            {
                using var reader = new StreamReader(req.Body, Encoding.UTF8);
                var text = await reader.ReadToEndAsync();
                if (!string.IsNullOrWhiteSpace(text))
                {
                    try { body = JsonNode.Parse(text); }
                    catch (JsonException) { return Error(400, "The request body is not valid JSON."); }
                }
            }
        }

        lock (gate)
        {
            try { return Dispatch(ctx, segs, body, form); }
            catch (BadRequest e) { return Error(400, e.Message); }
        }
    }

    sealed class BadRequest(string m) : Exception(m);

    IResult Dispatch(HttpContext ctx, List<string> segs, JsonNode? body, IFormCollection? form)
    {
        var req = ctx.Request;
        var get = req.Method is "GET" or "HEAD";
        var post = req.Method is "POST" or "PUT";
        var del = req.Method == "DELETE";
        var res = Canon(segs[0]);
        string? Seg(int i) => i < segs.Count ? segs[i] : null;
        bool Is(int i, string s) => string.Equals(Seg(i), s, IC);
        int? id = segs.Count > 1 && int.TryParse(segs[1], out var parsed) ? parsed : null;
        var searchBody = post && (Is(segs.Count - 1, "Search") || Is(segs.Count - 1, "GetByPost"));
        var o = ReadOptions(req, body, searchBody);

        if (res == "Files" && id is int fid) return Download(fid);
        if (segs[0].Equals("APIInformation", IC)) return Enumeration(segs, o, body, post);
        if (segs[0].Equals("Reports", IC) && id is int rid && (Is(2, "RunReport") || Is(2, "RunReportSeparate")))
            return RunReport(req, rid, Is(2, "RunReportSeparate"), o, body);
        if (segs[0].Equals("LetterTemplates", IC) && id is int lid && (Is(2, "RunLetterTemplates") || Is(2, "MergeLetterTemplate")))
            return RunLetter(req, lid, Is(2, "MergeLetterTemplate"), o, body);
        if (segs[0].Equals("Locations", IC) && Is(1, "CurrentLocation"))
        {
            var loc = int.TryParse(req.Headers["X-RM12Api-LocationID"].FirstOrDefault(), out var l) ? l : 1;
            return Table("Locations").TryGetValue(loc, out var lo) ? JsonOut(Shape("Locations", Clone(lo), o)) : Error(404, $"Location {loc} not found.");
        }
        if (post && (Is(1, "SendText") || Is(1, "SendEmail"))) return Send(Is(1, "SendText") ? "OutgoingTexts" : "Emails", body);
        if (post && form != null) return Upload(req, segs, id, form);
        if (get && res == "History" && id is int hid && Is(2, "Attachments")) return HistoryFiles(hid);
        if (get && id is int tid && Is(2, "Balance")) return JsonOut(JsonValue.Create(Balance(res, tid)));
        if (get && id is int aid && Is(2, "Transactions")) return Transactions(res, aid, o);
        if (get && (Is(1, "OpenReceivables") || Is(2, "OpenReceivables"))) return OpenReceivables(res, id, o);

        if (post && res == "Prospects" && id is int prospect && Is(2, "MoveIn")) return MoveIn(prospect, body, o);
        if (post && res == "Leases" && id is int lease && Is(2, "LeaseRenew")) return LeaseRenew(lease, body);
        if (post && res == "InspectionTemplates" && id is int template && Is(2, "AddInspection"))
            return FromParent("InspectionTemplates", template, "Inspections", "InspectionAreas", body, o);
        if (post && res == "MakeReadyPosts" && id is int makeReady && Is(2, "CreateItemFromTemplate"))
            return FromParent("MakeReadyPosts", makeReady, "MakeReadyPostItems", null, body, o);
        if (post && res == "ServiceManagerIssues" && id is int issue && Is(2, "CreateAndLinkVendorBills")) return VendorBills(issue);
        if (post && res == "Bills" && Is(1, "DisburseAmount")) return Disburse(body);

        switch (segs.Count)
        {
            case 1:
                if (get) return List(req, res, AllRows(res).Select(Clone), o);
                if (post) return body is null ? Error(400, "Nothing to save.") : JsonOut(Upsert(res, body, o, null));
                break;
            case 2 when id is int key:
                if (get) return Table(res).TryGetValue(key, out var one) ? JsonOut(Shape(res, Expand(res, Computed(res, Clone(one)), o), o)) : NotFound(res, key);
                if (del) return Table(res).Remove(key) ? Results.NoContent() : NotFound(res, key);
                if (post && body is JsonObject bo) { Set(bo, IdField(res), key); return JsonOut(Upsert(res, bo, o, null)); }
                break;
            case 2 when Is(1, "Search") || Is(1, "GetByPost"):
                if (get || post) return List(req, res, AllRows(res).Select(Clone), o);
                break;
            case 3 when id is int key && Is(2, "Search"):
                // One entity searched by its id answers as that entity, not as a list.
                if (!Table(res).TryGetValue(key, out var s)) return NotFound(res, key);
                return JsonOut(Shape(res, Expand(res, Clone(s), o), o));
            case 2:
            case 3 when id != null:
                return Sub(req, res, id, segs[^1], o, body, get, post, del);
        }
        return Error(405, $"{req.Method} is not served for {string.Join('/', segs)}.");
    }

    // A resource's own store, then the items other entities hold in a list of that name (an inspection's areas, ...),
    // as Rent Manager serves those as a resource of their own too.
    IEnumerable<JsonObject> AllRows(string res)
    {
        var own = Table(res);
        var idField = IdField(res);
        var held = tables.Where(t => !t.Key.Equals(Canon(res), IC)).SelectMany(t => t.Value.Values)
            .SelectMany(e => Get(e, res) as JsonArray ?? []).OfType<JsonObject>()
            .Where(c => !own.ContainsKey(Int(Get(c, idField))));
        return own.Values.Concat(held);
    }

    IResult NotFound(string res, int id) => Error(404, $"{Singular(res)} {id} was not found.");

    // ---------------------------------------------------------------- listing, embeds, fields

    IResult List(HttpRequest req, string res, IEnumerable<JsonObject> source, Options o)
    {
        var rows = Query(res, source, o, out var total);
        var headers = req.HttpContext.Response.Headers;
        headers["X-Total-Results"] = total.ToString(CultureInfo.InvariantCulture);
        if (o.PageSize > 0)
        {
            var last = Math.Max(1, (total + o.PageSize - 1) / o.PageSize);
            string Link(int page, string rel)
            {
                var q = o.Query.Where(kv => !kv.Key.Equals("pagenumber", IC) && !kv.Key.Equals("pagesize", IC))
                    .Select(kv => $"{kv.Key}={Uri.EscapeDataString(kv.Value)}")
                    .Append($"pagesize={o.PageSize}").Append($"pagenumber={page}");
                return $"<{req.Scheme}://{req.Host}{req.Path}?{string.Join('&', q)}>; rel=\"{rel}\"";
            }
            var links = new List<string> { Link(1, "first") };
            if (o.PageNumber > 1) links.Add(Link(o.PageNumber - 1, "prev"));
            if (o.PageNumber < last) links.Add(Link(o.PageNumber + 1, "next"));
            links.Add(Link(last, "last"));
            headers["Link"] = string.Join(", ", links);
        }
        return JsonOut(new JsonArray(rows.Select(r => (JsonNode?)r).ToArray()));
    }

    List<JsonObject> Query(string res, IEnumerable<JsonObject> source, Options o, out int total)
    {
        var filters = ParseFilters(o.Filters);
        var expandTree = ParseTree(o.Embeds);
        foreach (var f in filters)
        {
            var parts = f.Path.Split('.');
            if (parts.Length > 1) ParseTree(string.Join('.', parts[..^1]), expandTree);
            else if (f.Path.Equals("Balance", IC)) ParseTree("Balance", expandTree);
        }
        var ids = o.Ids?.Split(',', StringSplitOptions.RemoveEmptyEntries).Select(x => int.Parse(x.Trim())).ToHashSet();
        var idField = IdField(res);
        var rows = source
            .Where(e => ids == null || ids.Contains(Int(Get(e, idField))))
            .Select(e => ExpandTree(res, Computed(res, e), expandTree))
            .Where(e => filters.All(f => f.Match(e)))
            .ToList();
        rows = Order(rows, o.Ordering);
        total = rows.Count;
        if (o.PageSize > 0) rows = rows.Skip((Math.Max(1, o.PageNumber) - 1) * o.PageSize).Take(o.PageSize).ToList();
        return rows.Select(e => Shape(res, e, o)).ToList();
    }

    static List<JsonObject> Order(List<JsonObject> rows, string? ordering)
    {
        if (string.IsNullOrWhiteSpace(ordering)) return rows;
        IOrderedEnumerable<JsonObject>? sorted = null;
        foreach (var raw in ordering.Split(',', StringSplitOptions.RemoveEmptyEntries))
        {
            var name = raw.Trim();
            var desc = false;
            if (name.EndsWith("Desc", IC)) { name = name[..^4]; desc = true; }
            else if (name.EndsWith("Asc", IC)) name = name[..^3];
            Func<JsonObject, IComparable> key = e => SortKey(Get(e, name));
            sorted = sorted == null
                ? (desc ? rows.OrderByDescending(key) : rows.OrderBy(key))
                : (desc ? sorted.ThenByDescending(key) : sorted.ThenBy(key));
        }
        return sorted?.ToList() ?? rows;
    }

    static IComparable SortKey(JsonNode? n)
    {
        var s = Str(n) ?? "";
        if (decimal.TryParse(s, NumberStyles.Any, CultureInfo.InvariantCulture, out var d)) return (1, d, "");
        if (DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, out var t)) return (2, (decimal)t.Ticks, "");
        return (3, 0m, s.ToUpperInvariant());
    }

    JsonObject Expand(string res, JsonObject e, Options o) => ExpandTree(res, e, ParseTree(o.Embeds));

    JsonObject ExpandTree(string res, JsonObject e, Tree tree)
    {
        foreach (var (name, sub) in tree)
        {
            if (Get(e, name) is JsonValue && !name.Equals("Balance", IC)) continue;
            var (value, target) = Embed(res, e, name);
            Set(e, name, value);
            if (sub.Count == 0 || value == null) continue;
            if (value is JsonObject vo) ExpandTree(target, vo, sub);
            else if (value is JsonArray va) foreach (var item in va.OfType<JsonObject>()) ExpandTree(target, item, sub);
        }
        return e;
    }

    // The embedded value: what the entity holds under that name, else the related stored entities. Balance is always
    // computed from the account's charges and payments.
    (JsonNode? Value, string Target) Embed(string res, JsonObject e, string name)
    {
        var target = Canon(name);
        var held = Get(e, name);
        if (held is JsonObject or JsonArray) return (held.DeepClone(), target);
        if (name.Equals("Balance", IC)) return (JsonValue.Create(Balance(res, Int(Get(e, IdField(res))))), target);
        var id = Int(Get(e, IdField(res)));
        if (name.Equals("CurrentOccupants", IC))
        {
            var today = DateTime.Today;
            var tenantIds = Table("Leases").Values.Where(l => Int(Get(l, "UnitID")) == id &&
                (!DateTime.TryParse(Str(Get(l, "MoveOutDate")), CultureInfo.InvariantCulture, DateTimeStyles.None, out var mo) || mo.Year < 1900 || mo >= today))
                .Select(l => Int(Get(l, "TenantID"))).ToHashSet();
            return (new JsonArray(Table("Tenants").Values.Where(t => tenantIds.Contains(Int(Get(t, "TenantID")))).Select(t => (JsonNode?)Clone(t)).ToArray()), "Tenants");
        }
        if (!IsCollection(name))
        {
            var key = Int(Get(e, name + "ID"));
            if (key == 0 && Str(Get(e, "ParentType")) is string pt && pt.Equals(name, IC)) key = Int(Get(e, "ParentID"));
            // A work order's or bill's vendor is its payee account.
            if (key == 0 && name.Equals("Vendor", IC)) key = Int(Get(e, "PayeeAccountID"));
            // An eviction's (or charge's) tenant is its customer account.
            if (key == 0 && name.Equals("Tenant", IC)) key = Int(Get(e, "CustomerID"));
            // A recurring charge names its owner by EntityType and EntityKeyID.
            if (key == 0 && Str(Get(e, "EntityType")) is string et && et.Equals(name, IC)) key = Int(Get(e, "EntityKeyID"));
            return (key > 0 && Table(target).TryGetValue(key, out var found) ? Clone(found) : null, target);
        }
        return (new JsonArray(Table(target).Values.Where(c => Linked(res, id, c)).Select(c => (JsonNode?)Clone(c)).ToArray()), target);
    }

    static bool Linked(string res, int id, JsonObject child)
    {
        var single = Singular(Canon(res));
        if (Int(Get(child, single + "ID")) == id) return true;
        if (res is "Tenants" or "Owners" or "Prospects" or "Vendors" && Int(Get(child, "AccountID")) == id) return true;
        return Int(Get(child, "ParentID")) == id && ParentTypeIs(child, single);
    }

    static bool ParentTypeIs(JsonObject child, string single)
    {
        var pt = Str(Get(child, "ParentType")) ?? Str(Get(child, "EntityType"));
        return string.IsNullOrEmpty(pt) || int.TryParse(pt, out _) || pt.Equals(single, IC) ||
               single.EndsWith(pt, IC) || pt.EndsWith(single, IC);
    }

    // Nested objects and lists only when embedded; then the fields list, if any.
    JsonObject Shape(string res, JsonObject e, Options o)
    {
        var shaped = Strip(e, ParseTree(o.Embeds));
        if (Canon(res) == "Users") shaped.Remove(KeyOf(shaped, "Password") ?? "Password");
        // Rent Manager answers a bill's id as ID (what RenriBex's Bill reads); it is the bill's key here.
        if (Canon(res) == "Bills" && shaped["BillID"] is JsonNode billId) shaped["ID"] = billId.DeepClone();
        return string.IsNullOrWhiteSpace(o.Fields) ? shaped : Project(shaped, ParseTree(o.Fields));
    }

    static JsonObject Strip(JsonObject e, Tree embeds)
    {
        foreach (var key in e.Select(kv => kv.Key).ToList())
        {
            var v = e[key];
            if (v is not (JsonObject or JsonArray)) continue;
            if (v is JsonArray arr && arr.All(x => x is not JsonObject)) continue;
            if (!embeds.TryGetValue(key, out var sub)) { e.Remove(key); continue; }
            if (v is JsonObject vo) Strip(vo, sub);
            else foreach (var item in ((JsonArray)v).OfType<JsonObject>()) Strip(item, sub);
        }
        return e;
    }

    static JsonObject Project(JsonObject e, Tree fields)
    {
        var result = new JsonObject();
        foreach (var (name, sub) in fields)
        {
            var key = KeyOf(e, name);
            if (key == null) continue;
            var v = e[key]?.DeepClone();
            if (sub.Count > 0 && v is JsonObject vo) v = Project(vo, sub);
            else if (sub.Count > 0 && v is JsonArray va)
                v = new JsonArray(va.Select(x => x is JsonObject xo ? (JsonNode?)Project(xo, sub) : x?.DeepClone()).ToArray());
            result[key] = v;
        }
        return result;
    }

    // ---------------------------------------------------------------- filters

    sealed record Filter(string Path, string Op, string Value)
    {
        public bool Match(JsonObject e)
        {
            var values = Resolve(e, Path.Split('.'), 0).ToList();
            if (Op is "isnull" or "nl") return values.Count == 0 || values.All(v => v == null || Str(v) == "");
            if (Op is "nn" or "isnotnull" or "nnl") return values.Any(v => v != null && Str(v) != "");
            if (values.Count == 0) values.Add(null);
            return values.Any(Test);
        }

        bool Test(JsonNode? node)
        {
            var s = Str(node);
            var list = Value.Trim().TrimStart('(').TrimEnd(')').Split(',').Select(x => x.Trim().Trim('\'')).ToArray(); // values may come quoted: ('a','b')
            var orNull = Op.EndsWith('n') && Op.Length == 3 && (s == null || IsNullDate(s));
            return Op switch
            {
                "eq" => Cmp(s, Value) == 0,
                "ne" => Cmp(s, Value) != 0,
                "lt" => s != null && Cmp(s, Value) < 0,
                "le" => s != null && Cmp(s, Value) <= 0,
                "gt" => s != null && Cmp(s, Value) > 0,
                "ge" => s != null && Cmp(s, Value) >= 0,
                "ltn" or "len" => orNull || Cmp(s, Value) <= 0 && !(Op == "ltn" && Cmp(s, Value) == 0),
                "gtn" or "gen" => orNull || Cmp(s, Value) >= 0 && !(Op == "gtn" && Cmp(s, Value) == 0),
                "ct" => s != null && s.Contains(Value, IC),
                "nct" => s == null || !s.Contains(Value, IC),
                "sw" => s != null && s.StartsWith(Value, IC),
                "ew" => s != null && s.EndsWith(Value, IC),
                "in" => list.Any(v => Cmp(s, v) == 0),
                "ni" or "nin" => list.All(v => Cmp(s, v) != 0),
                "bt" => list.Length == 2 && s != null && Cmp(s, list[0]) >= 0 && Cmp(s, list[1]) <= 0,
                _ => throw new BadRequest($"Filter operation '{Op}' is not known."),
            };
        }

        static bool IsNullDate(string s) => DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, out var d) && d.Year < 1900;

        static int Cmp(string? a, string b)
        {
            if (a == null) return b.Equals("null", IC) || b == "" ? 0 : -1;
            if (decimal.TryParse(a, NumberStyles.Any, CultureInfo.InvariantCulture, out var x) &&
                decimal.TryParse(b, NumberStyles.Any, CultureInfo.InvariantCulture, out var y)) return x.CompareTo(y);
            if (bool.TryParse(a, out var ba))
                return (b == "1" || b.Equals("true", IC)) == ba ? 0 : (bool.TryParse(b, out _) || b == "0" ? 1 : string.Compare(a, b, IC));
            if (DateTime.TryParse(a, CultureInfo.InvariantCulture, DateTimeStyles.None, out var da) &&
                DateTime.TryParse(b, CultureInfo.InvariantCulture, DateTimeStyles.None, out var db))
                return b.Length <= 10 ? da.Date.CompareTo(db.Date) : da.CompareTo(db);
            return string.Compare(a, b, StringComparison.OrdinalIgnoreCase);
        }

        static IEnumerable<JsonNode?> Resolve(JsonNode? n, string[] path, int i)
        {
            if (n is JsonArray arr) { foreach (var x in arr) foreach (var r in Resolve(x, path, i)) yield return r; yield break; }
            if (i == path.Length) { yield return n; yield break; }
            if (n is JsonObject o) foreach (var r in Resolve(Get(o, path[i]), path, i + 1)) yield return r;
        }
    }

    static List<Filter> ParseFilters(string? spec)
    {
        var list = new List<Filter>();
        if (string.IsNullOrWhiteSpace(spec)) return list;
        foreach (var raw in SplitTop(spec, ';'))
        {
            var f = raw.Trim();
            if (f.Length == 0) continue;
            var parts = f.Split(',', 3);
            if (parts.Length < 2) throw new BadRequest($"Filter '{f}' is not Field,operation,value.");
            list.Add(new Filter(parts[0].Trim(), parts[1].Trim().ToLowerInvariant(), parts.Length > 2 ? parts[2] : ""));
        }
        return list;
    }

    // ---------------------------------------------------------------- saving

    JsonNode Upsert(string res, JsonNode body, Options o, Action<JsonObject>? link)
    {
        // Any posted JSON object is saved as it stands, with no check of required fields, field
        // names or value types, unlike Rent Manager, which validates the entity it saves and
        // answers an error when that fails.
        var single = body is JsonObject;
        var items = body is JsonArray arr ? arr.OfType<JsonObject>().ToList() : body is JsonObject ob ? [ob] : [];
        var saved = new JsonArray();
        var fieldsToSave = string.IsNullOrWhiteSpace(o.Fields) ? null : ParseTree(o.Fields);
        var idField = IdField(res);
        var table = Table(res);
        foreach (var raw in items)
        {
            var item = Clone(raw);
            link?.Invoke(item);
            var id = Int(Get(item, idField));
            JsonObject stored;
            if (id > 0 && table.TryGetValue(id, out var existing))
            {
                foreach (var kv in item.ToList())
                    if (fieldsToSave == null || fieldsToSave.ContainsKey(kv.Key) || kv.Key.Equals(idField, IC))
                        Set(existing, kv.Key, kv.Value?.DeepClone());
                stored = existing;
            }
            else
            {
                if (id <= 0) id = NextId(res);
                Set(item, idField, id);
                if (Get(item, "CreateDate") == null) item["CreateDate"] = DateTime.Now.ToString("s");
                // A new make-ready is open: no completion date yet.
                if (res == "MakeReadyPosts" && Get(item, "CompletionDate") == null) item["CompletionDate"] = null;
                table[id] = stored = item;
            }
            NumberChildren(stored, idField, id);
            saved.Add(Shape(res, Expand(res, Clone(stored), o), new Options { Embeds = o.Embeds }));
        }
        return single && saved.Count == 1 ? saved[0]!.DeepClone() : saved;
    }

    // Items held in lists get ids of their own and their parent's id, at every depth (an inspection's areas and the
    // areas' items).
    void NumberChildren(JsonObject parent, string parentIdField, int parentId)
    {
        foreach (var kv in parent.ToList())
        {
            if (kv.Value is not JsonArray children || !children.Any(c => c is JsonObject)) continue;
            var childField = IdField(kv.Key);
            foreach (var child in children.OfType<JsonObject>())
            {
                var cid = Int(Get(child, childField));
                if (cid <= 0) Set(child, childField, cid = NextChildId(kv.Key));
                else childIds[kv.Key] = Math.Max(childIds.GetValueOrDefault(kv.Key), cid);
                if (Int(Get(child, parentIdField)) <= 0) Set(child, parentIdField, parentId);
                NumberChildren(child, childField, cid);
            }
        }
    }

    IResult Sub(HttpRequest req, string res, int? id, string name, Options o, JsonNode? body, bool get, bool post, bool del)
    {
        var target = Canon(name);
        JsonObject? parent = null;
        if (id is int pid && !Table(res).TryGetValue(pid, out parent)) return NotFound(res, pid);
        var single = Singular(Canon(res));
        if (get)
        {
            if (parent != null && Get(parent, name) is JsonArray held)
                return List(req, target, held.OfType<JsonObject>().Select(Clone), o);
            if (parent != null && !IsCollection(name))
            {
                var (value, t) = Embed(res, Clone(parent), name);
                return value is JsonObject vo ? JsonOut(Shape(t, Expand(t, vo, o), o)) : Error(404, $"{single} {id} has no {name}.");
            }
            var rows = Table(target).Values.Where(c => id is int k ? Linked(res, k, c) : ParentTypeIs(c, single) || Get(c, single + "ID") != null);
            return List(req, target, rows.Select(Clone), o);
        }
        if (post && body != null && parent != null && Get(parent, name) is JsonArray own)
            return JsonOut(UpsertHeld(own, name, single + "ID", id!.Value, body, o));
        if (post && body != null)
        {
            void Link(JsonObject item)
            {
                if (Get(item, "ParentType") == null && target is "History" or "UserDefinedValues" or "UserDefinedFields" or "Contacts" or "Addresses" or "AddressTypes" or "PhoneNumberTypes")
                    item["ParentType"] = single;
                if (id is not int k) return;
                if (Get(item, single + "ID") != null || target is not ("History" or "UserDefinedValues" or "Contacts" or "Addresses"))
                { if (Int(Get(item, single + "ID")) <= 0) Set(item, single + "ID", k); }
                else if (Int(Get(item, "ParentID")) <= 0) Set(item, "ParentID", k);
            }
            return JsonOut(Upsert(target, body, o, Link));
        }
        if (del && parent != null && o.Ids != null)
        {
            // DELETE /{Resource}/{id}/{List}?ids=...: the listed items of the parent (history notes, ...) are deleted.
            var ids = o.Ids.Split(',', StringSplitOptions.RemoveEmptyEntries).Select(x => int.Parse(x.Trim())).ToHashSet();
            var idField = IdField(name);
            var held = Get(parent, name) as JsonArray;
            var gone = held?.OfType<JsonObject>().Where(c => ids.Contains(Int(Get(c, idField)))).ToList() ?? [];
            foreach (var c in gone) held!.Remove(c);
            var stored = Table(target).Where(kv => ids.Contains(kv.Key) && Linked(res, id!.Value, kv.Value)).Select(kv => kv.Key).ToList();
            foreach (var k in stored) Table(target).Remove(k);
            return gone.Count + stored.Count == ids.Count ? Results.NoContent() : Error(404, $"Not every one of {o.Ids} is a {Singular(target)} of {single} {id}.");
        }
        if (del && id is int) return Error(405, $"DELETE is not served for {res}/{id}/{name}.");
        return Error(400, "Nothing to save.");
    }

    // Items posted to /{Resource}/{id}/{List} when the parent holds that list (a bill's details, a card transaction's
    // details): each one edits the held item with its id (only the fields asked, if any) or is added to the list.
    JsonNode UpsertHeld(JsonArray list, string name, string parentField, int parentId, JsonNode body, Options o)
    {
        var idField = IdField(name);
        var fieldsToSave = string.IsNullOrWhiteSpace(o.Fields) ? null : ParseTree(o.Fields);
        var saved = new JsonArray();
        foreach (var raw in body is JsonArray arr ? arr.OfType<JsonObject>().ToList() : body is JsonObject one ? [one] : [])
        {
            var item = list.OfType<JsonObject>().FirstOrDefault(c => Int(Get(raw, idField)) > 0 && Int(Get(c, idField)) == Int(Get(raw, idField)));
            if (item == null)
            {
                list.Add(item = Clone(raw));
                if (Int(Get(item, idField)) <= 0) Set(item, idField, NextChildId(name));
                if (Int(Get(item, parentField)) <= 0) Set(item, parentField, parentId);
            }
            else
                foreach (var kv in raw.ToList())
                    if (fieldsToSave == null || fieldsToSave.ContainsKey(kv.Key)) Set(item, kv.Key, kv.Value?.DeepClone());
            saved.Add(Clone(item));
        }
        return body is JsonObject && saved.Count == 1 ? saved[0]!.DeepClone() : saved;
    }

    // ---------------------------------------------------------------- move-in and lease renewal

    // The prospect becomes a tenant: the prospect's and the posted values, the posted addresses held by the
    // tenant, and the posted leases, charges and recurring charges saved in their own stores for the new tenant.
    IResult MoveIn(int prospectId, JsonNode? body, Options o)
    {
        if (!Table("Prospects").TryGetValue(prospectId, out var prospect)) return NotFound("Prospects", prospectId);
        if (body is not JsonObject model) return Error(400, "No move-in was posted.");
        var tenant = new JsonObject();
        foreach (var kv in prospect.Concat(model).Where(kv => kv.Value is JsonValue))
            if (!kv.Key.Equals("ProspectID", IC)) Set(tenant, kv.Key, kv.Value!.DeepClone());
        if (Get(model, "Addresses") is JsonArray addresses) tenant["Addresses"] = addresses.DeepClone();
        tenant["Status"] = "Current";
        var tenantId = Int(Get((JsonObject)Upsert("Tenants", tenant, new Options(), null), "TenantID"));
        foreach (var (list, store, key) in new[] { ("Leases", "Leases", "TenantID"), ("Charges", "Charges", "AccountID"), ("RecurringCharges", "RecurringCharges", "AccountID") })
            if (Get(model, list) is JsonArray items && items.Count > 0)
                Upsert(store, items.DeepClone(), new Options(), item => { Set(item, key, tenantId); if (Int(Get(item, "PropertyID")) == 0) Set(item, "PropertyID", Int(Get(tenant, "PropertyID"))); });
        Set(prospect, "TenantID", tenantId);
        return JsonOut(Shape("Tenants", Expand("Tenants", Clone(Table("Tenants")[tenantId]), o), o));
    }

    IResult LeaseRenew(int leaseId, JsonNode? body)
    {
        if (!Table("Leases").TryGetValue(leaseId, out var lease)) return NotFound("Leases", leaseId);
        if (body is not JsonObject renewal) return Error(400, "No renewal was posted.");
        if (Get(lease, "LeaseRenewals") is not JsonArray renewals) Set(lease, "LeaseRenewals", renewals = new JsonArray());
        var item = Clone(renewal);
        Set(item, "LeaseRenewalID", NextChildId("LeaseRenewals"));
        Set(item, "ParentLeaseID", leaseId);
        renewals.Add(item);
        if (Str(Get(item, "EndDate")) is { Length: > 0 } end) Set(lease, "EndDate", end);
        return JsonOut(Shape("Leases", Clone(lease), new Options { Embeds = "LeaseRenewals" }));
    }

    // An item made from a parent (an inspection from its template, a make-ready item on its post): the posted values
    // with the parent's id, taking the parent's held list `copy` when the body has none.
    IResult FromParent(string res, int id, string store, string? copy, JsonNode? body, Options o)
    {
        if (!Table(res).TryGetValue(id, out var parent)) return NotFound(res, id);
        var item = body as JsonObject ?? new JsonObject();
        if (copy != null && Get(item, copy) is not JsonArray { Count: > 0 } && Get(parent, copy) is JsonArray held)
        {
            var copied = (JsonArray)held.DeepClone();
            foreach (var c in copied.OfType<JsonObject>()) { c.Remove(KeyOf(c, IdField(copy)) ?? ""); c.Remove(KeyOf(c, IdField(res)) ?? ""); }
            Set(item, copy, copied);
        }
        return JsonOut(Upsert(store, item, o, x => Set(x, IdField(res), id)));
    }

    // One bill per vendor on the issue's work orders, each work order line a bill detail; the work orders get the BillID.
    IResult VendorBills(int issueId)
    {
        if (!Table("ServiceManagerIssues").ContainsKey(issueId)) return NotFound("ServiceManagerIssues", issueId);
        var orders = Table("ServiceManagerIssueWorkOrders").Values
            .Where(w => Int(Get(w, "ServiceManagerIssueID")) == issueId && Payee(w) > 0 && Int(Get(w, "BillID")) == 0).ToList();
        if (orders.Count == 0) return Error(400, $"Service issue {issueId} has no unbilled vendor work orders.");
        var bills = new JsonArray();
        foreach (var group in orders.GroupBy(Payee))
        {
            decimal Line(JsonObject w) => Dec(Get(w, "Cost")) * (Get(w, "Quantity") == null ? 1 : Dec(Get(w, "Quantity")));
            var bill = new JsonObject
            {
                ["PayeeAccountID"] = group.Key, ["ServiceManagerIssueID"] = issueId, ["BillDate"] = DateTime.Today.ToString("s"),
                ["Amount"] = group.Sum(Line),
                ["BillDetails"] = new JsonArray(group.Select(w => (JsonNode?)new JsonObject
                {
                    ["Amount"] = Line(w), ["Comment"] = Str(Get(w, "Description")), ["ServiceManagerIssueWorkOrderID"] = Int(Get(w, "ServiceManagerIssueWorkOrderID")),
                }).ToArray()),
            };
            var saved = (JsonObject)Upsert("Bills", bill, new Options { Embeds = "BillDetails" }, null);
            foreach (var w in group) Set(w, "BillID", Int(Get(saved, "BillID")));
            bills.Add(saved);
        }
        return JsonOut(bills);
    }

    // A work order's vendor: its VendorID, else its payee account (PayeeAccountID, as ServiceManagerWorkOrder names it).
    static int Payee(JsonObject w) => Int(Get(w, "VendorID")) > 0 ? Int(Get(w, "VendorID")) : Int(Get(w, "PayeeAccountID"));

    // A disbursal: one bill of Amount for each selected account.
    IResult Disburse(JsonNode? body)
    {
        if (body is not JsonObject d || Get(d, "SelectedIDs") is not JsonArray { Count: > 0 } ids) return Error(400, "No accounts were selected.");
        var bills = new JsonArray(ids.Select(x => (JsonNode?)new JsonObject
        {
            ["PayeeAccountID"] = Int(x), ["Amount"] = Dec(Get(d, "Amount")), ["Comment"] = Str(Get(d, "Memo")),
            ["BillDate"] = DateTime.Today.ToString("s"), ["PropertyID"] = Int(Get(d, "SelectedPropertyID")),
            ["UnitID"] = Int(Get(d, "SelectedUnitID")), ["GLAccountID"] = Int(Get(d, "GLAccountID")),
            ["DisbursalTypeID"] = Int(Get(d, "DisbursalTypeID")), ["DisbursalMethodID"] = Int(Get(d, "DisbursalMethodID")),
        }).ToArray());
        return JsonOut(Upsert("Bills", bills, new Options(), null));
    }

    // ---------------------------------------------------------------- files and attachments

    int StoreFile(string name, byte[] bytes, string type)
    {
        var fid = files.Count == 0 ? 1 : files.Keys.Max() + 1;
        files[fid] = (name, bytes, type);
        return fid;
    }

    JsonObject FileJson(HttpRequest req, int fid)
    {
        var (name, bytes, _) = files[fid];
        return new JsonObject
        {
            ["FileID"] = fid, ["Name"] = name, ["Description"] = name, ["Extension"] = Path.GetExtension(name).TrimStart('.'),
            ["Path"] = name, ["Token"] = fid.ToString(CultureInfo.InvariantCulture), ["Size"] = bytes.Length,
            ["CreateDate"] = DateTime.Now.ToString("s"), ["DownloadURL"] = $"{BaseUrl(req)}/Files/{fid}/Download",
        };
    }

    IResult Download(int fid) =>
        files.TryGetValue(fid, out var f) ? Results.File(f.Bytes, f.Type, f.Name) : Error(404, $"File {fid} was not found.");

    IResult HistoryFiles(int hid)
    {
        if (!Table("History").TryGetValue(hid, out var h)) return NotFound("History", hid);
        var list = (Get(h, "HistoryAttachments") as JsonArray ?? [])
            .OfType<JsonObject>().Select(a => Get(a, "File")?.DeepClone()).Where(f => f != null).ToArray();
        return JsonOut(new JsonArray(list));
    }

    // Multipart posts: /{Entity}/{id}/UploadAttachment (Payload + fileToUpload) and /{Entity}/HistoryNotes with a
    // "data" part holding history notes whose HistoryAttachments name file parts by File.MetaTag.
    IResult Upload(HttpRequest req, List<string> segs, int? id, IFormCollection form)
    {
        var res = Canon(segs[0]);
        if (id is int eid && segs.Count == 3 && segs[2].Equals("UploadAttachment", IC))
        {
            if (!Table(res).TryGetValue(eid, out var entity)) return NotFound(res, eid);
            var file = form.Files.FirstOrDefault();
            if (file == null) return Error(400, "No file was uploaded.");
            var fid = StoreFile(file.FileName, ReadAll(file), file.ContentType ?? "application/octet-stream");
            var fileJson = FileJson(req, fid);
            if (form.TryGetValue("Payload", out var payload) && JsonNode.Parse(payload.ToString()) is JsonObject p && Str(Get(p, "Description")) is string d)
                fileJson["Description"] = d;
            var listName = res == "History" ? "HistoryAttachments" : "Attachments";
            if (Get(entity, listName) is not JsonArray list) Set(entity, listName, list = new JsonArray());
            var attachment = new JsonObject
            {
                [Singular(listName) + "ID"] = NextChildId(listName),
                [IdField(res)] = eid, ["FileID"] = fid, ["File"] = fileJson,
            };
            list.Add(attachment);
            return JsonOut(attachment.DeepClone());
        }
        if (!form.TryGetValue("data", out var data)) return Error(400, "The multipart post has no data part.");
        var notes = JsonNode.Parse(data.ToString()) as JsonArray ?? throw new BadRequest("The data part is not a JSON array.");
        var single = Singular(res);
        foreach (var note in notes.OfType<JsonObject>())
        {
            if (Get(note, "ParentType") == null) note["ParentType"] = single;
            if (id is int pid && Int(Get(note, "ParentID")) <= 0) note["ParentID"] = pid;
            if (Get(note, "HistoryAttachments") is not JsonArray atts) continue;
            foreach (var att in atts.OfType<JsonObject>())
            {
                var meta = Get(att, "File") is JsonObject f ? Str(Get(f, "MetaTag")) : null;
                var part = meta == null ? null : form.Files.GetFile(meta);
                if (part == null) continue;
                var fid = StoreFile(part.FileName, ReadAll(part), part.ContentType ?? "application/octet-stream");
                var fileJson = FileJson(req, fid);
                fileJson["MetaTag"] = meta;
                att["FileID"] = fid;
                att["File"] = fileJson;
            }
        }
        return JsonOut(Upsert("History", notes, new Options { Embeds = "HistoryAttachments,HistoryAttachments.File" }, null));
    }

    static byte[] ReadAll(IFormFile f) { using var ms = new MemoryStream(); f.CopyTo(ms); return ms.ToArray(); }

    // ---------------------------------------------------------------- accounts

    IEnumerable<JsonObject> AccountCharges(string res, int account) =>
        Table("Charges").Values.Where(c => Linked(res, account, c));

    decimal Balance(string res, int account) => BalanceOn(res, account, DateTime.MaxValue);

    // The balance from the charges and payments dated on or before the day (undated ones count).
    decimal BalanceOn(string res, int account, DateTime day) =>
        AccountCharges(res, account).Where(c => !(Day(Get(c, "TransactionDate")) > day)).Sum(c => Dec(Get(c, "Amount")) - Allocated(c))
        - Table("Payments").Values.Where(p => Linked(res, account, p) && !(Day(Get(p, "TransactionDate")) > day)).Sum(p => Dec(Get(p, "Amount")));

    // What is allocated to a charge: the sum of its allocations (held in its Allocations list or stored with its
    // ChargeID), else its AmountAllocated.
    decimal Allocated(JsonObject charge)
    {
        var id = Int(Get(charge, "ChargeID"));
        var allocations = (Get(charge, "Allocations") as JsonArray ?? []).OfType<JsonObject>()
            .Concat(Table("Allocations").Values.Where(a => id > 0 && Int(Get(a, "ChargeID")) == id)).ToList();
        return allocations.Count > 0 ? allocations.Sum(a => Dec(Get(a, "Amount"))) : Dec(Get(charge, "AmountAllocated"));
    }

    IResult Transactions(string res, int account, Options o)
    {
        if (!Table(res).ContainsKey(account)) return NotFound(res, account);
        var rows = AccountCharges(res, account).Select(c => (Row: c, Kind: "Charge", Sign: 1m))
            .Concat(Table("Payments").Values.Where(p => Linked(res, account, p)).Select(p => (Row: p, Kind: "Payment", Sign: -1m)))
            .OrderBy(x => SortKey(Get(x.Row, "TransactionDate")));
        var list = new List<JsonObject>();
        var running = 0m;
        foreach (var (row, kind, sign) in rows)
        {
            var amount = Dec(Get(row, "Amount"));
            running += sign * amount;
            list.Add(new JsonObject
            {
                ["ID"] = Int(Get(row, kind + "ID")), ["AccountID"] = account, ["Amount"] = amount,
                ["Comment"] = Str(Get(row, "Comment")), ["Description"] = Str(Get(row, "Description")) ?? kind,
                ["PropertyID"] = Int(Get(row, "PropertyID")), ["UnitID"] = Int(Get(row, "UnitID")), ["RunningTotal"] = running,
                ["TransactionDate"] = Str(Get(row, "TransactionDate")), ["TransactionType"] = kind,
            });
        }
        return JsonOut(new JsonArray(Project2(list, o)));
    }

    static JsonNode?[] Project2(IEnumerable<JsonObject> rows, Options o) =>
        rows.Select(r => (JsonNode?)(string.IsNullOrWhiteSpace(o.Fields) ? r : Project(r, ParseTree(o.Fields)))).ToArray();

    IResult OpenReceivables(string res, int? owner, Options o)
    {
        var rows = Table("Charges").Values
            .Where(c => Dec(Get(c, "Amount")) > Allocated(c))
            .Where(c => owner is not int k || Linked(res, k, c) ||
                        (Table("Properties").TryGetValue(Int(Get(c, "PropertyID")), out var p) && Int(Get(p, "PrimaryOwnerID")) == k))
            .Select(Receivable)
            .Where(c => ParseFilters(o.Filters).All(f => f.Match(c)));
        return JsonOut(new JsonArray(Project2(rows.Select(r => Strip(r, new Tree())), o)));
    }

    // An open charge as a receivable: its amount, what is allocated to it and what is still due, with the names of
    // its account and property.
    JsonObject Receivable(JsonObject charge)
    {
        var c = Computed("Charges", Clone(charge));
        var paid = Allocated(charge);
        c["OriginalAmount"] = Dec(Get(charge, "Amount"));
        c["AmountPaid"] = paid;
        c["AmountDue"] = Dec(Get(charge, "Amount")) - paid;
        var account = AccountResources.Select(Table).Select(t => t.GetValueOrDefault(Int(Get(charge, "AccountID")))).FirstOrDefault(a => a != null);
        if (Get(c, "AccountName") == null && account != null) c["AccountName"] = EntityName(account);
        if (Get(c, "PropertyShortName") == null && Table("Properties").TryGetValue(Int(Get(charge, "PropertyID")), out var prop)) c["PropertyShortName"] = Str(Get(prop, "ShortName"));
        return c;
    }

    // Values computed from other stored data: a charge's IsFullyAllocated and AmountAllocated from its allocations.
    JsonObject Computed(string res, JsonObject e)
    {
        if (!Canon(res).Equals("Charges", IC)) return e;
        var allocated = Allocated(e);
        Set(e, "AmountAllocated", allocated);
        Set(e, "IsFullyAllocated", allocated >= Dec(Get(e, "Amount")));
        return e;
    }

    // ---------------------------------------------------------------- texts, e-mails, enumerations

    // Rent Manager's entity types by number (as RentManagerAPIHelper.EntityType numbers them).
    static readonly string[] ParentTypes = ["NotSet", "Tenant", "Prospect", "Property", "Unit", "UnitType", "Vendor", "Owner", "Contact"];

    /// <summary>
    /// A text or e-mail is only stored in OutgoingTexts or Emails with its SentDate in this stub,
    /// and nothing is delivered, unlike Rent Manager, which sends the message.
    /// </summary>
    IResult Send(string store, JsonNode? body)
    {
        if (body is not JsonObject message) return Error(400, "Nothing to send.");
        if (store == "OutgoingTexts" && (string.IsNullOrWhiteSpace(Str(Get(message, "PhoneNumber"))) || string.IsNullOrWhiteSpace(Str(Get(message, "Message")))))
            return Error(400, "A text needs a phone number and a message.");
        message["SentDate"] = DateTime.Now.ToString("s");
        var type = Int(Get(message, "ParentType"));
        if (type > 0 && type < ParentTypes.Length) Set(message, "ParentType", ParentTypes[type]);
        return JsonOut(Upsert(store, message, new Options(), null));
    }

    IResult Enumeration(List<string> segs, Options o, JsonNode? body, bool post)
    {
        if (post && body != null) return JsonOut(Upsert("EnumerationInformation", body, o, null));
        var name = o.Query.TryGetValue("name", out var n) ? n : null;
        var items = Table("EnumerationInformation").Values
            .Where(e => name == null || string.Equals(Str(Get(e, "Enumeration")), name, IC)).ToList();
        if (segs.Count > 1 && segs[1].Equals("EnumerationValues", IC))
        {
            var map = new JsonObject();
            foreach (var e in items) map[Str(Get(e, "Value")) ?? "0"] = Str(Get(e, "Name"));
            return JsonOut(map);
        }
        return JsonOut(new JsonArray(items.Select(e => (JsonNode?)Clone(e)).ToArray()));
    }

    // ---------------------------------------------------------------- letters and reports (PDFs)

    static readonly Dictionary<string, string> EntityTypes = new(StringComparer.OrdinalIgnoreCase)
    {
        ["1"] = "Tenants", ["Tenant"] = "Tenants", ["Customer"] = "Tenants", ["65537"] = "Tenants", ["TenantAndViolation"] = "Tenants",
        ["2"] = "Owners", ["Owner"] = "Owners", ["8"] = "Units", ["Unit"] = "Units", ["16"] = "Prospects", ["Prospect"] = "Prospects",
        ["64"] = "Properties", ["Property"] = "Properties", ["4096"] = "ServiceManagerIssues", ["ServiceIssue"] = "ServiceManagerIssues",
        ["65536"] = "Violations", ["Violation"] = "Violations",
    };

    static string EntityName(JsonObject e) =>
        Str(Get(e, "Name")) is { Length: > 0 } n ? n : $"{Str(Get(e, "FirstName"))} {Str(Get(e, "LastName"))}".Trim();

    static string Fill(string template, JsonObject e) =>
        System.Text.RegularExpressions.Regex.Replace(template, @"\{\{\s*([A-Za-z0-9_.]+)\s*\}\}", m =>
        {
            JsonNode? node = e;
            foreach (var part in m.Groups[1].Value.Split('.'))
                node = node is JsonObject o ? Get(o, part) : node is JsonArray a && a.Count > 0 && a[0] is JsonObject f ? Get(f, part) : null;
            return Str(node) ?? "";
        });

    // The merged letter text for one entity: the template's Body (placeholders {{Field}} or {{Embed.Field}}), or,
    // without a body, the entity's own values under the template name.
    List<string> LetterLines(JsonObject template, string res, JsonObject entity, IEnumerable<(string Key, string Value)> ask)
    {
        var body = Str(Get(template, "Body")) ?? Str(Get(template, "Content")) ?? Str(Get(template, "Text"));
        var e = ExpandTree(res, Clone(entity), ParseTree("Addresses,Contacts,Property,Unit,Leases"));
        foreach (var (k, v) in ask) e[k] = v;
        if (body != null) return Fill(body, e).Replace("\r", "").Split('\n').ToList();
        var lines = new List<string> { EntityName(e) };
        var address = (Get(e, "Addresses") as JsonArray)?.OfType<JsonObject>().FirstOrDefault();
        if (address != null) lines.Add($"{Str(Get(address, "Street"))}, {Str(Get(address, "City"))}, {Str(Get(address, "State"))} {Str(Get(address, "PostalCode"))}");
        lines.Add("");
        lines.AddRange(e.Where(kv => kv.Value is JsonValue).Select(kv => $"{kv.Key}: {Str(kv.Value)}"));
        return lines;
    }

    IResult RunLetter(HttpRequest req, int templateId, bool merge, Options o, JsonNode? body)
    {
        if (!Table("LetterTemplates").TryGetValue(templateId, out var template)) return NotFound("LetterTemplates", templateId);
        var getOptions = o.Query.TryGetValue("GetOptions", out var g) ? g : "ReturnPDFStream";
        var res = EntityTypes.TryGetValue(Str(Get(template, "LetterTemplateType")) ?? "1", out var r) ? r : "Tenants";
        var ids = merge
            ? (o.Query.TryGetValue("recipientIDs", out var rid) ? rid : "").Split(',', StringSplitOptions.RemoveEmptyEntries).Select(x => int.Parse(x.Trim())).ToList()
            : (body is JsonObject b && Get(b, "EntityKeyIDs") is JsonArray keys ? keys.Select(Int).ToList() : []);
        if (ids.Count == 0) return Error(400, "No recipients were given.");
        var ask = merge && body is JsonArray askList
            ? askList.OfType<JsonObject>().Select(a => (Str(Get(a, "Key")) ?? "", Str(Get(a, "Value")) ?? "")).ToList()
            : [];
        var title = Str(Get(template, "Name")) ?? $"Letter {templateId}";
        var pages = new List<(int Id, string Name, List<string> Lines)>();
        foreach (var id in ids)
        {
            if (!Table(res).TryGetValue(id, out var entity)) return NotFound(res, id);
            pages.Add((id, EntityName(entity), LetterLines(template, res, entity, ask)));
        }
        if (getOptions.Equals("ReturnJSONStream", IC))
            return JsonOut(new JsonArray(pages.Select(p => (JsonNode?)new JsonObject
            { ["EntityKeyID"] = p.Id, ["EntityName"] = p.Name, ["Text"] = string.Join("\n", p.Lines) }).ToArray()));
        if (getOptions.Equals("ReturnHTMLStream", IC))
            return Results.Content(string.Join("", pages.Select(p => $"<div><h1>{System.Net.WebUtility.HtmlEncode(title)}</h1>" +
                string.Join("", p.Lines.Select(l => $"<p>{System.Net.WebUtility.HtmlEncode(l)}</p>")) + "</div>")), "text/html");
        if (merge || getOptions.Equals("ReturnPDFStream", IC))
        {
            var pdf = Pdf.Render(pages.Select(p => (title, p.Lines)));
            if (getOptions.Equals("ReturnPDFUrl", IC))
                return JsonOut(JsonValue.Create(FileJson(req, StoreFile($"{title}.pdf", pdf, "application/pdf"))["DownloadURL"]!.GetValue<string>()));
            return Results.File(pdf, "application/pdf", $"{title}.pdf");
        }
        return JsonOut(new JsonArray(pages.Select(p =>
        {
            var fileName = $"{title} {p.Id}.pdf";
            var fid = StoreFile(fileName, Pdf.Render([(title, p.Lines)]), "application/pdf");
            return (JsonNode?)new JsonObject
            {
                ["EntityKeyID"] = p.Id, ["EntityName"] = p.Name,
                ["FileLinks"] = new JsonArray(new JsonObject
                {
                    ["Token"] = fid.ToString(CultureInfo.InvariantCulture), ["FileName"] = fileName,
                    ["URL"] = FileJson(req, fid)["DownloadURL"]!.GetValue<string>(), ["ExportType"] = "PDF",
                }),
            };
        }).ToArray()));
    }

    static Dictionary<string, string> ReportParameters(Options o, JsonNode? body)
    {
        var p = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        if (o.Query.TryGetValue("parameters", out var q))
            foreach (var pair in SplitTop(q, ';'))
            {
                var kv = pair.Split(',', 2);
                if (kv.Length == 2) p[kv[0].Trim()] = kv[1].Trim().TrimStart('(').TrimEnd(')');
            }
        if (body is JsonObject b && Get(b, "Parameters") is JsonArray list)
            foreach (var item in list.OfType<JsonObject>())
                p[Str(Get(item, "Parameter")) ?? ""] = Str(Get(item, "Value")) ?? "";
        return p;
    }

    static HashSet<int> IdSet(Dictionary<string, string> p, string key) =>
        p.TryGetValue(key, out var v) ? v.Split(',', StringSplitOptions.RemoveEmptyEntries).Select(x => int.Parse(x.Trim())).ToHashSet() : [];

    // One grid row per lease (tenant, unit, property), limited by the report parameters; a tenant named in CUSTIDS
    // without a lease still gets a row.
    List<JsonObject> Grid(Dictionary<string, string> p)
    {
        var tenants = IdSet(p, "CUSTIDS");
        var properties = PropertyFilter(p);
        var rows = new List<JsonObject>();
        foreach (var t in Table("Tenants").Values)
        {
            var tid = Int(Get(t, "TenantID"));
            if (tenants.Count > 0 && !tenants.Contains(tid)) continue;
            var leases = Table("Leases").Values.Where(l => Int(Get(l, "TenantID")) == tid).ToList<JsonObject?>();
            if (leases.Count == 0 && tenants.Count > 0) leases.Add(null);
            foreach (var l in leases)
            {
                var pid = l != null ? Int(Get(l, "PropertyID")) : Int(Get(t, "PropertyID"));
                if (properties.Count > 0 && !properties.Contains(pid)) continue;
                rows.Add(AccountRow(t, l, pid, Balance("Tenants", tid)));
            }
        }
        return rows;
    }

    // A tenant's row in the tenant reports: the account, its lease's dates, unit and property, and the balance.
    JsonObject AccountRow(JsonObject t, JsonObject? l, int pid, decimal balance)
    {
        Table("Units").TryGetValue(l != null ? Int(Get(l, "UnitID")) : 0, out var u);
        Table("Properties").TryGetValue(pid, out var prop);
        return new JsonObject
        {
            ["AccountsAccountID"] = Int(Get(t, "TenantID")), ["AccountsName"] = EntityName(t), ["Balance"] = balance,
            ["LeasesMoveInDate"] = l == null ? null : (Str(Get(l, "MoveInDate")) ?? Str(Get(l, "StartDate"))),
            ["LeasesMoveOutDate"] = l == null ? null : Str(Get(l, "MoveOutDate")),
            ["SubEntitiesSubEntityID"] = u == null ? null : Int(Get(u, "UnitID")),
            ["SubEntitiesName"] = u == null ? null : Str(Get(u, "Name")),
            ["EntitiesEntityID"] = pid, ["EntitiesShortName"] = prop == null ? null : Str(Get(prop, "ShortName")),
        };
    }

    // The properties a report is limited to: PropertyIDs, and the members of GroupID; none means all.
    HashSet<int> PropertyFilter(Dictionary<string, string> p)
    {
        var properties = IdSet(p, "PropertyIDs");
        if (p.TryGetValue("GroupID", out var group) && Table("PropertyGroups").TryGetValue(int.Parse(group), out var pg))
            foreach (var pid in (Get(pg, "PropertyIDs") as JsonArray ?? Get(pg, "Properties") as JsonArray ?? [])
                         .Select(x => x is JsonObject xo ? Int(Get(xo, "PropertyID")) : Int(x))) properties.Add(pid);
        return properties;
    }

    static DateTime? Day(JsonNode? n) =>
        DateTime.TryParse(Str(n), CultureInfo.InvariantCulture, DateTimeStyles.None, out var d) && d.Year >= 1900 ? d.Date : null;

    static DateTime ReportDay(Dictionary<string, string> p, string key) =>
        p.TryGetValue(key, out var v) && Day(JsonValue.Create(v)) is DateTime d ? d : DateTime.Today;

    static bool Flag(Dictionary<string, string> p, string key) => p.TryGetValue(key, out var v) && (v.Equals("true", IC) || v == "1");

    static string IsoDay(DateTime d) => d.ToString("yyyy-MM-dd'T'00:00:00", CultureInfo.InvariantCulture);

    // A lease runs from its move-in date (else its start date) to its move-out date, if any.
    static DateTime? MoveIn(JsonObject l) => Day(Get(l, "MoveInDate")) ?? Day(Get(l, "StartDate"));
    static bool LeaseOn(JsonObject l, DateTime day) => MoveIn(l) is DateTime i && i <= day && !(Day(Get(l, "MoveOutDate")) < day);

    // The JSON grids of a report. The system reports compute theirs from the stored entities and the parameters;
    // any other report gives its tenant rows as Grid1.
    JsonObject ReportGrids(int reportId, Dictionary<string, string> p, List<JsonObject> rows) => reportId switch
    {
        10 => UnitAvailability(p),
        70 => new JsonObject { ["Grid1"] = ToArray(RentRoll(p)) },
        85 => new JsonObject { ["Grid1"] = ToArray(Delinquency(p)) },
        116 => new JsonObject { ["Grid1"] = ToArray(AvailableCash(p)) },
        _ => new JsonObject { ["Grid1"] = ToArray(rows) },
    };

    static JsonArray ToArray(IEnumerable<JsonObject> rows) => new(rows.Select(r => (JsonNode?)r).ToArray());

    // Report 70: per unit of the properties, each lease running on AsOfDate (default today) with the tenant's
    // balance as of that day; a unit without one is a row with no account.
    List<JsonObject> RentRoll(Dictionary<string, string> p)
    {
        var properties = PropertyFilter(p);
        var day = ReportDay(p, "AsOfDate");
        var rows = new List<JsonObject>();
        foreach (var u in Table("Units").Values.Where(u => properties.Count == 0 || properties.Contains(Int(Get(u, "PropertyID")))))
        {
            var uid = Int(Get(u, "UnitID"));
            var pid = Int(Get(u, "PropertyID"));
            var leases = Table("Leases").Values.Where(l => Int(Get(l, "UnitID")) == uid && LeaseOn(l, day)).ToList();
            foreach (var l in leases)
                if (Table("Tenants").TryGetValue(Int(Get(l, "TenantID")), out var t))
                    rows.Add(AccountRow(t, l, pid, BalanceOn("Tenants", Int(Get(t, "TenantID")), day)));
            if (leases.Count == 0)
            {
                var vacant = AccountRow(new JsonObject(), null, pid, 0m);
                vacant.Remove("AccountsAccountID"); vacant.Remove("AccountsName"); vacant.Remove("Balance");
                vacant["SubEntitiesSubEntityID"] = uid; vacant["SubEntitiesName"] = Str(Get(u, "Name"));
                rows.Add(vacant);
            }
        }
        return rows;
    }

    // Report 85: the tenants owing on AsOfDate (default today), each with its latest lease that has begun; as a
    // summary one row per tenant, else one row per open charge.
    List<JsonObject> Delinquency(Dictionary<string, string> p)
    {
        var properties = PropertyFilter(p);
        var day = ReportDay(p, "AsOfDate");
        var rows = new List<JsonObject>();
        foreach (var t in Table("Tenants").Values)
        {
            var tid = Int(Get(t, "TenantID"));
            var balance = BalanceOn("Tenants", tid, day);
            if (balance <= 0) continue;
            var lease = Table("Leases").Values.Where(l => Int(Get(l, "TenantID")) == tid && MoveIn(l) <= day).MaxBy(l => MoveIn(l));
            if (lease == null) continue;
            var pid = Int(Get(lease, "PropertyID"));
            if (properties.Count > 0 && !properties.Contains(pid)) continue;
            if (!p.TryGetValue("IsSummary", out _) || Flag(p, "IsSummary")) { rows.Add(AccountRow(t, lease, pid, balance)); continue; }
            foreach (var c in AccountCharges("Tenants", tid).Where(c => !(Day(Get(c, "TransactionDate")) > day) && Dec(Get(c, "Amount")) > Allocated(c)))
            {
                var row = AccountRow(t, lease, pid, balance);
                row["ChargeID"] = Int(Get(c, "ChargeID")); row["TransactionDate"] = Str(Get(c, "TransactionDate"));
                row["Amount"] = Dec(Get(c, "Amount")); row["AmountDue"] = Dec(Get(c, "Amount")) - Allocated(c);
                rows.Add(row);
            }
        }
        return rows;
    }

    // Report 10, as of today, per unit of the properties: Grid1 vacant and not pre-leased, Grid2 the same with an
    // open make-ready; Grid5 vacant and pre-leased (a lease moving in later), Grid7 the same with an open make-ready;
    // Grid4 occupied, on notice and pre-leased; Grid3 occupied, on notice and not pre-leased. Occupied units not on
    // notice are in no grid. todate is the last day of the present status (the move-out date).
    JsonObject UnitAvailability(Dictionary<string, string> p)
    {
        var properties = PropertyFilter(p);
        var today = DateTime.Today;
        var grids = new[] { 1, 2, 3, 4, 5, 7 }.ToDictionary(g => g, _ => new List<JsonObject>());
        foreach (var u in Table("Units").Values.Where(u => properties.Count == 0 || properties.Contains(Int(Get(u, "PropertyID")))))
        {
            var uid = Int(Get(u, "UnitID"));
            var leases = Table("Leases").Values.Where(l => Int(Get(l, "UnitID")) == uid && MoveIn(l) != null).ToList();
            var current = leases.FirstOrDefault(l => LeaseOn(l, today));
            var next = leases.Where(l => MoveIn(l) > today).MinBy(l => MoveIn(l));
            var ready = !Table("MakeReadyPosts").Values.Any(m => Int(Get(m, "UnitID")) == uid && Day(Get(m, "CompletionDate")) == null);
            Table("Properties").TryGetValue(Int(Get(u, "PropertyID")), out var prop);
            var row = new JsonObject
            {
                ["entityid"] = Int(Get(u, "PropertyID")), ["subentityid"] = uid,
                ["shortname"] = prop == null ? null : Str(Get(prop, "ShortName")), ["unitname"] = Str(Get(u, "Name")),
            };
            if (next != null) row["moveindate1"] = IsoDay(MoveIn(next)!.Value);
            int grid;
            if (current == null)
            {
                var moveOut = leases.Select(l => Day(Get(l, "MoveOutDate"))).Where(d => d < today).Max();
                if (moveOut is DateTime mo) { row["moveoutdate"] = IsoDay(mo); row["todate"] = IsoDay(mo); }
                grid = next != null ? (ready ? 5 : 7) : (ready ? 1 : 2);
            }
            else
            {
                var moveOut = Day(Get(current, "MoveOutDate"));
                var expected = Day(Get(current, "ExpectedMoveOutDate"));
                if (moveOut == null && expected == null) continue;
                if (expected is DateTime e) row["ExpectedMoveOutDate"] = IsoDay(e);
                if (moveOut is DateTime m) row["moveoutdate"] = IsoDay(m);
                row["todate"] = IsoDay((moveOut ?? expected)!.Value);
                grid = next != null ? 4 : 3;
            }
            grids[grid].Add(row);
        }
        var result = new JsonObject();
        foreach (var (g, rows) in grids) result["Grid" + g] = ToArray(rows);
        return result;
    }

    // Report 116: per property of the owners in OwnerIDs (as a summary, per owner) the cash on EndDate (payments
    // received less what its bills were paid), less the open payables (bills' unpaid amounts), the security
    // deposits held (the paid part of its charges of a security deposit charge type) and its ReserveAmount, each
    // when its Use... flag is set.
    List<JsonObject> AvailableCash(Dictionary<string, string> p)
    {
        var owners = IdSet(p, "OwnerIDs");
        var day = ReportDay(p, "EndDate");
        var deposits = Table("ChargeTypes").Values.Where(c => Get(c, "IsSecurityDeposit") is JsonValue v && v.TryGetValue<bool>(out var b) && b)
            .Select(c => Int(Get(c, "ChargeTypeID"))).ToHashSet();
        var rows = new List<JsonObject>();
        foreach (var prop in Table("Properties").Values.Where(x => owners.Contains(Int(Get(x, "PrimaryOwnerID")))))
        {
            var pid = Int(Get(prop, "PropertyID"));
            bool Dated(JsonObject x, string field) => Int(Get(x, "PropertyID")) == pid && !(Day(Get(x, field)) > day);
            var bills = Table("Bills").Values.Where(b => Dated(b, "BillDate")).ToList();
            var cash = Table("Payments").Values.Where(x => Dated(x, "TransactionDate")).Sum(x => Dec(Get(x, "Amount")))
                       - bills.Sum(b => Dec(Get(b, "AmountPaid")));
            var payables = bills.Sum(b => Math.Max(0m, Dec(Get(b, "Amount")) - Dec(Get(b, "AmountPaid"))));
            var held = Table("Charges").Values.Where(c => Dated(c, "TransactionDate") && deposits.Contains(Int(Get(c, "ChargeTypeID")))).Sum(Allocated);
            var reserve = Dec(Get(prop, "ReserveAmount"));
            var available = cash - (Flag(p, "UseOpenPayables") ? payables : 0m) - (Flag(p, "UseSecurityDeposits") ? held : 0m) - (Flag(p, "UseReserve") ? reserve : 0m);
            Table("Owners").TryGetValue(Int(Get(prop, "PrimaryOwnerID")), out var owner);
            rows.Add(new JsonObject
            {
                ["OwnerID"] = Int(Get(prop, "PrimaryOwnerID")), ["OwnerName"] = owner == null ? null : EntityName(owner),
                ["PropertyID"] = pid, ["PropertyName"] = Str(Get(prop, "Name")), ["PropertyShortName"] = Str(Get(prop, "ShortName")),
                ["Cash"] = cash, ["OpenPayables"] = payables, ["SecurityDeposits"] = held, ["Reserve"] = reserve, ["AvailableCash"] = available,
            });
        }
        if (!Flag(p, "IsSummary")) return rows;
        return rows.GroupBy(r => Int(r["OwnerID"])).Select(g => new JsonObject
        {
            ["OwnerID"] = g.Key, ["OwnerName"] = Str(g.First()["OwnerName"]),
            ["Cash"] = g.Sum(r => Dec(r["Cash"])), ["OpenPayables"] = g.Sum(r => Dec(r["OpenPayables"])),
            ["SecurityDeposits"] = g.Sum(r => Dec(r["SecurityDeposits"])), ["Reserve"] = g.Sum(r => Dec(r["Reserve"])),
            ["AvailableCash"] = g.Sum(r => Dec(r["AvailableCash"])),
        }).ToList();
    }

    List<string> ReportLines(Dictionary<string, string> p, IEnumerable<JsonObject> rows, JsonObject? grids = null)
    {
        var lines = p.Select(kv => $"{kv.Key}: {kv.Value}").ToList();
        if (p.TryGetValue("InvoiceID", out var inv) && Table("Invoices").TryGetValue(int.Parse(inv), out var invoice))
        {
            lines.Add("");
            lines.AddRange(invoice.Where(kv => kv.Value is JsonValue).Select(kv => $"{kv.Key}: {Str(kv.Value)}"));
            foreach (var d in (Get(invoice, "InvoiceDetails") as JsonArray ?? []).OfType<JsonObject>())
            {
                // A line's amount is what the code sends: UnitCost times Quantity (or an Amount, if one is sent).
                var amount = Get(d, "Amount") != null ? Dec(Get(d, "Amount")) : Dec(Get(d, "UnitCost")) * Dec(Get(d, "Quantity"));
                lines.Add($"  {Str(Get(d, "Comment")) ?? Str(Get(d, "Description"))}  {amount.ToString("0.00", CultureInfo.InvariantCulture)}");
            }
            return lines;
        }
        if (grids != null)
        {
            foreach (var (name, grid) in grids)
                foreach (var r in (grid as JsonArray ?? []).OfType<JsonObject>())
                    lines.Add($"{name}: " + string.Join("  ", r.Select(kv => $"{kv.Key}: {Str(kv.Value)}")));
            return lines;
        }
        foreach (var r in rows)
        {
            lines.Add("");
            lines.Add($"{Str(r["AccountsName"])}  {Str(r["EntitiesShortName"])} {Str(r["SubEntitiesName"])}");
            foreach (var c in AccountCharges("Tenants", Int(r["AccountsAccountID"])))
                lines.Add($"  {Str(Get(c, "TransactionDate"))}  {Str(Get(c, "Comment")) ?? Str(Get(c, "Description"))}  {Dec(Get(c, "Amount")).ToString("0.00", CultureInfo.InvariantCulture)}");
            lines.Add($"  Balance: {Dec(r["Balance"]).ToString("0.00", CultureInfo.InvariantCulture)}");
        }
        return lines;
    }

    IResult RunReport(HttpRequest req, int reportId, bool separate, Options o, JsonNode? body)
    {
        if (!Table("Reports").TryGetValue(reportId, out var report)) return NotFound("Reports", reportId);
        // A report run without GetOptions answers JSON: the callers that send none (rent roll, unit availability) parse it.
        var getOptions = o.Query.TryGetValue("GetOptions", out var g) ? g : "ReturnJSONStream";
        var p = ReportParameters(o, body);
        var title = Str(Get(report, "Name")) ?? $"Report {reportId}";
        var rows = Grid(p);
        if (separate)
        {
            var urls = new JsonArray();
            foreach (var group in rows.GroupBy(r => Int(r["AccountsAccountID"])))
            {
                var fileName = $"{title} {group.Key}.pdf";
                var fid = StoreFile(fileName, Pdf.Render([(title, ReportLines(p, group))]), "application/pdf");
                urls.Add(new JsonObject
                {
                    ["Separator"] = "Tenant", ["Description"] = Str(group.First()["AccountsName"]),
                    ["FileLinks"] = new JsonArray(new JsonObject
                    {
                        ["Token"] = fid.ToString(CultureInfo.InvariantCulture), ["FileName"] = fileName, ["ExportType"] = 1,
                        ["URL"] = FileJson(req, fid)["DownloadURL"]!.GetValue<string>(), ["EntityType"] = 1,
                        ["EntityKeyID"] = group.Key, ["OriginalEntityKeyID"] = group.Key, ["ReportSeparationTrackingID"] = fid,
                        ["IsOwnerBatchOverridden"] = false, ["ReportSeparationType"] = 1, ["OriginalReportSeparationType"] = 1,
                    }),
                });
            }
            return JsonOut(new JsonObject { ["ReportID"] = reportId, ["ReportName"] = title, ["URLs"] = urls });
        }
        var grids = ReportGrids(reportId, p, rows);
        if (getOptions.Equals("ReturnJSONStream", IC)) return JsonOut(grids);
        var pdf = Pdf.Render([(title, ReportLines(p, rows, SystemReports.ContainsKey(reportId) ? grids : null))]);
        if (getOptions.Equals("ReturnPDFUrl", IC))
            return JsonOut(JsonValue.Create(FileJson(req, StoreFile($"{title}.pdf", pdf, "application/pdf"))["DownloadURL"]!.GetValue<string>()));
        return Results.File(pdf, "application/pdf", $"{title}.pdf");
    }

    // ---------------------------------------------------------------- PDF

    static class Pdf
    {
        static readonly object FontGate = new();

        /// <summary>
        /// Every letter and report is drawn as a title followed by plain text lines in one font,
        /// with long lines cut every 95 characters, unlike Rent Manager, which produces its reports
        /// and letters with their own layouts.
        /// </summary>
        public static byte[] Render(IEnumerable<(string Title, List<string> Lines)> documents)
        {
            lock (FontGate) GlobalFontSettings.FontResolver ??= new SystemFontResolver();
            using var doc = new PdfDocument();
            var titleFont = new XFont("Sans", 14, XFontStyleEx.Bold);
            var font = new XFont("Sans", 10);
            foreach (var (title, lines) in documents)
            {
                var page = doc.AddPage();
                page.Size = PdfSharp.PageSize.Letter; // Rent Manager prints US Letter (PDFsharp's default is A4)
                var gfx = XGraphics.FromPdfPage(page);
                double y = 60;
                gfx.DrawString(title, titleFont, XBrushes.Black, new XPoint(50, y));
                y += 28;
                foreach (var line in lines.SelectMany(l => Wrap(l, 95)))
                {
                    if (y > page.Height.Point - 50)
                    {
                        gfx.Dispose();
                        page = doc.AddPage();
                        page.Size = PdfSharp.PageSize.Letter;
                        gfx = XGraphics.FromPdfPage(page);
                        y = 60;
                    }
                    gfx.DrawString(line, font, XBrushes.Black, new XPoint(50, y));
                    y += 14;
                }
                gfx.Dispose();
            }
            using var ms = new MemoryStream();
            doc.Save(ms);
            return ms.ToArray();
        }

        static IEnumerable<string> Wrap(string line, int width)
        {
            if (line.Length <= width) { yield return line; yield break; }
            for (int i = 0; i < line.Length; i += width) yield return line.Substring(i, Math.Min(width, line.Length - i));
        }
    }

    // Every family resolves to one sans font from the system's font packages (fonts-liberation or fonts-dejavu-core).
    sealed class SystemFontResolver : IFontResolver
    {
        static readonly string[] Candidates =
        [
            "/usr/share/fonts/truetype/liberation/LiberationSans-Regular.ttf",
            "/usr/share/fonts/truetype/liberation2/LiberationSans-Regular.ttf",
            "/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf",
        ];

        static readonly Lazy<byte[]> Font = new(() =>
        {
            var path = Candidates.FirstOrDefault(File.Exists)
                ?? (Directory.Exists("/usr/share/fonts") ? Directory.EnumerateFiles("/usr/share/fonts", "*.ttf", SearchOption.AllDirectories).FirstOrDefault() : null)
                ?? throw new InvalidOperationException("No TrueType font under /usr/share/fonts: install fonts-liberation.");
            return File.ReadAllBytes(path);
        });

        public FontResolverInfo ResolveTypeface(string familyName, bool isBold, bool isItalic) =>
            new("rm-sans", isBold, isItalic);

        public byte[] GetFont(string faceName) => Font.Value;
    }
}
