/*
 * Registers a Paint.NET file type that opens raw camera images with the listed extensions, loading
 * only. Loading rewinds the stream and shows a first dialog that yields the file bytes and filter
 * settings. The decoder then identifies the camera make and model from those bytes. A second
 * dialog takes the make, model, settings and bytes and produces the layer. A cancelled dialog or a
 * failed identify returns null; otherwise a new document sized to that layer holds it as its one
 * layer.
 */
using System.Windows.Forms;
using System.IO;

namespace RawReader
{
    public class RawFileTypes : PaintDotNet.IFileTypeFactory
    {
        /// <summary>
        /// One shared instance serves every factory call, since the field is static.
        /// </summary>
        private static readonly PaintDotNet.FileType Raw = new RawFileType();
        private static PaintDotNet.FileType[] fileTypes = new PaintDotNet.FileType[] { Raw };

        /// <summary>
        /// Returns the same static array on each call rather than building new file types.
        /// </summary>
        public PaintDotNet.FileType[] GetFileTypeInstances()
        {
            return fileTypes;
        }
    }

    public sealed class RawFileType : PaintDotNet.FileType
    {
        public RawFileType()
            : base("Raw", PaintDotNet.FileTypeFlags.SupportsLoading | PaintDotNet.FileTypeFlags.SupportsLayers, new string[] {".raw", ".dng", ".nef", ".crw", ".cr2", ".mrw", ".raf", ".x3f", ".orf" } )
        {
        }

        protected override PaintDotNet.Document OnLoad(Stream input)
        {
            // Rewinds the stream so the dialog starts from the first byte, wherever the caller
            // left the position.
            input.Seek(0, SeekOrigin.Begin);
            RawFileDialog fileDialog = new RawFileDialog(input);

            DialogResult result = fileDialog.ShowDialog();
            fileDialog.Dispose();
            if (result != DialogResult.OK)
            {
                return null;
            }

            // The dialog has read the whole file into memory, since the decoder takes the file as
            // one byte array.
            byte[] data = fileDialog.Data;

            dcraw.IdentifyInfo identifyInfo = new dcraw.IdentifyInfo();
            // Identifies the camera from the in-memory bytes; only make and model are used from
            // the result, and only to pass on to the next dialog.
            dcraw.ReturnResult ret = dcraw.ReadIdentifyInfo(data, ref identifyInfo);
            if (ret != dcraw.ReturnResult.Ok)
            {
                MessageBox.Show("Cannot get information from stream.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return null;
            }

            LoadFileDialog loadFileDialog = new LoadFileDialog(identifyInfo.cameraMake, identifyInfo.cameraModel, fileDialog.FilterInfo, data);
            // A picture that cannot be decoded opens nothing; the dialog has said so.
            DialogResult loaded = loadFileDialog.ShowDialog();
            loadFileDialog.Dispose();
            if (loaded != DialogResult.OK)
            {
                return null;
            }

            // The document takes its size from the decoded layer, so the canvas always matches the
            // picture that is added next.
            PaintDotNet.Document document = new PaintDotNet.Document(loadFileDialog.Layer.Width, loadFileDialog.Layer.Height);
            document.Layers.Add(loadFileDialog.Layer);

            return document;
        }
    }
}
