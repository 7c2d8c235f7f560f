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

    internal static HuffmanTrees uw => throw Withheld();
    internal static int[] ux => throw Withheld();
    internal static int[] va => throw Withheld();
    internal static int[] vb => throw Withheld();
    internal static HuffmanCode[] ve(int[] codeLengths) => throw Withheld();
    internal static void vf(HuffmanCode[] codes) => throw Withheld();
    internal static HuffmanTrees vg(HuffmanCode[] literalCodes, HuffmanCode[] distanceCodes) => throw Withheld();
    internal static HuffmanNode vh(HuffmanCode[] codes) => throw Withheld();
    internal static void vj(int symbol, out int baseLength, out int extraBits) => throw Withheld();
}
