/*
 * Wraps a native raw decoder behind a static API that picks the 32-bit or 64-bit library from the
 * process pointer size. The native calls that take no file bytes (GetIdentifyInfo, GetImage,
 * FreeImage) work on data the library kept from an earlier call, so state lives on the native side
 * between calls. GetImage asks for the loaded image size first, allocates a managed buffer of that
 * size and lets the native code fill it through a pinned pointer. The structs and enums are
 * marshalled by value, so their layout and numeric values must match the native declarations.
 */
using System;
using System.Runtime.InteropServices;

namespace RawReader
{
    public static class dcraw
    {
        /// <summary>
        /// The values are explicit because they cross to native code as plain ints inside
        /// FilterInfo.
        /// </summary>
        public enum Quality : int
        {
            HalfSize = -1,
            Bilinear = 0,
            VariableGradients = 1,
            PatternPixelGrouping = 2,
            Adaptive = 3,
        }

        public enum WhiteBalance : int
        {
            Shot = 0,
            Camera = 1,
            Average = 2,
            Custom = 3,
        }

        /// <summary>
        /// No explicit values, so members number 0 to 5 in order; reordering them changes what the
        /// native side receives.
        /// </summary>
        public enum ColorSpace : int
        {
            RAW,
            sRGB,
            Adobe1998,  
            WideGamutD65,
            ProPhotoD65,
            XYZ,
        }

        /// <summary>
        /// Native Int32 results are cast straight to this enum, so a code outside 0 to 4 becomes an
        /// unnamed enum value rather than an error.
        /// </summary>
        public enum ReturnResult : int
        {
            Ok = 0,
            CannotOpenFile = 1,
            ErrorReadingFile = 2,
            NoImage = 3,
            InvalidArguments = 4,
        }

