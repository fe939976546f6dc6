// Stands in for iText 7 (iText.Kernel.Pdf object model: PdfObject, PdfDictionary, PdfStream, PdfName,
// PdfIndirectReference, PdfResources). Each wrapper sits over a PDFsharp object and hands the work to PDFsharp.
using PdfSharp.Drawing;
using PdfSharp.Pdf.Advanced;
using Sharp = PdfSharp.Pdf;

namespace iText.Kernel.Pdf;

/// <summary>Any PDF object, as seen through a PDFsharp item.</summary>
public class PdfObject
{
    internal readonly Sharp.PdfItem Item;
    internal readonly PdfReference Ref;

    internal PdfObject(Sharp.PdfItem item, PdfReference reference)
    {
        Item = item;
        Ref = reference ?? (item as Sharp.PdfObject)?.Reference;
    }

    /// <summary>True when the object lives as a numbered object of its file (or was reached through one).</summary>
    public bool IsIndirect() => Ref != null;

    public PdfIndirectReference GetIndirectReference() => Ref == null ? null : new PdfIndirectReference(Ref);

    /// <summary>Wraps a PDFsharp item, following a reference to the object it names.</summary>
    internal static PdfObject Wrap(Sharp.PdfItem item)
    {
        if (item == null) return null;
        PdfReference reference = item as PdfReference;
        if (reference != null) item = reference.Value;
        return item switch
        {
            null => null,
            Sharp.PdfName n => new PdfName(n.Value.TrimStart('/'), n),
            Sharp.PdfDictionary d when d.Stream != null => new PdfStream(d, reference),
            Sharp.PdfDictionary d => new PdfDictionary(d, reference),
            _ => new PdfObject(item, reference),
        };
    }
}

/// <summary>A name such as /Resources. Compared by its value.</summary>
public class PdfName : PdfObject
{
    public static readonly PdfName Resources = new PdfName("Resources");
    public static readonly PdfName XObject = new PdfName("XObject");
    public static readonly PdfName Subtype = new PdfName("Subtype");
    public static readonly PdfName Image = new PdfName("Image");
    public static readonly PdfName Form = new PdfName("Form");

    private readonly string _value;

    internal PdfName(string value, Sharp.PdfName item = null) : base(item ?? new Sharp.PdfName("/" + value), null)
    {
        _value = value;
    }

    /// <summary>The name without its leading slash.</summary>
    public string GetValue() => _value;

    internal string Key => "/" + _value;

    public override bool Equals(object obj) => obj is PdfName other && other._value == _value;

    public override int GetHashCode() => _value.GetHashCode();

    public override string ToString() => Key;
}

/// <summary>A dictionary of the document, read and changed in place.</summary>
public class PdfDictionary : PdfObject
{
    internal readonly Sharp.PdfDictionary Dict;

    internal PdfDictionary(Sharp.PdfDictionary dict, PdfReference reference = null) : base(dict, reference)
    {
        Dict = dict;
    }

    /// <summary>The value under key, with a reference already followed; Nothing when absent.</summary>
    public PdfObject Get(PdfName key) => Wrap(Dict.Elements[key.Key]);

    public PdfDictionary GetAsDictionary(PdfName key) => Get(key) as PdfDictionary;

    public PdfName GetAsName(PdfName key) => Get(key) as PdfName;

    public bool ContainsKey(PdfName key) => Dict.Elements.ContainsKey(key.Key);

    public ICollection<PdfName> KeySet() => Dict.Elements.Keys.Select(k => new PdfName(k.TrimStart('/'))).ToList();

    /// <summary>Sets key to value. A stream not yet in this document (a new image) is added to it first.</summary>
    public PdfObject Put(PdfName key, PdfObject value)
    {
        PdfObject previous = Get(key);
        if (value is PdfStream pending && pending.PendingImage != null)
        {
            var owner = Dict.Owner ?? throw new InvalidOperationException("The dictionary belongs to no document.");
            var image = new PdfImage(owner, XImage.FromStream(new MemoryStream(pending.PendingImage.GetData())));
            owner.Internals.AddObject(image);
            Dict.Elements[key.Key] = image.Reference;
        }
        else if (value.Item is Sharp.PdfObject obj && obj.Reference != null)
        {
            Dict.Elements[key.Key] = obj.Reference;
        }
        else
        {
            Dict.Elements[key.Key] = value.Item;
        }
        return previous;
    }
}

/// <summary>A dictionary with a data stream (content streams, images, forms).</summary>
public class PdfStream : PdfDictionary
{
    /// <summary>Set for an image made with no document yet; it is written into the document it is put in.</summary>
    internal readonly iText.IO.Image.ImageData PendingImage;

    internal PdfStream(Sharp.PdfDictionary dict, PdfReference reference = null) : base(dict, reference)
    {
    }

    internal PdfStream(iText.IO.Image.ImageData image) : base(new Sharp.PdfDictionary())
    {
        PendingImage = image;
    }
}

/// <summary>The number of an object of the file and the object it stands for.</summary>
public class PdfIndirectReference : PdfObject
{
    private readonly PdfReference _reference;

    internal PdfIndirectReference(PdfReference reference) : base(reference, reference)
    {
        _reference = reference;
    }

    public PdfObject GetRefersTo() => Wrap(_reference.Value);

    public int GetObjNumber() => _reference.ObjectNumber;
}

/// <summary>A resource dictionary (fonts, images, forms, graphics states a content stream names).</summary>
public class PdfResources
{
    internal readonly Sharp.PdfDictionary Dict;

    public PdfResources() : this(new Sharp.PdfDictionary())
    {
    }

    internal PdfResources(Sharp.PdfDictionary dict)
    {
        Dict = dict;
    }

    public PdfDictionary GetPdfObject() => new PdfDictionary(Dict);

    /// <summary>Enters item under a new name in the resource sub-dictionary kind (/XObject, /ExtGState) and returns the name.</summary>
    internal string Add(string kind, string prefix, Sharp.PdfObject item)
    {
        var sub = Dict.Elements.GetDictionary(kind);
        if (sub == null)
        {
            sub = new Sharp.PdfDictionary(Dict.Owner);
            Dict.Elements[kind] = sub;
        }
        int n = 0;
        while (sub.Elements.ContainsKey($"/{prefix}{n}")) n++;
        string name = $"/{prefix}{n}";
        sub.Elements[name] = item.Reference ?? (Sharp.PdfItem)item;
        return name;
    }
}
