namespace Alvinex.Core.Models.Utilities.PdfUtilities;

/// <summary>
/// What one page needs to reach the target size: a rotation to set (Rotate, with Rotation in
/// degrees, 0 clearing an existing one) and a scale factor.
/// </summary>
public class PageTweak
{
    /// <summary>
    /// The page is to be given this rotation in degrees.
    /// </summary>
    public PageTweak(bool isTargetSize, int rotate, float scale)
    {
        IsTargetSize = isTargetSize;
        Rotate = true;
        Rotation = rotate;
        Scale = scale;
    }

    /// <summary>
    /// The page keeps its rotation unless rotate is true.
    /// </summary>
    public PageTweak(bool isTargetSize, bool rotate, float scale)
    {
        IsTargetSize = isTargetSize;
        Rotate = rotate;
        Scale = scale;
    }

    public bool IsTargetSize { get; }
    public bool Rotate { get; }
    public int Rotation { get; }
    public float Scale { get; }
}
