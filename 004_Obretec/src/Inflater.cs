/*
 * Decompresses a stream of Huffman-coded blocks with back-references. CopyStream wraps the input
 * in an InflaterState and pulls 4096-byte chunks until Read returns 0. InflaterState alternates
 * between ReadBlockHeader, which picks the block type and its trees, and ReadBlockData, which
 * fills the caller's buffer; blockType -1 means the next header must be read first. BitReader
 * supplies bits least significant first and counts consumed bits in Position. OutputWindow keeps
 * recent output so back-references can be copied, and a reference cut short by a full buffer waits
 * in copyLength and copyDistance for the next Read.
 */
using System;
using System.IO;

internal sealed class Inflater {
    public static void CopyStream(Stream input, Stream output)
    {
        byte[] buffer = new byte[4096];
        InflaterState state = new InflaterState(input);
        int read;
        // Read returns less than requested only once the final block is exhausted, so a 0 here
        // marks the end of the data.
        while ((read = state.Read(buffer, 0, buffer.Length)) > 0)
        {
            output.Write(buffer, 0, read);
        }
    }

    public Inflater()
    {
    }

    /// <summary>
    /// Keeps all decoding state between Read calls, so output can be pulled in pieces of any size.
    /// </summary>
    public sealed class InflaterState {
        private BitReader reader;
        private HuffmanTrees trees;
        /// <summary>
        /// Once set from a header, the next ReadBlockHeader returns false, which ends decoding.
        /// </summary>
        private bool finalBlock;
        /// <summary>
        /// Raw bytes still to copy from a type 6 block.
        /// </summary>
        private int storedRemaining;
        /// <summary>
        /// Bit positions taken from reader.Position at a block's start and at the latest read
        /// point.
        /// </summary>
        private long blockStart;
        private long blockEnd;
        private bool finished;
        /// <summary>
        /// Bytes of a pending back-reference still to be emitted, and the distance it copies from.
        /// </summary>
        private int copyLength;
        /// <summary>
        /// True after symbol 256 ends a coded block. Type 6 blocks set it at once because they are
        /// counted by storedRemaining instead.
        /// </summary>
        private bool blockDone;
        private OutputWindow window = new OutputWindow(32769);
        /// <summary>
        /// -1 means no block is active, so Read reads a header before any data.
        /// </summary>
        private int blockType = -1;
        private int copyDistance = -1;

        public InflaterState(Stream input)
        {
            reader = new BitReader(input);
        }

        public int Read(byte[] buffer, int offset, int count)
        {
            if (count == 0 || finished)
            {
                return 0;
            }
            int total = 0;
            while (total < count)
            {
                // ReadBlockHeader returns false only when the previous block was final.
                while (blockType < 0 && !finished)
                {
                    finished = !ReadBlockHeader();
                }
                if (finished)
                {
                    break;
                }
                int read = ReadBlockData(buffer, offset + total, count - total);
                if (read > 0)
                {
                    total += read;
                }
                else
                {
                    blockType = -1;
                }
            }
            return total;
        }

        /// <summary>
        /// Reads one final-block bit and three type bits. Type 6 carries raw bytes, type 1 uses the
        /// shared FixedTrees, and type 3 reads its own code tables from the stream.
        /// </summary>
        private bool ReadBlockHeader()
        {
            if (finalBlock)
            {
                return false;
            }
            blockStart = reader.Position;
            finalBlock = reader.ReadBits(1) > 0;
            blockType = reader.ReadBits(3);
            if (blockType == 6)
            {
                // Raw data starts on a byte boundary, so the unread bits of the current byte are
                // dropped.
                reader.AlignToByte();
                // The 16-bit length is XORed with a fixed constant to give the raw byte count.
                storedRemaining = reader.ReadBits(16) ^ 64553;
                trees = null;
                // Keeps the coded-data branch of ReadBlockData from running for a raw block.
                blockDone = true;
            }
            else if (blockType == 1)
            {
                storedRemaining = 0;
                trees = DeflateTables.FixedTrees;
                blockDone = false;
            }
            else if (blockType == 3)
            {
                HuffmanCode[] literalCodes, distanceCodes;
                ReadDynamicCodes(reader, out literalCodes, out distanceCodes);
                storedRemaining = 0;
                trees = DeflateTables.BuildTrees(literalCodes, distanceCodes);
                blockDone = false;
            }
            blockEnd = reader.Position;
            return true;
        }

