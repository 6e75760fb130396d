/*
 * Exports people, sources and repositories from the app's models into an OLE DB database. For each
 * record it decides whether to insert a new row or update the stored one, and reports every
 * outcome as an ImportExportLogMessage through the DevExpress Messenger. The helpers build INSERT
 * statements as strings, escaping text with TextUtils.QuoteDoubler, then read the new key with
 * LegacyIdentityGet, so each insert and its identity read must run back to back on conMain. Event
 * storage branches on mDBMajorVersion: at 8 and above, event rows go in tblER and participant
 * links in tblEX; below 8, tblER holds the owner and order itself.
 */
using System;
using System.Linq;
using System.Data;
using System.Text;
using System.Windows;
using DevExpress.Mvvm;
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using System.Data.OleDb;
using System.Collections.Generic;
using System.Windows.Input;

namespace Fenvalix.DataService
{
	public partial class cLegacyDataAccess : cBaseDataAccess, IExtDataAccess
	{
		/// <summary>
		/// Every command in this class runs on this connection, and the Connection property lets a
		/// caller replace it. Because LegacyIdentityGet follows each insert, swapping the
		/// connection between an insert and that read would return the wrong key.
		/// </summary>
		OleDbConnection conMain = new OleDbConnection();
		internal OleDbCommand mcomCommand = new OleDbCommand();
		COLEDBDataAccess mDALegacy = new COLEDBDataAccess();
		public OleDbConnection Connection { get { return conMain; } set { conMain = value; } }
		/// <summary>
		/// Compared against 766 in AddAltName to pick between the long and short tblNX column
		/// lists.
		/// </summary>
		int mDBVersion = 0;
		public int DBVersion { get{ return mDBVersion;} set{ this.mDBVersion = value;} }
		/// <summary>
		/// A value of 8 or more selects the tblEX link scheme in AddEventRecord, AddEventLinkRecord
		/// and AddEventRole. At its default of 0 the older single-table path is used.
		/// </summary>
		int mDBMajorVersion = 0;
		string mDBMinorVersion = "";
		Dictionary<long, long> mtransPersIDtoIDIR = new Dictionary<long, long>();
		Dictionary<long, long> mtransPersIDtoID = new Dictionary<long, long>();
		Dictionary<string, string> mLegacyHROptions = new Dictionary<string, string>();
		Dictionary<int, string> mLegacyUser7Options = new Dictionary<int, string>();
		/// <summary>
		/// When true, AddEventLinkRecord files roles for events named "baptism" under the event
		/// name "Christening".
		/// </summary>
		bool mbLegacyUseBaptism = false;
		bool mbLegacyReuseRIN = false;


		/// <summary>
		/// Indexed by event type number, with indexes 0 and 1 left blank. AltLegacyEventNames uses
		/// the same indexes, and a blank entry there means the event has no alternate form.
		/// </summary>
		public string[] LegacyEventNames = new string[21]{"", "", "Birth", "Marriage", "Death",
			"Funeral", "Burial", "Occupation", "Religion", "Residence", 
			"Immigration", "Naturalization", "Citizenship", "Census", "Deed", 
			"Physcial Description", "Soc. Sec. Number", "School", "Land", "Baptism", "Christening"};
		public string[] AltLegacyEventNames = new string[21] {"", "", "Alt. Birth", "Alt. Marriage", "Alt. Death",
			"", "Alt. Burial", "", "", "", "", "", "", "", "", "", "", "", "", "Alt. Baptism", "Alt.Christening"};

		/// <summary>
		/// IDERType values written to tblEX and tblER. IDERTYPE_INDIV_EVENTS is rewritten to
		/// IDTYPE_INDIV before a link row is written.
		/// </summary>
		public const int IDERTYPE_BIRTH = 1;
		public const int IDERTYPE_BAPTISM = 2;
		public const int IDERTYPE_DEATH = 3;
		public const int IDERTYPE_BURIAL = 4;
		public const int IDERTYPE_MARRIAGE = 20;
		public const int IDERTYPE_MARR_WITNESS = 21;
		public const int IDERTYPE_INDIV_EVENTS = 30;

		public const int IDTYPE_INDIV = 0;
		public const int IDTYPE_MARRIAGE = 20;

