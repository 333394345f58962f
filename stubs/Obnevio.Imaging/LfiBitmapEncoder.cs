// Stand-in for the imaging SDK's LfiBitmapEncoder: writes its frames as one (multi-page) baseline TIFF, uncompressed RGB.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Runtime.InteropServices;

namespace Obnevio.Imaging
{
    public enum LfiContainerFormat
    {
        ContainerFormatTiff
    }

    /// <summary>
    /// Encodes frames into an image container; each frame becomes one page.
    /// </summary>
    public class LfiBitmapEncoder
    {
        public LfiBitmapEncoder(LfiContainerFormat format)
        {
            if (format != LfiContainerFormat.ContainerFormatTiff)
            {
                throw new NotSupportedException("Container format " + format + " is not supported.");
            }
            Frames = new List<LfiBitmapFrame>();
        }

        public IList<LfiBitmapFrame> Frames { get; set; }

        public void Save(Stream stream)
        {
            if (stream == null)
            {
                throw new ArgumentNullException("stream");
            }
            if (Frames == null || Frames.Count == 0)
            {
                throw new InvalidOperationException("There is no frame to encode.");
            }
            WriteTiff(stream, Frames);
        }

        // Little-endian TIFF: header, then for each frame its pixel strip, its resolution values
        // and its IFD; each IFD links to the next one.
        private static void WriteTiff(Stream stream, IList<LfiBitmapFrame> frames)
        {
            const short TypeShort = 3, TypeLong = 4, TypeRational = 5;
            const int EntryCount = 12;

            BinaryWriter w = new BinaryWriter(stream);
            long start = stream.Position;
            w.Write((byte)'I');
            w.Write((byte)'I');
            w.Write((short)42);
            long nextIfdLink = stream.Position;
            w.Write(0);

            for (int f = 0; f < frames.Count; f++)
            {
                Bitmap bmp = frames[f].Source.Bitmap;
                int width = bmp.Width, height = bmp.Height;
                byte[] pixels = GetRgb(bmp);

                uint stripOffset = (uint)(stream.Position - start);
                w.Write(pixels);
                if ((stream.Position - start) % 2 != 0)
                {
                    w.Write((byte)0);
                }
                uint bitsOffset = (uint)(stream.Position - start);
                w.Write((short)8);
                w.Write((short)8);
                w.Write((short)8);
                uint resOffset = (uint)(stream.Position - start);
                w.Write((uint)Math.Round(bmp.HorizontalResolution * 100));
                w.Write(100u);
                w.Write((uint)Math.Round(bmp.VerticalResolution * 100));
                w.Write(100u);

                uint ifdOffset = (uint)(stream.Position - start);
                long here = stream.Position;
                stream.Position = nextIfdLink;
                w.Write(ifdOffset);
                stream.Position = here;

                w.Write((short)EntryCount);
                WriteEntry(w, 254, TypeLong, 1, frames.Count > 1 ? 2u : 0u);   // NewSubfileType: page
                WriteEntry(w, 256, TypeLong, 1, (uint)width);
                WriteEntry(w, 257, TypeLong, 1, (uint)height);
                WriteEntry(w, 258, TypeShort, 3, bitsOffset);                   // BitsPerSample 8,8,8
                WriteEntry(w, 259, TypeShort, 1, 1);                            // no compression
                WriteEntry(w, 262, TypeShort, 1, 2);                            // RGB
                WriteEntry(w, 273, TypeLong, 1, stripOffset);
                WriteEntry(w, 277, TypeShort, 1, 3);                            // SamplesPerPixel
                WriteEntry(w, 278, TypeLong, 1, (uint)height);                  // one strip
                WriteEntry(w, 279, TypeLong, 1, (uint)pixels.Length);
                WriteEntry(w, 282, TypeRational, 1, resOffset);
                WriteEntry(w, 283, TypeRational, 1, resOffset + 8);
                nextIfdLink = stream.Position;
                w.Write(0);
            }
            w.Flush();
        }

        private static void WriteEntry(BinaryWriter w, short tag, short type, int count, uint value)
        {
            w.Write(tag);
            w.Write(type);
            w.Write(count);
            if (type == 3 && count == 1)
            {
                // A single SHORT sits left-aligned in the value field.
                w.Write((ushort)value);
                w.Write((ushort)0);
            }
            else
            {
                w.Write(value);
            }
        }

        private static byte[] GetRgb(Bitmap bmp)
        {
            int width = bmp.Width, height = bmp.Height;
            byte[] rgb = new byte[width * height * 3];
            BitmapData data = bmp.LockBits(new Rectangle(0, 0, width, height), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb);
            try
            {
                byte[] row = new byte[Math.Abs(data.Stride)];
                for (int y = 0; y < height; y++)
                {
                    Marshal.Copy(IntPtr.Add(data.Scan0, y * data.Stride), row, 0, row.Length);
                    int o = y * width * 3;
                    for (int x = 0; x < width; x++)
                    {
                        // Memory order is blue, green, red.
                        rgb[o + x * 3] = row[x * 3 + 2];
                        rgb[o + x * 3 + 1] = row[x * 3 + 1];
                        rgb[o + x * 3 + 2] = row[x * 3];
                    }
                }
            }
            finally
            {
                bmp.UnlockBits(data);
            }
            return rgb;
        }
    }
}
