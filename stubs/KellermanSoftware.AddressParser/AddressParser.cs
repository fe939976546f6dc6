// Stands in for the commercial KellermanSoftware.AddressParser library (not served): only the
// members Alvinex.Core and RenriBex call, parsing one-line or multi-line US addresses. The two
// constructor strings are the licence name and key the callers pass; no licence logic is here.
using System.Text.RegularExpressions;

namespace KellermanSoftware.AddressParser;

public class AddressParser
{
    private static readonly HashSet<string> StateAbbreviations = new(StringComparer.OrdinalIgnoreCase)
    {
        "AL", "AK", "AZ", "AR", "CA", "CO", "CT", "DE", "FL", "GA", "HI", "ID", "IL", "IN", "IA", "KS", "KY",
        "LA", "ME", "MD", "MA", "MI", "MN", "MS", "MO", "MT", "NE", "NV", "NH", "NJ", "NM", "NY", "NC", "ND",
        "OH", "OK", "OR", "PA", "RI", "SC", "SD", "TN", "TX", "UT", "VT", "VA", "WA", "WV", "WI", "WY",
        "DC", "PR", "VI", "GU", "AS", "MP", "AA", "AE", "AP"
    };

    // Street types and unit designators; the city starts after the last of them in a line with no commas.
    private static readonly HashSet<string> StreetWords = new(StringComparer.OrdinalIgnoreCase)
    {
        "ST", "STREET", "AVE", "AV", "AVENUE", "RD", "ROAD", "DR", "DRIVE", "LN", "LANE", "BLVD", "BOULEVARD",
        "CT", "COURT", "WAY", "PL", "PLACE", "CIR", "CIRCLE", "TER", "TERRACE", "PKWY", "PARKWAY", "HWY",
        "HIGHWAY", "TRL", "TRAIL", "SQ", "SQUARE", "LOOP", "RUN", "PIKE", "ALY", "ROW", "XING", "PATH"
    };

    private static readonly HashSet<string> UnitWords = new(StringComparer.OrdinalIgnoreCase)
    {
        "APT", "UNIT", "STE", "SUITE", "BLDG", "FL", "RM", "LOT", "#"
    };

    private static readonly Regex ZipPattern = new(@"^\d{5}(-\d{4})?$", RegexOptions.Compiled);
    private static readonly Regex StateZipTail = new(@"[\s,]+(?<state>[A-Za-z]{2})\.?[\s,]+(?<zip>\d{5}(?:-\d{4})?)\s*$", RegexOptions.Compiled);
    private static readonly Regex StreetStart = new(@"^(\d+[A-Za-z]?(-\d+)?\s+\S|P\.?\s*O\.?\s+BOX\s+\S)", RegexOptions.Compiled | RegexOptions.IgnoreCase);

    public AddressParser(string userName, string licenseKey)
    {
    }

    public bool IsValidStateAbbreviation(string? state) =>
        !string.IsNullOrWhiteSpace(state) && StateAbbreviations.Contains(state.Trim());

    public bool IsValidZipCode(string? zip) =>
        !string.IsNullOrWhiteSpace(zip) && ZipPattern.IsMatch(zip.Trim());

    /// <summary>
    /// Splits "123 Main St Apt 4, Springfield, IL 62704" (commas or line breaks optional) into
    /// street line, city, state and ZIP. Parts it cannot find stay empty and the format is then
    /// reported as not valid.
    /// </summary>
    public AddressParseResult ParseAddress(string? text)
    {
        var result = new AddressParseResult();
        var line = Regex.Replace((text ?? string.Empty).Replace("\r", " ").Replace("\n", ", "), @"\s+", " ").Trim(' ', ',');

        var tail = StateZipTail.Match(line);
        if (tail.Success)
        {
            result.Region = tail.Groups["state"].Value.ToUpperInvariant();
            result.PostalCode = tail.Groups["zip"].Value;
            line = line[..tail.Index].Trim(' ', ',');
        }

        var parts = line.Split(',', StringSplitOptions.TrimEntries | StringSplitOptions.RemoveEmptyEntries);
        if (parts.Length >= 2)
        {
            result.AddressLine1 = parts[0];
            result.AddressLine2 = string.Join(", ", parts[1..^1]);
            result.City = parts[^1];
        }
        else if (parts.Length == 1)
        {
            SplitStreetAndCity(parts[0], result);
        }

        result.IsValidAddressFormat = StreetStart.IsMatch(result.AddressLine1)
            && result.City.Length > 0
            && IsValidStateAbbreviation(result.Region)
            && IsValidZipCode(result.PostalCode);
        return result;
    }

    private static void SplitStreetAndCity(string line, AddressParseResult result)
    {
        var words = line.Split(' ');
        var end = -1;
        for (var i = 1; i < words.Length - 1; i++)
        {
            var word = words[i].TrimEnd('.');
            if (UnitWords.Contains(word) && i + 1 < words.Length - 1)
            {
                end = ++i;
            }
            else if (word.StartsWith('#') && word.Length > 1)
            {
                end = i;
            }
            else if (StreetWords.Contains(word))
            {
                end = i;
            }
        }

        if (end < 0)
        {
            result.AddressLine1 = line;
            return;
        }

        result.AddressLine1 = string.Join(' ', words[..(end + 1)]);
        result.City = string.Join(' ', words[(end + 1)..]);
    }
}

public class AddressParseResult
{
    public string AddressLine1 { get; set; } = string.Empty;
    public string AddressLine2 { get; set; } = string.Empty;
    public string City { get; set; } = string.Empty;
    public string Region { get; set; } = string.Empty;
    public string PostalCode { get; set; } = string.Empty;
    public bool IsValidAddressFormat { get; set; }
}
