using System;
using System.IO;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Windows.Forms;

namespace jalbevio.effects.scriptlab.batchprocessor
{
    static class Program
    {
        /// <summary>
        /// Starts the batch processor with no argument, a script's path, or /tmp:&lt;file&gt; as
        /// ScriptLab passes it. It sits in the editor's Effects folder and takes the editor's
        /// assemblies from the folder above.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            string editor = Path.GetDirectoryName(Path.GetDirectoryName(typeof(Program).Assembly.Location));
            AppDomain.CurrentDomain.AssemblyResolve += delegate(object sender, ResolveEventArgs e)
            {
                string path = Path.Combine(editor, new AssemblyName(e.Name).Name + ".dll");
                return File.Exists(path) ? Assembly.LoadFrom(path) : null;
            };
            Run(args);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        static void Run(string[] args)
        {
            Application.EnableVisualStyles();
            Application.Run(new Dialog(args));
        }
    }
}
