/*
 * Builds the side-by-side field rows that compare a record in the current Fenvalix store with its
 * counterpart in another file, for subjects, sources, repositories, documents and projects. Each
 * method branches on the shared _fileType: when the other file is also a Fenvalix file, one record
 * is read through _dataService and the other through _fenvalix2DataService, and the rows are
 * listed without any difference check. For any other file type, subject, source and repository
 * records are read through _ExtDBAccess, isExport decides which ID belongs to which store, and the
 * field differences are counted to decide whether rows are kept. A caller can get three shapes of
 * result: a filled list, a single blank row when a record is missing, or an empty list when
 * nothing differs and the pair is not selected. Documents and projects get rows only in the
 * Fenvalix branch.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.DataService.Wrappers;

namespace Fenvalix.DataService
{
    public partial class ExtDataService : IExtDataService
    {
        /// <summary>
        /// Builds the side-by-side field rows for one subject pair. With a Fenvalix file both
        /// records come from Fenvalix stores and every row is always listed. With an external file
        /// only a person record is read and the rows may be cleared when nothing differs. When
        /// fenvalixSubject is passed in, it is reused instead of read again, except on export,
        /// where it is always re-read from srcID.
        /// </summary>
        private ObservableCollection<Conflict> IdentifySubjectConflicts(long srcID, long targetID, bool isExport, bool isSelected, SUBJECTVM fenvalixSubject = null)
        {
            ObservableCollection<Conflict> Conflicts = new();
            string extFTFID = string.Empty;
            string fenvalixFTFID = string.Empty;

            // Both stores here use the Fenvalix schema, so the header rows and the event rows are
            // always added without any difference check.
            if (_fileType == EFileInterfaceType.Fenvalix)
            {
                // A subject passed in by the caller is used as is, which saves a second read of
                // the same target record.
                if (fenvalixSubject == null)
                {
                    fenvalixSubject = _dataService.GetSubject(targetID);
                }
                // The second Fenvalix store is read by srcID and the current store by targetID. As
                // a result the Source column always shows the other file and the Target column
                // shows the current store, whatever isExport is.
                var extSubject = _fenvalix2DataService.GetSubject(srcID);
                fenvalixFTFID = fenvalixSubject.FSFTID;
                extFTFID = extSubject.FSFTID;
                // Each name is built by the service its record came from, and each record's own
                // SUBJECTTYPE is passed along with it.
                string extFullName = _fenvalix2DataService.BuildFullName(extSubject.Name1, extSubject.Name2, extSubject.Name3, extSubject.Name4, (ESubjectType)extSubject.SUBJECTTYPE);
                string fenvalixSubjName = _dataService.BuildFullName(fenvalixSubject.Name1, fenvalixSubject.Name2, fenvalixSubject.Name3, fenvalixSubject.Name4, (ESubjectType)fenvalixSubject.SUBJECTTYPE);
                Conflicts.Add(new Conflict() { FieldName = "Fenvalix ID", SourceValue = extSubject.SUBJECTID.ToString(), TargetValue = fenvalixSubject.SUBJECTID.ToString() }); //Row 1 headers
                Conflicts.Add(new Conflict() { FieldName = "Name", SourceValue = extFullName, TargetValue = fenvalixSubjName }); //Row 1 headers
                Conflicts.Add(new Conflict() { FieldName = "Last Updated", SourceValue = extSubject.UPDATEDDATE.ToString(), TargetValue = fenvalixSubject.UPDATEDDATE.ToString() }); //Row 1 headers

                // The row labels come only from the other file's subject type. The current
                // record's type is not consulted. Ship gets a date row but no location row.
                // Undefined, and any value outside the listed types, adds no row here.
                switch ((ESubjectType)extSubject.SUBJECTTYPE)
                {
                    case ESubjectType.Person:
                        Conflicts.Add(new Conflict() { FieldName = "Birth date", SourceValue = extSubject.EVENT1DATE, TargetValue = fenvalixSubject.EVENT1DATE }); //Row 2 data
                        Conflicts.Add(new Conflict() { FieldName = "Birth location", SourceValue = extSubject.EVENT1LOCATION, TargetValue = fenvalixSubject.EVENT1LOCATION });
                        break;
                    case ESubjectType.Business:
                        Conflicts.Add(new Conflict() { FieldName = "Opening date", SourceValue = extSubject.EVENT1DATE, TargetValue = fenvalixSubject.EVENT1DATE }); //Row 2 data
                        Conflicts.Add(new Conflict() { FieldName = "Opening location", SourceValue = extSubject.EVENT1LOCATION, TargetValue = fenvalixSubject.EVENT1LOCATION });
                        break;
                    case ESubjectType.Building:
                        Conflicts.Add(new Conflict() { FieldName = "Date built", SourceValue = extSubject.EVENT1DATE, TargetValue = fenvalixSubject.EVENT1DATE }); //Row 2 data
                        Conflicts.Add(new Conflict() { FieldName = "Location" , SourceValue = extSubject.EVENT1LOCATION, TargetValue = fenvalixSubject.EVENT1LOCATION });
                        break;
                    case ESubjectType.Ship:
                        Conflicts.Add(new Conflict() { FieldName = "Date first voyage" , SourceValue = extSubject.EVENT1DATE, TargetValue = fenvalixSubject.EVENT1DATE }); //Row 2 data
                        break;
                    case ESubjectType.Artifact:
                        Conflicts.Add(new Conflict() { FieldName = "Date made" , SourceValue = extSubject.EVENT1DATE, TargetValue = fenvalixSubject.EVENT1DATE }); //Row 2 data
                        Conflicts.Add(new Conflict() { FieldName = "Location"  , SourceValue = extSubject.EVENT1LOCATION, TargetValue = fenvalixSubject.EVENT1LOCATION });
                        break;
                    case ESubjectType.Undefined:
                    default:
                        break;
                }

                // This is the second event pair, using the same type switch. Building and Ship get
                // only a date row, while Person, Business and Artifact also get a location row.
                switch ((ESubjectType)extSubject.SUBJECTTYPE)
                {
                    case ESubjectType.Person:
                        Conflicts.Add(new Conflict() { FieldName = "Marriage date(s)",	SourceValue = extSubject.EVENT2DATE	,   TargetValue = fenvalixSubject.EVENT2DATE	}); //Row 3 data
                        Conflicts.Add(new Conflict() { FieldName = "Marriage location(s)",	SourceValue = extSubject.EVENT2LOCATION,    TargetValue = fenvalixSubject.EVENT2LOCATION	});
                        break;
                    case ESubjectType.Business:
                        Conflicts.Add(new Conflict() { FieldName = "Date closed",	        SourceValue = extSubject.EVENT2DATE,	    TargetValue = fenvalixSubject.EVENT2DATE	}); //Row 3 data
                        Conflicts.Add(new Conflict() { FieldName = "Final location(s)",		SourceValue = extSubject.EVENT2LOCATION,    TargetValue = fenvalixSubject.EVENT2LOCATION	});
                        break;
                    case ESubjectType.Building:
                        Conflicts.Add(new Conflict() { FieldName = "Date destroyed",	    SourceValue = extSubject.EVENT2DATE	,       TargetValue = fenvalixSubject.EVENT2DATE	}); //Row 3 data
                        break;
                    case ESubjectType.Ship:
                        Conflicts.Add(new Conflict() { FieldName = "Date last voyage",	    SourceValue = extSubject.EVENT2DATE,	    TargetValue = fenvalixSubject.EVENT2DATE	}); //Row 3 data
                        break;
                    case ESubjectType.Artifact:
                        Conflicts.Add(new Conflict() { FieldName = "Date lost/disposed",	SourceValue = extSubject.EVENT2DATE,	    TargetValue = fenvalixSubject.EVENT2DATE	}); //Row 3 data
                        Conflicts.Add(new Conflict() { FieldName = "Last Location",			SourceValue = extSubject.EVENT2LOCATION,    TargetValue = fenvalixSubject.EVENT2LOCATION	});
                        break;
                    case ESubjectType.Undefined:
                    default:
                        break;
                }

                // Only Person has a third event, so a Person yields 3 header rows plus 2+2+2 event
                // rows, 9 in all. A Ship, for example, yields 3+1+1 = 5.
                if(extSubject.SUBJECTTYPE == (long)ESubjectType.Person)
                {
                    Conflicts.Add(new Conflict() { FieldName = "Death date", 		SourceValue = extSubject.EVENT3DATE,	   TargetValue = fenvalixSubject.EVENT3DATE	}); //Row 4 data
                    Conflicts.Add(new Conflict() { FieldName = "Death location", 	SourceValue = extSubject.EVENT3LOCATION,   TargetValue = fenvalixSubject.EVENT3LOCATION	});
                }
            }

            else
            {
                // The external file holds only person records, so the subject is read as a person
                // whatever its Fenvalix type. The external side is looked up by the linked ID
                // written as a string.
                CPerson extSubject;
                // On export srcID names the Fenvalix subject and targetID the external one. On
                // import the roles are reversed. The external lookup always passes the
                // Fenvalix-side ID as text, because it searches by linked ID.
                if (isExport)
                {
                    fenvalixSubject = _dataService.GetSubject(srcID);
                    extSubject = _ExtDBAccess.GetPersonByLinkedID(targetID.ToString());
                    extFTFID = extSubject.FSID;
                    fenvalixFTFID = fenvalixSubject.FSFTID;
                }
                else
                {
                    if (fenvalixSubject == null)
                    {
                        fenvalixSubject = _dataService.GetSubject(targetID);
                    }

                    // On import the external person is the one linked to srcID, and the Fenvalix
                    // subject is targetID unless the caller has already supplied it.
                    extSubject = _ExtDBAccess.GetPersonByLinkedID(srcID.ToString());
                    extFTFID = extSubject.FSID;
                    fenvalixFTFID = fenvalixSubject.FSFTID;

                }

                // A missing Fenvalix record or an external person with no LinkedID yields a single
                // blank row, not an empty list. This keeps the result distinct from the cleared
                // "no differences" case at the end.
                if (fenvalixSubject.SUBJECTID <= 0 || string.IsNullOrEmpty(extSubject.LinkedID))
                {
                    Conflicts.Add(new Conflict() { FieldName = "", SourceValue = "", TargetValue = "" });
                    return Conflicts;
                }
                
                // The external name is always built as a Person with the Fenvalix name builder.
                // Surname, given name, prefix and suffix fill the four name slots in that order.
                var extFullName = _dataService.BuildFullName(extSubject.Surname, extSubject.Given, extSubject.Prefix, extSubject.Suffix, ESubjectType.Person);
                var fenvalixSubjName = _dataService.BuildFullName(fenvalixSubject.Name1, fenvalixSubject.Name2, fenvalixSubject.Name3, fenvalixSubject.Name4, (ESubjectType)fenvalixSubject.SUBJECTTYPE);

                // nameSimilarity is really a difference counter. It starts from the absolute
                // result of a case-sensitive, culture-aware name comparison, so "smith, john"
                // against "Smith, John" already makes it non-zero. Only an exact match adds zero.
                int nameSimilarity = 0;
                    nameSimilarity += Math.Abs(string.Compare(fenvalixSubjName, extFullName));

                // On export the Fenvalix value goes in the source column and the external value in
                // the target column. On import the two are swapped. Every row below follows the
                // same rule.
                Conflicts.Add(new Conflict() { FieldName = "Name",  SourceValue = isExport ? fenvalixSubjName : extFullName, TargetValue = isExport ? extFullName : fenvalixSubjName});

                // The external side shows its LinkedID, which is not its own key. On import, for
                // example, the Source column shows the LinkedID and the Target column shows
                // SUBJECTID.
                Conflicts.Add(new Conflict() { FieldName = "ID",  SourceValue = isExport ? fenvalixSubject.SUBJECTID.ToString() : extSubject.LinkedID.ToString(), TargetValue = isExport ? extSubject.LinkedID.ToString() : fenvalixSubject.SUBJECTID.ToString() });

                // Each event pair adds at most 1, and it does so when either the date or the
                // location differs, ignoring case. For example, "1850"/"Ohio" against
                // "1850"/"ohio" adds nothing. A null against an empty string counts as different,
                // because string.Compare orders null before "".
                if (string.Compare(extSubject.BirthYear, fenvalixSubject.EVENT1DATE, true) != 0 || string.Compare(extSubject.BirthLoc, fenvalixSubject.EVENT1LOCATION, true) != 0)
                {
                    nameSimilarity++;
                }
                Conflicts.Add(new Conflict() { FieldName = "Birth date",	   SourceValue = isExport ? fenvalixSubject.EVENT1DATE : extSubject.BirthYear,	    TargetValue = isExport ? extSubject.BirthYear : fenvalixSubject.EVENT1DATE });
                Conflicts.Add(new Conflict() { FieldName = "Birth location",   SourceValue = isExport ? fenvalixSubject.EVENT1LOCATION : extSubject.BirthLoc,   TargetValue = isExport ? extSubject.BirthLoc : fenvalixSubject.EVENT1LOCATION });
                                                                                                                                                                                                                   
                if (string.Compare(extSubject.MarriageYear, fenvalixSubject.EVENT2DATE, true) != 0 || string.Compare(extSubject.MarriageLoc, fenvalixSubject.EVENT2LOCATION, true) != 0)
                {
                    nameSimilarity++;
                }
                Conflicts.Add(new Conflict() { FieldName = "Marriage date(s)",    SourceValue = isExport ? fenvalixSubject.EVENT2DATE : extSubject.MarriageYear,   TargetValue = isExport ? extSubject.MarriageYear : fenvalixSubject.EVENT2DATE});
                Conflicts.Add(new Conflict() { FieldName = "Marriage location(s)",SourceValue = isExport ? fenvalixSubject.EVENT2LOCATION : extSubject.MarriageLoc,  TargetValue = isExport ? extSubject.MarriageLoc : fenvalixSubject.EVENT2LOCATION});

                if (string.Compare(extSubject.DeathYear, fenvalixSubject.EVENT3DATE, true) != 0 || string.Compare(extSubject.DeathLoc, fenvalixSubject.EVENT3LOCATION, true) != 0)
                {
                    nameSimilarity++;
                }
                Conflicts.Add(new Conflict() { FieldName = "Death date",          SourceValue = isExport ? fenvalixSubject.EVENT3DATE : extSubject.DeathYear,      TargetValue = isExport ? extSubject.DeathYear : fenvalixSubject.EVENT3DATE});
                Conflicts.Add(new Conflict() { FieldName = "Death location",      SourceValue = isExport ? fenvalixSubject.EVENT3LOCATION : extSubject.DeathLoc,   TargetValue = isExport ? extSubject.DeathLoc : fenvalixSubject.EVENT3LOCATION});

                // Like the event checks, this branch increments when the two FamilySearch IDs
                // are both present and differ ignoring case and surrounding spaces. A matching
                // ID adds nothing.
                if (!string.IsNullOrEmpty(fenvalixSubject.FSFTID) && !string.IsNullOrEmpty(extSubject.FSID) && string.Compare(extSubject.FSID.Trim(), fenvalixSubject.FSFTID.Trim(), true) != 0)
                {
                    nameSimilarity++;
                }

                // The FamilySearch row is shown when at least one side has an ID, even if only one
                // does. It is left out when both are empty.
                if (!string.IsNullOrEmpty(fenvalixSubject.FSFTID) || !string.IsNullOrEmpty(extSubject.FSID))
                    Conflicts.Add(new Conflict() { FieldName = "FamilySearch ID",	SourceValue = isExport ? fenvalixSubject.FSFTID : extSubject.FSID,		        TargetValue = isExport ? extSubject.FSID : fenvalixSubject.FSFTID});

                // Only an unselected pair with identical names, matching events and no conflicting
                // FamilySearch ID comes back empty. A selected pair keeps every row so it can
                // still be reviewed. For example, a single differing death year makes the counter
                // 1 and keeps all rows.
                if(nameSimilarity == 0 && !isSelected)
                    Conflicts.Clear();
            }
            return Conflicts;
        }
        /// <summary>
        /// Builds the rows for a pair of sources. The Fenvalix branch always lists all rows. The
        /// external branch lists rows only when a compared field differs or the pair is selected,
        /// and it returns a single blank row when either record is missing or has a non-positive
        /// ID.
        /// </summary>
        private ObservableCollection<Conflict> IdentifySourceConflicts(long srcID, long targetID, bool isExport, bool isSelected)
        {
            ObservableCollection<Conflict> Conflicts = new();

            if (_fileType == EFileInterfaceType.Fenvalix)
            {
                // The current store is read by targetID and the second Fenvalix file by srcID, so
                // the other file again lands in the Source column.
                SOURCEVM fenvalixSource = _dataService.GetSource(targetID);
                string fenvalixTitle = fenvalixSource.SOURCETITLE;
                string fenvalixLabel = fenvalixSource.SOURCELABEL;
                // In the current store the author entry is the content record whose FIELDVALUE
                // equals the author ID as text, and the name is read from FIELDVALUESTRING. When
                // there is no match, the name is "".
                SOURCEFIELDCONTENTVM fenvalixAuthor = fenvalixSource.SourceContentRecs.Where(c => c.FIELDVALUE == (fenvalixSource.SOURCEAUTHORID.ToString() ?? "")).FirstOrDefault();
                string fenvalixAuthorName = fenvalixAuthor != null ? fenvalixAuthor.FIELDVALUESTRING : "";

                var extSource = _fenvalix2DataService.GetSource(srcID);
                string extTitle = extSource.SOURCETITLE;
                string extLabel = extSource.SOURCELABEL;
                // The second store matches the author differently: FIELDID must equal the author
                // ID, using 0 when it is null, and INFOTYPECODE must be the author info type. The
                // name is then taken from FIELDVALUE, not FIELDVALUESTRING.
                SOURCEFIELDCONTENTVM extAuthor = extSource.SourceContentRecs.Where(c => c.FIELDID == extSource.SOURCEAUTHORID.GetValueOrDefault() && c.INFOTYPECODE == Constants.SOURCE_AUTHORID_INFOTYPECODE).FirstOrDefault();
                string extAuthorName = extAuthor != null ? extAuthor.FIELDVALUE : "";

                Conflicts.Add(new Conflict() { FieldName = "Fenvalix ID", SourceValue = extSource.SOURCEID.ToString(), TargetValue = fenvalixSource.SOURCEID.ToString()}); //Row 1 headers
                Conflicts.Add(new Conflict() { FieldName = "Title", SourceValue = extTitle, TargetValue = fenvalixTitle}); //Row 1 headers
                Conflicts.Add(new Conflict() { FieldName = "Last Updated", SourceValue = extSource.UPDATEDDATE.ToString(), TargetValue = fenvalixSource.UPDATEDDATE.ToString()}); //Row 1 headers
                Conflicts.Add(new Conflict() { FieldName = "Label", SourceValue = extLabel, TargetValue = fenvalixLabel}); //Row 2 data
                Conflicts.Add(new Conflict() { FieldName = "Author", SourceValue = extAuthorName, TargetValue = fenvalixAuthorName }); //Row 3 data
                // Each repository name is read through the source's Repository reference on its
                // own store.
                Conflicts.Add(new Conflict() { FieldName = "Repository", SourceValue = extSource.Repository.REPOSITORYNAME, TargetValue =  fenvalixSource.Repository.REPOSITORYNAME }); //Row 4 data
            }

            else
            {
                SOURCEVM fenvalixSource;
                CSource extSource;

                string extSourceTitle = string.Empty;
                string extSourceLabel = string.Empty;
                string extSourceRepo = string.Empty;
                string extSourceAuthorName = string.Empty;
                string extSourceID = string.Empty;
                string fenvalixSourceTitle = string.Empty;
                string fenvalixSourceLabel = string.Empty;
                string fenvalixSourceAuthorName = string.Empty;
                string fenvalixSourceRepo = string.Empty;
                string fenvalixSourceID = string.Empty;

                // On export the Fenvalix source is srcID and the external source is looked up by
                // targetID as text. Here the prefixes match the stores.
                if (isExport)
                {
                    fenvalixSource = _dataService.GetSource(srcID);
                    extSource = _ExtDBAccess.GetSourceBySrcID(targetID.ToString());

                    // Each side is filled only if its record was found. Otherwise its strings stay
                    // empty until the missing-record check below returns a blank row.
                    if(fenvalixSource != null)
                    {
                        var fenvalixAuthor = fenvalixSource.SourceContentRecs.Where(c => c.FIELDVALUE == (fenvalixSource.SOURCEAUTHORID.ToString() ?? "")).FirstOrDefault();
                        fenvalixSourceAuthorName = fenvalixAuthor != null ? fenvalixAuthor.FIELDVALUESTRING : "";
                        fenvalixSourceTitle = fenvalixSource.SOURCETITLE;
                        fenvalixSourceLabel = fenvalixSource.SOURCELABEL;
                        fenvalixSourceRepo = fenvalixSource.Repository.REPOSITORYNAME;
                        fenvalixSourceID    = fenvalixSource.SOURCEID.ToString();
                    }
                    if (extSource != null)
                    {
                        extSourceTitle = extSource.SourceTitle;
                        extSourceLabel = extSource.SourceLabel;
                        extSourceAuthorName = extSource.tAuthor;
                        extSourceRepo = extSource.tRepository;
                        extSourceID = extSource.SourceID.ToString();
                    }
                }
                else
                {
                    // On import the variables prefixed "ext" receive the Fenvalix values and the
                    // ones prefixed "fenvalix" receive the external values. This lets the same
                    // Source/Target assignment below put external data in the source column.
                    fenvalixSource = _dataService.GetSource(targetID);
                    extSource = _ExtDBAccess.GetSourceBySrcID(srcID.ToString());

                    if(fenvalixSource != null)
                    {
                        var fenvalixAuthor = fenvalixSource.SourceContentRecs.Where(c => c.FIELDVALUE == (fenvalixSource.SOURCEAUTHORID.ToString() ?? "")).FirstOrDefault();
                        // An author entry that is missing, or has a null or empty name, becomes ""
                        // here.
                        extSourceAuthorName = fenvalixAuthor == null ? string.Empty : (string.IsNullOrEmpty(fenvalixAuthor.FIELDVALUESTRING) ? "" : fenvalixAuthor.FIELDVALUESTRING);
                        extSourceTitle = fenvalixSource.SOURCETITLE;
                        extSourceLabel = fenvalixSource.SOURCELABEL;
                        extSourceRepo = fenvalixSource.Repository.REPOSITORYNAME;
                        extSourceID    = fenvalixSource.SOURCEID.ToString();
                    }
                    if (extSource != null)
                    {
                        fenvalixSourceTitle = extSource.SourceTitle;
                        fenvalixSourceLabel = extSource.SourceLabel;
                        fenvalixSourceAuthorName = extSource.tAuthor;
                        fenvalixSourceRepo = extSource.tRepository;
                        fenvalixSourceID = extSource.SourceID.ToString();
                    }
                }

                // A missing record on either side, or a non-positive ID, yields a single blank
                // row, as it does for subjects. An empty list is reserved for the case where
                // nothing differs.
                if (fenvalixSource == null || extSource == null || fenvalixSource.SOURCEID <= 0 || extSource.SourceID <= 0)
                {
                    Conflicts.Add(new Conflict() { FieldName = "", SourceValue = "", TargetValue = "" });
                    return Conflicts;
                }

                // Only the "fenvalix"-prefixed pair is back-filled, and title is filled first. For
                // example, title "" with label "Census" gives title "Census" and leaves the label
                // as "Census". If both are empty, both stay empty. The "ext" pair is compared as
                // read.
                if (string.IsNullOrEmpty(fenvalixSourceTitle)) fenvalixSourceTitle = fenvalixSourceLabel;
                if (string.IsNullOrEmpty(fenvalixSourceLabel)) fenvalixSourceLabel = fenvalixSourceTitle;
                // Each term is zero only when the two strings match ignoring case, so the sum is
                // zero only when all five pairs match. Remarks are compared straight from the two
                // records and count toward the sum, but they get no row of their own.
                int sum = Math.Abs(string.Compare(extSourceTitle, fenvalixSourceTitle, true)) +
                        Math.Abs(string.Compare(extSourceLabel, fenvalixSourceLabel, true)) +
                        Math.Abs(string.Compare(extSourceAuthorName, fenvalixSourceAuthorName, true)) +
                        Math.Abs(string.Compare(extSourceRepo, fenvalixSourceRepo, true)) +
                        Math.Abs(string.Compare(fenvalixSource.REMARKS, extSource.SrcNote, true));
                // The non-short-circuit | evaluates both operands. Any difference, or a selected
                // pair, lists all five rows. Otherwise the list stays empty.
                if (((sum) > 0) | isSelected)
                {
                    // Because of the swap on import, the Source column holds the Fenvalix values
                    // on export and the external values on import.
                    Conflicts.Add(new Conflict() { FieldName = "ID", SourceValue = fenvalixSourceID, TargetValue = extSourceID });
                    Conflicts.Add(new Conflict() { FieldName = "Title", SourceValue = fenvalixSourceTitle, TargetValue = extSourceTitle }); //Row 1 headers
                    Conflicts.Add(new Conflict() { FieldName = "Label", SourceValue = fenvalixSourceLabel, TargetValue = extSourceLabel }); //Row 2 data
                    Conflicts.Add(new Conflict() { FieldName = "Author", SourceValue = fenvalixSourceAuthorName, TargetValue = extSourceAuthorName }); //Row 3 data
                    Conflicts.Add(new Conflict() { FieldName = "Repository", SourceValue = fenvalixSourceRepo, TargetValue = extSourceRepo }); //Row 4 data
                }
            }

            return Conflicts;
        }
        /// <summary>
        /// Compares two repository records. In the Fenvalix branch all rows are always listed. In
        /// the external branch rows are listed only on a difference or when the pair is selected.
        /// The column order again depends on the export/import direction.
        /// </summary>
        private ObservableCollection<Conflict> IdentifyReposConflicts(long srcID, long targetID, bool isExport, bool isSelected)
        {
            ObservableCollection<Conflict> Conflicts = new();

            if (_fileType == EFileInterfaceType.Fenvalix)
            {
                // The current store is read by targetID and the second file by srcID, matching the
                // subject and source branches.
                var fenvalixRepo = _dataService.GetFenvalixEntity<REPOSITORY>(targetID);
                var extRepo = _fenvalix2DataService.GetFenvalixEntity<REPOSITORY>(srcID);
                Conflicts.Add(new Conflict() { FieldName = "Fenvalix ID",		SourceValue = extRepo.REPOSITORYID.ToString(),	TargetValue = fenvalixRepo.REPOSITORYID.ToString() }); //Row 1 headers
                Conflicts.Add(new Conflict() { FieldName = "Name",	SourceValue = extRepo.REPOSITORYNAME,	TargetValue = fenvalixRepo.REPOSITORYNAME	}); //Row 1 headers
                Conflicts.Add(new Conflict() { FieldName = "Last Updated",  SourceValue = extRepo.UPDATEDDATE.ToString(), TargetValue = fenvalixRepo.UPDATEDDATE.ToString()}); //Row 1 headers
                Conflicts.Add(new Conflict() { FieldName = "Address",	SourceValue = extRepo.ADDRESS1,			TargetValue = fenvalixRepo.ADDRESS1		}); //Row 2 data
                // Each place ID is resolved through the same service its repository came from.
                // City, state and country each become a separate row.
                Conflicts.Add(new Conflict() { FieldName = "City",		SourceValue = _fenvalix2DataService.GetPlacePartName(extRepo.CITYID),			TargetValue = _dataService.GetPlacePartName(fenvalixRepo.CITYID)		}); //Row 3 data
                Conflicts.Add(new Conflict() { FieldName = "State",		SourceValue = _fenvalix2DataService.GetPlacePartName(extRepo.STATEID),		TargetValue = _dataService.GetPlacePartName(fenvalixRepo.STATEID)		}); //Row 4 data
                Conflicts.Add(new Conflict() { FieldName = "County",	SourceValue = _fenvalix2DataService.GetPlacePartName(extRepo.COUNTRYID),		TargetValue = _dataService.GetPlacePartName(fenvalixRepo.COUNTRYID) }); //Row 5 data
            }

            else
            {
                REPOSITORY fenvalixRepo;
                CRepository extRepo;

                string extRepoID = string.Empty;
                string extName = string.Empty;
                string extAddr = string.Empty;
                string extCity = string.Empty;
                string extState = string.Empty;
                string extCnty = string.Empty;
                string extHomePageURL = string.Empty;
                string fenvalixName = string.Empty;
                string fenvalixAddr = string.Empty;
                string fenvalixCity = string.Empty;
                string fenvalixState = string.Empty;
                string fenvalixCnty = string.Empty;
                string fenvalixHomePageURL = string.Empty;
                string fenvalixID = String.Empty;
                long extID;

                // On export srcID is the Fenvalix repository and targetID the external one, and
                // the external lookup takes the numeric ID directly.
                if (isExport)
                {
                    fenvalixRepo = _dataService.GetFenvalixEntity<REPOSITORY>(srcID);
                    extRepo = _ExtDBAccess.GetRepositoryByID(targetID);

                    if (extRepo != null)
                    {
                        extID = extRepo.IDAR;
                        extRepoID = extID.ToString();
                        extName = extRepo.AddrName;
                        extAddr = extRepo.Address1;
                        extCity = extRepo.City;
                        extState = extRepo.State;
                        extCnty = extRepo.Country;
                        extHomePageURL = extRepo.HomePage;
                    }
                    if (fenvalixRepo != null)
                    {
                        // The Fenvalix place IDs are turned into names here, so they can be
                        // compared with the external repository's plain-text city, state and
                        // country.
                        long? cID = fenvalixRepo.REPOSITORYID;
                        fenvalixID = cID.ToString();
                        fenvalixName = fenvalixRepo.REPOSITORYNAME;
                        fenvalixAddr = fenvalixRepo.ADDRESS1;
                        fenvalixCity = _dataService.GetPlacePartName(fenvalixRepo.CITYID);
                        fenvalixState = _dataService.GetPlacePartName(fenvalixRepo.STATEID);
                        fenvalixCnty = _dataService.GetPlacePartName(fenvalixRepo.COUNTRYID);
                        fenvalixHomePageURL = fenvalixRepo.HOMEPAGEURL;
                    }
                }
                else
                {
                    // As with sources, on import the "ext" variables are filled from Fenvalix and
                    // the "fenvalix" variables from the external repository, so that the external
                    // data lands in the source column.
                    fenvalixRepo = _dataService.GetFenvalixEntity<REPOSITORY>(targetID);
                    // On import the external repository is srcID and the Fenvalix one is targetID.
                    extRepo = _ExtDBAccess.GetRepositoryByID(srcID);

                    if (fenvalixRepo != null)
                    {
                        long? cID = fenvalixRepo.REPOSITORYID;
                        extRepoID = cID.ToString();
                        extName = fenvalixRepo.REPOSITORYNAME;
                        extAddr = fenvalixRepo.ADDRESS1;
                        extCity = _dataService.GetPlacePartName(fenvalixRepo.CITYID);
                        extState = _dataService.GetPlacePartName(fenvalixRepo.STATEID);
                        extCnty = _dataService.GetPlacePartName(fenvalixRepo.COUNTRYID);
                        extHomePageURL = fenvalixRepo.HOMEPAGEURL;
                    }
                    if (extRepo != null)
                    {
                        extID = extRepo.IDAR;
                        fenvalixID = extID.ToString();
                        fenvalixName = extRepo.AddrName;
                        fenvalixAddr = extRepo.Address1;
                        fenvalixCity = extRepo.City;
                        fenvalixState = extRepo.State;
                        fenvalixCnty = extRepo.Country;
                        fenvalixHomePageURL = extRepo.HomePage;
                    }
                }

                // This is the same missing-record rule as for sources: a null record or a
                // non-positive ID on either side returns one blank row.
                if (fenvalixRepo == null || extRepo == null || fenvalixRepo.REPOSITORYID <= 0 || extRepo.IDAR <= 0)
                {
                    Conflicts.Add(new Conflict() { FieldName = "", SourceValue = "", TargetValue = "" });
                    return Conflicts;
                }

                // Every pair is null-coalesced to "" and trimmed, and compared ignoring case. For
                // example, "City Library " against "city library" adds 0. Email, address notes and
                // phone are read straight from the two records and add to the sum, but they have
                // no row below.
                int sum = Math.Abs(string.Compare((fenvalixName ?? string.Empty).Trim(), (extName ?? string.Empty).Trim(), true)) +
                            Math.Abs(string.Compare((fenvalixAddr ?? string.Empty).Trim(), (extAddr ?? string.Empty).Trim(), true)) +
                            Math.Abs(string.Compare((fenvalixCity ?? string.Empty).Trim(), (extCity ?? string.Empty).Trim(), true)) +
                            Math.Abs(string.Compare((fenvalixState ?? string.Empty).Trim(), (extState ?? string.Empty).Trim(), true)) +
                            Math.Abs(string.Compare((fenvalixCnty ?? string.Empty).Trim(), (extCnty ?? string.Empty).Trim(), true)) +
                            Math.Abs(string.Compare((fenvalixHomePageURL ?? string.Empty).Trim(), (extHomePageURL ?? string.Empty).Trim(), true)) +
                            Math.Abs(string.Compare((extRepo.Email ?? string.Empty).Trim(), (fenvalixRepo.EMAIL ?? string.Empty).Trim(), true)) +
                            Math.Abs(string.Compare((extRepo.AddrNotes ?? string.Empty).Trim(), (fenvalixRepo.ADDRNOTES ?? string.Empty).Trim(), true)) +
                            Math.Abs(string.Compare((extRepo.Phone1 ?? string.Empty).Trim(), (fenvalixRepo.PHONE1 ?? string.Empty).Trim(), true));

                // A difference in any of the nine compared fields, or a selected pair, lists all
                // seven rows. An unselected identical pair returns an empty list.
                if ((sum > 0) | isSelected)
                {
                    // As with sources, the Source column holds the Fenvalix values on export and
                    // the external values on import, because the variables were swapped above.
                    Conflicts.Add(new Conflict() { FieldName = "Fenvalix ID", SourceValue = fenvalixID, TargetValue = extRepoID });
                    Conflicts.Add(new Conflict() { FieldName = "Name", SourceValue = fenvalixName, TargetValue = extName }); //Row 1 headers
                    Conflicts.Add(new Conflict() { FieldName = "Address", SourceValue = fenvalixAddr, TargetValue = extAddr }); //Row 2 data
                    Conflicts.Add(new Conflict() { FieldName = "City", SourceValue = fenvalixCity, TargetValue = extCity }); //Row 3 data
                    Conflicts.Add(new Conflict() { FieldName = "State", SourceValue = fenvalixState, TargetValue = extState }); //Row 4 data
                    Conflicts.Add(new Conflict() { FieldName = "County", SourceValue = fenvalixCnty, TargetValue = extCnty }); //Row 5 data
                    Conflicts.Add(new Conflict() { FieldName = "Home Page URL", SourceValue = fenvalixHomePageURL, TargetValue = extHomePageURL }); //Row 6 data
                }
            }
            return Conflicts;
        }
        /// <summary>
        /// Compares two document records field by field. Rows are produced only when both come from
        /// Fenvalix stores; for other file types the list is empty. The event type name comes from
        /// the current record and is used for both columns.
        /// </summary>
        private ObservableCollection<Conflict> IdentifyInfoRecConflicts(long extID, long currentID)
        {
            ObservableCollection<Conflict> Conflicts = new();
            // The current document and its event type are read before the file-type check, so this
            // lookup runs even when the method goes on to return an empty list. A null
            // EVENTTYPECODE is looked up as 0.
            DOCUMENT currentOBJ = _dataService.GetFenvalixEntity<DOCUMENT>(currentID);
            string evTypeName = _dataService.GetEventType(currentOBJ.EVENTTYPECODE.GetValueOrDefault()).EVENTTYPENAME;

            if (_fileType == EFileInterfaceType.Fenvalix)
            {
                DOCUMENT extDocument = _fenvalix2DataService.GetFenvalixEntity<DOCUMENT>(extID);
                // Each count is taken from its store with the document ID and the column name
                // DOCUMENTID, four kinds of link per side.
                int extSUBJECTAssocCount = _fenvalix2DataService.GetRecordCount<SUBJECTDOCUMENTLINK>(extID, "DOCUMENTID");
                int extEvtAssocCount = _fenvalix2DataService.GetRecordCount<EVENT>(extID, "DOCUMENTID");
                int extFamilyAssocCount = _fenvalix2DataService.GetRecordCount<FAMILYGROUP>(extID, "DOCUMENTID");
                int extGroupAssocCount = _fenvalix2DataService.GetRecordCount<SUBJECTGROUP>(extID, "DOCUMENTID");
                int currSUBJECTAssocCount = _dataService.GetRecordCount<SUBJECTDOCUMENTLINK>(currentID, "DOCUMENTID");
                int currEvtAssocCount = _dataService.GetRecordCount<EVENT>(currentID, "DOCUMENTID");
                int currFamilyAssocCount = _dataService.GetRecordCount<FAMILYGROUP>(currentID, "DOCUMENTID");
                int currGroupAssocCount = _dataService.GetRecordCount<SUBJECTGROUP>(currentID, "DOCUMENTID");

                // The Source column is the other file's document and the Target column is the
                // current one. Both "Year - Event Type" values use the current document's event
                // type name.
                Conflicts.Add(new Conflict() { FieldName = "Fenvalix ID",          SourceValue = extDocument.DOCUMENTID.ToString(),	                    TargetValue = currentOBJ.DOCUMENTID.ToString()       }); //Row 1 headers
                Conflicts.Add(new Conflict() { FieldName = "Last Updated",      SourceValue = extDocument.UPDATEDDATE.ToString(),	                    TargetValue = currentOBJ.UPDATEDDATE.ToString()      }); //Row 1 headers
                Conflicts.Add(new Conflict() { FieldName = "Year - Event Type", SourceValue = extDocument.YEAR + " - " + evTypeName,	            TargetValue = currentOBJ.YEAR + " - " + evTypeName   }); //Row 2 data
                Conflicts.Add(new Conflict() { FieldName = "Location", 	        SourceValue = extDocument.PLACESUMMARY,     	                        TargetValue = currentOBJ.PLACESUMMARY   }); //Row 3 data
                Conflicts.Add(new Conflict() { FieldName = "Description", 		SourceValue = extDocument.DESCRIPTION,  	                            TargetValue = currentOBJ.DESCRIPTION    }) ; //Row 4 data
                Conflicts.Add(new Conflict() { FieldName = "Personal File ID",  SourceValue = extDocument.USERFILEID,               	                TargetValue = currentOBJ.USERFILEID     }); //Row 5 data

                // A count row is listed when either side has at least one link. For example, 0
                // against 3 shows "0" and "3", while 0 against 0 adds no row.
                if ((extSUBJECTAssocCount > 0 | currSUBJECTAssocCount > 0))
                    Conflicts.Add(new Conflict() { FieldName = "# Subjects", 	SourceValue = extSUBJECTAssocCount.ToString(),     	                    TargetValue = currSUBJECTAssocCount.ToString()          }); //Row 6 data
                if ((extEvtAssocCount > 0 | currEvtAssocCount > 0))
                    Conflicts.Add(new Conflict() { FieldName = "# Events", 		SourceValue = extEvtAssocCount.ToString(),          	                TargetValue = currEvtAssocCount.ToString()              }); //Row 7 data
                if ((extFamilyAssocCount > 0 | currFamilyAssocCount > 0))
                    Conflicts.Add(new Conflict() { FieldName = "# Families", 	SourceValue = extFamilyAssocCount.ToString(),       	                TargetValue = currFamilyAssocCount.ToString()           }); //Row 8 data
                if ((extGroupAssocCount > 0 | currGroupAssocCount > 0))
                    Conflicts.Add(new Conflict() { FieldName = "# Groups", 		SourceValue = extGroupAssocCount.ToString(),     	                    TargetValue = currGroupAssocCount.ToString()            }); //Row 9 data
            }

            return Conflicts;
        }
        /// <summary>
        /// Compares two project records. Like documents, rows are produced only for a Fenvalix
        /// file; any other file type returns an empty list.
        /// </summary>
        private ObservableCollection<Conflict> IdentifyProjectConflicts(long extID, long currentID)
        {
            ObservableCollection<Conflict> Conflicts = new();
            // The current project's title, purpose and priority are cached before the file-type
            // check, and are used only inside the Fenvalix branch.
            PROJECT currentOBJ = _dataService.GetFenvalixEntity<PROJECT>(currentID);
            string currProjTitle = currentOBJ.TITLE;
            string currProjPurpose = currentOBJ.PURPOSE;
            long currProjPriority = currentOBJ.PRIORITY;

            // Only a Fenvalix file has a project to compare. The second store's project, read by
            // extID, fills the Source column.
            if (_fileType == EFileInterfaceType.Fenvalix)
            {
                PROJECT extProject = _fenvalix2DataService.GetFenvalixEntity<PROJECT>(extID);

                Conflicts.Add(new Conflict() { FieldName = "Fenvalix ID",          SourceValue = extProject.PROJECTID.ToString(),	                    TargetValue = currentOBJ.PROJECTID.ToString()       }); //Row 1 headers
                Conflicts.Add(new Conflict() { FieldName = "Last Updated",      SourceValue = extProject.UPDATEDDATE.ToString(),	                    TargetValue = currentOBJ.UPDATEDDATE.ToString()      }); //Row 1 headers
                Conflicts.Add(new Conflict() { FieldName = "Project Title",  	SourceValue = extProject.TITLE,	            TargetValue = currProjTitle   }); //Row 2 data
                Conflicts.Add(new Conflict() { FieldName = "Purpose", 	        SourceValue = extProject.PURPOSE,       	                        TargetValue = currProjPurpose    }) ; //Row 4 data
                Conflicts.Add(new Conflict() { FieldName = "Priority",  SourceValue = extProject.PRIORITY.ToString(),               	                TargetValue = currProjPriority.ToString()     }); //Row 5 data
            }

            return Conflicts;
        }
    }
}
