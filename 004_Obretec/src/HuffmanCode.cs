/// <summary>
/// Holds one code entry as an integer Length paired with an integer Symbol.
/// </summary>
internal struct HuffmanCode
{
    public int Length;
    public int Symbol;
}
