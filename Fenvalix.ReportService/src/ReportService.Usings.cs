using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.Models;
using DevExpress.Data.Filtering;
using DevExpress.DataAccess;
using DevExpress.DataAccess.ObjectBinding;
using DevExpress.Utils;
using DevExpress.XtraReports.UI;
using System.Collections.Concurrent;
using Fenvalix.DataService;

namespace Fenvalix.ReportService
{
    public partial class ReportService : IReportService
    {
    }
}
