/*
 * Describes one page of a banded grid by number and label, with a base header height and the
 * top-level header bands, created empty.
 */
namespace Fenvalix.Models
{
    using System.Collections.Generic;

    public class GridBandedPage
    {
        public GridBandedPage()
        {
            PageBands = new List<FenvalixTemplateHeaderBand>();
        }

        public long Page { get; set; }

        public string PageLabel { get; set; }

        public long BaseHeaderHeight { get; set; }

        public List<FenvalixTemplateHeaderBand> PageBands { get; set; }
    }
}
