/*
 * Holds a content stream together with the file name and media type describing it.
 */
namespace Alvinex.Core.Models.Common
{
    public class StreamInfo
    {
        public Stream ContentStream { get; set; }
        public string FileName { get; set; }
        public string MediaType { get; set; }
    }

}
