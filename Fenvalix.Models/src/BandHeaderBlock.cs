/*
 * Groups a list of banded grid pages, created empty by the constructor so callers can add pages at
 * once.
 */
namespace Fenvalix.Models
{
    using System.Collections.Generic;

    public class BandHeaderBlock
    {
        public BandHeaderBlock()
        {
            BandedPages = new List<GridBandedPage>();
        }

        public List<GridBandedPage> BandedPages { get; set; }
    }
}
