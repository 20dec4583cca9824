/*
 * Lists the menu commands the program offers, each as a PCommand implementation. Every read of
 * Commands builds a new list, so callers get their own command objects.
 */
using System.Collections.Generic;

namespace PaletteConverter
{
    public static class CommandDirectory
    {
        public static List<PCommand> Commands
        {
            get
            {
                // make another PCommand if you want another plugin
                List<PCommand> _commands = new List<PCommand>();
                // Each get creates new instances, so two reads never share objects. Callers
                // receive the commands in the order they are added here.
                _commands.Add(new NewPalette());
                _commands.Add(new OpenPalette());
                _commands.Add(new SavePalette());
                _commands.Add(new SavePaletteAs());
                _commands.Add(new Exit());
                _commands.Add(new Undo());
                _commands.Add(new Redo());
                _commands.Add(new Cut());
                _commands.Add(new Copy());
                _commands.Add(new Paste());
                _commands.Add(new Resize());
                _commands.Add(new RandomColour());
                _commands.Add(new GrabColour());
                _commands.Add(new InstallToPDN());
                _commands.Add(new HelpTopics());
                _commands.Add(new UpdateCheck());
                _commands.Add(new Crash());
                _commands.Add(new About());

                return _commands;
            }
        }
    }
}
