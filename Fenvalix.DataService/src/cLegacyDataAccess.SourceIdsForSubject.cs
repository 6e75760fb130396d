/*
 * Gathers every source citation tied to one person in a legacy database and returns them as
 * ExtSourceModel entries. It runs eight queries in turn on the shared connection conMain. Each
 * query joins citation rows (tblSX) and source rows (tblSR) through a different owner: the person,
 * their names, tblCR marriage links, marriages they belong to, marriage events, their own events,
 * tblEX links to other people's citations, and tblEX links to marriages. Each query text has three
 * variants chosen by mDBVersion. Every row is converted the same way and appended to one list in
 * query order, with no de-duplication.
 */
using System;
using System.Collections.Generic;
using System.Data.OleDb;
using System.Windows;

using Fenvalix.Common;
using Fenvalix.DataAccess;

namespace Fenvalix.DataService
{
    /// <summary>
    /// cLegacyDataAccess implements IExtDataAccess to provide extended source data access functionality on legacy databases
    /// </summary>
    public partial class cLegacyDataAccess : cBaseDataAccess, IExtDataAccess
    {
        /// <summary>
        /// Gets a list of ExtSourceModel objects from tblIR by the primary subject ID (Person)
        /// </summary>
        public override List<ExtSourceModel> GetListSourceIDsFromSubjectID(long subjectID, ESourceTitlingMode srcTitleMode)
        {
            // Return ExtSource Models
            OleDbCommand indCmd = conMain.CreateCommand();
            // All eight commands are created on conMain before any of them runs. Each later gets
            // one of three query texts and is executed once, in the order ind, nam, mar, mrt, eve,
            // rin, rna, mrm, which is also the order their rows land in the result.
            OleDbCommand namCmd = conMain.CreateCommand();
            OleDbCommand marCmd = conMain.CreateCommand();
            OleDbCommand eveCmd = conMain.CreateCommand();
            OleDbCommand rinCmd = conMain.CreateCommand();
            OleDbCommand rnaCmd = conMain.CreateCommand();
            OleDbCommand mrtCmd = conMain.CreateCommand();
            OleDbCommand mrmCmd = conMain.CreateCommand();
            // The single list that every query appends to. It is returned as is, so it is empty
            // rather than null when no query finds a row. Entries follow query order, then reader
            // row order within each query.
            List<ExtSourceModel> srcIDs = new List<ExtSourceModel>();

            // Query tblSX for Individual User-Modified Fields
            if (mDBVersion >= 871)
                indCmd.CommandText = $"SELECT tblIR.ID, tblIR.IDIR, tblSX.IDSX, tblSX.IDSR, tblSX.IDIME, tblSX.Type, tblSX.SrcDetText, tblSR.SrcName, tblSR.SrcTitle, tblSR.IDAR, tblSX.SrcDetail, tblSX.FullCitation As FullCitation, tblSX.Override As Override, tblSX.FilingRef, tblSX.Verified As Verified, tblSX.SrcDetNote FROM (tblIR INNER JOIN tblSX ON tblIR.IDIR = tblSX.IDIME) INNER JOIN tblSR On tblSX.IDSR = tblSR.IDSR WHERE ((tblIR.IDIR = {subjectID.ToString()}) AND ((tblSX.Type < 10) Or (tblSX.Type = 15) Or (tblSX.Type = 16) Or (tblSX.Type = 26) Or (tblSX.Type = 27)));";
            else if (mDBVersion >= 765)
                indCmd.CommandText = $"SELECT tblIR.ID, tblIR.IDIR, tblSX.IDSX, tblSX.IDSR, tblSX.IDIME, tblSX.Type, tblSX.SrcDetText, tblSR.SrcName, tblSR.SrcTitle, tblSR.IDAR, tblSX.SrcDetail, '' As FullCitation, tblSX.Override As Override, tblSX.FilingRef, tblSX.Verified As Verified, tblSX.SrcDetNote FROM (tblIR INNER JOIN tblSX ON tblIR.IDIR = tblSX.IDIME) INNER JOIN tblSR On tblSX.IDSR = tblSR.IDSR WHERE ((tblIR.IDIR = {subjectID.ToString()}) AND ((tblSX.Type < 10) Or (tblSX.Type = 15) Or (tblSX.Type = 16) Or (tblSX.Type = 26) Or (tblSX.Type = 27)));";
            else
                indCmd.CommandText = $"SELECT tblIR.ID, tblIR.IDIR, tblSX.IDSX, tblSX.IDSR, tblSX.IDIME, tblSX.Type, tblSX.SrcDetText, tblSR.SrcName, tblSR.SrcTitle, tblSR.IDAR, tblSX.SrcDetail, '' As FullCitation, '' AS Override, tblSX.FilingRef, 0 As Verified, tblSX.SrcDetNote FROM (tblIR INNER JOIN tblSX ON tblIR.IDIR = tblSX.IDIME) INNER JOIN tblSR On tblSX.IDSR = tblSR.IDSR WHERE ((tblIR.IDIR = {subjectID.ToString()}) AND ((tblSX.Type < 10) Or (tblSX.Type = 15) Or (tblSX.Type = 16) Or (tblSX.Type = 26) Or (tblSX.Type = 27)));";

            // The text above is picked by mDBVersion: 871 or higher reads tblSX.FullCitation; 765
            // to 870 puts '' in its place; lower versions also select '' for Override and 0 for
            // Verified. For example, a database at version 800 gets the middle text. This first
            // query finds tblSX rows whose IDIME is the subject's own tblIR.IDIR and whose Type is
            // below 10 or is 15, 16, 26 or 27.
            OleDbDataReader indReader = indCmd.ExecuteReader();
            // Only SrcName, SrcTitle, IDSR, IDAR and SrcDetail are read from each row; the other
            // selected columns are left unread. Each row becomes one entry, so a source cited by
            // several fields of the person appears several times.
            while (indReader.Read())
            {
                // A DBNull name becomes an empty string before conversion, so the fallback checks
                // below treat a missing value and a blank one alike.
                string __SrcName = TextUtils.ObjectToString(Convert.IsDBNull(indReader["SrcName"]) ? "" : indReader["SrcName"]);
                // The title is cleaned the same way; both columns are needed because the display
                // name may come from either.
                string __SrcTitle = TextUtils.ObjectToString(Convert.IsDBNull(indReader["SrcTitle"]) ? "" : indReader["SrcTitle"]);
                string __SourceName;
                // The titling mode decides which column is preferred and which is the fallback;
                // the result goes into SourceName.
                if (srcTitleMode == ESourceTitlingMode.ShowTitle)
                {
                    // With ShowTitle the title wins: SrcTitle 'Register A' with SrcName 'RegA'
                    // gives 'Register A'.
                    __SourceName = __SrcTitle;
                    // An empty title falls back to the name, so SrcTitle '' with SrcName 'RegA'
                    // gives 'RegA'. When both are empty, SourceName stays empty.
                    if (string.IsNullOrEmpty(__SourceName))
                        __SourceName = __SrcName;
                }
                else
                {
                    // Every srcTitleMode value other than ShowTitle takes this branch and prefers
                    // SrcName.
                    __SourceName = __SrcName;
                    // Mirror of the title fallback: an empty name falls back to the title.
                    if (string.IsNullOrEmpty(__SourceName))
                        __SourceName = __SrcTitle;
                }
                // IDSR and IDAR map DBNull to 0 before conversion, so a source with no repository
                // value gets ReposID 0. SrcDetail is handed to TextUtils.ObjectToString as read,
                // so how a null detail comes out depends on that helper.
                srcIDs.Add(new ExtSourceModel
                {
                    SourceID = TextUtils.ObjectToInt(Convert.IsDBNull(indReader["IDSR"]) ? 0 : indReader["IDSR"]),
                    ReposID = TextUtils.ObjectToInt(Convert.IsDBNull(indReader["IDAR"]) ? 0 : indReader["IDAR"]),
                    SourceName = __SourceName,
                    SourceDetail = TextUtils.ObjectToString(indReader["SrcDetail"])
                });
            }
            // Closed before the variable is reused, so only one reader is open on conMain at a
            // time when the next ExecuteReader runs.
            indReader.Close();

            // Query tblNX for Individual Name User-Modified Fields
            if (mDBVersion >= 871)
                namCmd.CommandText = $"SELECT tblIR.ID, tblIR.IDIR, tblNX.IDNX, tblNX.IDNR, tblSX.IDSX, tblSX.IDSR, tblSX.Type, tblSX.SrcDetText, tblSR.SrcName, tblSR.SrcTitle, tblSR.IDAR, tblSX.SrcDetail, tblSX.SrcDetNote, tblSX.Override As Override, tblSX.FilingRef, tblSX.Verified As Verified, tblSX.FullCitation, tblNX.Surname, tblNX.GivenName, tblNX.Prefix, tblNX.Title, tblSX.SrcDetNote FROM ((tblIR INNER JOIN tblNX ON tblIR.IDIR = tblNX.IDIR) INNER JOIN tblSX ON tblNX.IDNX = tblSX.IDIME) INNER JOIN tblSR On tblSX.IDSR = tblSR.IDSR WHERE ((tblIR.IDIR = {subjectID.ToString()}) AND (tblSX.Type = 10));";
            else if (mDBVersion >= 765)
                namCmd.CommandText = $"SELECT tblIR.ID, tblIR.IDIR, tblNX.IDNX, tblNX.IDNR, tblSX.IDSX, tblSX.IDSR, tblSX.Type, tblSX.SrcDetText, tblSR.SrcName, tblSR.SrcTitle, tblSR.IDAR, tblSX.SrcDetail, tblSX.SrcDetNote, tblSX.Override As Override, tblSX.FilingRef, tblSX.Verified As Verified, '' As FullCitation, tblNX.Surname, tblNX.GivenName, tblNX.Prefix, tblNX.Title, tblSX.SrcDetNote FROM ((tblIR INNER JOIN tblNX ON tblIR.IDIR = tblNX.IDIR) INNER JOIN tblSX ON tblNX.IDNX = tblSX.IDIME) INNER JOIN tblSR On tblSX.IDSR = tblSR.IDSR WHERE ((tblIR.IDIR = {subjectID.ToString()}) AND (tblSX.Type = 10));";
            else
                namCmd.CommandText = $"SELECT tblIR.ID, tblIR.IDIR, tblNX.IDNX, tblNX.IDNR, tblSX.IDSX, tblSX.IDSR, tblSX.Type, tblSX.SrcDetText, tblSR.SrcName, tblSR.SrcTitle, tblSR.IDAR, tblSX.SrcDetail, tblSX.SrcDetNote, '' AS Override, tblSX.FilingRef, 0 As Verified, '' As FullCitation, tblNX.Surname, tblNX.GivenName, tblNX.Prefix, tblNX.Title, tblSX.SrcDetNote FROM ((tblIR INNER JOIN tblNX ON tblIR.IDIR = tblNX.IDIR) INNER JOIN tblSX ON tblNX.IDNX = tblSX.IDIME) INNER JOIN tblSR On tblSX.IDSR = tblSR.IDSR WHERE ((tblIR.IDIR = {subjectID.ToString()}) AND (tblSX.Type = 10));";

            // Name citations: joins the subject's tblNX rows (tblNX.IDIR equals the subject) to
            // tblSX rows whose IDIME is that name's IDNX and whose Type is 10. A person with two
            // name records therefore contributes the citations of both.
            indReader = namCmd.ExecuteReader();
            // Rows are handled exactly as in the first loop; the same five source columns are the
            // only ones read.
            while (indReader.Read())
            {
                string __SrcName = TextUtils.ObjectToString(Convert.IsDBNull(indReader["SrcName"]) ? "" : indReader["SrcName"]);
                string __SrcTitle = TextUtils.ObjectToString(Convert.IsDBNull(indReader["SrcTitle"]) ? "" : indReader["SrcTitle"]);
                string __SourceName;
                if (srcTitleMode == ESourceTitlingMode.ShowTitle)
                {
                    __SourceName = __SrcTitle;
                    if (string.IsNullOrEmpty(__SourceName))
                        __SourceName = __SrcName;
                }
                else
                {
                    __SourceName = __SrcName;
                    if (string.IsNullOrEmpty(__SourceName))
                        __SourceName = __SrcTitle;
                }
                // Only the four properties shown are set, so nothing in the entry records which
                // query, name or citation row produced it.
                srcIDs.Add(new ExtSourceModel
                {
                    SourceID = TextUtils.ObjectToInt(Convert.IsDBNull(indReader["IDSR"]) ? 0 : indReader["IDSR"]),
                    ReposID = TextUtils.ObjectToInt(Convert.IsDBNull(indReader["IDAR"]) ? 0 : indReader["IDAR"]),
                    SourceName = __SourceName,
                    SourceDetail = TextUtils.ObjectToString(indReader["SrcDetail"])
                });
            }
            // Closed before the marriage-link query reuses the variable.
            indReader.Close();

            // Query tblCR for Individual Marriage PROPERTY User-Modified Fields
            if (mDBVersion >= 871)
                marCmd.CommandText = $"SELECT tblIR.ID, tblIR.IDIR, tblCR.IDCR, tblSX.IDSX, tblSX.IDSR, tblMR.IDIRHusb, tblMR.IDIRWife, tblIR.Surname, tblIR.GivenName, tblSX.Type, tblMR.HusbSurname, tblMR.HusbGivenName, tblMR.WifeSurname, tblMR.WifeGivenName, tblSR.SrcName, tblSR.SrcTitle, tblSR.IDAR, tblSX.SrcDetText, tblSX.SrcDetail, tblSX.FullCitation, tblSX.Override As Override, tblSX.FilingRef, tblSX.Verified As Verified, tblSX.SrcDetNote  FROM(((tblIR INNER JOIN tblCR ON tblIR.IDIR = tblCR.IDIR) INNER JOIN tblSX ON tblCR.IDCR = tblSX.IDIME) INNER JOIN tblSR On tblSX.IDSR = tblSR.IDSR) INNER JOIN tblMR ON tblCR.IDMR = tblMR.IDMR WHERE ((tblIR.IDIR = {subjectID.ToString()}) AND ((tblSX.Type = 11) OR (tblSX.Type = 12) OR (tblSX.Type = 13) OR (tblSX.Type = 17)));";
            else if (mDBVersion >= 765)
                marCmd.CommandText = $"SELECT tblIR.ID, tblIR.IDIR, tblCR.IDCR, tblSX.IDSX, tblSX.IDSR, tblMR.IDIRHusb, tblMR.IDIRWife, tblIR.Surname, tblIR.GivenName, tblSX.Type, tblMR.HusbSurname, tblMR.HusbGivenName, tblMR.WifeSurname, tblMR.WifeGivenName, tblSR.SrcName, tblSR.SrcTitle, tblSR.IDAR, tblSX.SrcDetText, tblSX.SrcDetail, '' As FullCitation, tblSX.Override As Override, tblSX.FilingRef, tblSX.Verified As Verified, tblSX.SrcDetNote  FROM(((tblIR INNER JOIN tblCR ON tblIR.IDIR = tblCR.IDIR) INNER JOIN tblSX ON tblCR.IDCR = tblSX.IDIME) INNER JOIN tblSR On tblSX.IDSR = tblSR.IDSR) INNER JOIN tblMR ON tblCR.IDMR = tblMR.IDMR WHERE ((tblIR.IDIR = {subjectID.ToString()}) AND ((tblSX.Type = 11) OR (tblSX.Type = 12) OR (tblSX.Type = 13) OR (tblSX.Type = 17)));";
            else
                marCmd.CommandText = $"SELECT tblIR.ID, tblIR.IDIR, tblCR.IDCR, tblSX.IDSX, tblSX.IDSR, tblMR.IDIRHusb, tblMR.IDIRWife, tblIR.Surname, tblIR.GivenName, tblSX.Type, tblMR.HusbSurname, tblMR.HusbGivenName, tblMR.WifeSurname, tblMR.WifeGivenName, tblSR.SrcName, tblSR.SrcTitle, tblSR.IDAR, tblSX.SrcDetText, tblSX.SrcDetail, '' As FullCitation, '' AS Override, tblSX.FilingRef, 0 As Verified, tblSX.SrcDetNote  FROM(((tblIR INNER JOIN tblCR ON tblIR.IDIR = tblCR.IDIR) INNER JOIN tblSX ON tblCR.IDCR = tblSX.IDIME) INNER JOIN tblSR On tblSX.IDSR = tblSR.IDSR) INNER JOIN tblMR ON tblCR.IDMR = tblMR.IDMR WHERE ((tblIR.IDIR = {subjectID.ToString()}) AND ((tblSX.Type = 11) OR (tblSX.Type = 12) OR (tblSX.Type = 13) OR (tblSX.Type = 17)));";

            // Marriage links: tblCR rows for the subject, with citations whose IDIME is the
            // tblCR.IDCR and whose Type is 11, 12, 13 or 17. The inner join to tblMR on IDMR means
            // a tblCR row whose marriage record is absent adds nothing.
            indReader = marCmd.ExecuteReader();
            // Rows come one per citation, not one per marriage, so a marriage link with three such
            // citations adds three entries.
            while (indReader.Read())
            {
                string __SrcName = TextUtils.ObjectToString(Convert.IsDBNull(indReader["SrcName"]) ? "" : indReader["SrcName"]);
                string __SrcTitle = TextUtils.ObjectToString(Convert.IsDBNull(indReader["SrcTitle"]) ? "" : indReader["SrcTitle"]);
                string __SourceName;
                if (srcTitleMode == ESourceTitlingMode.ShowTitle)
                {
                    __SourceName = __SrcTitle;
                    if (string.IsNullOrEmpty(__SourceName))
                        __SourceName = __SrcName;
                }
                else
                {
                    // Name-first example: SrcName '' with SrcTitle 'Register A' gives 'Register
                    // A'.
                    __SourceName = __SrcName;
                    if (string.IsNullOrEmpty(__SourceName))
                        __SourceName = __SrcTitle;
                }
                // ReposID comes from tblSR.IDAR, so every citation of the same source carries the
                // same ReposID whatever it is attached to.
                srcIDs.Add(new ExtSourceModel
                {
                    SourceID = TextUtils.ObjectToInt(Convert.IsDBNull(indReader["IDSR"]) ? 0 : indReader["IDSR"]),
                    ReposID = TextUtils.ObjectToInt(Convert.IsDBNull(indReader["IDAR"]) ? 0 : indReader["IDAR"]),
                    SourceName = __SourceName,
                    SourceDetail = TextUtils.ObjectToString(indReader["SrcDetail"])
                });
            }
            // Closed before the marriage-record query runs.
            indReader.Close();

            // Query tblMR for Marriage PROPERTY User-Modified Fields
            if (mDBVersion >= 871)
                mrtCmd.CommandText = $"SELECT tblIR.ID, tblIR.IDIR, tblMR.IDMR, tblMR.IDIRHusb, tblMR.IDIRWife, tblLR.Location, tblMR.MarD, tblSX.SrcDetText, tblSX.SrcDetNote, tblSX.FilingRef, tblSX.Verified As Verified, tblSX.Override As Override, tblSX.SrcDetail, tblSX.FullCitation As FullCitation, tblSX.IDSX, tblSX.IDSR, tblSR.SrcName, tblSR.SrcTitle, tblSR.IDAR, tblSX.Type, tblMR.HusbSurname, tblMR.HusbGivenName, tblMR.WifeSurname, tblMR.WifeGivenName FROM(((tblIR INNER JOIN tblMR ON (tblIR.IDIR = tblMR.IDIRWife OR tblIR.IDIR = tblMR.IDIRHusb)) INNER JOIN tblLR ON tblMR.IDLRMar = tblLR.IDLR) INNER JOIN tblSX  ON tblMR.IDMR = tblSX.IDIME) INNER JOIN tblSR On tblSX.IDSR = tblSR.IDSR WHERE ((tblIR.IDIR = {subjectID.ToString()}) AND (tblSX.Type >= 18 And tblSX.Type <= 23));";
            else if (mDBVersion >= 765)
                mrtCmd.CommandText = $"SELECT tblIR.ID, tblIR.IDIR, tblMR.IDMR, tblMR.IDIRHusb, tblMR.IDIRWife, tblLR.Location, tblMR.MarD, tblSX.SrcDetText, tblSX.SrcDetNote, tblSX.FilingRef, tblSX.Verified As Verified, tblSX.Override As Override, tblSX.SrcDetail, '' As FullCitation, tblSX.IDSX, tblSX.IDSR, tblSR.SrcName, tblSR.SrcTitle, tblSR.IDAR, tblSX.Type, tblMR.HusbSurname, tblMR.HusbGivenName, tblMR.WifeSurname, tblMR.WifeGivenName FROM(((tblIR INNER JOIN tblMR ON (tblIR.IDIR = tblMR.IDIRWife OR tblIR.IDIR = tblMR.IDIRHusb)) INNER JOIN tblLR ON tblMR.IDLRMar = tblLR.IDLR) INNER JOIN tblSX  ON tblMR.IDMR = tblSX.IDIME) INNER JOIN tblSR On tblSX.IDSR = tblSR.IDSR WHERE ((tblIR.IDIR = {subjectID.ToString()}) AND (tblSX.Type >= 18 And tblSX.Type <= 23));";
            else
                mrtCmd.CommandText = $"SELECT tblIR.ID, tblIR.IDIR, tblMR.IDMR, tblMR.IDIRHusb, tblMR.IDIRWife, tblLR.Location, tblMR.MarD, tblSX.SrcDetText, tblSX.SrcDetNote, tblSX.FilingRef, 0 As Verified, '' As Override, tblSX.SrcDetail, '' As FullCitation, tblSX.IDSX, tblSX.IDSR, tblSR.SrcName, tblSR.SrcTitle, tblSR.IDAR, tblSX.Type, tblMR.HusbSurname, tblMR.HusbGivenName, tblMR.WifeSurname, tblMR.WifeGivenName FROM(((tblIR INNER JOIN tblMR ON (tblIR.IDIR = tblMR.IDIRWife OR tblIR.IDIR = tblMR.IDIRHusb)) INNER JOIN tblLR ON tblMR.IDLRMar = tblLR.IDLR) INNER JOIN tblSX  ON tblMR.IDMR = tblSX.IDIME) INNER JOIN tblSR On tblSX.IDSR = tblSR.IDSR WHERE ((tblIR.IDIR = {subjectID.ToString()}) AND (tblSX.Type >= 18 And tblSX.Type <= 23));";

            // Marriages where the subject is the wife or the husband (the join matches either
            // IDIRWife or IDIRHusb), with citations on tblMR.IDMR whose Type is 18 through 23
            // inclusive. The inner join to tblLR on IDLRMar drops any marriage whose location ID
            // has no tblLR row, together with its citations.
            indReader = mrtCmd.ExecuteReader();
            // Type 18 to 23 citations on a marriage can also be reached by the last query through
            // tblEX, and both add entries without merging.
            while (indReader.Read())
            {
                string __SrcName = TextUtils.ObjectToString(Convert.IsDBNull(indReader["SrcName"]) ? "" : indReader["SrcName"]);
                string __SrcTitle = TextUtils.ObjectToString(Convert.IsDBNull(indReader["SrcTitle"]) ? "" : indReader["SrcTitle"]);
                string __SourceName;
                if (srcTitleMode == ESourceTitlingMode.ShowTitle)
                {
                    // With ShowTitle, SrcTitle '' and SrcName '' leave SourceName empty; no
                    // placeholder text is substituted.
                    __SourceName = __SrcTitle;
                    if (string.IsNullOrEmpty(__SourceName))
                        __SourceName = __SrcName;
                }
                else
                {
                    __SourceName = __SrcName;
                    if (string.IsNullOrEmpty(__SourceName))
                        __SourceName = __SrcTitle;
                }
                // SourceID is read from tblSX.IDSR, which equals tblSR.IDSR through the join, so
                // it names the source rather than the citation row; IDSX is selected but not
                // stored.
                srcIDs.Add(new ExtSourceModel
                {
                    SourceID = TextUtils.ObjectToInt(Convert.IsDBNull(indReader["IDSR"]) ? 0 : indReader["IDSR"]),
                    ReposID = TextUtils.ObjectToInt(Convert.IsDBNull(indReader["IDAR"]) ? 0 : indReader["IDAR"]),
                    SourceName = __SourceName,
                    SourceDetail = TextUtils.ObjectToString(indReader["SrcDetail"])
                });
            }
            // Closed before the marriage-event query runs.
            indReader.Close();

            // Query tblEX for Marriage EVENT User-Modified Fields
            if (mDBVersion >= 871)
                eveCmd.CommandText = $"SELECT tblIR.ID, tblIR.IDIR, tblMR.ID AS MRID, tblMR.IDMR, tblER.IDIDOwner, tblER.IDER, tblER.IDET, tblEX.IDERType, tblER.EventD, tblLR.Location, tblSX.Type, tblET.EventType, tblSX.IDSX, tblSX.IDSR, tblSX.SrcDetText, tblSX.SrcDetNote, tblSX.FilingRef, tblSR.SrcName, tblSR.SrcTitle, tblSR.IDAR, tblSX.Verified As Verified, tblSX.Override As Override, tblSX.SrcDetail, tblSX.FullCitation As FullCitation, tblIR.Surname, tblIR.GivenName FROM tblIR INNER JOIN(tblMR INNER JOIN(((((tblER INNER JOIN tblEX ON tblER.IDER = tblEX.IDER) INNER JOIN tblET ON tblER.IDET = tblET.IDET) INNER JOIN tblLR ON tblER.IDLREvent = tblLR.IDLR) INNER JOIN tblSX ON tblER.IDER = tblSX.IDIME) INNER JOIN tblSR On tblSX.IDSR = tblSR.IDSR) ON tblMR.IDMR = tblEX.IDIR) ON(tblIR.IDIR = tblMR.IDIRWife) OR(tblIR.IDIR = tblMR.IDIRHusb) WHERE ((tblIR.IDIR = {subjectID.ToString()}) AND ((tblEX.IDERType = 20) AND (tblSX.Type = 31)));";
            else if (mDBVersion >= 765)
                eveCmd.CommandText = $"SELECT tblIR.ID, tblIR.IDIR, tblMR.ID AS MRID, tblMR.IDMR, tblER.IDIDOwner, tblER.IDER, tblER.IDET, tblEX.IDERType, tblER.EventD, tblLR.Location, tblSX.Type, tblET.EventType, tblSX.IDSX, tblSX.IDSR, tblSX.SrcDetText, tblSX.SrcDetNote, tblSX.FilingRef, tblSR.SrcName, tblSR.SrcTitle, tblSR.IDAR, tblSX.Verified As Verified, tblSX.Override As Override, tblSX.SrcDetail, '' As FullCitation, tblIR.Surname, tblIR.GivenName FROM tblIR INNER JOIN(tblMR INNER JOIN(((((tblER INNER JOIN tblEX ON tblER.IDER = tblEX.IDER) INNER JOIN tblET ON tblER.IDET = tblET.IDET) INNER JOIN tblLR ON tblER.IDLREvent = tblLR.IDLR) INNER JOIN tblSX ON tblER.IDER = tblSX.IDIME) INNER JOIN tblSR On tblSX.IDSR = tblSR.IDSR) ON tblMR.IDMR = tblEX.IDIR) ON(tblIR.IDIR = tblMR.IDIRWife) OR(tblIR.IDIR = tblMR.IDIRHusb) WHERE ((tblIR.IDIR = {subjectID.ToString()}) AND ((tblEX.IDERType = 20) AND (tblSX.Type = 31)));";
            else
                eveCmd.CommandText = $"SELECT tblIR.ID, tblIR.IDIR, tblMR.ID AS MRID, tblMR.IDMR, tblER.IDIDOwner, tblER.IDER, tblER.IDET, tblEX.IDERType, tblER.EventD, tblLR.Location, tblSX.Type, tblET.EventType, tblSX.IDSX, tblSX.IDSR, tblSX.SrcDetText, tblSX.SrcDetNote, tblSX.FilingRef, tblSR.SrcName, tblSR.SrcTitle, tblSR.IDAR, 0 As Verified, '' As Override, tblSX.SrcDetail, '' As FullCitation, tblIR.Surname, tblIR.GivenName FROM tblIR INNER JOIN(tblMR INNER JOIN(((((tblER INNER JOIN tblEX ON tblER.IDER = tblEX.IDER) INNER JOIN tblET ON tblER.IDET = tblET.IDET) INNER JOIN tblLR ON tblER.IDLREvent = tblLR.IDLR) INNER JOIN tblSX ON tblER.IDER = tblSX.IDIME) INNER JOIN tblSR On tblSX.IDSR = tblSR.IDSR) ON tblMR.IDMR = tblEX.IDIR) ON(tblIR.IDIR = tblMR.IDIRWife) OR(tblIR.IDIR = tblMR.IDIRHusb) WHERE ((tblIR.IDIR = {subjectID.ToString()}) AND ((tblEX.IDERType = 20) AND (tblSX.Type = 31)));";

            // Marriage events: tblEX rows with IDERType 20 store a tblMR.IDMR in their IDIR column
            // and link tblER events to marriages of which the subject is wife or husband. Only
            // citations on the event's IDER with Type 31 are kept. The inner joins to tblET and
            // tblLR drop events that have no matching event-type or location row.
            indReader = eveCmd.ExecuteReader();
            // One entry is added per citation per matching marriage row; a subject in two
            // marriages sharing no events gets each event's citations once.
            while (indReader.Read())
            {
                string __SrcName = TextUtils.ObjectToString(Convert.IsDBNull(indReader["SrcName"]) ? "" : indReader["SrcName"]);
                string __SrcTitle = TextUtils.ObjectToString(Convert.IsDBNull(indReader["SrcTitle"]) ? "" : indReader["SrcTitle"]);
                string __SourceName;
                if (srcTitleMode == ESourceTitlingMode.ShowTitle)
                {
                    __SourceName = __SrcTitle;
                    if (string.IsNullOrEmpty(__SourceName))
                        __SourceName = __SrcName;
                }
                else
                {
                    __SourceName = __SrcName;
                    if (string.IsNullOrEmpty(__SourceName))
                        __SourceName = __SrcTitle;
                }
                // The event date, location and type columns selected by the query do not reach the
                // entry; only the source identity, repository, display name and detail do.
                srcIDs.Add(new ExtSourceModel
                {
                    SourceID = TextUtils.ObjectToInt(Convert.IsDBNull(indReader["IDSR"]) ? 0 : indReader["IDSR"]),
                    ReposID = TextUtils.ObjectToInt(Convert.IsDBNull(indReader["IDAR"]) ? 0 : indReader["IDAR"]),
                    SourceName = __SourceName,
                    SourceDetail = TextUtils.ObjectToString(indReader["SrcDetail"])
                });
            }
            // Closed before the individual-event query runs.
            indReader.Close();

            // Query tblEX for Individual EVENT User-Modified Fields
            if (mDBVersion >= 871)
                rinCmd.CommandText = $"SELECT tblIR.ID, tblIR.IDIR, tblER.IDIDOwner, tblER.IDER, tblER.IDET, tblEX.IDERType, tblER.EventD, tblLR.Location, tblSX.Type, tblET.EventType, tblSX.IDSX, tblSX.IDSR, tblSX.SrcDetText, tblSX.SrcDetNote, tblSX.FilingRef, tblSX.Verified As Verified, tblSR.SrcName, tblSR.SrcTitle, tblSR.IDAR, tblSX.Override As Override, tblSX.SrcDetail, tblSX.FullCitation As FullCitation, tblIR.Surname, tblIR.GivenName FROM((((tblER INNER JOIN(tblIR INNER JOIN tblEX ON tblIR.IDIR = tblEX.IDIR) ON tblER.IDER = tblEX.IDER) INNER JOIN tblET ON tblER.IDET = tblET.IDET) INNER JOIN tblLR ON tblER.IDLREvent = tblLR.IDLR) INNER JOIN tblSX ON tblER.IDER = tblSX.IDIME) INNER JOIN tblSR On tblSX.IDSR = tblSR.IDSR WHERE ((tblIR.IDIR = {subjectID.ToString()}) AND (tblEX.IDERType = 0) AND (tblSX.Type = 30));";
            else if (mDBVersion >= 765)
                rinCmd.CommandText = $"SELECT tblIR.ID, tblIR.IDIR, tblER.IDIDOwner, tblER.IDER, tblER.IDET, tblEX.IDERType, tblER.EventD, tblLR.Location, tblSX.Type, tblET.EventType, tblSX.IDSX, tblSX.IDSR, tblSX.SrcDetText, tblSX.SrcDetNote, tblSX.FilingRef, tblSX.Verified As Verified, tblSR.SrcName, tblSR.SrcTitle, tblSR.IDAR, tblSX.Override As Override, tblSX.SrcDetail, '' As FullCitation, tblIR.Surname, tblIR.GivenName FROM((((tblER INNER JOIN(tblIR INNER JOIN tblEX ON tblIR.IDIR = tblEX.IDIR) ON tblER.IDER = tblEX.IDER) INNER JOIN tblET ON tblER.IDET = tblET.IDET) INNER JOIN tblLR ON tblER.IDLREvent = tblLR.IDLR) INNER JOIN tblSX ON tblER.IDER = tblSX.IDIME) INNER JOIN tblSR On tblSX.IDSR = tblSR.IDSR WHERE ((tblIR.IDIR = {subjectID.ToString()}) AND (tblEX.IDERType = 0) AND (tblSX.Type = 30));";
            else
                rinCmd.CommandText = $"SELECT tblIR.ID, tblIR.IDIR, tblER.IDIDOwner, tblER.IDER, tblER.IDET, tblEX.IDERType, tblER.EventD, tblLR.Location, tblSX.Type, tblET.EventType, tblSX.IDSX, tblSX.IDSR, tblSX.SrcDetText, tblSX.SrcDetNote, tblSX.FilingRef, 0 As Verified, tblSR.SrcName, tblSR.SrcTitle, tblSR.IDAR, '' As Override, tblSX.SrcDetail, '' As FullCitation, tblIR.Surname, tblIR.GivenName FROM((((tblER INNER JOIN(tblIR INNER JOIN tblEX ON tblIR.IDIR = tblEX.IDIR) ON tblER.IDER = tblEX.IDER) INNER JOIN tblET ON tblER.IDET = tblET.IDET) INNER JOIN tblLR ON tblER.IDLREvent = tblLR.IDLR) INNER JOIN tblSX ON tblER.IDER = tblSX.IDIME) INNER JOIN tblSR On tblSX.IDSR = tblSR.IDSR WHERE ((tblIR.IDIR = {subjectID.ToString()}) AND (tblEX.IDERType = 0) AND (tblSX.Type = 30));";

            // The subject's own events: tblEX rows with IDERType 0 whose IDIR is the subject link
            // tblER events, and the Type 30 citations on each event's IDER are collected. As with
            // marriage events, an event without matching tblET or tblLR rows is left out.
            indReader = rinCmd.ExecuteReader();
            // Surname and GivenName are selected from tblIR for each row but are not used when
            // building the entry.
            while (indReader.Read())
            {
                string __SrcName = TextUtils.ObjectToString(Convert.IsDBNull(indReader["SrcName"]) ? "" : indReader["SrcName"]);
                string __SrcTitle = TextUtils.ObjectToString(Convert.IsDBNull(indReader["SrcTitle"]) ? "" : indReader["SrcTitle"]);
                string __SourceName;
                if (srcTitleMode == ESourceTitlingMode.ShowTitle)
                {
                    __SourceName = __SrcTitle;
                    if (string.IsNullOrEmpty(__SourceName))
                        __SourceName = __SrcName;
                }
                else
                {
                    __SourceName = __SrcName;
                    if (string.IsNullOrEmpty(__SourceName))
                        __SourceName = __SrcTitle;
                }
                // Entries from this query are appended after all marriage-event entries, keeping
                // the fixed query order in the list.
                srcIDs.Add(new ExtSourceModel
                {
                    SourceID = TextUtils.ObjectToInt(Convert.IsDBNull(indReader["IDSR"]) ? 0 : indReader["IDSR"]),
                    ReposID = TextUtils.ObjectToInt(Convert.IsDBNull(indReader["IDAR"]) ? 0 : indReader["IDAR"]),
                    SourceName = __SourceName,
                    SourceDetail = TextUtils.ObjectToString(indReader["SrcDetail"])
                });
            }
            // Closed before the linked-person query runs.
            indReader.Close();

            // Query tblEX for Birth, Chrisitanization, Death, and Burial User-Modified Name Value Fields
            if (mDBVersion >= 871)
                rnaCmd.CommandText = $"SELECT tblIR.ID, tblIR.IDIR, tblEX.IDERType, tblEX.IDEX, tblIR.Surname AS WSurname, tblIR.GivenName AS WGivenName, tblIR.Prefix AS WPrefix, tblIR.Title AS WTitle, tblRO.Role, IROwner.Surname, IROwner.GivenName, IROwner.Prefix, IROwner.Title, tblSR.SrcName, tblSR.SrcTitle, tblSR.IDAR, Switch([tblEX].[IDERType]=1,[IROwner].[BirthD],[tblEX].[IDERType]=2,[IROwner].[ChrisD],[tblEX].[IDERType]=3,[IROwner].[DeathD],[tblEX].[IDERType]=4,[IROwner].[BuriedD]) AS EventDate, Switch([tblEX].[IDERType]=1,[LRB].[Location],[tblEX].[IDERType]=2,[LRC].[Location],[tblEX].[IDERType]=3,[LRD].[Location],[tblEX].[IDERType]=4,[LRU].[Location]) AS EventLoc, tblSX.Type, tblSX.IDSX, tblSX.IDSR, tblSX.SrcDetText, tblSX.SrcDetNote, tblSX.FilingRef, tblSX.Verified As Verified, tblSX.Override As Override, tblSX.SrcDetail, tblSX.FullCitation As FullCitation FROM((((((((tblIR INNER JOIN tblEX ON tblIR.IDIR = tblEX.IDIR) INNER JOIN tblIR AS IROwner ON tblEX.IDER = IROwner.ID) INNER JOIN tblSX ON IROwner.IDIR = tblSX.IDIME) INNER JOIN tblSR On tblSX.IDSR = tblSR.IDSR) LEFT JOIN tblLR AS LRB ON IROwner.IDLRBirth = LRB.IDLR) LEFT JOIN tblLR AS LRC ON IROwner.IDLRChris = LRC.IDLR) LEFT JOIN tblLR AS LRD ON IROwner.IDLRDeath = LRD.IDLR) LEFT JOIN tblLR AS LRU ON IROwner.IDLRBuried = LRU.IDLR) INNER JOIN tblRO ON tblEX.IDRO = tblRO.IDRO WHERE((tblIR.IDIR = {subjectID.ToString()}) AND (tblEX.IDERType = 1) AND (tblSX.Type = 2)) OR ((tblIR.IDIR = {subjectID.ToString()}) AND (tblEX.IDERType = 2) AND (tblSX.Type = 3)) OR ((tblIR.IDIR = {subjectID.ToString()}) AND (tblEX.IDERType = 3) AND (tblSX.Type = 4)) OR ((tblIR.IDIR = {subjectID.ToString()}) AND(tblEX.IDERType = 4) AND(tblSX.Type = 5));";
            else if (mDBVersion >= 765)
                rnaCmd.CommandText = $"SELECT tblIR.ID, tblIR.IDIR, tblEX.IDERType, tblEX.IDEX, tblIR.Surname AS WSurname, tblIR.GivenName AS WGivenName, tblIR.Prefix AS WPrefix, tblIR.Title AS WTitle, tblRO.Role, IROwner.Surname, IROwner.GivenName, IROwner.Prefix, IROwner.Title, tblSR.SrcName, tblSR.SrcTitle, tblSR.IDAR, Switch([tblEX].[IDERType]=1,[IROwner].[BirthD],[tblEX].[IDERType]=2,[IROwner].[ChrisD],[tblEX].[IDERType]=3,[IROwner].[DeathD],[tblEX].[IDERType]=4,[IROwner].[BuriedD]) AS EventDate, Switch([tblEX].[IDERType]=1,[LRB].[Location],[tblEX].[IDERType]=2,[LRC].[Location],[tblEX].[IDERType]=3,[LRD].[Location],[tblEX].[IDERType]=4,[LRU].[Location]) AS EventLoc, tblSX.Type, tblSX.IDSX, tblSX.IDSR, tblSX.SrcDetText, tblSX.SrcDetNote, tblSX.FilingRef, tblSX.Verified As Verified, tblSX.Override As Override, tblSX.SrcDetail, '' As FullCitation FROM((((((((tblIR INNER JOIN tblEX ON tblIR.IDIR = tblEX.IDIR) INNER JOIN tblIR AS IROwner ON tblEX.IDER = IROwner.ID) INNER JOIN tblSX ON IROwner.IDIR = tblSX.IDIME) INNER JOIN tblSR On tblSX.IDSR = tblSR.IDSR) LEFT JOIN tblLR AS LRB ON IROwner.IDLRBirth = LRB.IDLR) LEFT JOIN tblLR AS LRC ON IROwner.IDLRChris = LRC.IDLR) LEFT JOIN tblLR AS LRD ON IROwner.IDLRDeath = LRD.IDLR) LEFT JOIN tblLR AS LRU ON IROwner.IDLRBuried = LRU.IDLR) INNER JOIN tblRO ON tblEX.IDRO = tblRO.IDRO WHERE((tblIR.IDIR = {subjectID.ToString()}) AND (tblEX.IDERType = 1) AND (tblSX.Type = 2)) OR ((tblIR.IDIR = {subjectID.ToString()}) AND (tblEX.IDERType = 2) AND (tblSX.Type = 3)) OR ((tblIR.IDIR = {subjectID.ToString()}) AND (tblEX.IDERType = 3) AND (tblSX.Type = 4)) OR ((tblIR.IDIR = {subjectID.ToString()}) AND(tblEX.IDERType = 4) AND(tblSX.Type = 5));";
            else
                rnaCmd.CommandText = $"SELECT tblIR.ID, tblIR.IDIR, tblEX.IDERType, tblEX.IDEX, tblIR.Surname AS WSurname, tblIR.GivenName AS WGivenName, tblIR.Prefix AS WPrefix, tblIR.Title AS WTitle, tblRO.Role, IROwner.Surname, IROwner.GivenName, IROwner.Prefix, IROwner.Title, tblSR.SrcName, tblSR.SrcTitle, tblSR.IDAR, Switch([tblEX].[IDERType]=1,[IROwner].[BirthD],[tblEX].[IDERType]=2,[IROwner].[ChrisD],[tblEX].[IDERType]=3,[IROwner].[DeathD],[tblEX].[IDERType]=4,[IROwner].[BuriedD]) AS EventDate, Switch([tblEX].[IDERType]=1,[LRB].[Location],[tblEX].[IDERType]=2,[LRC].[Location],[tblEX].[IDERType]=3,[LRD].[Location],[tblEX].[IDERType]=4,[LRU].[Location]) AS EventLoc, tblSX.Type, tblSX.IDSX, tblSX.IDSR, tblSX.SrcDetText, tblSX.SrcDetNote, tblSX.FilingRef, 0 As Verified, '' As Override, tblSX.SrcDetail, '' As FullCitation FROM((((((((tblIR INNER JOIN tblEX ON tblIR.IDIR = tblEX.IDIR) INNER JOIN tblIR AS IROwner ON tblEX.IDER = IROwner.ID) INNER JOIN tblSX ON IROwner.IDIR = tblSX.IDIME) INNER JOIN tblSR On tblSX.IDSR = tblSR.IDSR) LEFT JOIN tblLR AS LRB ON IROwner.IDLRBirth = LRB.IDLR) LEFT JOIN tblLR AS LRC ON IROwner.IDLRChris = LRC.IDLR) LEFT JOIN tblLR AS LRD ON IROwner.IDLRDeath = LRD.IDLR) LEFT JOIN tblLR AS LRU ON IROwner.IDLRBuried = LRU.IDLR) INNER JOIN tblRO ON tblEX.IDRO = tblRO.IDRO WHERE((tblIR.IDIR = {subjectID.ToString()}) AND (tblEX.IDERType = 1) AND (tblSX.Type = 2)) OR ((tblIR.IDIR = {subjectID.ToString()}) AND (tblEX.IDERType = 2) AND (tblSX.Type = 3)) OR ((tblIR.IDIR = {subjectID.ToString()}) AND (tblEX.IDERType = 3) AND (tblSX.Type = 4)) OR ((tblIR.IDIR = {subjectID.ToString()}) AND(tblEX.IDERType = 4) AND(tblSX.Type = 5));";

            // tblEX rows with IDERType 1 to 4 whose IDIR is the subject point through IDER at
            // another tblIR row's ID (aliased IROwner). Citations on that owner's IDIR are kept
            // only when the Type matches the pairing 1→2, 2→3, 3→4, 4→5. Switch selects the
            // owner's matching date and location. The LEFT JOINs to the four tblLR aliases keep
            // rows with no location, while the inner join to tblRO drops tblEX rows with no role
            // row.
            indReader = rnaCmd.ExecuteReader();
            // Example: a tblEX row with IDERType 3 keeps only owner citations of Type 4, and its
            // EventDate is the owner's DeathD; a Type 2 citation on the same owner is not returned
            // for that row.
            while (indReader.Read())
            {
                string __SrcName = TextUtils.ObjectToString(Convert.IsDBNull(indReader["SrcName"]) ? "" : indReader["SrcName"]);
                string __SrcTitle = TextUtils.ObjectToString(Convert.IsDBNull(indReader["SrcTitle"]) ? "" : indReader["SrcTitle"]);
                string __SourceName;
                if (srcTitleMode == ESourceTitlingMode.ShowTitle)
                {
                    __SourceName = __SrcTitle;
                    if (string.IsNullOrEmpty(__SourceName))
                        __SourceName = __SrcName;
                }
                else
                {
                    __SourceName = __SrcName;
                    if (string.IsNullOrEmpty(__SourceName))
                        __SourceName = __SrcTitle;
                }
                // The source here belongs to the other person's citation, yet it lands in the
                // subject's list with no marker distinguishing it from the subject's own
                // citations.
                srcIDs.Add(new ExtSourceModel
                {
                    SourceID = TextUtils.ObjectToInt(Convert.IsDBNull(indReader["IDSR"]) ? 0 : indReader["IDSR"]),
                    ReposID = TextUtils.ObjectToInt(Convert.IsDBNull(indReader["IDAR"]) ? 0 : indReader["IDAR"]),
                    SourceName = __SourceName,
                    SourceDetail = TextUtils.ObjectToString(indReader["SrcDetail"])
                });
            }
            // Closed before the final marriage-link query runs.
            indReader.Close();

            // Query tblEX for Marriage PROPERTY User-Modified Name Value Fields
            if (mDBVersion >= 871)
                mrmCmd.CommandText = $"SELECT tblIR.ID, tblIR.IDIR, tblEX.IDERType, tblEX.IDEX, tblIR.Surname AS WSurname, tblIR.GivenName AS WGivenName, tblIR.Prefix AS WPrefix, tblIR.Title AS WTitle, tblRO.Role, tblMR.IDIRHusb, tblMR.HusbSurname, tblMR.HusbGivenName, tblMR.IDIRWife, tblMR.WifeSurname, tblSR.SrcName, tblSR.SrcTitle, tblSR.IDAR, tblMR.WifeGivenName, tblMR.MarD, LRB.Location, tblSX.Type, tblSX.IDSX, tblSX.IDSR, tblSX.SrcDetText, tblSX.SrcDetNote, tblSX.FilingRef, tblSX.Verified As Verified, tblSX.Override As Override, tblSX.SrcDetail, tblSX.FullCitation As FullCitation FROM(((((tblIR INNER JOIN tblEX ON tblIR.IDIR = tblEX.IDIR) INNER JOIN tblRO ON tblEX.IDRO = tblRO.IDRO) INNER JOIN tblMR ON tblEX.IDER = tblMR.ID) INNER JOIN tblSX ON tblMR.IDMR = tblSX.IDIME) INNER JOIN tblSR On tblSX.IDSR = tblSR.IDSR) LEFT JOIN tblLR AS LRB ON tblMR.IDLRMar = LRB.IDLR WHERE((tblIR.IDIR = {subjectID.ToString()}) AND (tblEX.IDERType = 21) AND (tblSX.Type >= 18 And tblSX.Type <= 23));";
            else if (mDBVersion >= 765)
                mrmCmd.CommandText = $"SELECT tblIR.ID, tblIR.IDIR, tblEX.IDERType, tblEX.IDEX, tblIR.Surname AS WSurname, tblIR.GivenName AS WGivenName, tblIR.Prefix AS WPrefix, tblIR.Title AS WTitle, tblRO.Role, tblMR.IDIRHusb, tblMR.HusbSurname, tblMR.HusbGivenName, tblMR.IDIRWife, tblMR.WifeSurname, tblSR.SrcName, tblSR.SrcTitle, tblSR.IDAR, tblMR.WifeGivenName, tblMR.MarD, LRB.Location, tblSX.Type, tblSX.IDSX, tblSX.IDSR, tblSX.SrcDetText, tblSX.SrcDetNote, tblSX.FilingRef, tblSX.Verified As Verified, tblSX.Override As Override, tblSX.SrcDetail, '' As FullCitation FROM(((((tblIR INNER JOIN tblEX ON tblIR.IDIR = tblEX.IDIR) INNER JOIN tblRO ON tblEX.IDRO = tblRO.IDRO) INNER JOIN tblMR ON tblEX.IDER = tblMR.ID) INNER JOIN tblSX ON tblMR.IDMR = tblSX.IDIME) INNER JOIN tblSR On tblSX.IDSR = tblSR.IDSR) LEFT JOIN tblLR AS LRB ON tblMR.IDLRMar = LRB.IDLR WHERE((tblIR.IDIR = {subjectID.ToString()}) AND (tblEX.IDERType = 21) AND (tblSX.Type >= 18 And tblSX.Type <= 23));";
            else
                mrmCmd.CommandText = $"SELECT tblIR.ID, tblIR.IDIR, tblEX.IDERType, tblEX.IDEX, tblIR.Surname AS WSurname, tblIR.GivenName AS WGivenName, tblIR.Prefix AS WPrefix, tblIR.Title AS WTitle, tblRO.Role, tblMR.IDIRHusb, tblMR.HusbSurname, tblMR.HusbGivenName, tblMR.IDIRWife, tblMR.WifeSurname, tblSR.SrcName, tblSR.SrcTitle, tblSR.IDAR, tblMR.WifeGivenName, tblMR.MarD, LRB.Location, tblSX.Type, tblSX.IDSX, tblSX.IDSR, tblSX.SrcDetText, tblSX.SrcDetNote, tblSX.FilingRef, 0 As Verified, '' As Override, tblSX.SrcDetail, '' As FullCitation FROM(((((tblIR INNER JOIN tblEX ON tblIR.IDIR = tblEX.IDIR) INNER JOIN tblRO ON tblEX.IDRO = tblRO.IDRO) INNER JOIN tblMR ON tblEX.IDER = tblMR.ID) INNER JOIN tblSX ON tblMR.IDMR = tblSX.IDIME) INNER JOIN tblSR On tblSX.IDSR = tblSR.IDSR) LEFT JOIN tblLR AS LRB ON tblMR.IDLRMar = LRB.IDLR WHERE((tblIR.IDIR = {subjectID.ToString()}) AND (tblEX.IDERType = 21) AND (tblSX.Type >= 18 And tblSX.Type <= 23));";

            // tblEX rows with IDERType 21 on the subject point through IDER at a tblMR row's ID,
            // and that marriage's citations on IDMR with Type 18 to 23 are kept. The LEFT JOIN to
            // tblLR keeps marriages with no location row, unlike the earlier marriage-record
            // query, whose inner join drops them. The inner join to tblRO requires a role row.
            indReader = mrmCmd.ExecuteReader();
            // Each matching tblEX row repeats the marriage's citations, so two IDERType 21 rows
            // pointing at the same marriage add its citations twice.
            while (indReader.Read())
            {
                string __SrcName = TextUtils.ObjectToString(Convert.IsDBNull(indReader["SrcName"]) ? "" : indReader["SrcName"]);
                string __SrcTitle = TextUtils.ObjectToString(Convert.IsDBNull(indReader["SrcTitle"]) ? "" : indReader["SrcTitle"]);
                string __SourceName;
                if (srcTitleMode == ESourceTitlingMode.ShowTitle)
                {
                    __SourceName = __SrcTitle;
                    if (string.IsNullOrEmpty(__SourceName))
                        __SourceName = __SrcName;
                }
                else
                {
                    __SourceName = __SrcName;
                    if (string.IsNullOrEmpty(__SourceName))
                        __SourceName = __SrcTitle;
                }
                // Built the same way as every earlier entry, so callers cannot tell these marriage
                // citations apart from those of the marriage-record query.
                srcIDs.Add(new ExtSourceModel
                {
                    SourceID = TextUtils.ObjectToInt(Convert.IsDBNull(indReader["IDSR"]) ? 0 : indReader["IDSR"]),
                    ReposID = TextUtils.ObjectToInt(Convert.IsDBNull(indReader["IDAR"]) ? 0 : indReader["IDAR"]),
                    SourceName = __SourceName,
                    SourceDetail = TextUtils.ObjectToString(indReader["SrcDetail"])
                });
            }
            // The last reader is closed here. The eight command objects are not disposed in this
            // method.
            indReader.Close();

            // Returns the combined list from all eight queries in query order. It is empty, not
            // null, when nothing matches, and it may hold repeated sources.
            return srcIDs;
        }
    }
}