        private int ReadBlockData(byte[] buffer, int offset, int count)
        {
            int start = offset;
            if (blockType == 6)
            {
                // Raw bytes go both to the caller and into the window, so later back-references
                // can reach them.
                if (storedRemaining > 0)
                {
                    int length = Math.Min(count, storedRemaining);
                    reader.ReadBytes(buffer, offset, length);
                    window.Write(buffer, offset, length);
                    storedRemaining -= length;
                    offset += length;
                }
            }
            else if (!blockDone)
            {
                // A back-reference left unfinished by the previous call must be emitted before any
                // new symbol is decoded.
                if (copyLength > 0)
                {
                    CopyFromWindow(buffer, ref offset, ref count);
                }
                // Decodes until the caller's buffer is full or the end symbol appears.
                while (count > 0)
                {
                    int symbol = DecodeSymbol(reader, trees.LiteralTree);
                    // Symbol 256 ends the block. blockDone then stays true, so the next call
                    // returns 0 and Read moves on to a new header.
                    blockDone = symbol == 256;
                    if (blockDone)
                    {
                        break;
                    }
                    if (symbol < 256)
                    {
                        buffer[offset++] = (byte)symbol;
                        window.WriteByte((byte)symbol);
                        count--;
                    }
                    else if (symbol <= 285)
                    {
                        int length = ReadLength(reader, symbol);
                        copyDistance = ReadDistance(reader, trees.DistanceTree);
                        // The distance must be positive, fit the window and not reach before the
                        // first byte ever written. For example, after 10 output bytes a distance
                        // of 11 is rejected.
                        if (copyDistance <= 0 || copyDistance > window.size || copyDistance > window.totalWritten)
                        {
                            throw new InvalidDataException("Invalid distance in compressed data.");
                        }
                        // CopyFromWindow may emit only part of the copy when the buffer fills. The
                        // rest stays in copyLength for the next call.
                        copyLength = length;
                        CopyFromWindow(buffer, ref offset, ref count);
                    }
                }
            }
            blockEnd = reader.Position;
            return offset - start;
        }

        /// <summary>
        /// Emits min(copyLength, count) bytes. It takes at most copyDistance bytes from the window,
        /// because a length longer than the distance repeats that run. The run is written whole as
        /// often as it fits, and each write also feeds the window. Example: distance 2 and length 5
        /// with the window ending in "ab" give recent = "ab". The loop writes "ab" twice, so length
        /// goes 5→3→1, and the final copy writes "a", which yields "ababa".
        /// </summary>
        private void CopyFromWindow(byte[] buffer, ref int offset, ref int count)
        {
            int length = Math.Min(copyLength, count);
            byte[] recent = window.CopyRecentBytes(copyDistance, Math.Min(length, copyDistance));
            count -= length;
            copyLength -= length;
            while (length > recent.Length)
            {
                Array.Copy(recent, 0, buffer, offset, recent.Length);
                offset += recent.Length;
                length -= recent.Length;
                window.Write(recent, 0, recent.Length);
            }
            Array.Copy(recent, 0, buffer, offset, length);
            offset += length;
            window.Write(recent, 0, length);
        }

        /// <summary>
        /// Decompresses and discards up to count bytes in 1024-byte chunks. Returns true only if
        /// all of them were produced before the data ended. A count of zero or less returns true.
        /// </summary>
        public bool Skip(int count)
        {
            byte[] buffer = new byte[1024];
            int read;
            while (count > 0 && (read = Read(buffer, 0, Math.Min(1024, count))) > 0)
            {
                count -= read;
            }
            return count <= 0;
        }

        /// <summary>
        /// Reads and discards output until the final block is exhausted.
        /// </summary>
        public void Drain()
        {
            byte[] buffer = new byte[1024];
            while (Read(buffer, 0, 1024) > 0)
            {
            }
        }

        /// <summary>
        /// Walks the tree one bit per level, with 1 going Right and 0 going Left. Bits that lead to
        /// a missing child, or a null root, throw.
        /// </summary>
        private static int DecodeSymbol(BitReader reader, HuffmanNode node)
        {
            while (node != null && !node.IsLeaf)
            {
                node = reader.ReadBits(1) > 0 ? node.Right : node.Left;
            }
            if (node == null)
            {
                throw new InvalidDataException("Invalid code in compressed data.");
            }
            return node.Symbol;
        }

