/*
 * Reports progress of a database conversion step. Action defaults to cvBeginConversion,
 * TypeMessage to Information and the text fields to empty strings. DataRow starts as null and the
 * numeric fields start at 0.
 */
using System.Data;

namespace Fenvalix.Common {
	public class UpgradeStatusMessage {
		public int Rows {
			get; set;
		}
		public DataRow DataRow {
			get;set;
		}
		public EConvMsgType Action {
			get; set;
		} = EConvMsgType.cvBeginConversion;

		public string Message {
			get; set;
		} = "";
		public string ExceptionMsg {
			get; set;
		} = "";

		public int RowIndex {
			get; set;
		}

		public bool Display {
			get; set;
		}

		public ELogPriority TypeMessage {
			get; set;
		} = ELogPriority.Information;

		public string TableNameConversionFrom {
			get; set;
		} = "";
		public string TableNameConversionTo {
			get; set;
		} = "";
		public EConvCountType CountType {
			get; set;
		}
		public long Count {
			get; set;
		}
	}
}
