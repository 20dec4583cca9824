/*
 * Converts between integers and bytes in big-endian order by filling in the byte-order hooks of
 * EndianBitConverter. It reports itself as big-endian, writes a value's bytes most significant
 * first, and reads them back in the same order.
 */
using System;

namespace MiscUtil.Conversion
{
    /// <summary>
    /// Equivalent of System.BitConverter, but with big-endian byte order.
    /// </summary>
    public sealed class BigEndianBitConverter : EndianBitConverter
    {
        #region implemented abstract members of EndianBitConverter
        /// <summary>
        /// Indicates the byte order ("endianness") in which data is converted using this class.
        /// </summary>
        public sealed override bool IsLittleEndian()
        {
            return false;
        }
        #endregion

        #region implemented abstract members of EndianBitConverter
        public sealed override Endianness Endianness {
            get {
                return Endianness.BigEndian;
            }
        }
        #endregion

        #region implemented abstract members of EndianBitConverter

        protected override void CopyBytesImpl(long value, int bytes, byte[] buffer, int index)
        {
            // Writes the low byte into the last slot and moves backward. For example, value 0x0102
            // with bytes 2 at index 0 gives buffer[1]=0x02 and buffer[0]=0x01.
            int endOffset = index+bytes-1;
            for (int i=0; i < bytes; i++)
            {
                buffer[endOffset-i] = (byte)(value & 0xff);
                value = value >> 8;
            }
        }

        protected override long FromBytes (byte[] buffer, int startIndex, int bytesToConvert)
        {
            long ret = 0;
            for (int i=0; i < bytesToConvert; i++)
            {
                // Each new byte shifts the earlier ones up eight bits, so the first byte ends up
                // most significant: bytes {0x01,0x02} give 0x0102.
                ret = unchecked((ret << 8) | buffer[startIndex+i]);
            }
            return ret;
        }
        #endregion
    }
}
