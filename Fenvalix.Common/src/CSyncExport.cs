/*
 * Holds the choices and data for one sync export and answers queries over them. Callers fill the
 * properties first: People must be set before HasMedia, IsActivePerson or GetSortedBirth, and
 * Events must be set before HasVitalDateAsEvent is given a date. HasMedia reads the include flags
 * on people and on the source, repository and citation media lists. UpdateRINSbyFenvalixID writes
 * RINs into the members of FamilyList, and UpdateMRIN then finds couples by those RINs, so RINs
 * must be written before family numbers; SuggestedList is left untouched by both.
 */
using System;
using System.Windows;
using System.Collections.Generic;


namespace Fenvalix.Common
{
    public class CSyncExport
    {
        ESyncExportType _ExportType;
        CDocument _document;
        CSource _source;
        CSource _externalsource;
        List<MediaRecModel> _sourceMedia;
        CRepository _repository;
        CRepository _externalrepos;
        List<MediaRecModel> _reposMedia;
        
        List<CPerson> _people;
        List<CPerson> _legacyvalues;
        
		List<DocumentEventModel> _events;

        bool _incSource;
        bool _incSourceMedia;
        bool _useExternalSource;
        bool _useExternalRepos;
        bool _incRepos;
        bool _incReposMedia;
        string _docLocation;
        bool _bFamiliesModified;
        List<MediaRecModel> _citeMedia;

        FamilyLists _suggestList;
        FamilyLists _familylist;

        string vbCrLf = Environment.NewLine;

        #region Properties 

        public List<MediaRecModel> CiteMedia { get { return _citeMedia; } set { _citeMedia = value; } }
        public string DocLocation { get { return _docLocation; } set { _docLocation = value; } }
        public CDocument Document { get { return _document; } set { _document = value; } }
        public List<DocumentEventModel> Events { get { return _events; } set { _events = value; } }
        public ESyncExportType ExportType { get { return _ExportType; } set { _ExportType = value; } }
        public List<CPerson> ExternalDBPeople { get { return _legacyvalues; } set { _legacyvalues = value; } }
        public CRepository ExternalRepos { get { return _externalrepos; } set { _externalrepos = value;} }
        public CSource ExternalSource { get { return _externalsource; } set { _externalsource = value; } }
        public bool FamiliesModified { get { return _bFamiliesModified; } set { _bFamiliesModified = value; } }
        public FamilyLists FamilyList { get { return _familylist; } set { _familylist = value; } }
        public bool IncRepos { get { return _incRepos; } set { _incRepos = value; } }
        public bool IncReposMedia { get { return _incReposMedia; } set { _incReposMedia = value; } }
        public bool IncSource { get { return _incSource; } set { _incSource = value; } }
        public bool IncSourceMedia { get { return _incSourceMedia; } set { _incSourceMedia = value; } }
        public List<CPerson> People { get { return _people; } set { _people = value; } }
        public CRepository Repository { get { return _repository; } set { _repository = value; } }
        public List<MediaRecModel> ReposMedia { get { return _reposMedia; } set { _reposMedia = value; } }
        public CSource Source { get { return _source; } set { _source = value; } }
        public List<MediaRecModel> SourceMedia { get { return _sourceMedia; } set { _sourceMedia = value; } }
        public FamilyLists SuggestedList { get { return _suggestList; } set { _suggestList = value; } }
        public bool UseExternalRepos { get { return _useExternalRepos; } set { _useExternalRepos = value; } }
        public bool UseExternalSource { get { return _useExternalSource; } set { _useExternalSource = value; } }
        #endregion

        /// <summary>
        /// Returns true once one media record with Include set is found. Person media counts only
        /// for people with IncMedia set, source and repository media only when IncSourceMedia or
        /// IncReposMedia is set, and citation media needs no extra flag. For example, an included
        /// item on a person whose IncMedia is false does not count, but an included item in
        /// CiteMedia does.
        /// </summary>
        public bool HasMedia()
        {
            bool mediaFound = false;

            foreach (CPerson person in this.People)
            {
                if (person.IncMedia && person.Media != null)
                {
                    foreach (MediaRecModel media in person.Media)
                    {
                        if (media.Include)
                        {
                            mediaFound = true;
                            // The break leaves only this person's media loop, so the outer loop
                            // still visits the remaining people, but mediaFound cannot go back to
                            // false.
                            break;
                        }
                    }
                }
            }

            // Each later group is scanned only while nothing has been found yet.
            if (!mediaFound && this.IncSourceMedia && this.SourceMedia != null)
            {
                foreach (MediaRecModel media in this.SourceMedia)
                {
                    if (media.Include)
                    {
                        mediaFound = true;
                        break;
                    }
                }
            }

            if (!mediaFound && this.IncReposMedia && this.ReposMedia != null)
            {
                foreach (MediaRecModel media in this.ReposMedia)
                {
                    if (media.Include)
                    {
                        mediaFound = true;
                        break;
                    }
                }
            }

            if (!mediaFound && this.CiteMedia != null)
            {
                foreach (MediaRecModel media in this.CiteMedia)
                {
                    if (media.Include)
                    {
                        mediaFound = true;
                        break;
                    }
                }
            }

            return mediaFound;
        }

