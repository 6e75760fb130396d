/*
 * Report wizard model extended with a paper kind and page margins. The paper kind defaults to the
 * default printer's paper size, or Letter when reading printer settings throws, and every margin
 * defaults to 100. The copy constructor builds a new Margins, so a Clone never shares margins with
 * its source. Equals and GetHashCode include both added properties alongside the base model's.
 */
using DevExpress.XtraReports.Wizards;
using System.Drawing.Printing;

namespace Fenvalix.ReportService {
	class FenvalixReportModel : XtraReportModel {
		public PaperKind PaperKind { get; set; }
		public System.Drawing.Printing.Margins PageMargins { get; set; }
		public FenvalixReportModel()
            : base() {
            try
            {
                PrinterSettings defaultPrinterSettings = new PrinterSettings();
				if(defaultPrinterSettings != null)
                {
                    PaperKind = defaultPrinterSettings.DefaultPageSettings.PaperSize.Kind;
                }
                else
                {
                    PaperKind = PaperKind.Letter; // DEFAULT for Fenvalix: PaperKind.Letter; // User had NO printers !!
                }
            }
            catch(System.Exception)
            {
                PaperKind = PaperKind.Letter; // DEFAULT for Fenvalix: PaperKind.Letter; //app will still run without a printer attached
            }

			PageMargins = new Margins(100, 100, 100, 100);
        }
		public FenvalixReportModel(FenvalixReportModel model)
            : base(model) {
			PaperKind = model.PaperKind;
			// Copying the four values gives the clone its own Margins instance.
			PageMargins = new Margins(model.PageMargins.Left,
				 model.PageMargins.Right,
				 model.PageMargins.Top,
				 model.PageMargins.Bottom);
		}
		public override object Clone() {
			return new FenvalixReportModel(this);
		}
		public override bool Equals(object obj) {
			FenvalixReportModel model = obj as FenvalixReportModel;
			// Margins overloads == to compare its four values, so equal margins held in separate
			// instances still match.
			return model != null && base.Equals(obj) &&
				PaperKind == model.PaperKind && PageMargins == model.PageMargins;
		}
		public override int GetHashCode() {
			return base.GetHashCode() ^
				PaperKind.GetHashCode() ^ PageMargins.GetHashCode();
		}
	}
}
