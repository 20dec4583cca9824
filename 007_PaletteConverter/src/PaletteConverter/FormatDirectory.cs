/*
 * Registers the palette file formats and builds file-dialog filter strings from them. Formats
 * creates a new list with new format objects on every read, and the loops below read it again on
 * each access. MatchExtension maps an extension to a format's index in that same order, or -1 when
 * none matches.
 */
using System;
using System.Collections.Generic;
using PaletteConverter.Formats;

namespace PaletteConverter
{
    public static class FormatDirectory
    {
        public static List<PFormat> Formats
        {
            get
            {
                List<PFormat> modules = new List<PFormat>();
                modules.Add(new PDN());
                modules.Add(new PSP());
                modules.Add(new Kuler());
                return modules;
            }
        }

        /// <summary>
        /// A format is listed when saving and it supports saving, or when loading and it supports
        /// loading. The two nested conditions express this because each condition passes outright
        /// in one of the two modes.
        /// </summary>
        public static string FormatString(bool saving)
        {
            string filter = "";
            for (int i = 0; i < FormatDirectory.Formats.Count; i++)
            {
                if (saving == true || FormatDirectory.Formats[i].SupportsLoading)
                {
                    if (saving == false || FormatDirectory.Formats[i].SupportsSaving)
                    {
                        if (i != 0) { filter += "|"; }
                        // Entries come out as label and pattern pairs joined by "|". For example,
                        // a format with description D and extension e adds "D (*.e)|*.e".
                        filter += FormatDirectory.Formats[i].Description + " (*." + FormatDirectory.Formats[i].Extension + ")|*." + FormatDirectory.Formats[i].Extension;
                    }
                }
            }
            return filter;
        }

        public static string GlobalFormatFlag(bool saving)
        {
            string expr = "";
            for (int i = 0; i < FormatDirectory.Formats.Count; i++)
            {
                if (saving == true || FormatDirectory.Formats[i].SupportsLoading)
                {
                    if (saving == false || FormatDirectory.Formats[i].SupportsSaving)
                    {
                        if (i != 0) { expr += ";"; }
                        // Patterns are joined by ";", so formats with extensions a and b give
                        // "*.a;*.b". This suits a single combined filter entry.
                        expr += "*." + FormatDirectory.Formats[i].Extension;
                    }
                }
            }
            return expr;
        }

        public static int MatchExtension(string fileExt)
        {
            int compIndex = -1;
            for (int i = 0; i < FormatDirectory.Formats.Count; i++)
            {
                // The comparison lowercases both sides, so it ignores case. fileExt must have no
                // leading dot, since Extension is written after "*.". The loop does not break, so
                // if several formats match, the last one wins.
                if (FormatDirectory.Formats[i].Extension.ToLower() == fileExt.ToLower())
                {
                    compIndex = i;
                }
            }
            return compIndex;
        }
    }
}
