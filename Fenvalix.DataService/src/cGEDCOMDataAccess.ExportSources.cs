/*
 * Turns people, repositories and sources into GEDCOM records for this partial data-access class.
 * ExportPerson first blanks every field whose include flag is off. It then reuses or allocates an
 * INDI xref through dictINDIXREF and builds the name, an optional name-level source citation,
 * birth and death events, and media links. Repository and source exports each have two overloads:
 * one builds the record through a ref parameter and returns its numeric ID, and the other adds
 * that record to GEDFile (the source one also writes the file). New IDs are a stored maximum xref
 * plus an offset that is incremented on each export, so these offset counters carry state across
 * calls.
 */
using System;
using System.Collections.Generic;
using System.Windows;

using DevExpress.Mvvm.Native;
using DevExpress.Xpf.Core;
using Fenvalix.Common;

namespace Fenvalix.DataService
{
    public partial class cGEDCOMDataAccess : cBaseDataAccess, IExtDataAccess
    {
        #region Export - People (Include Citations)

        // "ExportPerson" - Export a complete Person
        protected virtual cGedcomIndividualRecord ExportPerson(CPerson person, long IDSR,
                                                SourceDetailModel SrcDetail,
                                                string pPersonalFileID = "")
        {
            /*******************************
             * Check which fields to suppress
             * Clear fields that are set to suppress
             *******************************/

            if (!person.IncGiven)
                person.Given = "";

            if (!person.IncSurname)
                person.Surname = "";

            if (!person.IncPrefix)
                person.Prefix = "";

            if (!person.IncSuffix)
                person.Suffix = "";

            if (!person.IncNickname)
                person.NickName = "";

            // Sex survives only when included and equal to "M" or "F" ignoring case, so "m" stays
            // "m" while "U" becomes empty.
            if (!person.IncSex)
                person.Sex = "";
            else if (string.Compare(person.Sex, "M", true) != 0 && string.Compare(person.Sex, "F", true) != 0)
                person.Sex = "";

            if (!person.IncBirthYear)
                person.BirthYear = "";

            if (!person.IncBirthLoc)
                person.BirthLoc = "";

            if (!person.IncDeathYear)
                person.DeathYear = "";

            if (!person.IncDeathLoc)
                person.DeathLoc = "";

            if (!person.IncUF1)
                person.UserField1 = "";

            if (!person.IncUF2)
                person.UserField2 = "";

            if (!person.IncRefNo)
                person.RefNo = "";
            if (!person.IncAFN)
                person.AFN = "";
            if (!person.IncFSID)
                person.FSID = "";

            // The include flags for RefNo, AFN and FSID are switched off when the value is empty,
            // including values just blanked above; like the clearing above, this changes the
            // caller's person object.
            if (string.IsNullOrEmpty(person.RefNo))
                person.IncRefNo = false;
            if (string.IsNullOrEmpty(person.AFN))
                person.IncAFN = false;
            if (string.IsNullOrEmpty(person.FSID))
                person.IncFSID = false;

            if (!person.IncMarriage)
                person.MarriageYear = "";


            LogUtil.XLog(string.Format("Exporting Person: {0} {1}", person.Given, person.Surname), ELogPriority.Information);

            //Build a Model from person....

            //Need to lookup actual INDI xref, to be consistent!!! 07/30/2023
            string INDIXREF;
            // The xref cache is keyed by PersonID: the first export of a person calls GetINDIXREF
            // and stores the result, so every later export of the same person gets the same INDI
            // xref.
            if (!dictINDIXREF.ContainsKey(person.PersonID))
            {
                INDIXREF = GetINDIXREF(person.LinkedID, (int)person.PersonID, person).ToString();
                LogUtil.XLog(string.Format("Exporting Person... Not in Dictionary.  Added ID: {0}", INDIXREF), ELogPriority.Information);
                dictINDIXREF.Add(person.PersonID, INDIXREF);
            }
            else
            {
                INDIXREF = dictINDIXREF[person.PersonID];
                LogUtil.XLog(string.Format("Exporting Person... ID Found in Dict: {0}", INDIXREF), ELogPriority.Information);
            }

            cGedcomIndividualEventStructure tEvent;
            // The record is created at level 0 with the cached xref and a formatted name, and its
            // UID from GetINDIUID is upper-cased. That UID is blanked right after when ExportUIDs
            // is off.
            cGedcomIndividualRecord tPerson = new cGedcomIndividualRecord(0, INDIXREF, 
                                                    MGEDCommon.FormatName(person.Given, person.Surname, person.Prefix, person.Suffix))
            {
                UID = GetINDIUID(person).ToUpper()
            };

            if (!this.ExportUIDs)
                tPerson.UID = "";

            if (person.IncRefNo && !string.IsNullOrEmpty(person.RefNo))
                tPerson.AddREFN(person.RefNo, "");

            if (person.IncAFN && !string.IsNullOrEmpty(person.AFN))
                tPerson.AFN = person.AFN;
            if (person.IncFSID && !string.IsNullOrEmpty(person.FSID))
                tPerson.FSFTID = person.FSID;

            // The first name entry gets each part set separately, using the values already cleared
            // by the suppression step.
            tPerson.Names[0].Given = person.Given;
            tPerson.Names[0].Surname = person.Surname;
            tPerson.Names[0].Prefix = person.Prefix;
            tPerson.Names[0].Suffix = person.Suffix;
            tPerson.Names[0].Nickname = person.NickName;


            tPerson.Sex = person.Sex;


            // The citation goes on the name only when IDSR is positive and IncCiteName is set. Its
            // pointer is "S" plus the ID, the same form ExportSource gives source xrefs, so IDSR
            // 12 becomes "S12".
            if (IDSR > 0L && person.IncCiteName)
            {
                int idx = tPerson.Names[0].AddSourceCitation("S" + IDSR.ToString());
                if (SrcDetail.IncSrcDetail)
                {
                    // The citation at the index returned by AddSourceCitation is filled by
                    // AddCitationDetail and then written back to the same slot in the list.
                    cGedcomSourceCitation tCitation = tPerson.Names[0].SourceCitation[idx];
                    AddCitationDetail(IDSR, tCitation, SrcDetail, pPersonalFileID);
                    tPerson.Names[0].SourceCitation[idx] = tCitation;
                }
            }

            // A BIRT event is emitted when either the year or the place is included; the part not
            // included is passed as an empty string, and the year goes through GedcomDate.
            if (person.IncBirthYear || person.IncBirthLoc)
            {
                string pYear = (person.IncBirthYear ? GedcomDate(person.BirthYear) : "");
                string pWhere = (person.IncBirthLoc ? person.BirthLoc : "");

                tEvent = new cGedcomIndividualEventStructure(1, "BIRT", "", "", pYear, pWhere, "");

                tPerson.AddEvent(ref tEvent);
            }

            // DEAT follows the same rule as BIRT: either part included is enough, and the other is
            // left empty.
            if (person.IncDeathYear || person.IncDeathLoc)
            {
                string pYear = (person.IncDeathYear ? GedcomDate(person.DeathYear) : "");
                string pWhere = (person.IncDeathLoc ? person.DeathLoc : "");

                tEvent = new cGedcomIndividualEventStructure(1, "DEAT", "", "", pYear, pWhere, "");

                tPerson.AddEvent(ref tEvent);
            }

            //Photos, maybe other media too
            if (person.IncMedia)
            {
                foreach (MediaRecModel thisMedia in person.Media)
                {
                    if (thisMedia.Include)
                    {
                        string pPath = thisMedia.FilePath.Trim();
                        // The folder and file name are joined with a backslash, so FilePath "Pics"
                        // and FileName "a.jpg" give "Pics\a.jpg"; an empty FilePath leaves just
                        // "a.jpg".
                        pPath = (pPath.Length == 0 ? thisMedia.FileName.Trim() : pPath + @"\" + thisMedia.FileName.Trim());

                        string pTitle = thisMedia.Caption.Trim();

                        ExportPersonMedia(ref tPerson, pTitle, pPath, thisMedia.FileRef.Trim());

                    } // End If thisMedia.Include
                } // End For each thisMedia
            } // End If person.IncMedia

            // The counter rises once per person record returned.
            ++PeopleExportedCount;
            return tPerson;
        } // End of ExportPerson Method...

        protected virtual void ExportPersonMedia(ref cGedcomIndividualRecord pINDI, string pTitle, string pFilename, string pFilingRef)
        {
            // With object references on, the person links to an OBJE xref from GetOBJEXREF.
            // Otherwise the link is inline, with an empty xref, the title, the path returned by
            // the media service's ProcessMediaExport, and the filing reference.
            if (UseObjectReferences)
            {
                string pOBJE = GetOBJEXREF(pTitle, pFilename, pFilingRef).ToString();
                pINDI.AddMultimediaLink(pOBJE);
            }
            else
                pINDI.AddMultimediaLink("", pTitle, _parentService.GetCurrentFenvalixDataService().MediaService().ProcessMediaExport(pFilename), pFilingRef);
        }

        #endregion
		
        #region Export - Repositories (NEW-LIB)
        
        /// <summary>
        /// Builds the repository record through the ref overload, adds it to GEDFile and returns
        /// its ID, which stays -1 when IncRepos is false.
        /// </summary>
        public override long ExportRepository(CSyncExport SyncExport)
        {
            cGedcomRepositoryRecord REPO = null;
            long tIDAR = ExportRepository(SyncExport, ref REPO);
            GEDFile.AddRepoRecord(REPO);
            return tIDAR;
        }
        public virtual long ExportRepository(CSyncExport SyncExport,
            ref cGedcomRepositoryRecord REPO)
        {
            long tIDAR = -1L;

            // A MaxRepoXREF of zero is taken as not yet set, so SetREPOXREF runs before the first
            // ID is allocated.
            if (MaxRepoXREF == 0)
                SetREPOXREF();

            if (SyncExport.IncRepos)
            {
                CRepository repository = SyncExport.Repository;

                // For an internal repository the ID is MaxRepoXREF plus the incremented offset:
                // with a maximum of 40 and an offset of 2, the offset becomes 3 and the ID 43,
                // which is stored back on repository.IDAR. An external repository reuses
                // ExternalRepos.IDAR and leaves the offset untouched.
                if (!SyncExport.UseExternalRepos)
                {
                    MaxRepoXREFOffset++;
                    tIDAR = (MaxRepoXREF + MaxRepoXREFOffset);
                    repository.IDAR = tIDAR;

                    //Print a Debug message here, if DocumentExportInProgress == true
                    if (mbDocumentExportInProgress)
                    {
                        LogUtil.XLog(string.Format("Repository added as: {0}", tIDAR), ELogPriority.Information);
                    }

                }
                else
                {
                    tIDAR = SyncExport.ExternalRepos.IDAR;

                    //Print a Debug message here, if DocumentExportInProgress == true
                    if (mbDocumentExportInProgress)
                    {
                        LogUtil.XLog(string.Format("Existing Repository used: {0}", tIDAR), ELogPriority.Information);
                    }

                }

                // The xref is "R" plus the ID, the same form ExportSource uses when it cites a
                // repository through source.IDAR. Every address field is trimmed before being
                // stored.
                REPO = new cGedcomRepositoryRecord(0, "R" + tIDAR, repository.AddrName.Trim())
                {
                    Address = new cGedcomAddressStructure(1, "")
                    {
                        Line1 = repository.Address1.Trim(),
                        Line2 = repository.Address2.Trim(),
                        City = repository.City.Trim(),
                        State = repository.State.Trim(),
                        Country = repository.Country.Trim(),
                        PostalCode = repository.ZipCode.Trim(),
                        Phone1 = repository.Phone1.Trim(),
                        Phone2 = repository.Phone2.Trim(),
                        Email1 = repository.Email.Trim(),
                        Url1 = repository.HomePage.Trim()
                    }
                };

                // The note is appended only when AddrNotes has any characters.
                if (repository.AddrNotes.Length > 0)
                    REPO.AddNote(repository.AddrNotes.Trim(), "");

                //Clear the values for the next save point...
                repository = new CRepository();
            }
            return tIDAR;
        } // End of ExportRepository Method...

        #endregion
		
		#region Export - Source

        /// <summary>
        /// Unlike the repository overload, this one also calls WriteGEDCOM on GEDFile after adding
        /// the record, so the file is written on every source export.
        /// </summary>
        public override long ExportSource(CSyncExport SyncExport)
        {
            cGedcomSourceRecord SOUR = null;
            long tIDSR = ExportSource(SyncExport, ref SOUR);
            GEDFile.AddSourRecord(SOUR);
            WriteGEDCOM(GEDFile, "");
            return tIDSR;
        } // End of ExportSource Method...

        public virtual long ExportSource(CSyncExport SyncExport, ref cGedcomSourceRecord SOUR)
        {
            long tIDSR = -1L;

            CSource source = SyncExport.Source;

            if (SyncExport.IncSource)
            {
                // A new ID is allocated when the source has no ExternalID or external sources are
                // not in use. With MaxSourXREF 100 and an offset moving from 4 to 5, the ID is 105
                // and the xref "S105", and 105 is written back to source.ExternalID. Otherwise
                // ExternalSource.ExternalID is used as it is.
                if (string.IsNullOrEmpty(TextUtils.ObjectToString(source.ExternalID)) || !SyncExport.UseExternalSource)
                {
                    MaxSourXREFOffset++;

                    tIDSR = (MaxSourXREF + MaxSourXREFOffset);

                    source.ExternalID = tIDSR;
                }
                else
                    // External means use the selected column values...
                    tIDSR = SyncExport.ExternalSource.ExternalID;

                // Use the tag "S" for GEDCOM compliant - "C&S" an internal reference...
                string tEXID = "S" + TextUtils.ObjectToString(tIDSR);

                // These values are passed to the source record constructor in this order: tAuthor,
                // SourceTitle, SourceLabel, tPublisher, FilingRef.
                string SORPUBL = source.tAuthor;
                string SORTITL = source.SourceTitle;
                string SORLABL = source.SourceLabel;
                string SORPUBR = source.tPublisher;
                string SORREFR = source.FilingRef;

                //Print a Debug message here, if DocumentExportInProgress == true
                if (mbDocumentExportInProgress)
                {
                    LogUtil.XLog(string.Format("Source added as: {0} -- {1}", tEXID, SORLABL), ELogPriority.Information);
                }

                SOUR = new cGedcomSourceRecord(0, tEXID, SORPUBL, SORTITL, SORLABL, SORPUBR, SORREFR, "");

                // A repository citation is added only for a positive IDAR, pointing at "R" plus
                // that ID and carrying the call number.
                if (source.IDAR > 0)
                    SOUR.AddRepositoryCitation("R" + source.IDAR, source.SrcCallNum, "");

                // Source media follow the same include check and path joining as person media, but
                // read from SyncExport.SourceMedia.
                if (SyncExport.IncSourceMedia)
                {
                    foreach (MediaRecModel thisMedia in SyncExport.SourceMedia)
                    {
                        if (thisMedia.Include)
                        {

                            string pPath = thisMedia.FilePath.Trim();
                            pPath = (pPath.Length == 0 ? thisMedia.FileName.Trim() : pPath + @"\" + thisMedia.FileName.Trim());

                            string pTitle = thisMedia.Caption.Trim();

                            ExportSourceMedia(ref SOUR, pTitle, pPath, thisMedia.FileRef.Trim());

                        }
                    }
                }

                // NOTE is last on the SOURCE clause...
                if (source.SrcNote.Trim().Length > 0)
                {
                    SOUR.AddNote(source.SrcNote.Trim(), "");
                }
            }

            // Returns -1 and leaves SOUR as passed in when IncSource is false.
            return tIDSR;
        } // End of ExportSource Method...

        
        protected virtual void ExportSourceMedia(ref cGedcomSourceRecord pSource, string pTitle, string pFilename, string pFilingRef)
        {
            // Uses the same choice as ExportPersonMedia: an OBJE xref when object references are
            // on, otherwise an inline link with the path processed by the media service.
            if (UseObjectReferences)
            {
                string pOBJE = GetOBJEXREF(pTitle, pFilename, pFilingRef).ToString();
                pSource.AddMultimediaLink(pOBJE);
            }
            else
                pSource.AddMultimediaLink("", pTitle, 
                    _parentService.GetCurrentFenvalixDataService().MediaService().ProcessMediaExport(pFilename), 
                    pFilingRef);
        }
        
        #endregion
    } // End of cGEDCOMDataAccess Class
} // End of namespace Fenvalix.DataService