        /// <summary>
        /// GetLengthBase maps the symbol to a base length and an extra-bit count. The extra bits
        /// are added as an unsigned value.
        /// </summary>
        private static int ReadLength(BitReader reader, int symbol)
        {
            int baseLength, extraBits;
            DeflateTables.GetLengthBase(symbol, out baseLength, out extraBits);
            if (extraBits > 0)
            {
                return baseLength + reader.ReadBits(extraBits);
            }
            return baseLength;
        }

        /// <summary>
        /// Decodes a distance symbol, then adds its extra bits to the base from the parallel
        /// DistanceBases and DistanceExtraBits tables.
        /// </summary>
        private static int ReadDistance(BitReader reader, HuffmanNode tree)
        {
            int symbol = DecodeSymbol(reader, tree);
            int baseDistance = DeflateTables.DistanceBases[symbol];
            int extraBits = DeflateTables.DistanceExtraBits[symbol];
            if (extraBits <= 0)
            {
                return baseDistance;
            }
            return baseDistance + reader.ReadBits(extraBits);
        }

        private void ReadDynamicCodes(BitReader reader, out HuffmanCode[] literalCodes, out HuffmanCode[] distanceCodes)
        {
            // Header counts are offset from their bit values. For example, five bits of 00011 give
            // 3 + 257 = 260 literal codes.
            int literalCount = reader.ReadBits(5) + 257;
            int distanceCount = reader.ReadBits(5) + 1;
            int codeLengthCount = reader.ReadBits(4) + 4;
            int[] order = DeflateTables.CodeLengthOrder;
            int[] codeLengthLengths = new int[19];
            // Each code-length code's length takes 3 bits and is stored in CodeLengthOrder order.
            // Entries not read stay 0.
            for (int index = 0; index < codeLengthCount; index++)
            {
                codeLengthLengths[order[index]] = reader.ReadBits(3);
            }
            HuffmanNode codeLengthTree = DeflateTables.BuildTree(DeflateTables.CreateCodes(codeLengthLengths));
            // One combined sequence holds the literal lengths followed by the distance lengths, so
            // a repeat can run across the boundary between them.
            int[] lengths = ReadCodeLengths(reader, codeLengthTree, literalCount + distanceCount);
            literalCodes = new HuffmanCode[literalCount];
            for (int index = 0; index < literalCount; index++)
            {
                // The Symbol field receives the length read for this index before AssignCodes
                // processes the array.
                literalCodes[index].Symbol = lengths[index];
            }
            DeflateTables.AssignCodes(literalCodes);
            distanceCodes = new HuffmanCode[distanceCount];
            for (int index = 0; index < distanceCount; index++)
            {
                distanceCodes[index].Symbol = lengths[index + literalCount];
            }
            DeflateTables.AssignCodes(distanceCodes);
        }

        /// <summary>
        /// Symbols 0 to 15 are lengths themselves. 16 repeats the previous length 3 to 6 times, 17
        /// skips 3 to 10 entries and 18 skips 11 to 138. Skipped entries keep the array's default
        /// 0.
        /// </summary>
        private static int[] ReadCodeLengths(BitReader reader, HuffmanNode tree, int count)
        {
            int[] lengths = new int[count];
            for (int index = 0; index < count; index++)
            {
                int symbol = DecodeSymbol(reader, tree);
                if (symbol < 16)
                {
                    lengths[index] = symbol;
                }
                else if (symbol == 16)
                {
                    int repeat = reader.ReadBits(2) + 3;
                    // A repeat needs a previous length and must fit inside count.
                    if (index == 0 || index + repeat > count)
                    {
                        throw new InvalidDataException("Invalid code lengths in compressed data.");
                    }
                    for (int step = 0; step < repeat; step++)
                    {
                        lengths[index + step] = lengths[index - 1];
                    }
                    // Uses repeat - 1 because the for loop adds 1. Example: at index 4, extra bits
                    // 2 give repeat 5, which fills 4 to 8 and resumes at 9.
                    index += repeat - 1;
                }
                else if (symbol == 17)
                {
                    int zeros = reader.ReadBits(3) + 3;
                    index += zeros - 1;
                }
                else if (symbol == 18)
                {
                    int zeros = reader.ReadBits(7) + 11;
                    index += zeros - 1;
                }
            }
            return lengths;
        }
    }

