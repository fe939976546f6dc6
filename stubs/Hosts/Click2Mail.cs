// Stands in for the Click2Mail mail house: its REST API (RestURL + "/molpro/...", Basic auth, XML replies) and its batch
// API ("/v1/batches", also served under "/molpro/batches"). A plain in-memory mail house: it stores the documents,
// address lists, projects, jobs and batches sent to it, standardises addresses, prices jobs from the page count, mail
// class and recipients with the rate table in the settings, makes an IMB (and for certified mail an IMPB) number per
// mail piece on submit, and renders proofs and return receipts as PDFs (PDFsharp) from what was submitted.
// Settings (section "Click2Mail"): Prefix, Accounts (user name -> password), MailerId, ProductionLocation,
// ProductionDays, FontRegular, FontBold, Rates:*.
using System.Collections.Concurrent;
using System.Globalization;
using System.IO.Compression;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using PdfSharp.Drawing;
using PdfSharp.Fonts;
using PdfSharp.Pdf;
using PdfSharp.Pdf.IO;

public static class Click2MailHost
{
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    /// <summary>
    /// The whole store lives in static dictionaries in process memory, so it is shared by all
    /// callers of this host and is empty after each restart. The real Click2Mail keeps its
    /// accounts' documents, lists, jobs and batches on its own side.
    /// </summary>
    static readonly ConcurrentDictionary<int, C2mDocument> Documents = new();
    static readonly ConcurrentDictionary<int, C2mAddressList> AddressLists = new();
    static readonly ConcurrentDictionary<int, C2mJob> Jobs = new();
    static readonly ConcurrentDictionary<int, C2mProject> Projects = new();
    static readonly ConcurrentDictionary<int, C2mBatch> Batches = new();
    static int _nextId = 1000;
    static long _nextSerial;
    static IConfigurationSection _cfg = null!;

    static int NextId() => Interlocked.Increment(ref _nextId);

    public static void MapClick2Mail(this WebApplication app)
    {
        _cfg = app.Configuration.GetSection("Click2Mail");
        C2mFonts.Register(_cfg);
        var prefix = _cfg["Prefix"] ?? "/click2mail";
        var mol = app.MapGroup(prefix + "/molpro");

        mol.MapPost("/documents", (Func<HttpContext, Task<IResult>>)CreateDocument);
        mol.MapPost("/addressLists", (Func<HttpContext, Task<IResult>>)CreateAddressList);
        mol.MapGet("/addressLists", SearchAddressLists);
        mol.MapGet("/addressLists/info", AddressListInfo);
        mol.MapPost("/projects", CreateProject);
        mol.MapGet("/projects", ListProjects);
        mol.MapGet("/projects/jobs", ProjectJobs);
        mol.MapGet("/costEstimate", CostEstimate);
        mol.MapPost("/jobs", CreateJob);
        mol.MapGet("/jobs/appSignature", JobsForAppSignature);
        mol.MapGet("/jobs/info/{id:int}", JobInfo);
        mol.MapPost("/jobs/{id:int}/submit", SubmitJob);
        mol.MapGet("/jobs/{id:int}/cost", JobCost);
        mol.MapGet("/jobs/{id:int}/tracking", JobTracking);
        mol.MapPost("/jobs/{id:int}/proof", JobProof);
        mol.MapGet("/jobs/{id:int}/proof/{token}.pdf", JobProofPdf);
        mol.MapGet("/jobs/{id:int}/returnReceipt", JobReturnReceipt);
        // The client sends its "delete" calls as POST; DELETE is taken too.
        mol.MapMethods("/jobs/{id:int}/delete", ["POST", "DELETE"], DeleteJob);
        mol.MapMethods("/jobs/{id:int}/cancel", ["POST", "DELETE"], CancelJob);

        foreach (var batchRoot in new[] { prefix + "/v1/batches", prefix + "/molpro/batches" })
        {
            var b = app.MapGroup(batchRoot);
            b.MapPost("", CreateBatch);
            b.MapPut("/{id:int}", UploadToBatch);
            b.MapPost("/{id:int}", SubmitBatch);
            b.MapGet("/{id:int}", BatchStatus);
        }
    }

    // ---------------------------------------------------------------- replies

    static IResult Xml(XElement root, int status = 200)
    {
        var doc = new XDocument(new XDeclaration("1.0", "UTF-8", "yes"), root);
        var text = doc.Declaration + doc.ToString(SaveOptions.DisableFormatting);
        return Results.Text(text, "application/xml", Encoding.UTF8, status);
    }

    // Click2Mail answers errors in the shape of the resource asked for: its root element with status 9 and a description.
    static IResult Error(string root, int httpStatus, string description, int c2mStatus = 9) =>
        Xml(new XElement(root, new XElement("status", c2mStatus), new XElement("description", description)), httpStatus);

