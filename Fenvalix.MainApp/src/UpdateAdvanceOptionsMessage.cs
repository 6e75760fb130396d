/*
 * Holds EAltIDHandling values for import and export, each with its own active flag. It also holds
 * ExportUID with its ExportUIDActive flag.
 */
namespace Fenvalix.MainApp
{
    using Fenvalix.Common;

    public class UpdateAdvanceOptionsMessage
    {
        public EAltIDHandling ImportAltID { get; set; }
        public bool ImportActive { get; set; }

        public EAltIDHandling ExportAltID { get; set; }
        public bool ExportActive { get; set; }

        public bool ExportUID { get; set; }
        public bool ExportUIDActive { get; set; }
    }
}