		public cLegacyDataAccess(IExtDataService parentService) : base(parentService) {
		}
		/// <summary>
		/// Returns a warning and leaves the text unchanged. The result is empty when the field type
		/// has no entry in FieldLimits, when str is null or empty, or when it fits. Example: a
		/// limit of 120 and a 130-character string give a message naming the label and 120.
		/// </summary>
		public override string TestStringLength(string str, int exportFieldType, string label) {
			string res = "";
			if (!FieldLimits.ContainsKey(exportFieldType)) return res;
			
			if (!string.IsNullOrEmpty(str)) {
				int sublen = FieldLimits[exportFieldType];
				if (str.Length > sublen) {
					res = string.Format("{0} exceeds maximum allowed length in Legacy ({1} characters)." + Environment.NewLine + "Text will be truncated when stored in Legacy.", label, sublen);
				}
			}

			return res;
		}

		/// <summary>
		/// Only six event types map to an alternate name, for example Burial to index 6, "Alt.
		/// Burial". Every other type yields an empty string, which AddAltMarriage treats as having
		/// no alternate form.
		/// </summary>
		string GetAltLegacyEventName(EFenvalixEventType clzEventType) {
			string res = "";
			switch (clzEventType) {
				case EFenvalixEventType.Birth: res = this.AltLegacyEventNames[2]; break;
				case EFenvalixEventType.Marriage: res = AltLegacyEventNames[3]; break;
				case EFenvalixEventType.Death: res = AltLegacyEventNames[4]; break;
				case EFenvalixEventType.Burial: res = AltLegacyEventNames[6]; break;
				case EFenvalixEventType.Bapt: res = AltLegacyEventNames[19]; break;
				case EFenvalixEventType.Chr: res = AltLegacyEventNames[20]; break;
			}
			return res;

		}

		/// <summary>
		/// Chooses between insert, re-insert and update. An empty or "0" UniqueID means a new
		/// record. A lookup that returns UniqueID "-1" or no LinkedID means the stored record is
		/// gone, so the IDs are cleared, the person is added again, and transferObj reports the new
		/// ID and IsNew so the caller can relink. Otherwise the stored row is updated. Returns
		/// false after logging any failure.
		/// </summary>
		public override bool ExportSelectedPerson(CPerson udtPerson, TransferObj transferObj) {
			// UTC timestamp stamped on records that are inserted.
			DateTime exportUpdateDate = DateTime.Now.ToUniversalTime();
			CPerson existingPerson = new CPerson();
			bool mbNeedsRestore = false;

			try {
				// Keeps a known sex. If the stored person is M or F and the incoming value is
				// neither, the stored value wins. Example: stored "F" and incoming "U" export as
				// "F".
				if (!String.IsNullOrEmpty(udtPerson.UniqueID) || string.Compare(udtPerson.UniqueID, "0", false) != 0) {
					existingPerson = GetPersonByUniqueID(udtPerson.UniqueID);
					if (string.Compare(existingPerson.Sex, "M", true) == 0 || string.Compare(existingPerson.Sex, "F", true) == 0) {
						if (string.Compare(udtPerson.Sex, "M", true) != 0 && string.Compare(udtPerson.Sex, "F", true) != 0) {
							udtPerson.Sex = existingPerson.Sex;
						}
					}
				}

				if (String.IsNullOrEmpty(udtPerson.UniqueID) || string.Compare(udtPerson.UniqueID, "0", false) == 0) {
					udtPerson.UpdateDate = exportUpdateDate;
					AddPersonToLegacy(udtPerson);
				}
				else if (string.Compare(existingPerson.UniqueID, "-1", false) == 0 || string.IsNullOrEmpty(existingPerson.LinkedID)) {
					udtPerson.UpdateDate = exportUpdateDate;
					udtPerson.UniqueID = "";
					udtPerson.LinkedID = "";
					// Set before the write starts, so a failure logged by the catch carries
					// NeedsRestoration and tells the handler the target may have been partly
					// changed.
					mbNeedsRestore = true;
					transferObj.CurrentID = AddPersonToLegacy(udtPerson);
					transferObj.IsNew = true;
				}
				else {
					mbNeedsRestore = true;
					UpdatePersonInLegacy(udtPerson);
				}

				// Counted only when the add or update returns without throwing.
				PeopleExportedCount++;
			}
			catch (Exception ex) {
				Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage { Priority = ELogPriority.Error, Description = String.Format("Error exporting person record {0}.", udtPerson.PersonID), TechInfo = "", exception = ex, NeedsRestoration = mbNeedsRestore, TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.SingleRecord });
				return false;
			}

