// Stand-in for ScriptLab's common library (namespace jalbevio.effects.common): files and pictures.
using System;
using System.IO;
using System.Runtime.Serialization.Formatters.Binary;
using System.Windows.Forms;
using PaintDotNet;

namespace jalbevio.effects.common
{
    public static class FileMan
    {
        /// <summary>Reads an object that BinaryFormatter wrote; false when the file cannot be read so.</summary>
        public static bool LoadFileBinary(string fileName, ref object obj)
        {
            try
            {
                using (FileStream stream = File.OpenRead(fileName))
                    obj = new BinaryFormatter().Deserialize(stream);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>Opens a picture through the file type of its extension, as the editor does.</summary>
        public static Document LoadDocument(IWin32Window owner, string fileName, ref FileType fileType, ProgressEventHandler progress)
        {
            fileType = FileType.ForFile(fileName);
            using (FileStream stream = File.OpenRead(fileName))
                return fileType.Load(stream);
        }

        public static DialogResult ChooseImageFiles(IWin32Window owner, out string[] fileNames, bool multiselect, string startFolder)
        {
            using (OpenFileDialog dialog = new OpenFileDialog())
            {
                dialog.Title = "Add Images";
                dialog.Filter = "Pictures|*.png;*.jpg;*.jpeg;*.bmp;*.bmpx|All files|*.*";
                dialog.Multiselect = multiselect;
                dialog.InitialDirectory = startFolder;
                DialogResult result = dialog.ShowDialog(owner);
                fileNames = dialog.FileNames;
                return result;
            }
        }
    }
}