    static string? User(HttpContext ctx)
    {
        var header = ctx.Request.Headers.Authorization.ToString();
        if (!header.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase)) return null;
        string pair;
        try { pair = Encoding.UTF8.GetString(Convert.FromBase64String(header[6..].Trim())); }
        catch (FormatException) { return null; }
        var colon = pair.IndexOf(':');
        if (colon < 0) return null;
        var user = pair[..colon];
        // The only accounts are the user name and password pairs in the Accounts settings,
        // compared as plain text. The real service checks the accounts registered with it.
        var expected = _cfg.GetSection("Accounts")[user];
        return expected != null && expected == pair[(colon + 1)..] ? user : null;
    }

    static IResult Unauthorized(string root) => Error(root, 401, "Authentication failed: invalid user name or password");

    static string Q(HttpContext ctx, string name) => ctx.Request.Query[name].ToString();

    static string Stamp(DateTime utc) => utc.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'", Inv);

    static string Money(decimal d) => Math.Round(d, 2, MidpointRounding.AwayFromZero).ToString("0.00", Inv);

    // ---------------------------------------------------------------- documents

    static async Task<IResult> CreateDocument(HttpContext ctx)
    {
        var user = User(ctx);
        if (user == null) return Unauthorized("document");
        var body = await ReadBody(ctx);
        var parts = Multipart.Parse(ctx.Request.ContentType, body);
        if (parts == null) return Error("document", 400, "Request must be multipart/form-data");
        parts.Fields.TryGetValue("documentName", out var name);
        parts.Fields.TryGetValue("documentClass", out var docClass);
        parts.Fields.TryGetValue("documentFormat", out var format);
        if (string.IsNullOrEmpty(name) || string.IsNullOrEmpty(docClass) || string.IsNullOrEmpty(format) || parts.File == null)
            return Error("document", 400, "One of the required parameters is missing.");
        if (!format.Equals("pdf", StringComparison.OrdinalIgnoreCase))
            return Error("document", 400, $"Unsupported documentFormat {format}");
        if (!C2mPdf.TryRead(parts.File, out var sizes))
            return Error("document", 400, "The file is not a readable PDF document");
        var wanted = ClassDimensions(docClass);
        if (wanted != null && sizes.Any(s => !Fits(s, wanted.Value)))
            return Error("document", 400, $"Document Dimensions outside of range for {docClass}", 2);

        var doc = new C2mDocument(NextId(), user, name, docClass, format.ToLowerInvariant(), parts.File, sizes.Count, DateTime.UtcNow);
        Documents[doc.Id] = doc;
        return Xml(new XElement("document",
            new XElement("id", doc.Id), new XElement("status", 0), new XElement("description", "Success"),
            new XElement("documentName", doc.Name), new XElement("documentClass", doc.DocumentClass),
            new XElement("documentFormat", doc.Format), new XElement("pages", doc.Pages)), 201);
    }

    // "Letter 8.5 x 11" -> 8.5 by 11 inches; a class without a size is not checked.
    static (double W, double H)? ClassDimensions(string docClass)
    {
        var m = Regex.Match(docClass, @"(\d+(?:\.\d+)?)\s*[xX]\s*(\d+(?:\.\d+)?)");
        if (!m.Success) return null;
        return (double.Parse(m.Groups[1].Value, Inv) * 72, double.Parse(m.Groups[2].Value, Inv) * 72);
    }

    static bool Fits((double W, double H) page, (double W, double H) wanted)
    {
        const double tolerance = 0.25 * 72;
        bool Near(double a, double b) => Math.Abs(a - b) <= tolerance;
        return (Near(page.W, wanted.W) && Near(page.H, wanted.H)) || (Near(page.W, wanted.H) && Near(page.H, wanted.W));
    }

    static async Task<byte[]> ReadBody(HttpContext ctx)
    {
        using var ms = new MemoryStream();
        await ctx.Request.Body.CopyToAsync(ms);
        return ms.ToArray();
    }

    // ---------------------------------------------------------------- address lists

    static async Task<IResult> CreateAddressList(HttpContext ctx)
    {
        var user = User(ctx);
        if (user == null) return Unauthorized("addressList");
        XElement root;
        try { root = XElement.Parse(Encoding.UTF8.GetString(await ReadBody(ctx))); }
        catch (Exception ex) { return Error("addressList", 400, "Invalid input data. " + ex.Message); }
        var name = Child(root, "addressListName");
        var addressesNode = root.Elements().FirstOrDefault(e => Is(e, "addresses"));
        if (string.IsNullOrEmpty(name) || addressesNode == null || !addressesNode.Elements().Any())
            return Error("addressList", 400, "Invalid input data. addressListName and at least one address are required.");
        var mapping = int.TryParse(Child(root, "addressMappingId"), out var mid) ? mid : 2;
        var addresses = addressesNode.Elements().Select(ReadAddress).ToList();
        var list = new C2mAddressList(NextId(), user, name, mapping, addresses, DateTime.UtcNow);
        AddressLists[list.Id] = list;
        return Xml(new XElement("addressList",
            new XElement("id", list.Id), new XElement("status", 3), new XElement("description", "CASS Standardized"),
            new XElement("addressListName", list.Name), new XElement("addressMappingId", list.MappingId),
            new XElement("addresses", list.Addresses.Select(a => AddressXml(a, false)))), 201);
    }

    static bool Is(XElement e, string name) => e.Name.LocalName.Equals(name, StringComparison.OrdinalIgnoreCase);

    static string Child(XElement e, params string[] names)
    {
        foreach (var n in names)
        {
            var c = e.Elements().FirstOrDefault(x => Is(x, n));
            if (c != null) return c.Value.Trim();
        }
        return "";
    }

    // Reads one address in any of the layouts the client writes (First_name/Last_name, Firstname/Lastname or name;
    // zip, Zip or postalCode) and standardises it: trimmed, upper case, mailable only with street, city, state and ZIP.
    static C2mAddress ReadAddress(XElement e)
    {
        var name = Child(e, "name");
        if (name.Length == 0)
            name = string.Join(" ", new[] { Child(e, "First_name", "Firstname", "firstName"), Child(e, "Last_name", "Lastname", "lastName") }.Where(s => s.Length > 0));
        var country = Child(e, "country", "Country_non-US");
        return Standardise(name, Child(e, "organization"), Child(e, "address1"), Child(e, "address2"), Child(e, "address3"),
            Child(e, "city"), Child(e, "state"), Child(e, "zip", "postalCode", "Postalcode"), country);
    }

    /// <summary>
    /// Standardisation here only collapses spaces, upper-cases the fields, reformats the ZIP and
    /// flags missing parts. No street, city or ZIP is corrected or checked against any address
    /// data, unlike CASS standardisation, even though every list is answered as CASS Standardized.
    /// </summary>
    static C2mAddress Standardise(string name, string org, string a1, string a2, string a3, string city, string state, string zip, string country)
    {
        string U(string s) => Regex.Replace(s.Trim(), @"\s+", " ").ToUpperInvariant();
        var c = U(country);
        var international = c.Length > 0 && c is not ("US" or "USA" or "UNITED STATES" or "UNITED STATES OF AMERICA");
        var digits = Regex.Replace(zip, @"[^0-9]", "");
        var zipOk = digits.Length is 5 or 9;
        var stateOk = Regex.IsMatch(state.Trim(), "^[A-Za-z]{2}$");
        var street = U(a1).Length > 0 ? U(a1) : U(a2);
        string message;
        bool nonMailable;
        if (international)
        {
            nonMailable = street.Length == 0 || U(city).Length == 0;
            message = nonMailable ? "Incomplete international address" : "International address";
        }
        else
        {
            nonMailable = street.Length == 0 || U(city).Length == 0 || !stateOk || !zipOk;
            message = nonMailable
                ? "Address could not be standardized: " + string.Join(", ", new[] { street.Length == 0 ? "no street" : null, U(city).Length == 0 ? "no city" : null, !stateOk ? "no valid state" : null, !zipOk ? "no valid ZIP" : null }.Where(s => s != null))
                : "Address standardized";
        }
        var zipOut = international ? zip.Trim() : digits.Length == 9 ? digits[..5] + "-" + digits[5..] : digits;
        return new C2mAddress(U(name), U(org), U(a1), U(a2), U(a3), U(city), U(state), zipOut, international ? c : "UNITED STATES",
            !international && !nonMailable, international, nonMailable, message);
    }

    static XElement AddressXml(C2mAddress a, bool withFlags)
    {
        var e = new XElement("address",
            new XElement("name", a.Name), new XElement("organization", a.Organization),
            new XElement("address1", a.Address1), new XElement("address2", a.Address2), new XElement("address3", a.Address3),
            new XElement("city", a.City), new XElement("state", a.State), new XElement("postalCode", a.Zip),
            new XElement("country", a.Country));
        if (withFlags)
            e.Add(new XElement("fineCorrectionMessage", a.Message), new XElement("coarseCorrectionMessage", a.Message),
                new XElement("standard", a.Standard ? "true" : "false"), new XElement("international", a.International ? "true" : "false"),
                new XElement("nonMailable", a.NonMailable ? "true" : "false"));
        return e;
    }

    // GET /addressLists?numberOfLists=&offset=&searchkey= : the caller's lists whose name holds the key (exact names
    // first, newest first), paged by numberOfLists (0 or less: all) and offset.
    static IResult SearchAddressLists(HttpContext ctx)
    {
        var user = User(ctx);
        if (user == null) return Unauthorized("addressLists");
        var key = Q(ctx, "searchkey");
        var found = AddressLists.Values.Where(l => l.Owner == user && l.Name.Contains(key, StringComparison.OrdinalIgnoreCase))
            .OrderByDescending(l => l.Name.Equals(key, StringComparison.OrdinalIgnoreCase)).ThenByDescending(l => l.Id).ToList();
        var offset = int.TryParse(Q(ctx, "offset"), out var o) && o > 0 ? o : 0;
        var count = int.TryParse(Q(ctx, "numberOfLists"), out var n) && n > 0 ? n : int.MaxValue;
        var page = found.Skip(offset).Take(count).ToList();
        return Xml(new XElement("addressLists",
            new XElement("status", 0), new XElement("count", found.Count),
            new XElement("lists", page.Select(l => new XElement("list",
                new XElement("name", l.Name), new XElement("id", l.Id), new XElement("lastUpdated", Stamp(l.Updated)),
                new XElement("mappingId", l.MappingId),
                new XElement("statistics",
                    new XElement("total", l.Addresses.Count),
                    new XElement("standard", l.Addresses.Count(a => a.Standard)),
                    new XElement("nonstandard", l.Addresses.Count(a => !a.Standard && !a.International && !a.NonMailable)),
                    new XElement("international", l.Addresses.Count(a => a.International)),
                    new XElement("guaranteedDelivery", l.Addresses.Count(a => !a.NonMailable)),
                    new XElement("notGuaranteedDelivery", l.Addresses.Count(a => a.NonMailable)),
                    new XElement("noService", 0),
                    new XElement("nonmailable", l.Addresses.Count(a => a.NonMailable))))))));
    }

    // GET /addressLists/info?baseAddressListId=&addressType= : the list's addresses with their standardisation result.
    static IResult AddressListInfo(HttpContext ctx)
    {
        var user = User(ctx);
        if (user == null) return Unauthorized("addresses");
        if (!int.TryParse(Q(ctx, "baseAddressListId"), out var id) || !AddressLists.TryGetValue(id, out var list) || list.Owner != user)
            return Error("addresses", 404, $"Address list {Q(ctx, "baseAddressListId")} not found");
        var type = Q(ctx, "addressType").ToLowerInvariant();
        var items = list.Addresses.Where(a => type switch
        {
            "" => true,
            "standard" => a.Standard,
            "international" => a.International,
            "nonmailable" => a.NonMailable,
            "nonstandard" => !a.Standard && !a.International && !a.NonMailable,
            _ => true,
        });
        return Xml(new XElement("addresses", new XElement("status", 0), new XElement("id", list.Id),
            new XElement("name", list.Name), items.Select(a => AddressXml(a, true))));
    }

    // ---------------------------------------------------------------- projects

    static IResult CreateProject(HttpContext ctx)
    {
        var user = User(ctx);
        if (user == null) return Unauthorized("project");
        var name = Q(ctx, "projectName");
        if (name.Length == 0) return Error("project", 400, "projectName is required");
        if (Projects.Values.Any(p => p.Owner == user && p.Name == name)) return Error("project", 400, $"Project {name} already exists");
        var p = new C2mProject(NextId(), user, name, DateTime.UtcNow);
        Projects[p.Id] = p;
        return Xml(new XElement("project", new XElement("id", p.Id), new XElement("status", 0),
            new XElement("description", "Project created"), new XElement("name", p.Name)), 201);
    }

    static IResult ListProjects(HttpContext ctx)
    {
        var user = User(ctx);
        if (user == null) return Unauthorized("projects");
        var offset = int.TryParse(Q(ctx, "offset"), out var o) && o > 0 ? o : 0;
        var count = int.TryParse(Q(ctx, "numberOfProjects"), out var n) && n > 0 ? n : int.MaxValue;
        var list = Projects.Values.Where(p => p.Owner == user).OrderBy(p => p.Id).Skip(offset).Take(count);
        return Xml(new XElement("projects", new XElement("status", 0), new XElement("projectList",
            list.Select(p => new XElement("project", new XElement("id", p.Id), new XElement("name", p.Name),
                new XElement("updated", Stamp(JobsOf(p).Select(j => j.Updated).DefaultIfEmpty(p.Created).Max())),
                new XElement("jobsInProject", JobsOf(p).Count()))))));
    }

    static IEnumerable<C2mJob> JobsOf(C2mProject p) => Jobs.Values.Where(j => j.Owner == p.Owner && j.ProjectId == p.Id);

    static IResult ProjectJobs(HttpContext ctx)
    {
        var user = User(ctx);
        if (user == null) return Unauthorized("project");
        var name = Q(ctx, "projectName");
        var project = Projects.Values.FirstOrDefault(p => p.Owner == user && p.Name == name);
        if (project == null) return Error("project", 404, $"Project {name} not found");
        var jobs = Page(ctx, JobsOf(project).OrderBy(j => j.Id));
        return Xml(new XElement("project", new XElement("status", 0), new XElement("name", project.Name),
            new XElement("jobs", jobs.Select(j => JobXml(j, includeStatus: false)))));
    }

    static IEnumerable<C2mJob> Page(HttpContext ctx, IEnumerable<C2mJob> jobs)
    {
        var offset = int.TryParse(Q(ctx, "offset"), out var o) && o > 0 ? o : 0;
        var count = int.TryParse(Q(ctx, "numberOfJobs"), out var n) && n > 0 ? n : int.MaxValue;
        return jobs.Skip(offset).Take(count);
    }

    // ---------------------------------------------------------------- prices

    record PieceOptions(string MailClass, string Color, string PrintOption, bool Enclosure);

    /// <summary>
    /// Prices come from the Rates settings, and a missing or unreadable rate counts as the
    /// fallback, which is 0 unless given. The real service prices jobs from its own rates.
    /// </summary>
    static decimal Rate(string key, decimal fallback = 0m) =>
        decimal.TryParse(_cfg[$"Rates:{key}"], NumberStyles.Number, Inv, out var d) ? d : fallback;

    static bool IsCertified(string mailClass) => mailClass.Contains("Certified", StringComparison.OrdinalIgnoreCase);

    // Postage for the base class of the mail class ("First Class Certified" -> "First Class"), or null when the rate table
    // has no such class.
    static decimal? BasePostage(string mailClass)
    {
        var baseClass = Regex.Replace(mailClass, "certified", "", RegexOptions.IgnoreCase).Trim();
        foreach (var c in _cfg.GetSection("Rates:Postage").GetChildren())
            if (c.Key.Equals(baseClass, StringComparison.OrdinalIgnoreCase) && decimal.TryParse(c.Value, NumberStyles.Number, Inv, out var d))
                return d;
        return null;
    }

    // Price of one domestic standard piece: production by page (colour or black and white), postage by weight (sheets,
    // two pages a sheet when printed on both sides) and class, the certified fee.
    static decimal PieceCost(int pages, PieceOptions o, bool withPostage = true)
    {
        var color = o.Color.Contains("color", StringComparison.OrdinalIgnoreCase) && !o.Color.Contains("black", StringComparison.OrdinalIgnoreCase);
        var duplex = Regex.IsMatch(o.PrintOption, "two|both|duplex", RegexOptions.IgnoreCase);
        var sheets = duplex ? (pages + 1) / 2 : pages;
        var production = Rate("BasePerPiece") + pages * (color ? Rate("PerPageColor") : Rate("PerPageBlackAndWhite"));
        if (!withPostage) return production;
        var sheetsPerOunce = Math.Max(1, (int)Rate("SheetsPerOunce", 4));
        var ounces = 1 + Math.Max(0, sheets - 1) / sheetsPerOunce;
        var postage = (BasePostage(o.MailClass) ?? 0m) + (ounces - 1) * Rate("PostagePerExtraOunce");
        return production + postage + (IsCertified(o.MailClass) ? Rate("CertifiedFee") : 0m);
    }

    static XElement CostLine(string name, int quantity, decimal unit) =>
        new(name, new XElement("quantity", quantity), new XElement("unitCost", Money(unit)), new XElement("subtotal", Money(quantity * unit)));

    // GET /costEstimate?documentClass=&layout=&...&quantity=&nonStandardQuantity=&internationalQuantity=&numberOfPages=
    // &paymentType=[&enclosure=]. The reply's root holds status, description, then the four cost lines the client sums
    // (standard, non-standard, international, enclosure), each ending with its subtotal, then the total.
    static IResult CostEstimate(HttpContext ctx)
    {
        var user = User(ctx);
        if (user == null) return Unauthorized("costEstimate");
        var mailClass = Q(ctx, "mailClass");
        if (!int.TryParse(Q(ctx, "numberOfPages"), out var pages) || pages < 1)
            return Error("costEstimate", 400, "numberOfPages must be a positive number");
        int.TryParse(Q(ctx, "quantity"), out var quantity);
        int.TryParse(Q(ctx, "nonStandardQuantity"), out var nonStandard);
        int.TryParse(Q(ctx, "internationalQuantity"), out var international);
        if (quantity < 0 || nonStandard < 0 || international < 0 || quantity + nonStandard + international == 0)
            return Error("costEstimate", 400, "At least one piece must be priced");
        foreach (var p in new[] { "documentClass", "layout", "productionTime", "color", "paperType", "printOption", "mailClass" })
            if (Q(ctx, p).Length == 0) return Error("costEstimate", 400, $"{p} is required");
        if (BasePostage(mailClass) == null) return Error("costEstimate", 400, $"Invalid mailClass {mailClass}");
        var enclosure = Q(ctx, "enclosure").Length > 0;
        var o = new PieceOptions(mailClass, Q(ctx, "color"), Q(ctx, "printOption"), enclosure);
        var standardUnit = PieceCost(pages, o);
        var nonStandardUnit = standardUnit + Rate("NonStandardSurcharge");
        var internationalUnit = PieceCost(pages, o, withPostage: false) + Rate("InternationalPostage");
        var pieces = quantity + nonStandard + international;
        var total = quantity * standardUnit + nonStandard * nonStandardUnit + international * internationalUnit
                    + (enclosure ? pieces * Rate("EnclosurePerPiece") : 0m);
        return Xml(new XElement("costEstimate",
            new XElement("status", 0), new XElement("description", "Success"),
            CostLine("standardCost", quantity, standardUnit),
            CostLine("nonStandardCost", nonStandard, nonStandardUnit),
            CostLine("internationalCost", international, internationalUnit),
            CostLine("enclosureCost", enclosure ? pieces : 0, enclosure ? Rate("EnclosurePerPiece") : 0m),
            new XElement("totalCost", Money(total)),
            new XElement("paymentType", Q(ctx, "paymentType"))));
    }

    static decimal JobCostOf(C2mJob j)
    {
        var o = new PieceOptions(j.MailClass, j.Color, j.PrintOption, j.Enclosure.Length > 0);
        var pieces = j.Pieces.Count > 0 ? j.Pieces.Select(p => p.Address) : AddressLists[j.AddressId].Addresses;
        return pieces.Sum(a => a.International ? PieceCost(j.Pages, o, withPostage: false) + Rate("InternationalPostage") : PieceCost(j.Pages, o)
                               + (o.Enclosure ? Rate("EnclosurePerPiece") : 0m));
    }

    // ---------------------------------------------------------------- jobs

    static readonly string[] JobOptions = ["documentClass", "layout", "productionTime", "envelope", "color", "paperType", "printOption", "mailClass"];

    // POST /jobs with the form in the query string (documentClass ... mailClass, enclosure, documentId, addressId,
    // projectId, rtn*, appSignature): a draft job.
    static IResult CreateJob(HttpContext ctx)
    {
        var user = User(ctx);
        if (user == null) return Unauthorized("job");
        string F(string name) => ctx.Request.Query.ContainsKey(name) ? Q(ctx, name)
            : ctx.Request.HasFormContentType ? ctx.Request.Form[name].ToString() : "";
        foreach (var p in JobOptions.Where(p => p != "envelope"))
            if (F(p).Length == 0) return Error("job", 400, $"One of the required parameters is missing: {p}");
        if (BasePostage(F("mailClass")) == null) return Error("job", 400, $"Invalid mailClass {F("mailClass")}");
        if (!int.TryParse(F("documentId"), out var docId) || !Documents.TryGetValue(docId, out var doc) || doc.Owner != user)
            return Error("job", 400, $"Invalid documentId {F("documentId")}");
        if (!int.TryParse(F("addressId"), out var listId) || !AddressLists.TryGetValue(listId, out var list) || list.Owner != user)
            return Error("job", 400, $"Invalid addressId {F("addressId")}");
        int.TryParse(F("projectId"), out var projectId);
        if (projectId > 0 && (!Projects.TryGetValue(projectId, out var project) || project.Owner != user))
            return Error("job", 400, $"Invalid projectId {projectId}");
        var now = DateTime.UtcNow;
        var job = new C2mJob
        {
            Id = NextId(), Owner = user, DocumentId = doc.Id, AddressId = list.Id, ProjectId = projectId,
            DocumentClass = F("documentClass"), Layout = F("layout"), ProductionTime = F("productionTime"), Envelope = F("envelope"),
            Color = F("color"), PaperType = F("paperType"), PrintOption = F("printOption"), MailClass = F("mailClass"),
            Enclosure = F("enclosure"), AppSignature = F("appSignature"), Pages = doc.Pages, Pdf = doc.Pdf,
            DocumentName = doc.Name, AddressListName = list.Name,
            ReturnAddress = [F("rtnName"), F("rtnOrganization"), F("rtnaddress1"), F("rtnaddress2"), F("rtnCity"), F("rtnState"), F("rtnZip")],
            Created = now, Updated = now,
        };
        Jobs[job.Id] = job;
        return Xml(JobReply(job, "Job created"), 201);
    }

    static XElement JobReply(C2mJob j, string description) =>
        new("job", new XElement("id", j.Id), new XElement("status", 0), new XElement("description", description),
            new XElement("statusUrl", ""), new XElement("cost", Money(j.Cost ?? JobCostOf(j))), new XElement("jobStatus", JobStatus(j)));

    static C2mJob? FindJob(HttpContext ctx, string user, int id) =>
        Jobs.TryGetValue(id, out var j) && j.Owner == user ? j : null;

    static IResult NoJob(int id) => Error("job", 404, $"Job {id} not found");

    // Job status codes as the client lists them: 0 draft, 9 in production, 11 handed to USPS, 50 cancelled.
    static string JobStatus(C2mJob j) =>
        j.Cancelled ? "50" : j.Submitted == null ? "0" : DateTime.UtcNow >= j.MailingDate ? "11" : "9";

    static int ProductionDays(string productionTime)
    {
        var specific = _cfg[$"ProductionDays:{productionTime}"];
        if (int.TryParse(specific, out var d)) return d;
        return int.TryParse(_cfg["ProductionDays:Default"], out var def) ? def : 1;
    }

    static DateTime AddBusinessDays(DateTime start, int days)
    {
        var d = start;
        while (days > 0)
        {
            d = d.AddDays(1);
            if (d.DayOfWeek is not (DayOfWeek.Saturday or DayOfWeek.Sunday)) days--;
        }
        return d;
    }

    // POST /jobs/{id}/submit?billingType= : prices and releases the draft: one mail piece per address, each with its
    // IMB and, for certified mail, IMPB number. A list with an unmailable address is refused as Click2Mail does.
    static IResult SubmitJob(HttpContext ctx, int id)
    {
        var user = User(ctx);
        if (user == null) return Unauthorized("job");
        var job = FindJob(ctx, user, id);
        if (job == null) return NoJob(id);
        var billing = Q(ctx, "billingType");
        if (billing.Length == 0) return Error("job", 400, "billingType is required");
        lock (job)
        {
            if (job.Cancelled || job.Submitted != null) return Error("job", 400, $"Job {id} is not a draft and cannot be submitted");
            var list = AddressLists[job.AddressId];
            var bad = list.Addresses.Where(a => a.NonMailable).ToList();
            if (bad.Count > 0)
                return Error("job", 500, $"Your list contains unmailable addresses: {string.Join("; ", bad.Select(a => $"{a.Name} ({a.Message})"))}");
            Release(job, list.Addresses, billing);
        }
        return Xml(JobReply(job, "Job submitted"), 201);
    }

    static void Release(C2mJob job, IEnumerable<C2mAddress> addresses, string billing)
    {
        var now = DateTime.UtcNow;
        // IMB service type: 270 for marketing (Standard) mail, 300 for First-Class.
        var serviceType = Regex.IsMatch(job.MailClass, "standard|marketing", RegexOptions.IgnoreCase) ? "270" : "300";
        job.Pieces = addresses.Select(a => new C2mPiece(a, Imb(a, serviceType), IsCertified(job.MailClass) ? Impb() : null)).ToList();
        // The billing type is only stored. Nothing is charged to any account, unlike a real
        // submit, which bills the job.
        job.BillingType = billing;
        job.Submitted = now;
        // Nothing is printed or mailed. The job counts as in production until this computed date
        // passes on the clock and as handed to USPS afterwards. The real service changes status as
        // the mail is actually produced and mailed.
        job.MailingDate = AddBusinessDays(now, ProductionDays(job.ProductionTime));
        job.Cost = JobCostOf(job);
        job.Invoice = (700000000L + job.Id).ToString(Inv);
        job.Updated = now;
    }

    // IMB: barcode id, service type, mailer id, serial and the ZIP routing code.
    static string Imb(C2mAddress a, string serviceType)
    {
        var serial = Interlocked.Increment(ref _nextSerial);
        var routing = Regex.Replace(a.Zip, "[^0-9]", "");
        return "00" + serviceType + MailerId() + serial.ToString("D9", Inv) + routing;
    }

    // IMPB: channel, certified service type, mailer id, serial and a mod-10 check digit (weights 3 and 1).
    static string Impb()
    {
        var serial = Interlocked.Increment(ref _nextSerial);
        var body = "94" + "071" + MailerId() + serial.ToString("D10", Inv);
        var sum = 0;
        for (var i = 0; i < body.Length; i++)
            sum += (body[body.Length - 1 - i] - '0') * (i % 2 == 0 ? 3 : 1);
        return body + ((10 - sum % 10) % 10).ToString(Inv);
    }

    static string MailerId() => (_cfg["MailerId"] ?? "000000").PadLeft(6, '0')[..6];

    static IResult JobCost(HttpContext ctx, int id)
    {
        var user = User(ctx);
        if (user == null) return Unauthorized("job");
        var job = FindJob(ctx, user, id);
        if (job == null) return NoJob(id);
        var reply = JobReply(job, "Success");
        if (Q(ctx, "details") == "true")
            reply.Add(new XElement("pieces", job.Pieces.Count > 0 ? job.Pieces.Count : AddressLists[job.AddressId].Addresses.Count),
                new XElement("pages", job.Pages), new XElement("paymentType", Q(ctx, "paymentType")));
        return Xml(reply);
    }

    static IResult JobInfo(HttpContext ctx, int id)
    {
        var user = User(ctx);
        if (user == null) return Unauthorized("job");
        var job = FindJob(ctx, user, id);
        return job == null ? NoJob(id) : Xml(JobXml(job, includeStatus: true));
    }

    // The job as the client's job class reads it; the first status element is the reply status, before any tracking.
    static XElement JobXml(C2mJob j, bool includeStatus, string? trackingType = null, bool detail = false)
    {
        var type = trackingType ?? (IsCertified(j.MailClass) ? "IMPB" : "IMB");
        var e = new XElement("job", new XElement("id", j.Id));
        if (includeStatus) e.Add(new XElement("status", 0), new XElement("description", "Success"));
        e.Add(new XElement("project", j.ProjectId > 0 && Projects.TryGetValue(j.ProjectId, out var p) ? p.Name : ""),
            new XElement("invoice", j.Invoice ?? ""),
            new XElement("jobStatus", JobStatus(j)),
            new XElement("dateUpdated", Stamp(j.Updated)),
            new XElement("product", $"{j.DocumentClass} - {j.Layout}"),
            new XElement("document", j.DocumentName),
            new XElement("addressList", j.AddressListName),
            new XElement("documentClass", j.DocumentClass), new XElement("layout", j.Layout),
            new XElement("productionTime", j.ProductionTime), new XElement("envelope", j.Envelope),
            new XElement("color", j.Color), new XElement("paperType", j.PaperType),
            new XElement("printOption", j.PrintOption), new XElement("mailClass", j.MailClass),
            new XElement("jobDocumentId", j.DocumentId), new XElement("jobAddressId", j.AddressId),
            new XElement("addressMappingId", AddressLists.TryGetValue(j.AddressId, out var l) ? l.MappingId : 2));
        if (j.Submitted != null) e.Add(new XElement("submittedDate", Stamp(j.Submitted.Value)));
        if (j.Submitted != null && DateTime.UtcNow >= j.MailingDate) e.Add(new XElement("completedDate", Stamp(j.MailingDate!.Value)));
        if (j.MailingDate != null) e.Add(new XElement("mailingDate", Stamp(j.MailingDate.Value)));
        e.Add(new XElement("noOfPieces", j.Pieces.Count > 0 ? j.Pieces.Count : AddressLists.TryGetValue(j.AddressId, out var l2) ? l2.Addresses.Count : 0),
            new XElement("cost", Money(j.Cost ?? JobCostOf(j))),
            new XElement("appSignature", j.AppSignature),
            new XElement("trackingType", type),
            new XElement("tracking", Tracking(j, type, detail)));
        return e;
    }

    // Scan events of each piece so far: released to production on submit, accepted by USPS on the mailing date.
    static IEnumerable<XElement> Tracking(C2mJob j, string type, bool detail)
    {
        if (j.Submitted == null) yield break;
        var origin = _cfg["ProductionLocation"] ?? "";
        foreach (var piece in j.Pieces)
        {
            var code = type.Equals("IMPB", StringComparison.OrdinalIgnoreCase) ? piece.Impb : piece.Imb;
            if (code == null) continue;
            var address = $"{piece.Address.Name}, {piece.Address.Address1}, {piece.Address.City}, {piece.Address.State} {piece.Address.Zip}";
            // Each piece gets at most these two made-up scan events, derived from the submit time
            // and the mailing date. Real tracking reports the scans USPS records for the piece.
            var events = new List<(string Status, DateTime When, string Where)> { ("Released to production", j.Submitted.Value, origin) };
            if (DateTime.UtcNow >= j.MailingDate) events.Add(("Accepted at USPS Origin Facility", j.MailingDate!.Value, origin));
            foreach (var ev in detail ? events : [events[^1]])
                yield return new XElement("mailPiece", new XElement("barCode", code), new XElement("address", address),
                    new XElement("status", ev.Status), new XElement("dateTime", ev.When.ToString("yyyy-MM-dd HH:mm:ss", Inv)),
                    new XElement("statusLocation", ev.Where));
        }
    }

    static IResult JobTracking(HttpContext ctx, int id)
    {
        var user = User(ctx);
        if (user == null) return Unauthorized("job");
        var job = FindJob(ctx, user, id);
        if (job == null) return NoJob(id);
        var type = Q(ctx, "trackingType").Length > 0 ? Q(ctx, "trackingType").ToUpperInvariant() : "IMPB";
        if (type is not ("IMB" or "IMPB" or "NO")) return Error("job", 400, $"Invalid trackingType {type}");
        return Xml(JobXml(job, includeStatus: true, type == "NO" ? "IMB" : type, Q(ctx, "trackingDetail") == "true"));
    }

    static IResult JobsForAppSignature(HttpContext ctx)
    {
        var user = User(ctx);
        if (user == null) return Unauthorized("job");
        var app = Q(ctx, "appid");
        DateTime? start = DateTime.TryParse(Q(ctx, "startDate"), Inv, DateTimeStyles.None, out var s) ? s.Date : null;
        DateTime? end = DateTime.TryParse(Q(ctx, "endDate"), Inv, DateTimeStyles.None, out var e) ? e.Date.AddDays(1) : null;
        var jobs = Jobs.Values.Where(j => j.Owner == user && j.AppSignature == app
                                          && (start == null || j.Created >= start) && (end == null || j.Created < end))
            .OrderBy(j => j.Id);
        var noTracking = Q(ctx, "ignoreTrackingData") == "true";
        return Xml(new XElement("job", new XElement("status", 0), new XElement("description", "Success"),
            new XElement("jobList", Page(ctx, jobs).Select(j =>
            {
                var x = JobXml(j, includeStatus: false);
                if (noTracking) x.Element("tracking")!.RemoveNodes();
                return x;
            }))));
    }

    // POST /jobs/{id}/proof: makes the proof PDF (a cover page, then each page of the job's document, all marked with the
    // proof watermark image) and answers its address in statusUrl; the address carries a token, so it needs no login.
    static IResult JobProof(HttpContext ctx, int id)
    {
        var user = User(ctx);
        if (user == null) return Unauthorized("job");
        var job = FindJob(ctx, user, id);
        if (job == null) return NoJob(id);
        job.Proof ??= C2mPdf.Proof(job);
        job.ProofToken ??= Guid.NewGuid().ToString("N");
        var url = $"{ctx.Request.Scheme}://{ctx.Request.Host}{ctx.Request.PathBase}{_cfg["Prefix"] ?? "/click2mail"}/molpro/jobs/{id}/proof/{job.ProofToken}.pdf";
        return Xml(new XElement("job", new XElement("id", job.Id), new XElement("status", 0),
            new XElement("description", "Proof created"), new XElement("statusUrl", url)));
    }

    static IResult JobProofPdf(int id, string token) =>
        Jobs.TryGetValue(id, out var j) && j.Proof != null && j.ProofToken == token
            ? Results.File(j.Proof, "application/pdf", $"proof_{id}.pdf")
            : Error("job", 404, "Proof not found");

    // GET /jobs/{id}/returnReceipt: a zip with one electronic return receipt PDF per certified mail piece.
    static IResult JobReturnReceipt(HttpContext ctx, int id)
    {
        var user = User(ctx);
        if (user == null) return Unauthorized("job");
        var job = FindJob(ctx, user, id);
        if (job == null) return NoJob(id);
        if (job.Submitted == null || job.Pieces.All(p => p.Impb == null))
            return Error("job", 404, $"Electronic Return Receipt is not available for job {id}");
        using var ms = new MemoryStream();
        using (var zip = new ZipArchive(ms, ZipArchiveMode.Create, true))
            foreach (var piece in job.Pieces.Where(p => p.Impb != null))
            {
                var entry = zip.CreateEntry($"{job.Id}_{piece.Impb}.pdf");
                using var s = entry.Open();
                var pdf = C2mPdf.ReturnReceipt(job, piece);
                s.Write(pdf, 0, pdf.Length);
            }
        return Results.File(ms.ToArray(), "application/zip", $"returnReceipt_{id}.zip");
    }

    static IResult DeleteJob(HttpContext ctx, int id)
    {
        var user = User(ctx);
        if (user == null) return Unauthorized("job");
        var job = FindJob(ctx, user, id);
        if (job == null) return NoJob(id);
        if (job.Submitted != null || job.Cancelled) return Error("job", 400, $"Job {id} is not a draft and cannot be deleted");
        Jobs.TryRemove(id, out _);
        return Xml(new XElement("job", new XElement("id", id), new XElement("status", 0), new XElement("description", "Job deleted")));
    }

    static IResult CancelJob(HttpContext ctx, int id)
    {
        var user = User(ctx);
        if (user == null) return Unauthorized("job");
        var job = FindJob(ctx, user, id);
        if (job == null) return NoJob(id);
        lock (job)
        {
            if (job.Cancelled || job.Submitted == null || DateTime.UtcNow >= job.MailingDate)
                return Error("job", 400, $"Job {id} cannot be cancelled in status {JobStatus(job)}");
            job.Cancelled = true;
            job.Updated = DateTime.UtcNow;
        }
        return Xml(new XElement("job", new XElement("id", id), new XElement("status", 0), new XElement("description", "Job cancelled")));
    }

    // ---------------------------------------------------------------- batches

    static XElement BatchXml(C2mBatch b)
    {
        var e = new XElement("batchjob");
        if (b.Completed != null) e.Add(new XElement("completedAt", Stamp(b.Completed.Value)));
        e.Add(new XElement("createdAt", Stamp(b.Created)), new XElement("errorMessage", b.ErrorMessage),
            new XElement("hasErrors", b.HasErrors ? "true" : "false"), new XElement("id", b.Id),
            new XElement("received", b.Received ? "true" : "false"), new XElement("submitted", b.Submitted ? "true" : "false"));
        foreach (var (job, index) in b.Jobs.Select((j, i) => (j, i + 1)))
        {
            var x = new XElement("jobs");
            if (job.MailingDate != null && DateTime.UtcNow >= job.MailingDate) x.Add(new XElement("completedDate", Stamp(job.MailingDate.Value)));
            x.Add(new XElement("errorMessage", ""));
            if (job.Invoice != null) x.Add(new XElement("invoice", job.Invoice));
            x.Add(new XElement("jobId", job.Id),
                new XElement("jobIndex", index), new XElement("jobStatus", JobStatus(job)));
            if (job.MailingDate != null) x.Add(new XElement("mailingDate", Stamp(job.MailingDate.Value)));
            if (job.Submitted != null) x.Add(new XElement("submittedDate", Stamp(job.Submitted.Value)));
            x.Add(new XElement("documentName", job.DocumentName), new XElement("projectName", job.BatchProjectName),
                new XElement("listName", job.AddressListName),
                new XElement("confirmationOfMailing", job.ConfirmationOfMailing ? "true" : "false"),
                new XElement("enclosure", job.Enclosure.Length > 0 ? "true" : "false"),
                new XElement("cost", Money(job.Cost ?? 0m)), new XElement("jobAddressListId", job.AddressId));
            e.Add(x);
        }
        return e;
    }

    // Batch errors come in the batch's own shape: hasErrors true and the reason in errorMessage.
    static IResult BatchError(int httpStatus, int id, string message) =>
        Xml(new XElement("batchjob", new XElement("errorMessage", message), new XElement("hasErrors", "true"), new XElement("id", id)), httpStatus);

    static C2mBatch? FindBatch(string user, int id) => Batches.TryGetValue(id, out var b) && b.Owner == user ? b : null;

    static IResult CreateBatch(HttpContext ctx)
    {
        var user = User(ctx);
        if (user == null) return BatchError(401, 0, "Authentication failed: invalid user name or password");
        var b = new C2mBatch { Id = NextId(), Owner = user, Created = DateTime.UtcNow };
        Batches[b.Id] = b;
        return Xml(BatchXml(b), 201);
    }

    // PUT /batches/{id}: the batch PDF (application/pdf) or the batch XML (application/xml), told apart by content type
    // or, failing that, by the body.
    static async Task<IResult> UploadToBatch(HttpContext ctx, int id)
    {
        var user = User(ctx);
        if (user == null) return BatchError(401, 0, "Authentication failed: invalid user name or password");
        var b = FindBatch(user, id);
        if (b == null) return BatchError(404, id, $"Batch {id} not found");
        if (b.Submitted) return BatchError(400, id, $"Batch {id} is already submitted");
        var body = await ReadBody(ctx);
        var type = ctx.Request.ContentType ?? "";
        var isPdf = type.Contains("pdf", StringComparison.OrdinalIgnoreCase)
                    || (!type.Contains("xml", StringComparison.OrdinalIgnoreCase) && body.Length > 4 && Encoding.ASCII.GetString(body, 0, 4) == "%PDF");
        if (isPdf)
        {
            if (!C2mPdf.TryRead(body, out var sizes)) return BatchError(400, id, "The file is not a readable PDF document");
            b.Pdf = body;
            b.PdfPages = sizes.Count;
        }
        else
        {
            try { b.Xml = XElement.Parse(Encoding.UTF8.GetString(body)); }
            catch (Exception ex) { return BatchError(400, id, "Invalid batch XML: " + ex.Message); }
        }
        b.Received = b.Pdf != null && b.Xml != null;
        return Xml(BatchXml(b));
    }

    // POST /batches/{id}: checks the XML against the PDF and makes one job per <job> from its page range, options and
    // recipients, released like a submitted single job. Problems are reported in hasErrors/errorMessage.
    static IResult SubmitBatch(HttpContext ctx, int id)
    {
        var user = User(ctx);
        if (user == null) return BatchError(401, 0, "Authentication failed: invalid user name or password");
        var b = FindBatch(user, id);
        if (b == null) return BatchError(404, id, $"Batch {id} not found");
        lock (b)
        {
            if (b.Submitted) return BatchError(400, id, $"Batch {id} is already submitted");
            if (b.Pdf == null || b.Xml == null) return BatchError(400, id, "Batch needs both its PDF and its XML before submitting");
            var errors = new List<string>();
            var jobs = new List<(XElement Job, int From, int To, List<C2mAddress> Addresses)>();
            var index = 0;
            foreach (var j in b.Xml.Descendants().Where(e => Is(e, "job")))
            {
                index++;
                int.TryParse(Child(j, "startingPage", "startPage"), out var from);
                int.TryParse(Child(j, "endingPage", "endPage"), out var to);
                if (from < 1 || to < from || to > b.PdfPages)
                    errors.Add($"Job {index}: page range {from}-{to} is outside the PDF's {b.PdfPages} pages");
                var options = j.Elements().FirstOrDefault(e => Is(e, "printProductionOptions")) ?? j;
                if (BasePostage(Child(options, "mailClass")) == null) errors.Add($"Job {index}: invalid mailClass {Child(options, "mailClass")}");
                var recipients = j.Elements().FirstOrDefault(e => Is(e, "recipients"));
                var addresses = recipients?.Elements().Select(ReadAddress).ToList() ?? [];
                if (addresses.Count == 0) errors.Add($"Job {index}: no recipients");
                foreach (var a in addresses.Where(a => a.NonMailable)) errors.Add($"Job {index}: unmailable address {a.Name} ({a.Message})");
                jobs.Add((j, from, to, addresses));
            }
            if (index == 0) errors.Add("The batch XML holds no job");
            b.Submitted = true;
            if (errors.Count > 0)
            {
                b.HasErrors = true;
                b.ErrorMessage = string.Join("; ", errors);
                return Xml(BatchXml(b));
            }
            var billing = Child(b.Xml, "billingType") is { Length: > 0 } bt ? bt : "Invoice";
            var appSignature = Child(b.Xml, "appSignature");
            foreach (var ((j, from, to, addresses), number) in jobs.Select((x, i) => (x, i + 1)))
            {
                var o = j.Elements().FirstOrDefault(e => Is(e, "printProductionOptions")) ?? j;
                var pdf = C2mPdf.Pages(b.Pdf, from, to);
                var now = DateTime.UtcNow;
                var docName = Child(j, "documentName", "description") is { Length: > 0 } dn ? dn : $"Batch {b.Id} job {number}";
                var doc = new C2mDocument(NextId(), user, docName, Child(o, "documentClass"), "pdf", pdf, to - from + 1, now);
                Documents[doc.Id] = doc;
                var listName = Child(j, "listName") is { Length: > 0 } ln ? ln : docName;
                var list = new C2mAddressList(NextId(), user, listName, 2, addresses, now);
                AddressLists[list.Id] = list;
                var ret = j.Elements().FirstOrDefault(e => Is(e, "returnAddress"));
                var job = new C2mJob
                {
                    Id = NextId(), Owner = user, DocumentId = doc.Id, AddressId = list.Id,
                    DocumentClass = Child(o, "documentClass"), Layout = Child(o, "layout"), ProductionTime = Child(o, "productionTime"),
                    Envelope = Child(o, "envelope"), Color = Child(o, "color"), PaperType = Child(o, "paperType"),
                    PrintOption = Child(o, "printOption"), MailClass = Child(o, "mailClass"), Enclosure = Child(j, "enclosure") is "false" or "False" ? "" : Child(j, "enclosure"),
                    ConfirmationOfMailing = Child(j, "confirmationOfMailing").Equals("true", StringComparison.OrdinalIgnoreCase),
                    AppSignature = appSignature, Pages = doc.Pages, Pdf = pdf, DocumentName = docName, AddressListName = listName,
                    BatchProjectName = Child(j, "projectName", "clientUniqueId"),
                    ReturnAddress = ret == null ? [] : [Child(ret, "name"), Child(ret, "organization"), Child(ret, "address1"), Child(ret, "address2"), Child(ret, "city"), Child(ret, "state"), Child(ret, "postalCode", "zip")],
                    Created = now, Updated = now,
                };
                Release(job, addresses, billing);
                Jobs[job.Id] = job;
                b.Jobs.Add(job);
            }
            b.Completed = DateTime.UtcNow;
            return Xml(BatchXml(b));
        }
    }

    static IResult BatchStatus(HttpContext ctx, int id)
    {
        var user = User(ctx);
        if (user == null) return BatchError(401, 0, "Authentication failed: invalid user name or password");
        var b = FindBatch(user, id);
        return b == null ? BatchError(404, id, $"Batch {id} not found") : Xml(BatchXml(b));
    }

    // ---------------------------------------------------------------- store

    internal record C2mDocument(int Id, string Owner, string Name, string DocumentClass, string Format, byte[] Pdf, int Pages, DateTime Created);
    internal record C2mAddress(string Name, string Organization, string Address1, string Address2, string Address3, string City, string State,
        string Zip, string Country, bool Standard, bool International, bool NonMailable, string Message);
    internal record C2mAddressList(int Id, string Owner, string Name, int MappingId, List<C2mAddress> Addresses, DateTime Updated);
    internal record C2mProject(int Id, string Owner, string Name, DateTime Created);
    internal record C2mPiece(C2mAddress Address, string Imb, string? Impb);

    internal sealed class C2mJob
    {
        public int Id, DocumentId, AddressId, ProjectId, Pages;
        public string Owner = "", DocumentClass = "", Layout = "", ProductionTime = "", Envelope = "", Color = "", PaperType = "",
            PrintOption = "", MailClass = "", Enclosure = "", AppSignature = "", DocumentName = "", AddressListName = "",
            BatchProjectName = "", BillingType = "";
        public string[] ReturnAddress = [];
        public byte[] Pdf = [];
        public bool Cancelled, ConfirmationOfMailing;
        public DateTime Created, Updated;
        public DateTime? Submitted, MailingDate;
        public decimal? Cost;
        public string? Invoice, ProofToken;
        public byte[]? Proof;
        public List<C2mPiece> Pieces = [];
        public string RecipientLine(C2mPiece p) =>
            string.Join("\n", new[] { p.Address.Name, p.Address.Organization, p.Address.Address1, p.Address.Address2, p.Address.Address3 }
                .Where(s => s.Length > 0).Append($"{p.Address.City}, {p.Address.State} {p.Address.Zip}"));
    }

    sealed class C2mBatch
    {
        public int Id, PdfPages;
        public string Owner = "", ErrorMessage = "";
        public DateTime Created;
        public DateTime? Completed;
        public bool Received, Submitted, HasErrors;
        public byte[]? Pdf;
        public XElement? Xml;
        public List<C2mJob> Jobs = [];
    }

    // ---------------------------------------------------------------- multipart

    // The client writes its multipart body with the host's newline (LF here, CRLF on Windows), which the framework's
    // reader does not take, so the body is split by hand on the boundary and either newline.
    sealed class Multipart
    {
        public Dictionary<string, string> Fields = new();
        public byte[]? File;

        public static Multipart? Parse(string? contentType, byte[] body)
        {
            var m = Regex.Match(contentType ?? "", "boundary=\"?([^\";]+)\"?");
            if (!contentType?.StartsWith("multipart/form-data", StringComparison.OrdinalIgnoreCase) ?? true) return null;
            if (!m.Success) return null;
            var delimiter = Encoding.ASCII.GetBytes("--" + m.Groups[1].Value);
            var result = new Multipart();
            var starts = new List<int>();
            for (var i = body.AsSpan().IndexOf(delimiter); i >= 0;)
            {
                starts.Add(i);
                var next = body.AsSpan(i + delimiter.Length).IndexOf(delimiter);
                i = next < 0 ? -1 : i + delimiter.Length + next;
            }
            for (var k = 0; k + 1 < starts.Count; k++)
            {
                var start = starts[k] + delimiter.Length;
                var end = starts[k + 1];
                if (start < end && body[start] == '\r') start++;
                if (start < end && body[start] == '\n') start++;
                if (end > start && body[end - 1] == '\n') end--;
                if (end > start && body[end - 1] == '\r') end--;
                var part = body.AsSpan(start, end - start);
                var crlf = part.IndexOf("\r\n\r\n"u8);
                var lf = part.IndexOf("\n\n"u8);
                int headerEnd, bodyStart;
                if (crlf >= 0 && (lf < 0 || crlf < lf)) { headerEnd = crlf; bodyStart = crlf + 4; }
                else if (lf >= 0) { headerEnd = lf; bodyStart = lf + 2; }
                else continue;
                var headers = Encoding.UTF8.GetString(part[..headerEnd]);
                var name = Regex.Match(headers, "name=\"([^\"]*)\"").Groups[1].Value;
                var isFile = Regex.IsMatch(headers, "filename=\"");
                var content = part[bodyStart..].ToArray();
                if (isFile) result.File = content;
                else result.Fields[name] = Encoding.UTF8.GetString(content);
            }
            return result;
        }
    }
}

