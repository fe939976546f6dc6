/*
 * Result types that carry a success flag and a message, with an optional value and extra info
 * added by the subclasses.
 */
namespace Alvinex.Core.Models.Common
{
    public class CorePFResult
    {
        public bool IsSuccess { get; set; }
        /// <summary>
        /// Message starts empty rather than null.
        /// </summary>
        public string Message { get; set; } = string.Empty;
    }

    public class CorePFResult<TValue> : CorePFResult
    {
        public TValue? Value { get; set; }
    }

    public class CorePFResult<TValue, KExtraInfo> : CorePFResult<TValue>
    {
        public KExtraInfo? ExtraInfo { get; set; }
    }
}
