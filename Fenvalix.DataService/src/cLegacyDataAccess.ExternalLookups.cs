/*
 * Reads person, repository and source records from an OLE DB database into the program's models,
 * with helpers that count media links, build citation templates and fetch a few individual fields.
 * Most lookups create a command, pick a SELECT whose columns depend on the database version
 * fields, and copy each returned row into the model, so the last row wins and success means at
 * least one row was read. The three record lookups log failures through the DevExpress Messenger
 * as ImportExportLogMessage and rethrow. GetFileUseCount logs and returns 0, and the smaller
 * helpers have no handler. GetExternalPersonByID maps a linked record to a local PersonID through
 * the parent service's sync records, and GetFullCitation builds on GetExternalSourceByID.
 */
using Fenvalix.AccessSupport;
using Fenvalix.Common;
using Fenvalix.Models;
using DevExpress.Mvvm;
using System;
using System.Data;
using System.Data.OleDb;
using System.Linq;
using System.Text;

namespace Fenvalix.DataService
{
    public partial class cLegacyDataAccess : cBaseDataAccess, IExtDataAccess
    {
		/// <summary>
		/// Fills person from one tblIR lookup, then loads its marriages. Every text field is
		/// cleared first, with IsLiving set true and PersonID -1, so an empty or failed lookup
		/// leaves nothing from earlier use. An empty LinkedID returns false at once. Because
		/// PersonID starts at -1, the sync lookup below runs for the first row with a positive
		/// IDIR.
		/// </summary>
		public override bool GetExternalPersonByID(CPerson person)
		{
			bool flag = false;
			person.Given = "";
			person.Surname = "";
			person.BirthYear = "";
			person.DeathYear = "";
			person.MarriageYear = "";
			person.MarriedNames = "";
			person.BirthLoc = "";
			person.DeathLoc = "";
			person.Sex = "";
			person.Prefix = "";
			person.Suffix = "";
			person.NickName = "";
			person.Alias = "";
			person.AFN = "";
			person.RefNo = "";
			person.FSID = "";
			person.UID = "";
			person.IsLiving = true;
			person.PersonID = -1L;
			try
			{
				OleDbCommand oleDbCommand = conMain.CreateCommand();
				// Query shape by mDBVersion: below 776 FSID is an empty literal; 776 and 777 read
				// tblIR.FSID and add an empty MarriedNames column; 778 and above take FSID from
				// tblFS joined on IDIR. Birth and death places come from LEFT JOINs to tblLR, so a
				// missing place gives null columns instead of dropping the person. Each text ends
				// in "WHERE tblIR." for the column test appended below.
				if (mDBVersion < 776)
				{
					oleDbCommand.CommandText = "SELECT tblIR.ID AS UniqueID, tblIR.IDIR AS LinkedID, tblIR.Surname as Surname, tblIR.GivenName AS Given, tblIR.Prefix as Prefix, tblIR.Title as Suffix, tblIR.Gender as Sex, tblIR.BirthD AS BirthYear, tblIR.DeathD AS DeathYear, tblIR.ChrisD, tblIR.IDLRBirth, tblIR.IDLRDeath, '' AS Nickname, '' AS Alias, tblIR.IDLRChris, tblIR.UserRef AS RefNo, tblIR.AncestralRef as AFN, '' as FSID, tblIR.BuriedD, tblIR.IDLRBuried, tblIR.Living, IB.Location AS BirthLoc, ID.Location AS DeathLoc, tblIR.IntelliShare AS UID  FROM (tblIR LEFT JOIN tblLR AS IB ON tblIR.IDLRBIRTH = IB.IDLR) LEFT JOIN tblLR AS ID ON tblIR.IDLRDEATH = ID.IDLR WHERE tblIR.";
				}
				else if (mDBVersion >= 778)
				{
					oleDbCommand.CommandText = "SELECT tblIR.ID AS UniqueID, tblIR.IDIR AS LinkedID, tblIR.Surname as Surname, tblIR.GivenName AS Given, tblIR.Prefix as Prefix, tblIR.Title as Suffix, tblIR.Gender as Sex, tblIR.BirthD AS BirthYear, tblIR.DeathD AS DeathYear, tblIR.ChrisD, tblIR.IDLRBirth, tblIR.IDLRDeath, '' AS Nickname, '' AS Alias, tblIR.IDLRChris, tblIR.UserRef AS RefNo, tblIR.AncestralRef as AFN, tblFS.FSID as FSID, tblIR.BuriedD, tblIR.IDLRBuried, tblIR.Living, IB.Location AS BirthLoc, ID.Location AS DeathLoc, tblIR.IntelliShare AS UID  FROM ((tblIR LEFT JOIN tblLR AS IB ON tblIR.IDLRBIRTH = IB.IDLR) LEFT JOIN tblLR AS ID ON tblIR.IDLRDEATH = ID.IDLR) LEFT JOIN tblFS ON tblIR.IDIR = tblFS.IDIR WHERE tblIR.";
				}
				else
				{
					oleDbCommand.CommandText = "SELECT tblIR.ID AS UniqueID, tblIR.IDIR AS LinkedID, tblIR.Surname as Surname, tblIR.GivenName AS Given, tblIR.Prefix as Prefix, tblIR.Title as Suffix, tblIR.Gender as Sex, '' AS MarriedNames, tblIR.BirthD AS BirthYear, tblIR.DeathD AS DeathYear, tblIR.ChrisD, tblIR.IDLRBirth, tblIR.IDLRDeath, '' AS Nickname, '' AS Alias, tblIR.IDLRChris, tblIR.UserRef AS RefNo, tblIR.AncestralRef as AFN, tblIR.FSID as FSID, tblIR.BuriedD, tblIR.IDLRBuried, tblIR.Living, IB.Location AS BirthLoc, ID.Location AS DeathLoc, tblIR.IntelliShare AS UID  FROM (tblIR LEFT JOIN tblLR AS IB ON tblIR.IDLRBIRTH = IB.IDLR) LEFT JOIN tblLR AS ID ON tblIR.IDLRDEATH = ID.IDLR WHERE tblIR.";
				}
				// When UniqueID is also set it wins and the filter is on tblIR.ID; otherwise it is
				// on tblIR.IDIR. The parameter is sent as a long when the text parses (e.g. "42" →
				// 42L) and as the raw string otherwise.
				if (!string.IsNullOrEmpty(person.LinkedID))
				{
					if (string.IsNullOrEmpty(person.UniqueID))
					{
						oleDbCommand.CommandText = $"{oleDbCommand.CommandText}{"IDIR ="}?";
						oleDbCommand.Parameters.AddWithValue("@IDIR", long.TryParse(person.LinkedID, out var linkedValue) ? linkedValue : person.LinkedID);
					}
					else
					{
						oleDbCommand.CommandText = $"{oleDbCommand.CommandText}{"ID ="}?";
						oleDbCommand.Parameters.AddWithValue("@ID", long.TryParse(person.UniqueID, out var uniqueValue) ? uniqueValue : person.UniqueID);
					}
					OleDbDataReader oleDbDataReader = oleDbCommand.ExecuteReader();
					// Include stays false until a row is read, and only a true Include lets
					// ProcessMarriagesByID run after this try block.
					person.Include = false;
					long num = 0L;
					string text = "";
					while (oleDbDataReader.Read())
					{
						// IDIR is the numeric form of LinkedID, or 0 when LinkedID is empty or not
						// a number.
						person.LinkedID = TextUtils.ObjectToString(oleDbDataReader["LinkedID"]);
						if (!string.IsNullOrEmpty(person.LinkedID))
						{
							person.IDIR = 0L;
							if (long.TryParse(person.LinkedID, out var result))
							{
								person.IDIR = result;
							}
						}
						else
						{
							person.IDIR = 0L;
						}
						person.UniqueID = TextUtils.ObjectToString(oleDbDataReader["UniqueID"]);
						// DBNull columns become "" throughout. Dates pass through
						// modDateRoutines.DisplayDate, and the christening and burial dates stay
						// in locals, used only for IncChris and IncBuried.
						person.Given = (Convert.IsDBNull(oleDbDataReader["Given"]) ? "" : TextUtils.ObjectToString(oleDbDataReader["Given"]));
						person.Surname = (Convert.IsDBNull(oleDbDataReader["Surname"]) ? "" : TextUtils.ObjectToString(oleDbDataReader["Surname"]));
						person.NickName = (Convert.IsDBNull(oleDbDataReader["Nickname"]) ? "" : TextUtils.ObjectToString(oleDbDataReader["Nickname"]));
						person.Alias = (Convert.IsDBNull(oleDbDataReader["Alias"]) ? "" : TextUtils.ObjectToString(oleDbDataReader["Alias"]));
						person.BirthYear = modDateRoutines.DisplayDate((Convert.IsDBNull(oleDbDataReader["BirthYear"]) ? "" : TextUtils.ObjectToString(oleDbDataReader["BirthYear"])));
						person.DeathYear = modDateRoutines.DisplayDate((Convert.IsDBNull(oleDbDataReader["DeathYear"]) ? "" : TextUtils.ObjectToString(oleDbDataReader["DeathYear"])));
						string text2 = modDateRoutines.DisplayDate((Convert.IsDBNull(oleDbDataReader["ChrisD"]) ? "" : TextUtils.ObjectToString(oleDbDataReader["ChrisD"])));
						text = modDateRoutines.DisplayDate((Convert.IsDBNull(oleDbDataReader["BuriedD"]) ? "" : TextUtils.ObjectToString(oleDbDataReader["BuriedD"])));
						person.BirthLoc = (Convert.IsDBNull(oleDbDataReader["BirthLoc"]) ? "" : TextUtils.ObjectToString(oleDbDataReader["BirthLoc"]));
						person.DeathLoc = (Convert.IsDBNull(oleDbDataReader["DeathLoc"]) ? "" : TextUtils.ObjectToString(oleDbDataReader["DeathLoc"]));
						// This query carries no marriage data, so both fields are left empty for
						// the row.
						person.MarriageYear = "";
						person.MarriedNames = "";
						// Gender 0 maps to "M", 1 to "F", and any other value to "?".
						int num2 = TextUtils.ObjectToInt(oleDbDataReader["Sex"]);
						if (num2 != 0)
						{
							if (num2 != 1)
							{
								person.Sex = "?";
							}
							else
							{
								person.Sex = "F";
							}
						}
						else
						{
							person.Sex = "M";
						}
						person.FSID = (Convert.IsDBNull(oleDbDataReader["FSID"]) ? "" : TextUtils.ObjectToString(oleDbDataReader["FSID"]));
						person.AFN = (Convert.IsDBNull(oleDbDataReader["AFN"]) ? "" : TextUtils.ObjectToString(oleDbDataReader["AFN"]));
						person.RefNo = (Convert.IsDBNull(oleDbDataReader["RefNo"]) ? "" : TextUtils.ObjectToString(oleDbDataReader["RefNo"]));
						person.UID = (Convert.IsDBNull(oleDbDataReader["UID"]) ? "" : TextUtils.ObjectToString(oleDbDataReader["UID"]));
						person.Prefix = (Convert.IsDBNull(oleDbDataReader["Prefix"]) ? "" : TextUtils.ObjectToString(oleDbDataReader["Prefix"]));
						person.Suffix = (Convert.IsDBNull(oleDbDataReader["Suffix"]) ? "" : TextUtils.ObjectToString(oleDbDataReader["Suffix"]));
						// Living is unboxed as byte, with DBNull read as 0. A nonzero stored flag
						// sets IsLiving false and 0 sets it true, so IsLiving is the inverse of
						// the column.
						if (((!Convert.IsDBNull(oleDbDataReader["Living"])) ? ((byte)oleDbDataReader["Living"]) : 0) != 0)
						{
							person.IsLiving = false;
						}
						else
						{
							person.IsLiving = true;
						}
						person.Include = true;
						// num is reused for each place key. Birth and death years count as present
						// when their text is non-empty, and birth and death places when the tblLR
						// key is nonzero. Christening and burial count when either the date or the
						// place key is present.
						num = TextUtils.ObjectToLong(oleDbDataReader["IDLRBirth"]);
						if (!string.IsNullOrEmpty(person.BirthYear))
						{
							person.IncBirthYear = true;
						}
						else
						{
							person.IncBirthYear = false;
						}
						if (num != 0)
						{
							person.IncBirthLoc = true;
						}
						else
						{
							person.IncBirthLoc = false;
						}
						num = TextUtils.ObjectToLong(oleDbDataReader["IDLRChris"]);
						if (!string.IsNullOrEmpty(text2) || num != 0)
						{
							person.IncChris = true;
						}
						else
						{
							person.IncChris = false;
						}
						num = TextUtils.ObjectToLong(oleDbDataReader["IDLRDeath"]);
						if (num != 0)
						{
							person.IncDeathLoc = true;
						}
						else
						{
							person.IncDeathLoc = false;
						}
						if (!string.IsNullOrEmpty(person.DeathYear))
						{
							person.IncDeathYear = true;
						}
						else
						{
							person.IncDeathYear = false;
						}
						num = TextUtils.ObjectToLong(oleDbDataReader["IDLRBuried"]);
						if (!string.IsNullOrEmpty(text) || num != 0)
						{
							person.IncBuried = true;
						}
						else
						{
							person.IncBuried = false;
						}
						if (!string.IsNullOrEmpty(person.RefNo))
						{
							person.IncRefNo = true;
						}
						else
						{
							person.IncRefNo = false;
						}
						if (!string.IsNullOrEmpty(person.AFN))
						{
							person.IncAFN = true;
						}
						else
						{
							person.IncAFN = false;
						}
						if (!string.IsNullOrEmpty(person.FSID))
						{
							person.IncFSID = true;
						}
						else
						{
							person.IncFSID = false;
						}
						// AdvancedExport chooses the alternate identifier: 1 RefNo, 2 AFN, 3 FSID.
						// Any other setting, or an empty chosen value, leaves AlternatePersonID as
						// "".
						person.AlternatePersonID = "";
						if (AdvancedExport == 1 && !string.IsNullOrEmpty(person.RefNo))
						{
							person.AlternatePersonID = person.RefNo;
						}
						else if (AdvancedExport == 2 && !string.IsNullOrEmpty(person.AFN))
						{
							person.AlternatePersonID = person.AFN;
						}
						else if (AdvancedExport == 3 && !string.IsNullOrEmpty(person.FSID))
						{
							person.AlternatePersonID = person.FSID;
						}
						// For a positive IDIR with no PersonID yet, the sync record matching
						// LinkedID on SYNCID1 within SyncFileID supplies the local ID. Its CLOOZID
						// becomes PersonID, and 0 becomes -1.
						if (person.IDIR > 0 && person.PersonID <= 0)
						{
							string linkedID = person.LinkedID;
							EXTERNALSYNC cLSync = base._parentService.GetCurrentFenvalixDataService().GetDataAccess()
								.GetSyncRecByLinkedID(ESyncType.Person, linkedID, SyncFileID, "SYNCID1");
							if (cLSync == null)
							{
								// With no sync record, a new one with CLOOZID 0 is built, which
								// yields PersonID -1; this method only reads it.
								cLSync = new EXTERNALSYNC
								{
									SYNCFILEID = SyncFileID,
									CLOOZRECTYPE = (long)ESyncType.Person,
									SYNCID1 = person.LinkedID,
									CLOOZID = 0L
								};
							}
							person.PersonID = ((cLSync.CLOOZID != 0L) ? cLSync.CLOOZID : (-1L));
						}
						else if (person.PersonID <= 0)
						{
							person.PersonID = -1L;
						}
						flag = true;
					}
					oleDbDataReader.Close();
				}
				else
				{
					return false;
				}
			}
			catch (OleDbException ex)
			{
				// Both handlers log with PersonID in the text, which is still -1 unless a row was
				// mapped, and rethrow the original exception. TransferMode is PrintReport while
				// mbDocumentExportInProgress is set, otherwise Backup.
				Messenger.Default.Send(new ImportExportLogMessage
				{
					Priority = ELogPriority.Error,
					Description = $"Error getting person from Legacy.   {person.PersonID.ToString()}",
					TechInfo = "",
					exception = ex,
					TransferMode = (mbDocumentExportInProgress ? EDataTransferType.PrintReport : EDataTransferType.Backup)
				});
				throw;
			}
			catch (Exception ex2)
			{
				Messenger.Default.Send(new ImportExportLogMessage
				{
					Priority = ELogPriority.Error,
					Description = $"Error getting person from Legacy.   {person.PersonID.ToString()}",
					TechInfo = "",
					exception = ex2,
					TransferMode = (mbDocumentExportInProgress ? EDataTransferType.PrintReport : EDataTransferType.Backup)
				});
				throw;
			}
			try
			{
				// An error while loading marriages is logged under its own message and rethrown,
				// so the caller gets an exception instead of the flag.
				if (person.Include)
				{
					ProcessMarriagesByID(person, null);
				}
			}
			catch (Exception ex3)
			{
				Messenger.Default.Send(new ImportExportLogMessage
				{
					Priority = ELogPriority.Error,
					Description = $"Error processing marriages with Legacy.   {person.PersonID.ToString()}",
					TechInfo = "",
					exception = ex3,
					TransferMode = (mbDocumentExportInProgress ? EDataTransferType.PrintReport : EDataTransferType.Backup)
				});
				throw;
			}
			return flag;
		}
		/// <summary>
		/// Looks up a repository by exact AddrName in tblAR. An empty name returns false and leaves
		/// repos untouched. Otherwise repos is cleared and IDAR set to 0 first, so IDAR stays 0
		/// when nothing matches.
		/// </summary>
		public override bool GetExternalRepositoryByName(CRepository repos)
		{
			bool result;
			bool flag = false;
			string addrName = repos.AddrName;
			if (!string.IsNullOrEmpty(addrName))
			{
				repos.Clear();
				repos.IDAR = 0L;
				try
				{
					OleDbCommand oleDbCommand = Connection.CreateCommand();
					// The name goes into the SQL text after MCommon.ApposDoubler instead of as a
					// parameter. This query runs on Connection, while the other lookups use
					// conMain.
					oleDbCommand.CommandText = $"SELECT * FROM tblAR WHERE tblAR.AddrName = '{MCommon.ApposDoubler(addrName)}'";
					OleDbDataReader oleDbDataReader = oleDbCommand.ExecuteReader();
					while (oleDbDataReader.Read())
					{
						repos.IDAR = TextUtils.ObjectToLong(oleDbDataReader["IDAR"]);
						// Each column maps DBNull to "" and then passes through
						// TextUtils.QuoteDoubler, so the model holds that output and not the raw
						// column text.
						repos.AddrName = TextUtils.QuoteDoubler(TextUtils.ObjectToString((Convert.IsDBNull(oleDbDataReader["AddrName"])) ? "" : oleDbDataReader["AddrName"]));
						repos.Address1 = TextUtils.QuoteDoubler(TextUtils.ObjectToString((Convert.IsDBNull(oleDbDataReader["Address1"])) ? "" : oleDbDataReader["Address1"]));
						repos.Address2 = TextUtils.QuoteDoubler(TextUtils.ObjectToString((Convert.IsDBNull(oleDbDataReader["Address2"])) ? "" : oleDbDataReader["Address2"]));
						repos.City = TextUtils.QuoteDoubler(TextUtils.ObjectToString((Convert.IsDBNull(oleDbDataReader["City"])) ? "" : oleDbDataReader["City"]));
						repos.State = TextUtils.QuoteDoubler(TextUtils.ObjectToString((Convert.IsDBNull(oleDbDataReader["State"])) ? "" : oleDbDataReader["State"]));
						repos.ZipCode = TextUtils.QuoteDoubler(TextUtils.ObjectToString((Convert.IsDBNull(oleDbDataReader["ZipCode"])) ? "" : oleDbDataReader["ZipCode"]));
						repos.Country = TextUtils.QuoteDoubler(TextUtils.ObjectToString((Convert.IsDBNull(oleDbDataReader["Country"])) ? "" : oleDbDataReader["Country"]));
						repos.Phone1 = TextUtils.QuoteDoubler(TextUtils.ObjectToString((Convert.IsDBNull(oleDbDataReader["Phone1"])) ? "" : oleDbDataReader["Phone1"]));
						repos.Phone2 = TextUtils.QuoteDoubler(TextUtils.ObjectToString((Convert.IsDBNull(oleDbDataReader["Phone2"])) ? "" : oleDbDataReader["Phone2"]));
						repos.Email = TextUtils.QuoteDoubler(TextUtils.ObjectToString((Convert.IsDBNull(oleDbDataReader["Email"])) ? "" : oleDbDataReader["Email"]));
						repos.HomePage = TextUtils.QuoteDoubler(TextUtils.ObjectToString((Convert.IsDBNull(oleDbDataReader["HomePage"])) ? "" : oleDbDataReader["HomePage"]));
						repos.AddrNotes = TextUtils.QuoteDoubler(TextUtils.ObjectToString((Convert.IsDBNull(oleDbDataReader["AddrNotes"])) ? "" : oleDbDataReader["AddrNotes"]));
						flag = true;
					}
					oleDbDataReader.Close();
				}
				catch (OleDbException ex)
				{
					Messenger.Default.Send(new ImportExportLogMessage
					{
						Priority = ELogPriority.Error,
						Description = $"Error getting repository from Legacy.   {addrName} ",
						TechInfo = "",
						exception = ex,
						TransferMode = (mbDocumentExportInProgress ? EDataTransferType.PrintReport : EDataTransferType.Backup)
					});
					throw;
				}
				catch (Exception ex2)
				{
					Messenger.Default.Send(new ImportExportLogMessage
					{
						Priority = ELogPriority.Error,
						Description = $"Error getting repository from Legacy.   {addrName} ",
						TechInfo = "",
						exception = ex2,
						TransferMode = (mbDocumentExportInProgress ? EDataTransferType.PrintReport : EDataTransferType.Backup)
					});
					throw;
				}
				result = flag;
			}
			else
			{
				result = false;
			}
			return result;
		}
		/// <summary>
		/// Loads a source by a positive ExternalID, matched against tblSR.IDSR. A zero or negative
		/// ID returns false without touching source. Otherwise source is cleared and SourceID set
		/// before the query, and the result is true only if a row came back.
		/// </summary>
		public override bool GetExternalSourceByID(CSource source)
		{
			bool result;
			bool flag = false;
			long num = source.ExternalID;
			if (num > 0)
			{
				source.Clear();
				source.SourceID = num;
				try
				{
					OleDbCommand oleDbCommand = conMain.CreateCommand();
					// Major version 7 and later read UseStandard from tblSR, as the source list
					// does. Major version 6 and below read SrcRollNum and SrcMPub from tblSR, and
					// the other queries return empty strings for them.
					if (mDBMajorVersion >= 7)
					{
						// The INNER JOIN to tblST means a source whose IDST has no tblST row is
						// not found, and the method returns false for it.
						oleDbCommand.CommandText = "SELECT tblSR.IDSR AS SourceID, tblSR.IDSR AS ExternalID, tblSR.SrcTitle AS [SourceTitle], tblSr.SrcName as [SourceLabel], tblSR.SrcAuthor AS [SourceAuthor], tblSR.SrcText, tblSR.SrcPubl as [SrcPubl], tblSR.SrcNote as [SrcNote], tblSR.SrcCallNum as [SrcCallNum], \"\" as [SrcRollNum], \"\" as [SrcMPub], tblSR.FilingRef as [FilingRef], tblSR.IDAR as [IDAR], tblSR.UseStandard as [UseStandard], tblST.SrcType AS [Document Type] FROM tblSR INNER JOIN tblST ON tblSR.IDST = tblST.IDST WHERE [tblSR].[IDSR] = " + num.ToString();
					}
					else if (mDBMajorVersion > 6)
					{
						oleDbCommand.CommandText = "SELECT tblSR.IDSR AS SourceID, tblSR.IDSR AS ExternalID, tblSR.SrcTitle AS [SourceTitle], tblSr.SrcName as [SourceLabel], tblSR.SrcAuthor AS [SourceAuthor], tblSR.SrcText, tblSR.SrcPubl as [SrcPubl], tblSR.SrcNote as [SrcNote], tblSR.SrcCallNum as [SrcCallNum], \"\" as [SrcRollNum], \"\" as [SrcMPub], tblSR.FilingRef as [FilingRef], tblSR.IDAR as [IDAR], 1 as UseStandard, tblST.SrcType AS [Document Type] FROM tblSR INNER JOIN tblST ON tblSR.IDST = tblST.IDST WHERE [tblSR].[IDSR] = " + num.ToString();
					}
					else
					{
						oleDbCommand.CommandText = "SELECT tblSR.IDSR AS SourceID, tblSR.IDSR AS ExternalID, tblSR.SrcTitle AS [SourceTitle], tblSr.SrcName as [SourceLabel], tblSR.SrcAuthor AS [SourceAuthor], tblSR.SrcText, tblSR.SrcPubl as [SrcPubl], tblSR.SrcNote as [SrcNote], tblSR.SrcCallNum as [SrcCallNum], tblSR.SrcRollNum as [SrcRollNum], tblSR.SrcMPub as [SrcMPub], tblSR.FilingRef as [FilingRef], tblSR.IDAR as [IDAR], 1 as UseStandard, tblST.SrcType AS [Document Type] FROM tblSR INNER JOIN tblST ON tblSR.IDST = tblST.IDST WHERE [tblSR].[IDSR]  = " + num.ToString();
					}
					OleDbDataReader oleDbDataReader = oleDbCommand.ExecuteReader();
					while (oleDbDataReader.Read())
					{
						source.ExternalID = TextUtils.ObjectToLong(oleDbDataReader["ExternalID"]);
						source.SourceID = source.ExternalID;
						// Title, label, author, publisher, filing reference and type pass through
						// QuoteDoubler, while note, MPub, text, roll and call numbers are stored
						// as read. UseStandard is true only for a value of 1, which the branches
						// selecting the literal 1 supply.
						source.SourceTitle = TextUtils.QuoteDoubler(TextUtils.ObjectToString(oleDbDataReader["SourceTitle"]));
						source.SourceLabel = TextUtils.QuoteDoubler(TextUtils.ObjectToString(oleDbDataReader["SourceLabel"]));
						source.tAuthor = TextUtils.QuoteDoubler(TextUtils.ObjectToString(oleDbDataReader["SourceAuthor"]));
						source.tPublisher = TextUtils.QuoteDoubler(TextUtils.ObjectToString(oleDbDataReader["SrcPubl"]));
						source.FilingRef = TextUtils.QuoteDoubler(TextUtils.ObjectToString(oleDbDataReader["FilingRef"]));
						source.IDAR = TextUtils.ObjectToLong(oleDbDataReader["IDAR"]);
						source.SrcNote = TextUtils.ObjectToString(oleDbDataReader["SrcNote"]);
						source.SrcMPub = TextUtils.ObjectToString(oleDbDataReader["SrcMPub"]);
						source.SrcText = TextUtils.ObjectToString(oleDbDataReader["SrcText"]);
						source.SrcRollNum = TextUtils.ObjectToString(oleDbDataReader["SrcRollNum"]);
						source.SrcCallNum = TextUtils.ObjectToString(oleDbDataReader["SrcCallNum"]);
						source.UseStandard = (TextUtils.ObjectToInt(oleDbDataReader["UseStandard"]) == 1);
						source.SrcType = TextUtils.QuoteDoubler(TextUtils.ObjectToString((Convert.IsDBNull(oleDbDataReader["Document Type"])) ? "" : oleDbDataReader["Document Type"]));
						flag = true;
					}
					oleDbDataReader.Close();
				}
				catch (OleDbException ex)
				{
					Messenger.Default.Send(new ImportExportLogMessage
					{
						Priority = ELogPriority.Error,
						Description = $"Error getting source from Legacy.   {num.ToString()}",
						TechInfo = "",
						exception = ex,
						TransferMode = (mbDocumentExportInProgress ? EDataTransferType.PrintReport : EDataTransferType.Backup)
					});
					throw;
				}
				catch (Exception ex2)
				{
					Messenger.Default.Send(new ImportExportLogMessage
					{
						Priority = ELogPriority.Error,
						Description = $"Error getting source from Legacy.   {num.ToString()}",
						TechInfo = "",
						exception = ex2,
						TransferMode = (mbDocumentExportInProgress ? EDataTransferType.PrintReport : EDataTransferType.Backup)
					});
					throw;
				}
				result = flag;
			}
			else
			{
				result = false;
			}
			return result;
		}

