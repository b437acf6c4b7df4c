// Stand-in for meteorite.exe, a Windows Matroska repair tool that can't be had here. It reads the
// Matroska (EBML) file given after -i and reports its Segment size and the byte position of each
// Cluster inside the Segment, in the lines the toolbox parses. It repairs nothing.
using System;
using System.IO;

static class Program
{
    const long SegmentId = 0x18538067, ClusterId = 0x1F43B675;

    static int Main(string[] args)
    {
        int i = Array.IndexOf(args, "-i");
        if (i < 0 || i + 1 >= args.Length)
        {
            Console.Error.WriteLine("usage: meteorite -i <file.mkv>");
            return 1;
        }
        using (var stream = File.OpenRead(args[i + 1]))
        {
            while (stream.Position < stream.Length)
            {
                long id = ReadVint(stream, false), size = ReadVint(stream, true);
                if (id != SegmentId)
                {
                    stream.Position += size;
                    continue;
                }
                long start = stream.Position;
                long end = size < 0 ? stream.Length : start + size;
                Console.WriteLine("Segment size: " + (end - start));
                int cluster = 0;
                while (stream.Position < end)
                {
                    long position = stream.Position - start;
                    long childId = ReadVint(stream, false), childSize = ReadVint(stream, true);
                    if (childId == ClusterId)
                        Console.WriteLine("Cluster " + ++cluster + " on byte " + position);
                    if (childSize < 0)
                        break;
                    stream.Position += childSize;
                }
                return 0;
            }
        }
        Console.Error.WriteLine("No Matroska segment found");
        return 1;
    }

    // An EBML variable-length number: the leading zero bits of the first byte give its length.
    // Sizes drop the length marker; a size of all ones means "unknown" and is returned as -1.
    static long ReadVint(Stream stream, bool isSize)
    {
        int first = stream.ReadByte();
        if (first <= 0)
            throw new InvalidDataException("Broken EBML number at byte " + stream.Position);
        int length = 1;
        while ((first & (0x80 >> (length - 1))) == 0)
            length++;
        long value = isSize ? first & (0xFF >> length) : first;
        bool allOnes = value == (0xFF >> length);
        for (int n = 1; n < length; n++)
        {
            int b = stream.ReadByte();
            allOnes &= b == 0xFF;
            value = (value << 8) | (uint)b;
        }
        return isSize && allOnes ? -1 : value;
    }
}
