using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.Models;
using DevExpress.Data.Filtering;
using DevExpress.DataAccess;
using DevExpress.DataAccess.DataFederation;
using DevExpress.DataAccess.ObjectBinding;
using DevExpress.DataAccess.Sql;
using DevExpress.Utils;
using DevExpress.Xpo;
using DevExpress.XtraReports.Services;
using DevExpress.XtraReports.UI;
using System.Collections.Concurrent;
using Fenvalix.DataService;

namespace Fenvalix.ReportService
{
    public partial class ReportService : IReportService
    {
    }
}