			return true;

		}

		/// <summary>
		/// Sources whose stored copy has UseStandard false cannot be updated. The user is asked
		/// instead: Yes turns the export into a new insert by setting ExternalID to -1, and No
		/// returns true without writing. Any other source is added when ExternalID is 0 or less,
		/// re-added when the stored copy has no ExternalID, and otherwise updated. Media files are
		/// attached afterwards.
		/// </summary>
		public override bool ExportSelectedSource(CSource udtSource, TransferObj transferObj, List<MediaRecModel> mediaRecs) {
			DateTime exportUpdateDate = DateTime.Now.ToUniversalTime();
			CSource existingSource = new CSource(ESourceTitlingMode.Hybrid);
			bool mbNeedsRestore = false;

			try {
				if (udtSource.ExternalID > 0) {
					existingSource = GetSourceBySrcID(udtSource.ExternalID.ToString());
					if (!existingSource.UseStandard) {
						// The wait cursor is cleared so the dialog shows a normal pointer. It is
						// set back to Wait only on the Yes path.
						Mouse.OverrideCursor = null;
						if (_dialogService.ShowYesNoMessage(string.Format("The source labeled {0} in Legacy was generated as a SourceWriter source." + Environment.NewLine + "Fenvalix cannot update SourceWriter sources in Legacy." + Environment.NewLine + Environment.NewLine + "Should Fenvalix create a new source in Legacy using the standard basic format? " + Environment.NewLine + "(Yes to create new source, No to skip export of changes to the source)", existingSource.SourceLabel), "Export Issue", MessageBoxButtonDefault.Yes, null)) {
							transferObj.IsNew = true;
							transferObj.CurrentID = -1;
							udtSource.ExternalID = -1;
							Mouse.OverrideCursor = Cursors.Wait;
						}
						else {
							return true;
						}
					}
				}
				mbNeedsRestore = true;

				if (udtSource.ExternalID <= 0) {
					udtSource.UpdateDate = exportUpdateDate;
					AddSourceToLegacy(ref udtSource);
				}
				else if (existingSource != null && existingSource.ExternalID <= 0) {
					udtSource.UpdateDate = exportUpdateDate;
					AddSourceToLegacy(ref udtSource);
					transferObj.IsNew = true;
					transferObj.CurrentID = udtSource.ExternalID;
				}
				else {
					UpdateSourceInLegacy(udtSource);
				}

				// Files are attached after the record is written. AddSourceToLegacy takes
				// udtSource by ref, so the ExternalID used here is whatever that call leaves on
				// it.
				if (mediaRecs != null && mediaRecs.Count > 0) {
					foreach (MediaRecModel media in mediaRecs) {
						AddFileToLegacy(media.FilePath, udtSource.ExternalID, EFenvalixSOType.Source, media);
					}
				}
			}
			catch (Exception ex) {
				Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage { Priority = ELogPriority.Error, Description = string.Format("Error exporting source record {0} (Legacy ID: {1}).", udtSource.SourceID, udtSource.ExternalID), TechInfo = "", NeedsRestoration = mbNeedsRestore, exception = ex, TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.SingleRecord });
			}
			return true;
		}

		/// <summary>
		/// The repository key IDAR is taken from ExtID. A key of 0 means insert. A stored copy
		/// whose IDAR is 0 or less means re-insert and report it as new. Anything else is an
		/// update. Media files are attached afterwards under udtRepos.IDAR. Returns false after
		/// logging a failure.
		/// </summary>
		public override bool ExportSelectedRepository(CRepository udtRepos, TransferObj transferObj, List<MediaRecModel> mediaRecs) {
			DateTime exportUpdateDate = DateTime.Now.ToUniversalTime();
			CRepository existingRepos = new CRepository();
			bool mbNeedsRestore = false;

			try {
				udtRepos.IDAR = udtRepos.ExtID;
				if (udtRepos.IDAR > 0) {
					//Get the existing repos
					existingRepos = GetRepositoryByID(udtRepos.IDAR);
				}
				mbNeedsRestore = true;

				if (udtRepos.IDAR == 0) {
					udtRepos.UpdateDate = exportUpdateDate;
					udtRepos.ExtID = AddReposToLegacy(udtRepos);
				}
				else if (existingRepos != null && existingRepos.IDAR <= 0) {
					udtRepos.UpdateDate = exportUpdateDate;
					// Both keys are zeroed before the re-add so the insert starts with no stale
					// key. The result of AddReposToLegacy then becomes ExtID.
					udtRepos.IDAR = 0;
					udtRepos.ExtID = 0;
					udtRepos.ExtID = AddReposToLegacy(udtRepos);
					transferObj.IsNew = true;
					transferObj.CurrentID = udtRepos.IDAR;
				}
				else {
					UpdateRepositoryInLegacy(udtRepos);
				}

				if (mediaRecs != null && mediaRecs.Count > 0) {
					foreach (MediaRecModel media in mediaRecs) {
						AddFileToLegacy(media.FilePath, udtRepos.IDAR, EFenvalixSOType.Repository, media);
					}
				}
			}
			catch (Exception ex) {
				Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage { Priority = ELogPriority.Error, Description = String.Format("Error exporting repository record {0}.", udtRepos.IDAR), TechInfo = "", NeedsRestoration = mbNeedsRestore, exception = ex, TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.SingleRecord });
				return false;
			}

			return true;

		}

		/// <summary>
		/// Writes an alternate marriage event and returns its event ID. It returns 0 when the event
		/// type has no alternate name or no event type record is found. Note that
		/// docevent.EventTypeName is overwritten in place with the alternate name. At version 8 and
		/// above, the event row is owned by id and linked to idmr through tblEX; below 8, the row
		/// is owned directly by idmr.
		/// </summary>
		long AddAltMarriage(long idmr, DocumentEventModel docevent, long id) {
			long res, evtid = 0;
			//IDERTYPE_MARRIAGE for Event Types
			string strSQL;
			string evtName = GetAltLegacyEventName(docevent.FenvalixEventType);
			if (string.IsNullOrEmpty(evtName)) {
				Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage { Priority = ELogPriority.Warning, Description = String.Format("Marriage vital event not added: {0}", docevent.EventTypeName) + Environment.NewLine + "No Alternate form available.", TechInfo = "", NeedsRestoration = false, exception = null, TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.SingleRecord });
				res = 0;
			} else {
				docevent.EventTypeName = evtName;
				//don't add the event type for this to the list for Vserver so we don't accidentally delete it
				long idet = GetEventType(docevent, false);
				if (idet > 0) {
					//There's no role possible with an alt marriage event, the maer_PK is in this record
					if (mDBMajorVersion >= 8) {
						strSQL = "";
						evtid = AddEventRecord(docevent, IDERTYPE_MARRIAGE, strSQL, idet, id);
						EventPersonModel alpersonmr = new EventPersonModel();
						AddEventLinkRecord(docevent, IDERTYPE_MARRIAGE, alpersonmr, evtid, idmr, IDERTYPE_MARRIAGE);
					} else {
						//There's no role possible with an alt marriage event, the maer_PK is in this record
						strSQL = "";
						// The literal 20 equals IDERTYPE_MARRIAGE.
						evtid = AddEventRecord(docevent, 20, strSQL, idet, idmr);
					}
				}
				res = evtid;
			}
			return res;
		}

		/// <summary>
		/// Returns the ID of an alternate name for idir. If GetAltNameID already finds a matching
		/// name, that ID is returned with no insert. Otherwise the order is maxnorder + 1, so the
		/// first alternate name gets 1 and is marked PreferredAKA, while married names (idmr &gt;
		/// 0) get order -1 and a MarriedNameCreatedBy flag of 1. Example: maxnorder 2 gives order 3
		/// and PreferredAKA 0. Returns 0 after logging an error.
		/// </summary>
		long AddAltName(EventPersonModel ePerson, long idir, string userref, long idmr ) {
			string strSQL = null;
			long namID = 0;
			long snID = 0;
			int maxnorder = 0;

			try {
				//get MAX(order) for this IDIR and the SNID associated with as well - if it already exists
				namID = GetAltNameID(idir, ref ePerson, ref maxnorder, ref snID);
				if (namID <= 0) {
					//start at order 1 for the first alt name
					byte bytePrefAKA = 0;
					int ordnum = maxnorder + 1;
					byte marriedName = 0;

					if (idmr > 0) {
						//marriage name
						ordnum = -1;
					}

					long bday = TextUtils.ObjectToLong(GetBirthSD(idir));
					string aaknot = ePerson.AKANote;

					if( ordnum == 1) {
						bytePrefAKA = 1;
					}

					// Reuses the surname record GetAltNameID reported. A new surname row is added
					// only when none was found.
					if (snID == 0) {
						snID = AddSurnameNR(ePerson.ActualSurname);
					}

					if (idmr <= 0) {
						idmr = 0;
					}
					else {
						marriedName = 1;
					}

					// Above version 766 the birth sort date, preferred flag, AKA note and marriage
					// ID are also stored. Older databases get only the first eight columns.
					if (mDBVersion > 766) {
						strSQL = string.Format("INSERT INTO tblNX(IDNR,IDIR,Prefix,Title,Surname,GivenName,UserRef,[Order],MarriedNameCreatedBy,BirthSD,PreferredAKA,AKANote,MarriedNameMarIDID) VALUES({0},{1},\"{2}\",\"{3}\",\"{4}\",\"{5}\",\"{6}\",{7},{8},{9},{10},\"{11}\",{12})", 
							snID.ToString(), idir.ToString(), TextUtils.QuoteDoubler(ePerson.ActualPrefix), TextUtils.QuoteDoubler(ePerson.ActualSuffix), TextUtils.QuoteDoubler(ePerson.ActualSurname), TextUtils.QuoteDoubler(ePerson.ActualGiven), TextUtils.QuoteDoubler(userref), ordnum, marriedName, bday, bytePrefAKA, TextUtils.QuoteDoubler(aaknot), idmr);
					}
					else {
						strSQL = string.Format("INSERT INTO tblNX(IDNR,IDIR,Prefix,Title,Surname,GivenName,UserRef,[Order]) VALUES({0},{1},\"{2}\",\"{3}\",\"{4}\",\"{5}\",\"{6}\",{7})", 
							snID.ToString(), idir.ToString(), TextUtils.QuoteDoubler(ePerson.ActualPrefix), TextUtils.QuoteDoubler(ePerson.ActualSuffix), TextUtils.QuoteDoubler(ePerson.ActualSurname), TextUtils.QuoteDoubler(ePerson.ActualGiven), TextUtils.QuoteDoubler(userref), ordnum, marriedName, bday, bytePrefAKA, aaknot, idmr);

					}
					// The insert and LegacyIdentityGet must run consecutively on conMain for namID
					// to be this row's key.
					OleDbCommand NameComm = new OleDbCommand(strSQL, conMain);
					NameComm.ExecuteNonQuery();
					namID = LegacyIdentityGet();
					Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage { Priority = ELogPriority.Information, Description = String.Format("Added Alt Name: {0} - {1} {2}", namID, ePerson.ActualGiven, ePerson.ActualSurname), TechInfo = "", exception = null, TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.SingleRecord });

				}
				else {
					Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage { Priority = ELogPriority.Information, Description = String.Format("Added Alt Name: {0} - {1} {2}", namID, ePerson.ActualGiven, ePerson.ActualSurname), TechInfo = "", exception = null, TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.SingleRecord });

					return namID;
				}
			}
			catch (Exception ex) {
				Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage { Priority = ELogPriority.Error, Description = String.Format("Error adding Alternate Name.  {0} {1}", ePerson.ActualGiven, ePerson.ActualSurname), TechInfo = string.Format("Error adding Alternate Name.  SQL String: {0}", strSQL), exception = ex, TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.SingleRecord });
				namID = 0;
			}
			return namID;
		}

		/// <summary>
		/// Adds one child entry to family.SubGroups for each tblCR row under mrin whose person can
		/// be loaded. Rows whose person lookup fails are skipped. The summary lists only years that
		/// are present, with commas between them, for example "b: 1850, m: 1872, d: 1910" or just
		/// "d: 1910". The reader is closed only after every row has been read.
		/// </summary>
		void AddChildrenToFamily(AssertedTargetModelVM family, long mrin) {

			OleDbDataReader sqlLR = (OleDbDataReader)GetReaderForChildren(mrin.ToString());
			if (sqlLR != null) {
				while (sqlLR.Read()) {
					long strIDIR = TextUtils.ObjectToLong(sqlLR["IDIR"]);

					CPerson pers = new CPerson { LinkedID = strIDIR.ToString(), UniqueID = "" };
					if (GetExternalPersonByID(pers)) {
						bool firstEvent = false;
						StringBuilder childEvents = new StringBuilder();
						if (pers.BirthYear.Length > 0) {
							childEvents.Append(String.Format("b: {0}", pers.BirthYear));
							firstEvent = true;
						}
						if (pers.MarriageYear.Length > 0) {
							if (firstEvent) { childEvents.Append(", "); }
							childEvents.Append(String.Format("m: {0}", pers.MarriageYear));
							firstEvent = true;
						}
						if (pers.DeathYear.Length > 0) {
							if (firstEvent) { childEvents.Append(", "); }
							childEvents.Append(String.Format("d: {0}", pers.DeathYear));

						}
						AssertedTargetModelVM atmFamilyChild = ATMHelpers.CreateFamilyMemberATM(pers.PersonID.ToString(),
							pers.Given, pers.Surname, pers.Prefix, pers.Suffix, strIDIR, "", childEvents.ToString(), "Child", pers.Sex, true);
						family.SubGroups.Add(atmFamilyChild);
					}
				}
				sqlLR.Close();
			}

		}


		/// <summary>
		/// Inserts a child-parent row placed by birth sort date and returns its new IDCR. Existing
		/// children are walked in Order. The first one whose BirthSD is at or after birthSD gives
		/// up its Order to the new child, and it and every later row are shifted up by one. If
		/// there is no such child, the new one goes after the last. Example: orders 1, 2, 3 with
		/// BirthSD 18500101, 18550101, 18600101 and a new child at 18520101 give the new child 2,
		/// and the old 2 and 3 become 3 and 4. With no existing children the order stays 0.
		/// </summary>
		long AddCRRec(long idir, long mrin, int birthSD) {
			//Function:  Adds a new childNParent record
			//Parameters: (in) Legacy record numbers; new record number (for confirmation)
			int intPrefChild;
			// Jump1 - Handle duplicating order numbers
			//set up the adapter and table

			int intOrder = 0;
			intPrefChild = 0;
			string strSQL = "";

			OleDbCommand comCRUpdate;
			// Jump1 - Handle duplicating order numbers
			bool needsUpdate = false;
			try {
				strSQL = "SELECT DISTINCTROW *, tblIR.BirthSD as BirthSD FROM tblCR INNER JOIN tblIR ON tblCR.IDIR = tblIR.IDIR WHERE tblCR.IDMR =" + mrin.ToString() + " ORDER BY tblCR.[Order]; ";
				OleDbDataAdapter adapCR = new OleDbDataAdapter(strSQL, conMain);
				DataTable rstCR = new DataTable();
				adapCR.Fill(rstCR);

				// Jump1 BEGIN - Handle duplicating order numbers
				//determine proper order using birthsd and making sure to add one to existing matching childorder and all consecutives
				if (rstCR.Rows.Count > 0) {
					foreach (DataRow dr in rstCR.Rows) {
						short? childorder = dr["Order"] as short?;
						int? BSD = dr["BirthSD"] as int?;
						if (!needsUpdate && childorder != null && BSD != null && birthSD <= BSD) {
							intOrder = (int)childorder;
							needsUpdate = true;
						}
						if (needsUpdate) {
							dr["Order"] = childorder + 1;
						}
						else {
							intOrder = ((int?)childorder ?? 0) + 1;
						}
					}

					// The adapter writes back only the rows changed above. OLE DB binds parameters
					// by position, so the order of the two Add calls must match the placeholders
					// in the UPDATE statement.
					if (needsUpdate) {
						adapCR.UpdateCommand = new OleDbCommand("UPDATE tblCR SET [Order] = @rorder WHERE IDCR = @idCR", conMain);
						adapCR.UpdateCommand.Parameters.Add("@rorder", OleDbType.SmallInt, 2, "Order");
						adapCR.UpdateCommand.Parameters.Add("@idCR", OleDbType.Integer, 4, "IDCR");
						adapCR.Update(rstCR);
					}

				}
				// Jump1 END - Handle duplicating order numbers
			}
			catch (Exception ex) {
				Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage { Priority = ELogPriority.Error, Description = String.Format("Error adding Child with RIN {0} to family (MRIN {1}).", idir, mrin), TechInfo = String.Format("Error collecting and updating existing child-parent records.  SQL String: {0}", strSQL), exception = ex, TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.SingleRecord });
				throw ex;
			}

			// Runs only after the reordering succeeded. Failures in either step are logged and
			// rethrown to the caller.
			strSQL = String.Format("INSERT INTO tblCR (IDMR, IDIR, [ORDER], PrefChild) VALUES ({0}, {1}, {2}, {3})", mrin, idir, intOrder, intPrefChild);
			comCRUpdate = new OleDbCommand(strSQL, conMain);
			try {
				comCRUpdate.ExecuteNonQuery();
				Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage { Priority = ELogPriority.Information, Description = String.Format("Child with RIN {0} added to family (MRIN {1}).", idir, mrin), TechInfo = "", exception = null, TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.SingleRecord });

			}
			catch (Exception ex) {
				Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage { Priority = ELogPriority.Error, Description = String.Format("Error adding Child with RIN {0} to family (MRIN {1}).", idir, mrin), TechInfo = String.Format("Error adding child-parent record.  SQL String: {0}", strSQL), exception = ex, TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.SingleRecord });
				throw ex;
			}
			return LegacyIdentityGet();
		}


		/// <summary>
		/// Writes a tblEX row that ties idir, either a person or a marriage according to idtype, to
		/// event ider. Below version 8 it does nothing. Primary participants get role 0, and others
		/// get a role ID from AddEventRole. Marriage links store empty notes, while other links
		/// store the person's remarks. The order comes from GetEventOrder using the event's sort
		/// date.
		/// </summary>
		void AddEventLinkRecord(DocumentEventModel evt, int iderType, EventPersonModel eperson, long ider, long idir, int idtype) {
			if (mDBMajorVersion >= 8) {
				string strSQL;

				byte intInterp = 0;
				if (evt.EPrivate) {
					intInterp = 1;
				}

				int intEventSD = -99999999;
				intEventSD = evt.EventSortDate;

				if (iderType == IDERTYPE_INDIV_EVENTS) {
					iderType = IDTYPE_INDIV;
				}
				long lngOrder = GetEventOrder(ref evt, idtype, idir, intEventSD);
				string roleStr = "";
				long idro;
				if (!eperson.Primary) {
					// Role lookup uses the event type name, except that "baptism" maps to
					// "Christening" when mbLegacyUseBaptism is set.
					roleStr = string.Compare(evt.EventTypeName.ToLower(), "baptism", false) == 0 && mbLegacyUseBaptism ? "Christening" : evt.EventTypeName;
					idro = AddEventRole(roleStr, eperson.Role);
				}
				else {
					idro = 0;
				}


				if (iderType == IDERTYPE_MARRIAGE) {
					strSQL = "INSERT INTO tblEX (IDIR, IDType, IDERType, IDER, [Order], [Notes], IDRO, [Private]) VALUES(" + idir + ", " + idtype + ", " + iderType + ", " + ider + ", " + lngOrder + ", \"\"," + idro + ", " + intInterp + " )";
				} else {
					strSQL = "INSERT INTO tblEX (IDIR, IDType, IDERType, IDER, [Order], [Notes], IDRO, [Private]) VALUES(" + idir + ", " + idtype + ", " + iderType + ", " + ider + ", " + lngOrder + ", \"" + TextUtils.QuoteDoubler(eperson.Remarks) + "\"," + idro + ", " + intInterp + " )";
				}
				OleDbCommand comEventLink = new OleDbCommand(strSQL, conMain);
				try {
					comEventLink.ExecuteNonQuery();
				}
				catch (Exception ex) {
					Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage { Priority = ELogPriority.Error, Description = String.Format("Error adding event link for RIN {0}",idir.ToString()), TechInfo = String.Format("Error adding event link.  SQL String: {0}", strSQL), exception = ex, TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.SingleRecord });
					throw ex;
				}
			}
		}

		/// <summary>
		/// Inserts a tblER row and returns its new IDER. IDType is 20 only for marriage events and
		/// 0 otherwise. At version 8 and above, idX is the owner and order and privacy are left to
		/// tblEX. Below 8, the row itself stores the order from GetEventOrder and the private flag
		/// as EventExclude.
		/// </summary>
		long AddEventRecord(DocumentEventModel evt, long idertype, string Remarks, long idet, long idX) {
			string strSQL;
			byte intInterp = 0;

			if( evt.EPrivate) {
				intInterp = 1;
			}

			int intEventSD = -99999999;
			intEventSD = evt.EventSortDate;

			string endt = evt.EventStoredDate;
			long lngOrder = 0;

			// added order for 3.9
			if (mDBMajorVersion < 8) {
				lngOrder = GetEventOrder(ref evt, idertype, idX, intEventSD);
			}

			// A location result of 0 is replaced by 1 before it is written to IDLREvent.
			long lngLocID = AddLocation(evt.EventLocation, 0);
			if (lngLocID == 0) {
				lngLocID = 1;
			}

			int iderType = 0;
			if (idertype == IDERTYPE_MARRIAGE) {//marriage event
				iderType = IDERTYPE_MARRIAGE;
			}
			if( mDBMajorVersion >= 8) {
				strSQL = "INSERT INTO tblER (IDIDOwner, IDType, IDET, EventSD, EventD, IDLREvent, [Desc], [Description]) VALUES(" + idX + ", " + iderType + ", " + idet + ", " + intEventSD + ",\"" + TextUtils.QuoteDoubler(endt) + "\", " + lngLocID + ",\"" + TextUtils.QuoteDoubler(Remarks) + "\",\"" + TextUtils.QuoteDoubler(evt.EventDesc) + "\" )";
			} else {
				strSQL = "INSERT INTO tblER (IDIR, IDType, IDET, [Order], EventSD, EventD, IDLREvent, [Desc], [Description], EventExclude) VALUES(" + idX + ", " + iderType + ", " + idet + ", " + lngOrder + ", " + intEventSD + ",\"" + TextUtils.QuoteDoubler(endt) + "\", " + lngLocID + ",\"" + TextUtils.QuoteDoubler(Remarks) + "\",\"" + TextUtils.QuoteDoubler(evt.EventDesc) + "\", " + intInterp + " )";
			}
			// Failures are logged with the SQL text and rethrown. The identity read runs only
			// after a successful insert.
			OleDbCommand comEventRec = new OleDbCommand(strSQL, conMain);
			try {
				comEventRec.ExecuteNonQuery();
			}
			catch (Exception ex) {
				Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage { Priority = ELogPriority.Error, Description = String.Format("Error adding event record.  Event type: {0}", idet.ToString()), TechInfo = String.Format("Error adding event record.  SQL String: {0}", strSQL), exception = ex, TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.SingleRecord });
				throw ex;
			}
			return LegacyIdentityGet();
		}

		/// <summary>
		/// Returns the tblRO ID for an (event name, role) pair, inserting the pair first when the
		/// lookup gives 0. It returns 0 for an empty role or below version 8. If the lookup or
		/// insert throws, the error is logged with the failing SQL and the ID held at that moment
		/// is returned. The local mcomCommand hides the field of the same name, so the field is not
		/// changed.
		/// </summary>
		internal long AddEventRole(string evtName, string roleStr) {
			if (mDBMajorVersion >= 8) {
				OleDbCommand mcomCommand = conMain.CreateCommand();

				long roleID = 0;
				if (!String.IsNullOrEmpty(roleStr)) {
					try {
						//get existing role
						mcomCommand.CommandText = string.Format("SELECT IDRO FROM tblRO WHERE EventName=\"{0}\" AND Role=\"{1}\"", TextUtils.QuoteDoubler(evtName), TextUtils.QuoteDoubler(roleStr));
						roleID = TextUtils.ObjectToLong(mcomCommand.ExecuteScalar());
						if (roleID == 0) {
							mcomCommand.CommandText = string.Format("INSERT INTO tblRO (EventName, Role) VALUES(\"{0}\",\"{1}\")", TextUtils.QuoteDoubler(evtName), TextUtils.QuoteDoubler(roleStr));
							mcomCommand.ExecuteNonQuery();

							roleID = LegacyIdentityGet();
						}
					}
					catch (Exception ex) {
						Messenger.Default.Send<ImportExportLogMessage>(new ImportExportLogMessage { Priority = ELogPriority.Error, Description = "Error adding role to Legacy.", TechInfo = mcomCommand.CommandText, exception = ex, TransferMode = mbDocumentExportInProgress ? EDataTransferType.Document : EDataTransferType.SingleRecord });
					}

					return roleID;
				} else {
					return 0;
				}
			} else {
				return 0;
			}
		}


	}

}