// PDFs the mail house makes: proofs, return receipts and page ranges of a batch PDF.
static class C2mPdf
{
    public static bool TryRead(byte[] pdf, out List<(double W, double H)> sizes)
    {
        sizes = [];
        try
        {
            using var doc = PdfReader.Open(new MemoryStream(pdf), PdfDocumentOpenMode.Import);
            foreach (var page in doc.Pages) sizes.Add((page.Width.Point, page.Height.Point));
            return sizes.Count > 0;
        }
        catch (Exception)
        {
            return false;
        }
    }

    public static byte[] Pages(byte[] pdf, int from, int to)
    {
        using var input = PdfReader.Open(new MemoryStream(pdf), PdfDocumentOpenMode.Import);
        using var output = new PdfDocument();
        for (var i = from; i <= to; i++) output.AddPage(input.Pages[i - 1]);
        return Save(output);
    }

    static byte[] Save(PdfDocument doc)
    {
        using var ms = new MemoryStream();
        doc.Save(ms, false);
        return ms.ToArray();
    }

    // A small grey image drawn on every proof page: the watermark the client finds on the cover page and on each page after.
    static XImage Watermark()
    {
        const int w = 8, h = 8;
        var row = (w * 3 + 3) & ~3;
        var bmp = new byte[54 + row * h];
        void Int(int at, int v) => BitConverter.GetBytes(v).CopyTo(bmp, at);
        bmp[0] = (byte)'B'; bmp[1] = (byte)'M';
        Int(2, bmp.Length); Int(10, 54); Int(14, 40); Int(18, w); Int(22, h);
        BitConverter.GetBytes((short)1).CopyTo(bmp, 26); BitConverter.GetBytes((short)24).CopyTo(bmp, 28);
        Int(34, row * h);
        for (var i = 54; i < bmp.Length; i++) bmp[i] = 0xC0;
        return XImage.FromStream(new MemoryStream(bmp));
    }

