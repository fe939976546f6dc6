namespace Alvinex.Core.BlobStorage;

/// <summary>
/// Saves an object as JSON at Path.
/// </summary>
public class SaveObjectBlobRequest<T>
{
    public SaveObjectBlobRequest(T data, string container, string path)
    {
        Data = data;
        Container = container;
        Path = path;
    }

    public T Data { get; }
    public string Container { get; }
    public string Path { get; }
}