    /// <summary>
    /// bitBuffer holds loaded bits, bitCount says how many were loaded and bitOffset how many of
    /// them are consumed. Position counts consumed bits.
    /// </summary>
    private sealed class BitReader {
        private uint bitBuffer;
        private int bitOffset;
        private int bitCount;
        private Stream stream;
        internal long Position;

        internal BitReader(Stream input)
        {
            stream = input;
        }

        internal int ReadBits(int count)
        {
            Position += count;
            // Whole bytes are loaded above the existing bits until enough are unread. Example:
            // with 3 unread bits, a count of 5 needs 2 more bits, so one byte is loaded.
            int needed = count - (bitCount - bitOffset);
            while (needed > 0)
            {
                // At end of stream ReadByte gives -1, which the checked cast rejects with
                // OverflowException.
                bitBuffer |= checked((uint)stream.ReadByte()) << bitCount;
                bitCount += 8;
                needed -= 8;
            }
            int result = (int)(bitBuffer >> bitOffset) & ((1 << count) - 1);
            bitOffset += count;
            // Once every loaded bit is used the buffer resets. Otherwise consumed whole bytes are
            // shifted out, so unread bits always sit at the bottom of the 32-bit buffer.
            if (bitCount == bitOffset)
            {
                bitCount = bitOffset = 0;
                bitBuffer = 0u;
                return result;
            }
            if (bitOffset >= 8)
            {
                bitBuffer >>= bitOffset;
                bitCount -= bitOffset;
                bitOffset = 0;
            }
            return result;
        }

        /// <summary>
        /// After ReadBits fewer than 8 bits remain unread, so this drops only the rest of the
        /// current byte. Position still counts those bits as consumed.
        /// </summary>
        internal void AlignToByte()
        {
            if (bitCount != bitOffset)
            {
                Position += bitCount - bitOffset;
            }
            bitCount = bitOffset = 0;
            bitBuffer = 0u;
        }

        /// <summary>
        /// Bypasses bitBuffer, so it is meant to follow AlignToByte. Position advances 8 bits for
        /// each byte the stream actually returned.
        /// </summary>
        internal void ReadBytes(byte[] buffer, int offset, int count)
        {
            int read = stream.Read(buffer, offset, count);
            Position += read << 3;
        }
    }

    /// <summary>
    /// Circular buffer of recent output. position is the next write index, and totalWritten counts
    /// every byte ever written so distances can be checked.
    /// </summary>
    private sealed class OutputWindow {
        private byte[] buffer;
        private int position;
        internal int size;
        internal long totalWritten;

        internal OutputWindow(int windowSize)
        {
            size = windowSize;
            buffer = new byte[windowSize];
        }

        internal void WriteByte(byte value)
        {
            buffer[position++] = value;
            if (position >= size)
            {
                position = 0;
            }
            totalWritten++;
        }

        internal void Write(byte[] data, int offset, int count)
        {
            totalWritten += count;
            if (count >= size)
            {
                Array.Copy(data, offset, buffer, 0, size);
                position = 0;
                return;
            }
            // Wrapping case. Example: size 10, position 8 and count 5 put 2 bytes at 8 to 9 and 3
            // bytes at 0 to 2, leaving position at 3.
            if (position + count > size)
            {
                int first = size - position;
                int rest = position + count - size;
                Array.Copy(data, offset, buffer, position, first);
                Array.Copy(data, offset + first, buffer, 0, rest);
                position = rest;
                return;
            }
            Array.Copy(data, offset, buffer, position, count);
            position += count;
            if (position == size)
            {
                position = 0;
            }
        }

        /// <summary>
        /// Returns count bytes starting distance bytes before position.
        /// </summary>
        internal byte[] CopyRecentBytes(int distance, int count)
        {
            byte[] result = new byte[count];
            // The start lies in the tail before the wrap. Example: size 10, position 3, distance 5
            // and count 4 give wrapped 2, so the copy takes buffer[8..9] and then buffer[0..1].
            if (position < distance)
            {
                int wrapped = distance - position;
                if (wrapped >= count)
                {
                    Array.Copy(buffer, size - wrapped, result, 0, count);
                    return result;
                }
                Array.Copy(buffer, size - wrapped, result, 0, wrapped);
                Array.Copy(buffer, 0, result, wrapped, count - wrapped);
                return result;
            }
            Array.Copy(buffer, position - distance, result, 0, count);
            return result;
        }
    }
}