    static double Lines(XGraphics g, IEnumerable<string> lines, double y, XFont font)
    {
        foreach (var line in lines)
        {
            g.DrawString(line, font, XBrushes.Black, new XPoint(54, y));
            y += font.Size * 1.5;
        }
        return y;
    }

    internal static byte[] Proof(Click2MailHost.C2mJob job)
    {
        using var output = new PdfDocument();
        var mark = Watermark();
        var cover = output.AddPage();
        using (var g = XGraphics.FromPdfPage(cover))
        {
            g.DrawImage(mark, cover.Width.Point - 126, 36, 72, 72);
            var y = Lines(g, ["PROOF"], 72, new XFont(C2mFonts.Family, 20, XFontStyleEx.Bold));
            Lines(g, [
                $"Job {job.Id}", $"Document: {job.DocumentName}", $"Product: {job.DocumentClass} - {job.Layout}",
                $"Mail class: {job.MailClass}", $"Color: {job.Color}; {job.PrintOption}; {job.PaperType}",
                $"Envelope: {job.Envelope}", $"Pages: {job.Pages}", $"Address list: {job.AddressListName}",
            ], y + 12, new XFont(C2mFonts.Family, 10));
        }
        using var input = PdfReader.Open(new MemoryStream(job.Pdf), PdfDocumentOpenMode.Import);
        foreach (var source in input.Pages)
        {
            var page = output.AddPage(source);
            using var g = XGraphics.FromPdfPage(page, XGraphicsPdfPageOptions.Append);
            g.DrawImage(mark, page.Width.Point - 126, 36, 72, 72);
        }
        return Save(output);
    }

