/*
 * Makes the bitmap file type available to Paint.NET by returning a fresh MyFileType instance on
 * each request.
 */
using PaintDotNet;

namespace BMP32_Paint.NET_FileType
{
    public class MyFileTypeFactory
        : IFileTypeFactory
    {
        #region IFileTypeFactory Members

        public FileType[] GetFileTypeInstances()
        {
            return new FileType[] { new MyFileType() };
        }

        #endregion
    }
}