        #region RIN Changes
        /// <summary>
        /// Unparsable or negative text becomes 0, so an unparsable ID matches every member whose
        /// FenvalixID is 0.
        /// </summary>
        public void UpdateRINSbyFenvalixID(string FenvalixID, string RIN)
        {
            Int32 cid = 0;
            Int32 rin = 0;

            if (!string.IsNullOrEmpty(FenvalixID))
            {
                // TryParse leaves 0 on failure, so "12x" and "-4" both give 0 here and in the RIN
                // parse below, and an empty RIN writes 0 into the matching members.
                int.TryParse(FenvalixID, out cid);
                if (cid < 0) { cid = 0; }
            }

            if (!string.IsNullOrEmpty(RIN))
            {
                int.TryParse(RIN, out rin);
                if (rin < 0) { rin = 0; }
            }

            // Without a family list nothing is updated.
            if (_familylist != null)
            {
                foreach (Family family in _familylist)
                {
                    foreach (FamilyMember person in family)
                    {
                        // Every matching member in every family is updated, so a person who is a
                        // child in one family and a parent in another gets the same RIN in both.
                        if (person.FenvalixID == cid)
                        {
                            person.RIN = rin;
                        }
                    }
                }
            }

        }

        /// <summary>
        /// Gives MRIN to each family that has no positive MRIN yet and whose Parent members include
        /// both RINs, after negative inputs are clamped to 0. For example, with idirHusb 3,
        /// idirWife 7 and MRIN 12, a family at MRIN 0 whose parents have RINs 3 and 7 gets 12, and
        /// a family already at 5 is left alone.
        /// </summary>
        public void UpdateMRIN(Int64 idirHusb, Int64 idirWife, Int64 MRIN)
        {
            if (idirHusb < 0) idirHusb = 0;
            if (idirWife < 0) idirWife = 0;
            if (MRIN < 0) MRIN = 0;

            // These flags are reset for each family, so both spouses must be found in the same family.
            bool bFoundHusb = false;
            bool bFoundWife = false;

            foreach (Family family in this._familylist)
            {
                // Skipping families that already have a positive MRIN keeps an earlier assignment
                // from being overwritten.
                if (family.MRIN <= 0)
                {
                    bFoundHusb = false;
                    bFoundWife = false;
                    foreach (FamilyMember person in family)
                    {
                        // Only members whose FamilyPsn is exactly "Parent", compared
                        // case-sensitively, count, so a child with the same RIN does not.
                        if ((person.RIN == idirHusb) && string.Compare(person.FamilyPsn, "Parent", false) == 0)
                        {
                            bFoundHusb = true;
                        }
                        if ((person.RIN == idirWife) && string.Compare(person.FamilyPsn, "Parent", false) == 0)
                        {
                            bFoundWife = true;
                        }

                        if (bFoundHusb && bFoundWife)
                        {
                            // The break stops scanning this family's members, but the outer loop
                            // goes on, so a second family with the same two parents also receives
                            // this MRIN.
                            family.MRIN = MRIN;
                            break;
                        }
                    }
                }
            }
        }
        #endregion

        /// <summary>
        /// Returns the Include flag of the first person whose PersonID matches, and false for an ID
        /// that is not in People.
        /// </summary>
        public bool IsActivePerson(long cloozid)
        {
            foreach (CPerson p in People)
            {
                if (cloozid == p.PersonID) { return p.Include; }
            }
            return false; // not on pregree
        }

        /// <summary>
        /// Returns SortBirth of the first person whose PersonID matches, or the sentinel below when
        /// none matches.
        /// </summary>
        public Int32 GetSortedBirth(long cloozid)
        {
            foreach (CPerson p in People)
            {
                if (cloozid == p.PersonID) { return p.SortBirth; }
            }
            return -99999999; // not on pregree
        }

        internal const string _DateErrorText = "Date is not formatted correctly or contains a spelling error.";

        /// <summary>
        /// Returns true when an event of vitalType lists personID as a primary person, its
        /// EventDate equals sdate exactly with case kept, and its location is either blank or equal
        /// to evtloc ignoring case and outer spaces. For example, an event dated "3 MAR 1900" at "
        /// Springfield " matches evtloc "springfield", and an event with no location matches any
        /// evtloc. An empty or null sdate returns false without looking at the events.
        /// </summary>
        public bool HasVitalDateAsEvent(string sdate, string evtloc, long personID, EFenvalixEventType vitalType)
        {
            if (!string.IsNullOrEmpty(sdate))
            {
                foreach (DocumentEventModel evt in this._events)
                {
                    if (evt.FenvalixEventType == vitalType)
                    {
                        foreach (EventPersonModel evtp in evt.EventPersons)
                        {
                            if (evtp.FenvalixPersonID == personID && evtp.Primary == true)
                            {
                                // we have an event for this primary person that's the same vital type as the one passed in.
                                // better be the same date

                                if (0 == string.Compare(evt.EventDate, sdate, false))
                                {
                                    if (!string.IsNullOrEmpty( evt.EventLocation.Trim())) 
                                    { 
                                        if (0 == string.Compare( evt.EventLocation.Trim(), evtloc.Trim(), true)) 
                                            { 
                                                return true; 
                                            } 
                                    }
                                    else { return true; // no primary location, but dates match.
                                    }
                                }
                            }
                        }
                    }
                }
                return false;
            }
            return false;
        }
    }
}
