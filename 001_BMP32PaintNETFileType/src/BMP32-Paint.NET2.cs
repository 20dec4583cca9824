/*
 * Reads and writes uncompressed 32-bit bitmaps as Paint.NET documents. Loading parses a fixed
 * little-endian header through Bitmap32FileHeader.FromBytes and checks that the declared pixel
 * data fits in the stream. It then reads four bytes per pixel as blue, green, red and alpha,
 * filling rows from the bottom up. Saving flattens the document into a temporary surface, writes
 * the header field by field, then writes the pixels bottom row first in the same byte order. A
 * failed load shows the error in a message box and returns a blank 500×500 document instead of
 * throwing.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.Drawing.Drawing2D;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Forms;

using PaintDotNet;

namespace BMP32_Paint.NET_FileType
{
	public class MyFileType
		: FileType
	{
		/// <summary>
		/// Field order matches the order FromBytes reads and OnSave writes, so all three must
		/// change together.
		/// </summary>
		private struct Bitmap32FileHeader
		{
			public short signature;
			public int fileSize;
			public int reserved;
			public int imageOffset;
			public int imageHeaderSize;
			public int width;
			public int height;
			public short frameCount;
			public short colorDepth;
			public int compressionMode;
			public int imageSize;
			public int xDPI;
			public int yDPI;
			public int predefinedColors;
			public int importantColors;
			public short spacer;
			
			/// <summary>
			/// For a 10×20 image, imageSize is 4*10*20 = 800 and fileSize is 0x38 + 800 = 856,
			/// because pixel data starts right after the 0x38-byte header.
			/// </summary>
			public Bitmap32FileHeader(int bmpWidth, int bmpHeight)
			{
				signature = 0x424D;
				spacer = 0;
				compressionMode = 0;
				reserved = 0;
				width = bmpWidth;
				height = bmpHeight;
				xDPI = 96;
				yDPI = 96;
				frameCount = 1;
				colorDepth = 32;
				predefinedColors = 0;
				importantColors = 0;
				imageHeaderSize = 0x28;
				imageOffset = 0x38;
				imageSize = (4 * width * height);
				fileSize = 0x38 + imageSize;
			}
			
			public static Bitmap32FileHeader FromBytes(byte[] data)
			{
				// Short input is zero-padded to 0x38 bytes, so fields past the supplied data read
				// as zero.
				if(data.Length < 0x38)
				{
					byte[] temp = new byte[0x38];
					Array.Copy(data, temp, data.Length);
					data = temp;
				}
				
				Bitmap32FileHeader header = new Bitmap32FileHeader();
				
				Stream inputStream = new MemoryStream(data);
				
				header.signature = ReadBMPInt16(inputStream);
				header.fileSize = ReadBMPInt32(inputStream);
				header.reserved = ReadBMPInt32(inputStream);
				header.imageOffset = ReadBMPInt32(inputStream);
				header.imageHeaderSize = ReadBMPInt32(inputStream);
				header.width = ReadBMPInt32(inputStream);
				header.height = ReadBMPInt32(inputStream);
				header.frameCount = ReadBMPInt16(inputStream);
				header.colorDepth = ReadBMPInt16(inputStream);
				header.compressionMode = ReadBMPInt32(inputStream);
				header.imageSize = ReadBMPInt32(inputStream);
				header.xDPI = ReadBMPInt32(inputStream);
				header.yDPI = ReadBMPInt32(inputStream);
				header.predefinedColors = ReadBMPInt32(inputStream);
				header.importantColors = ReadBMPInt32(inputStream);
				header.spacer = ReadBMPInt16(inputStream);
				
				return header;
			}
		}
		
		/// <summary>
		/// These explicit-layout structs overlay the same four bytes, so the pointer casts below
		/// reinterpret bytes as integers in the host's byte order, not the file's.
		/// </summary>
		[StructLayout(LayoutKind.Explicit)] public struct ByteArray {
			[FieldOffset(0)] public byte b1;
			[FieldOffset(1)] public byte b2;
			[FieldOffset(2)] public byte b3;
			[FieldOffset(3)] public byte b4;
		}
		[StructLayout(LayoutKind.Explicit)] public struct Int32Array {
			[FieldOffset(0)] public int i1;
		}
		[StructLayout(LayoutKind.Explicit)] public struct Int16Array {
			[FieldOffset(0)] public short i1;
			[FieldOffset(2)] public short i2;
		}

		public MyFileType()
			: base("32-bit Bitmap Image",
				   FileTypeFlags.SupportsSaving |
				   FileTypeFlags.SupportsLoading, // indicates the behavior supported by this filetype plugin
				   new string[] { ".bmpx" }) // The supported extensions to this file format (note: the first extension in this array is used as the default)
		{
			
		}
		
		
		public static unsafe Int32Array BytesToInt32(ByteArray input)
		{
			ByteArray* inputPtr = &input;
			Int32Array* resultPtr = (Int32Array*)inputPtr;
			return *resultPtr;
		}
		
		public static unsafe ByteArray Int32ToBytes(Int32Array input)
		{
			Int32Array* inputPtr = &input;
			ByteArray* resultPtr = (ByteArray*)inputPtr;
			return *resultPtr;
		}
		
		public static unsafe Int16Array BytesToInt16(ByteArray input)
		{
			ByteArray* inputPtr = &input;
			Int16Array* resultPtr = (Int16Array*)inputPtr;
			return *resultPtr;
		}
		
		/// <summary>
		/// Assembles a little-endian value: bytes 01 02 00 00 give 0x0201 = 513. Any byte the
		/// stream does not supply stays zero.
		/// </summary>
		public static int ReadBMPInt32(Stream input)
		{
			byte[] bytes = new byte[4];
			input.Read(bytes, 0, 4);
			return bytes[0] + bytes[1]*0x100 + bytes[2]*0x10000 + bytes[3]*0x1000000;
		}
		
		public static short ReadBMPInt16(Stream input)
		{
			byte[] bytes = new byte[2];
			input.Read(bytes, 0, 2);
			return (short)(bytes[0] + bytes[1]*0x100);
		}

		// This function is called to load the file.
		protected override Document OnLoad(Stream input)
		{
			try
			{
				byte[] header = new byte[0x38];
				// Only 0x36 bytes are read into the 0x38 buffer, so the trailing spacer field
				// loads as zero.
				input.Read(header, 0, 0x36);
				Bitmap32FileHeader file = Bitmap32FileHeader.FromBytes(header);
				int width = file.width;
				int height = file.height;
				// The 4L makes the size product long, so large dimensions cannot overflow int. For
				// example, a 100×50 image needs 20000 bytes after imageOffset.
				if(width <= 0 || height <= 0 || file.imageOffset < 0 || file.imageOffset > input.Length ||
				   input.Length - file.imageOffset < 4L * width * height)
				{
					throw new InvalidDataException("The image dimensions in the file header do not match the file size.");
				}
				// Pixels start where the header says, not at a fixed 0x38.
				input.Position = file.imageOffset;
				Bitmap bmp = new Bitmap(width, height, PixelFormat.Format32bppArgb);
				// Rows are stored bottom-up, so the first row in the file fills y = height - 1.
				for(int y = height - 1; y != -1; y--)
				{
					for(int x = 0; x != width; x++)
					{
						byte[] color = new byte[4];
						int read = 0;
						// Stream.Read may return fewer bytes than requested, so it is repeated
						// until four arrive. A return of zero means the data ran out.
						while(read < 4)
						{
							int n = input.Read(color, read, 4 - read);
							if(n <= 0)
							{
								throw new EndOfStreamException();
							}
							read += n;
						}
						// Bytes on disk are B, G, R, A, so they are reordered into FromArgb(alpha,
						// red, green, blue).
						Color argb = Color.FromArgb(color[3], color[2], color[1], color[0]);
						bmp.SetPixel(x, y, argb);
					}
				}
				return Document.FromImage(bmp);
			}
			catch(Exception ex)
			{
				// The dimension check and any read error also end here, so the caller gets a blank
				// image rather than an exception.
				MessageBox.Show(ex.ToString());
				Bitmap bmp = new Bitmap(500, 500);
				return Document.FromImage(bmp);
			}
		}
		
		/// <summary>
		/// Output follows the host's byte order. On a little-endian machine, 0x38 becomes 38 00 00
		/// 00, which is the order the reader expects.
		/// </summary>
		public byte[] IntToBytes(int i)
		{
			ByteArray b = Int32ToBytes(new Int32Array {i1 = i});
			return new byte[] { b.b1, b.b2, b.b3, b.b4 };
		}

		// This function is called to save the file.
		protected override void OnSave(Document input, Stream output, SaveConfigToken token, Surface scratchSurface, ProgressEventHandler callback)
		{
			// Rendering flattens all layers into a new surface the size of the document.
			RenderArgs ra = new RenderArgs(new Surface(input.Size));
			input.Render(ra);
			Bitmap32FileHeader header = new Bitmap32FileHeader(ra.Bitmap.Width, ra.Bitmap.Height);
			
			output.WriteByte((byte)'B');
			output.WriteByte((byte)'M');
			output.Write(IntToBytes(header.fileSize), 0, 4);
			output.Write(IntToBytes(header.reserved), 0, 4);
			output.Write(IntToBytes(header.imageOffset), 0, 4);
			output.Write(IntToBytes(header.imageHeaderSize), 0, 4);
			output.Write(IntToBytes(header.width), 0, 4);
			output.Write(IntToBytes(header.height), 0, 4);
			output.WriteByte((byte)(header.frameCount - header.frameCount/0x100));
			output.WriteByte((byte)(header.frameCount/0x100));
			// colorDepth is 32, which fits in one byte. The zero written next is its high byte.
			output.WriteByte((byte)header.colorDepth);
			output.WriteByte(0);
			output.Write(IntToBytes(header.compressionMode), 0, 4);
			output.Write(IntToBytes(header.imageSize), 0, 4);
			output.Write(IntToBytes(header.xDPI), 0, 4);
			output.Write(IntToBytes(header.yDPI), 0, 4);
			output.Write(IntToBytes(header.predefinedColors), 0, 4);
			output.Write(IntToBytes(header.importantColors), 0, 4);
			// Only the spacer's two low bytes are written, which brings the header to exactly 0x38
			// bytes, matching imageOffset.
			output.Write(IntToBytes(header.spacer), 0, 2);
			
			// This mirrors the loop in OnLoad: bottom row first, each pixel written as B, G, R, A.
			for(int y = header.height - 1; y != -1; --y)
			{
				for(int x = 0; x != header.width; ++x)
				{
					Color argb = ra.Bitmap.GetPixel(x, y);
					output.WriteByte(argb.B);
					output.WriteByte(argb.G);
					output.WriteByte(argb.R);
					output.WriteByte(argb.A);
				}
			}
			// The flattened copy and its bitmap are only needed for this save.
			ra.Bitmap.Dispose();
			ra.Surface.Dispose();
		}
	}
}