    internal static byte[] ReturnReceipt(Click2MailHost.C2mJob job, Click2MailHost.C2mPiece piece)
    {
        using var output = new PdfDocument();
        var page = output.AddPage();
        using (var g = XGraphics.FromPdfPage(page))
        {
            var y = Lines(g, ["Electronic Return Receipt"], 72, new XFont(C2mFonts.Family, 18, XFontStyleEx.Bold));
            y = Lines(g, [
                $"USPS Certified Mail IMPB: {piece.Impb}", $"Job: {job.Id}   Invoice: {job.Invoice}", $"Mail class: {job.MailClass}",
                $"Submitted: {job.Submitted:yyyy-MM-dd HH:mm} UTC", $"Mailing date: {job.MailingDate:yyyy-MM-dd}", "", "Recipient:",
            ], y + 12, new XFont(C2mFonts.Family, 11));
            y = Lines(g, job.RecipientLine(piece).Split('\n'), y, new XFont(C2mFonts.Family, 11));
            if (job.ReturnAddress.Length > 0)
            {
                var r = job.ReturnAddress;
                Lines(g, ["", "Sender:", .. r.Take(4).Where(s => s.Length > 0), $"{r[4]}, {r[5]} {r[6]}"], y, new XFont(C2mFonts.Family, 11));
            }
        }
        return Save(output);
    }
}

// Font for the PDFs above: the TrueType files named in the settings (Debian's fonts-dejavu-core by default). Registered as
// PDFsharp's font resolver, or as its fallback when another stand-in in this host set one first.
sealed class C2mFonts : IFontResolver
{
    public const string Family = "DejaVu Sans";
    readonly string _regular, _bold;

    C2mFonts(string regular, string bold) { _regular = regular; _bold = bold; }

    public static void Register(IConfiguration cfg)
    {
        var resolver = new C2mFonts(cfg["FontRegular"] ?? "/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf",
            cfg["FontBold"] ?? "/usr/share/fonts/truetype/dejavu/DejaVuSans-Bold.ttf");
        if (GlobalFontSettings.FontResolver == null) GlobalFontSettings.FontResolver = resolver;
        else if (GlobalFontSettings.FallbackFontResolver == null) GlobalFontSettings.FallbackFontResolver = resolver;
    }

    public FontResolverInfo? ResolveTypeface(string familyName, bool bold, bool italic) =>
        new(bold ? "C2mBold" : "C2mRegular", false, italic);

    public byte[]? GetFont(string faceName) => File.ReadAllBytes(faceName == "C2mBold" ? _bold : _regular);
}
