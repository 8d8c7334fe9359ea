/// <summary>
/// Lists four color space choices, numbered by default from Rgb as 0 to Gray as 3.
/// </summary>
public enum ColorSpace
{
    Rgb,
    Bgr,
    Cmyk,
    Gray
}
