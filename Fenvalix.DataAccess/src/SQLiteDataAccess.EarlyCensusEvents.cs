/*
 * Loads the early-census records of one document and, for each, the household members attached to
 * it, using Dapper queries over the shared `_ClzConnection`. A first query selects the document's
 * events of one fixed event type code and maps each to an `EarlyCensusObject`. If the first record
 * has no usable year, the user is alerted and nothing is returned. Otherwise, each record runs a
 * second query that gathers its member assertions in sequence order. Those members are turned into
 * `CensusHouseholdMember` items and attached to the record.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using Fenvalix.Common;
using Dapper;

namespace Fenvalix.DataAccess
{
    // Download DevArt at http://www.devart.com/dotconnect/sqlite/download.html
    public partial class SQLiteDataAccess
    {
        #region GetEarlyCensusData overloads

        /// <summary>
        /// Returns collection of EarlyCensus household members.
        /// </summary>
        public List<EarlyCensusObject> GetEarlyCensusEvents(long InfoRecID)
        {
            // The parameter is matched against `DOCUMENTID`, so `InfoRecID` is a document key;
            // `docYear` is aliased because the `*` already brings an event column set into the
            // dynamic row.
            string evtSQL =
                @"SELECT *, d.TEMPLATECODE, d.YEAR as docYear FROM EVENT E LEFT JOIN DOCUMENT d on E.DOCUMENTID = d.DOCUMENTID " +
                @"WHERE E.DOCUMENTID = @docID AND E.EVENTTYPECODE = 50921392431450691;";

            // `SubjDocID`, `SubjectID` and `ID` all start as the event id. `SubjectID` is later
            // replaced when the event has members; `ID` is what the member query below uses.
            List<EarlyCensusObject> censusMembers =
                _ClzConnection.Query(
                        evtSQL, new
                        {
                            docID = InfoRecID
                        }
                    )
                     .Select(cenEvt => new EarlyCensusObject()
                     {
                         Name = cenEvt.TITLE2,
                         SubjInfo = cenEvt.SUBJECTTITLE,
                         Location = cenEvt.PLACESUMMARY ?? string.Empty,
                         SubjDocID = cenEvt.EVENTID,
                         SubjectID = cenEvt.EVENTID,
                         TemplateID = cenEvt.TEMPLATECODE,
                         InfoRecID = cenEvt.DOCUMENTID,
                         Year = GetCensusYear(cenEvt.docYear, cenEvt.TEMPLATECODE),
                         ID = cenEvt.EVENTID,
                         Level = 2,
                         ChildCount = 0

                     }
                ).ToList();

            // Only the first record's year is checked. Later records with a year of -1 are still
            // returned.
            if (censusMembers != null && censusMembers.Count() > 0)
            {
                var v = censusMembers.First();
                if (v.Year == -1)
                {
                    _DialogService.ShowAlertMessage(
                        $"Generic Head of Household record {v.InfoRecID} is missing a Year designation.",
                        "Information Record Skipped",
                        Application.Current.MainWindow);
                    // Callers get null rather than an empty list in this case, so they must check
                    // for it.
                    return null;
                }
            }

            // Get census household members on the records.
            foreach (var cv in censusMembers)
            {
                long evtID = cv.ID;

                // For subject type 1, the actual-name columns are taken straight from the link
                // row. For other types, they are resolved through the name lookups and default to
                // an empty string, so the blank check below works either way.
                string memSQL =
                    @"SELECT  " +
                    @"ea.DOCUMENTID as DOCUMENTID, ea.SUBJECTID, r.ROLEDESCRIPTOR, ea.EVENTID, " +
                    @"(CASE S.SUBJECTTYPE WHEN 1 THEN SD.ACTUALNAME1 ELSE IFNULL(NP1.NAMETEXT,'') END) as ACTUALNAME1, " +
                    @"(CASE s.SUBJECTTYPE WHEN 1 THEN SD.ACTUALNAME2 ELSE IFNULL(NP2.NAMETEXT,'') END) as ACTUALNAME2, " +
                    @"SD.ACTUALNAME3 as ACTUALNAME3, SD.ACTUALNAME4 as ACTUALNAME4, " +
                    @"N1.NAMETEXT AS Name1, N2.NAMETEXT AS Name2, N3.NAMETEXT AS Name3, N4.NAMETEXT AS Name4, " +
                    @"S.ALTERNATEID, S.SUBJECTTYPE, d.YEAR as docYear, d.TEMPLATECODE, ea.AGE, S.EVENT1DATE as EVENT1DATE, S.EVENT1LOCATION as EVENT1LOCATION, S.EVENT1SORTDATE as EVENT1SORTDATE, S.SEX as SEX, " +
                    @"S.EVENT2DATE as EVENT2DATE, S.EVENT2LOCATION as EVENT2LOCATION, S.EVENT2SORTDATE as EVENT2SORTDATE, " +
                    @"S.NICKNAME as NICKNAME, S.EVENT3DATE as EVENT3DATE, S.EVENT3LOCATION as EVENT3LOCATION, S.EVENT3SORTDATE as EVENT3SORTDATE, " +
                    @"SD.LINE, SD.PAGE, d.PLACESUMMARY " +
                    @"FROM EVENTASSERTION ea " +
                    @"LEFT JOIN SUBJECT S on ea.SUBJECTID = S.SUBJECTID " +
                    @"LEFT JOIN DOCUMENT d on ea.DOCUMENTID = d.DOCUMENTID " +
                    @"LEFT JOIN SUBJECTDOCUMENTLINK SD on ea.SUBJECTID = SD.SUBJECTID AND ea.DOCUMENTID = SD.DOCUMENTID " +
                    @"LEFT JOIN ROLELOOKUP r on ea.ROLECODE = r.ROLECODE " +
                    @"LEFT JOIN NAME1LOOKUP N1 ON(S.SUBJECTTYPE = N1.SUBJECTTYPE AND S.NAMEID1 = N1.NAMEID) " +
                    @"LEFT JOIN NAME2LOOKUP N2 ON(S.SUBJECTTYPE = N2.SUBJECTTYPE AND S.NAMEID2 = N2.NAMEID) " +
                    @"LEFT JOIN NAME3LOOKUP N3 ON(S.SUBJECTTYPE = N3.SUBJECTTYPE AND S.NAMEID3 = N3.NAMEID) " +
                    @"LEFT JOIN NAME4LOOKUP N4 ON(S.SUBJECTTYPE = N4.SUBJECTTYPE AND S.NAMEID4 = N4.NAMEID) " +
                    @"LEFT JOIN NAME1LOOKUP NP1 ON SD.ACTUALNAME1 = NP1.NAMEID " +
                    @"LEFT JOIN NAME2LOOKUP NP2 ON SD.ACTUALNAME2 = NP2.NAMEID " +
                    @"WHERE ea.EVENTID = @evtID " +
                    @" ORDER BY ea.SEQUENCENO;";

                // The projection is lazy: it runs once, as the loop below enumerates it, in
                // `SEQUENCENO` order.
                IEnumerable<CensusHouseholdMember> members = _ClzConnection.Query(
                      memSQL, new { evtID })
                     .Select(mem =>
                     {
                         // If both `ACTUALNAME1` and `ACTUALNAME2` are blank, the display name is
                         // built from the looked-up names. If either is present, all four
                         // actual-name columns are used instead.
                         var hHead = new CensusHouseholdMember();
                         /* ActualName Overrides Person Name */
                         hHead.ActualName = string.IsNullOrWhiteSpace(mem.ACTUALNAME1) && string.IsNullOrWhiteSpace(mem.ACTUALNAME2)
                             // No override
                             ? StringBuilderHelpers.BuildActualNameStr(mem.Name1, mem.Name2, mem.Name3, mem.Name4, "", "")

                             // Override present
                             : StringBuilderHelpers.BuildActualNameStr(mem.ACTUALNAME1, mem.ACTUALNAME2, mem.ACTUALNAME3, mem.ACTUALNAME4, "", "");


                         // A null subject id is passed as 0 to the name builder only. `SubjectID`
                         // itself keeps the raw value.
                         hHead.SubjectName =
                             StringBuilderHelpers.BuildExtdNameStr(
                                 mem.Name1,
                                 mem.Name2,
                                 mem.Name3,
                                 mem.Name4,
                                 mem.EVENT1SORTDATE,
                                 mem.EVENT2SORTDATE,
                                 mem.EVENT3SORTDATE, mem.SUBJECTID == null ? 0 : mem.SUBJECTID,
                                 mem.SUBJECTTYPE);

                         hHead.SubjectID = mem.SUBJECTID;
                         hHead.TemplateCode = mem.TEMPLATECODE;
                         hHead.EventID = mem.EVENTID;
                         // A null sex becomes an empty string so the property is never null.
                         hHead.Sex = mem.SEX ?? string.Empty;
                         hHead.Age = GetExtdCensusAge(mem.AGE);
                         hHead.Relation = mem.ROLEDESCRIPTOR;
                         // The year is computed per member from its own document row, independent
                         // of the check made on the first record above.
                         hHead.Year = GetCensusYear(mem.docYear, mem.TEMPLATECODE);
                         hHead.DocumentID = mem.DOCUMENTID;
                         return hHead;
                     }
                );
                // A fresh collection replaces whatever the record held. After filling it, the
                // record's `SubjectID` becomes the first member's subject id. An event with no
                // member rows keeps its event id there.
                cv.CensusHouseholdMembers = new ObservableCollection<CensusHouseholdMember>();
                foreach (CensusHouseholdMember mem in members)
                {
                    cv.CensusHouseholdMembers.Add(mem);
                }
                // For newly createad memmbers, the Subject til this point will be null.
                if (cv.CensusHouseholdMembers.Count > 0) cv.SubjectID = cv.CensusHouseholdMembers[0].SubjectID;

            }
            // Each returned record carries its members, which may be an empty collection when the
            // event has no assertions.
            return censusMembers;
        }
        #endregion

    }
}
