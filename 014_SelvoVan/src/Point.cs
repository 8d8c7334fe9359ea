/// <summary>
/// Holds a mutable pair of float coordinates, X and Y, copied by value.
/// </summary>
public struct Point
{
    public float X;
    public float Y;
}
