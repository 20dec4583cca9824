#region Using directives


#endregion

namespace MiscUtil.Conversion
{
    #region Endianness enum

    /// <summary>
    /// Specifies the endianness of a system.
    /// </summary>
    public enum Endianness
    {
        /// <summary>
        /// Specifies a little-endian data layout where the
        /// least significant byte comes first.
        /// </summary>
        LittleEndian,

        /// <summary>
        /// Specifies a big-endian data layout where the
        /// most significant byte comes first.
        /// </summary>
        BigEndian
    }

    #endregion
}