		/// <summary>
		/// Counts tblBR rows for the given IDIR and IDTYPE, with both numbers written directly into
		/// the SQL text.
		/// </summary>
		internal long GetFileCount(long idir, int idtype)
		{
			OleDbCommand oleDbCommand = conMain.CreateCommand();
			oleDbCommand.CommandText = $"SELECT COUNT(*) FROM tblBR WHERE IDIR={idir.ToString()} and IDTYPE={idtype.ToString()}";
			return TextUtils.ObjectToLong(oleDbCommand.ExecuteScalar());
		}

		/// <summary>
		/// Counts tblBR rows that already hold this media item for one owner and type. Unlike the
		/// record lookups, errors are logged and swallowed and 0 is returned. Each successful count
		/// is logged at Information priority.
		/// </summary>
		internal long GetFileUseCount(MediaRecModel media, long idbp, long idir, int idtype)
		{
			long result = 0L;
			OleDbCommand oleDbCommand = conMain.CreateCommand();
			string fileName = media.FileName;
			try
			{
				// A FileName of exactly "<URL>" (case-sensitive) matches PicNameURL against
				// media.FilePath, with PicName fixed to the literal in the query. Any other name,
				// null included, matches PicName and IDBPPic = idbp, and a null name is sent as
				// "".
				if (string.Compare(fileName, "<URL>", ignoreCase: false) != 0)
				{
					oleDbCommand.CommandText = string.Format("SELECT COUNT(*) FROM tblBR WHERE IDIR={0} AND IDType={1} AND PicName=? AND IDBPPic={2}", idir, idtype, idbp.ToString());
					oleDbCommand.Parameters.AddWithValue("@PicName", fileName ?? "");
				}
				else
				{
					oleDbCommand.CommandText = string.Format("SELECT COUNT(*) FROM tblBR WHERE IDIR={0} AND IDType={1} AND PicName=\"lw.jpg\" AND PicNameURL=?", idir, idtype);
					oleDbCommand.Parameters.AddWithValue("@PicNameURL", media.FilePath ?? "");
				}
				result = TextUtils.ObjectToLong(oleDbCommand.ExecuteScalar());
				Messenger.Default.Send(new ImportExportLogMessage
				{
					Priority = ELogPriority.Information,
					Description = $"Checking file use for ({fileName}) in Legacy.  IDIR: {idir}  IDType: {idtype} Cnt:{result}",
					TechInfo = "",
					exception = null,
					TransferMode = (mbDocumentExportInProgress ? EDataTransferType.PrintReport : EDataTransferType.Backup)
				});
			}
			catch (Exception ex)
			{
				Messenger.Default.Send(new ImportExportLogMessage
				{
					Priority = ELogPriority.Error,
					Description = $"Error checking file use for ({fileName}) in Legacy.",
					TechInfo = "",
					exception = ex,
					TransferMode = (mbDocumentExportInProgress ? EDataTransferType.PrintReport : EDataTransferType.Backup)
				});
			}
			return result;
		}
		/// <summary>
		/// Builds a citation template for source idsr and records on eperson.SrcDetail whether the
		/// source has text or a note. The result of GetExternalSourceByID is not checked, so the
		/// builder works from whatever the lookup left in the fields.
		/// </summary>
		private string GetFullCitation(long idsr, ref EventPersonModel eperson)
		{
			_ = eperson.FenvalixPersonID;
			StringBuilder stringBuilder = new StringBuilder();
			CSource cSource = new CSource(_configService.GetOptions().SourceTitlingMode);
			cSource.ExternalID = idsr;
			GetExternalSourceByID(cSource);
			// The author's own text comes first, then "~%1" for a title, "~%2" for a publisher and
			// "~%6" for source detail, all joined by ", ". A "." is added only when something was
			// written. For example, author "Smith" plus a title gives "Smith, ~%1."
			if (!string.IsNullOrEmpty(cSource.tAuthor))
			{
				stringBuilder.Append(cSource.tAuthor);
			}
			if (!string.IsNullOrEmpty(cSource.SourceTitle))
			{
				if (stringBuilder.Length > 0)
				{
					stringBuilder.Append(", ");
				}
				stringBuilder.Append("~%1");
			}
			if (!string.IsNullOrEmpty(cSource.tPublisher))
			{
				if (stringBuilder.Length > 0)
				{
					stringBuilder.Append(", ");
				}
				stringBuilder.Append("~%2");
			}
			if (!string.IsNullOrEmpty(eperson.SrcDetail.SourceDetail))
			{
				if (stringBuilder.Length > 0)
				{
					stringBuilder.Append(", ");
				}
				stringBuilder.Append("~%6");
			}
			if (stringBuilder.Length > 0)
			{
				stringBuilder.Append(".");
			}
			// Text and note markers each follow with a leading space and set HasSrcText or
			// HasSrcNote; this method only ever sets them to true. With only SrcText present the
			// result is " ~%3.".
			if (!string.IsNullOrEmpty(cSource.SrcText))
			{
				eperson.SrcDetail.HasSrcText = true;
				stringBuilder.Append(" ~%3.");
			}
			if (!string.IsNullOrEmpty(cSource.SrcNote))
			{
				eperson.SrcDetail.HasSrcNote = true;
				stringBuilder.Append(" ~%4.");
			}
			return stringBuilder.ToString();
		}
		/// <summary>
		/// Returns tblIR.ID for the given IDIR through ExecuteScalar, converted by
		/// TextUtils.ObjectToLong.
		/// </summary>
		private long GetIndivID(long idir)
		{
			OleDbCommand oleDbCommand = conMain.CreateCommand();
			oleDbCommand.CommandText = $"SELECT ID FROM tblIR WHERE IDIR = {idir}";
			return TextUtils.ObjectToLong(oleDbCommand.ExecuteScalar());
		}
		/// <summary>
		/// Fills the ref arguments from the tblIR row for idir, and with no row each keeps the
		/// caller's value. Names pass through QuoteDoubler, sortdate comes from BirthSD, and both
		/// marriage keys are read as int and widened to long.
		/// </summary>
		private void getIRdetails(long idir, ref string surname, ref string givenname, ref int sortdate, ref string sex, ref long idmrPref, ref long idmrParents)
		{
			OleDbCommand oleDbCommand = conMain.CreateCommand();
			oleDbCommand.CommandText = $"SELECT IDIR, Surname, GivenName, BirthSD, Gender, IDMRPref, IDMRParents FROM tblIR WHERE IDIR={idir}";
			OleDbDataReader oleDbDataReader = oleDbCommand.ExecuteReader();
			while (oleDbDataReader.Read())
			{
				surname = TextUtils.QuoteDoubler(TextUtils.ObjectToString(oleDbDataReader["Surname"]));
				givenname = TextUtils.QuoteDoubler(TextUtils.ObjectToString(oleDbDataReader["GivenName"]));
				sortdate = TextUtils.ObjectToInt(oleDbDataReader["BirthSD"]);
				int num = TextUtils.ObjectToInt(oleDbDataReader["Gender"]);
				idmrPref = TextUtils.ObjectToInt(oleDbDataReader["IDMRPref"]);
				idmrParents = TextUtils.ObjectToInt(oleDbDataReader["IDMRParents"]);
				// Gender 0 gives "M", 1 "F" and 2 "?". Any other code leaves sex as passed in,
				// while GetExternalPersonByID maps such codes to "?".
				switch (num)
				{
				case 0:
					sex = "M";
					break;
				case 1:
					sex = "F";
					break;
				case 2:
					sex = "?";
					break;
				}
			}
			oleDbDataReader.Close();
		}
	}
}