        /// <summary>
        /// Filled by the native code, so field order and types must match its struct exactly; the
        /// strings are fixed 64-character inline buffers, not pointers.
        /// </summary>
        public struct IdentifyInfo
        {
            public Int64 timeStamp;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 64)]
            public string cameraMake;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 64)]
            public string cameraModel;
            [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 64)]
            public string artist;
            public UInt32 dngVersion;
            public float isoSpeed;
            public float shutter;
            public float aperture;
            public float focalLength;
            public Int32 embeddedProfile;
            public Int32 rawImages;
            public double pixelAspect;
            public UInt16 thumbWidth;
            public UInt16 thumbHeight;
            public UInt16 rawWidth;
            public UInt16 rawHeight;
            public UInt16 imageWidth;
            public UInt16 imageHeight;
            public UInt16 loadedImageWidth;
            public UInt16 loadedImageHeight;
            public int bytesPerSample;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 16)]
            public char[] filterPattern;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
            public float[] daylightMul;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
            public float[] cameraMul;
        }

        /// <summary>
        /// Passed by reference to the native GetImage; the four-element customWhiteBalance array is
        /// laid out inline.
        /// </summary>
        public struct FilterInfo
        {
            public Quality quality;
            public ColorSpace colorSpace;
            public WhiteBalance whiteBalance;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
            public float[] customWhiteBalance;
            public float waveletThreshold;
            public float brightness;
            public float chromAbberRed;
            public float chromAbberBlue;
            public int black;
        }

        private static bool Is64Bit
        {
            get
            {
                // A pointer size of 8 bytes means a 64-bit process, which can only load the 64-bit
                // library.
                return Marshal.SizeOf(IntPtr.Zero) == 8;
            }
        }

        public static ReturnResult ReadIdentifyInfo(byte[] data, ref IdentifyInfo info)
        {
            if (Is64Bit)
            {
                return (ReturnResult) dcraw64.ReadIdentifyInfo(data, data.Length, ref info);
            }
            else
            {
                return (ReturnResult) dcraw32.ReadIdentifyInfo(data, data.Length, ref info);
            }
        }

        public static ReturnResult ReadImage(byte[] data, bool halfSize)
        {
            if (Is64Bit)
            {
                // The native side takes an Int32 flag, so the bool becomes 1 or 0.
                return (ReturnResult)dcraw64.ReadImage(data, data.Length, halfSize ? 1 : 0);
            }
            else
            {
                return (ReturnResult)dcraw32.ReadImage(data, data.Length, halfSize ? 1 : 0);
            }
        }

        public static ReturnResult GetIdentifyInfo(ref IdentifyInfo info)
        {
            if (Is64Bit)
            {
                return (ReturnResult)dcraw64.GetIdentifyInfo(ref info);
            }
            else
            {
                return (ReturnResult)dcraw32.GetIdentifyInfo(ref info);
            }
        }

        public unsafe static ReturnResult GetImage(out byte[] image, FilterInfo info)
        {
            // Set before any return so the out parameter stays null on every failure path.
            image = null;
            IdentifyInfo identifyInfo = new IdentifyInfo();
            // Reads the size of the image the library currently holds; the buffer below depends on
            // it.
            ReturnResult result = GetIdentifyInfo(ref identifyInfo);

            if (result != ReturnResult.Ok)
            {
                return result;
            }

            // Computed in long so the product cannot overflow; for 4000 by 3000 it is 60,000,000
            // bytes, but 65535 by 65535 gives about 21.5 billion, over int.MaxValue, and the
            // method returns ErrorReadingFile.
            long imageSize = (long)identifyInfo.loadedImageWidth * identifyInfo.loadedImageHeight * 5;
            if (imageSize > int.MaxValue)
            {
                return ReturnResult.ErrorReadingFile;
            }

            image = new byte[imageSize];
            // The native call takes the settings by reference; anything it writes stays in this
            // local copy and never reaches the caller.
            FilterInfo filterInfo = info;
            // Pinning keeps the garbage collector from moving the array while native code writes
            // into it; the pointer is only valid inside this block.
            fixed (byte* pImage = image)
            {
                if (Is64Bit)
                {
                    return (ReturnResult)dcraw64.GetImage(pImage, ref filterInfo);
                }
                else
                {
                    return (ReturnResult)dcraw32.GetImage(pImage, ref filterInfo);
                }
            }
        }

        public static void FreeImage()
        {
            if (Is64Bit)
            {
                dcraw64.FreeImage();
            }
            else
            {
                dcraw32.FreeImage();
            }
        }

        /// <summary>
        /// Entry points resolved from dcraw.dll on first call; names and signatures must match that
        /// library's exports.
        /// </summary>
        sealed class dcraw32
        {
            [DllImport("dcraw.dll", CharSet = CharSet.Ansi)]
            internal static extern Int32 ReadIdentifyInfo(byte[] data, Int32 length, ref IdentifyInfo identifyInfo);

            [DllImport("dcraw.dll", CharSet = CharSet.Ansi)]
            internal static extern Int32 ReadImage(byte[] data, Int32 length, Int32 halfSize);

            [DllImport("dcraw.dll", CharSet = CharSet.Ansi)]
            internal static extern Int32 GetIdentifyInfo(ref IdentifyInfo identifyInfo);

            [DllImport("dcraw.dll", CharSet = CharSet.Ansi)]
            internal static extern unsafe Int32 GetImage(byte* pImage, ref FilterInfo filterInfo);

            [DllImport("dcraw.dll", CharSet = CharSet.Ansi)]
            internal static extern void FreeImage();
        }

        /// <summary>
        /// The same five entry points from dcraw64.dll; any change to one class must be made to the
        /// other.
        /// </summary>
        sealed class dcraw64
        {
            [DllImport("dcraw64.dll", CharSet = CharSet.Ansi)]
            internal static extern Int32 ReadIdentifyInfo(byte[] data, Int32 length, ref IdentifyInfo identifyInfo);

            [DllImport("dcraw64.dll", CharSet = CharSet.Ansi)]
            internal static extern Int32 ReadImage(byte[] data, Int32 length, Int32 halfSize);

            [DllImport("dcraw64.dll", CharSet = CharSet.Ansi)]
            internal static extern Int32 GetIdentifyInfo(ref IdentifyInfo identifyInfo);

            [DllImport("dcraw64.dll", CharSet = CharSet.Ansi)]
            internal static extern unsafe Int32 GetImage(byte* pImage, ref FilterInfo filterInfo);

            [DllImport("dcraw64.dll", CharSet = CharSet.Ansi)]
            internal static extern void FreeImage();
        }
    }
}
