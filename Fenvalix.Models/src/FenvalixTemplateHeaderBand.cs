/*
 * Describes a header band that can contain both columns and nested bands, forming a tree of header
 * levels with its own text, height, position and frozen setting.
 */
namespace Fenvalix.Models
{
    using System.Collections.Generic;

    public class FenvalixTemplateHeaderBand
    {
        /// <summary>
        /// Both child lists are created here, so a band can be walked recursively without null
        /// checks until someone sets a list to null.
        /// </summary>
        public FenvalixTemplateHeaderBand()
        {
            ChildColumns = new List<FenvalixTemplateColumn>();
            ChildBands = new List<FenvalixTemplateHeaderBand>();
        }

        public string HeaderText { get; set; }

        public double HeaderHeight { get; set; }

        public int BandPosition { get; set; }

        public bool Frozen { get; set; }

        public bool AllowChildOverlay { get; set; }

        public List<FenvalixTemplateColumn> ChildColumns { get; set; }

        /// <summary>
        /// Holding bands of the same type lets headers nest to any depth.
        /// </summary>
        public List<FenvalixTemplateHeaderBand> ChildBands { get; set; }
    }
}
