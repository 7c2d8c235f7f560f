// The Inflater unpacks this code's own hidden resources, in a private variant of deflate, through
// these tables. The resource decoder is withheld: no working decoder of the hidden resources is
// written, so each member only says so. Nothing in the project calls the Inflater.
using System;

internal static class DeflateTables
{
    private static NotSupportedException Withheld()
    {
        return new NotSupportedException("The resource decoder is withheld.");
    }

    internal static HuffmanTrees FixedTrees => throw Withheld();
    internal static int[] CodeLengthOrder => throw Withheld();
    internal static int[] DistanceBases => throw Withheld();
    internal static int[] DistanceExtraBits => throw Withheld();
    internal static HuffmanCode[] CreateCodes(int[] codeLengths) => throw Withheld();
    internal static void AssignCodes(HuffmanCode[] codes) => throw Withheld();
    internal static HuffmanTrees BuildTrees(HuffmanCode[] literalCodes, HuffmanCode[] distanceCodes) => throw Withheld();
    internal static HuffmanNode BuildTree(HuffmanCode[] codes) => throw Withheld();
    internal static void GetLengthBase(int symbol, out int baseLength, out int extraBits) => throw Withheld();
}
