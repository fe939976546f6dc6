namespace Alvinex.Core.ResilientApi;

/// <summary>
/// Header name/value pairs for a request. A name may appear more than once.
/// </summary>
public class QueryHeaders : List<KeyValuePair<string, string>>
{
    public void Add(string name, string value)
    {
        Add(new KeyValuePair<string, string>(name, value));
    }
}
