/*
 * Holds one user-adjustable grid column's position, header, bound name, width, WPF text trimming
 * and alignment, tooltip and visibility for saving as JSON.
 */
namespace Fenvalix.Models
{
    using System.Windows;
    using Newtonsoft.Json;

    /// <summary>
    /// OptOut serializes every public member unless it is marked to be ignored, so a newly added
    /// property is persisted automatically.
    /// </summary>
    [JsonObject(MemberSerialization.OptOut)]
    public class GridColumnModel
    {
        public int Position { get; set; }

        public string HeaderText { get; set; }

        public string MappingName { get; set; }

        public double Width { get; set; }

        public TextTrimming TextTrimming { get; set; }

        public bool ShowHeaderToolTip { get; set; }

        public string HeaderToolTip { get; set; }

        public TextAlignment TextAlignment { get; set; }

        public bool ShowColumn { get; set; }
    }
}
