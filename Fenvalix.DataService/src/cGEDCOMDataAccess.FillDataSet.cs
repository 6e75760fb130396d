/*
 * Reads a GEDCOM file, which the reader exposes as XML, in one forward pass and loads its records
 * into the dataset that ConstructDataSet builds. iLevel tracks nesting depth: it rises after each
 * start element is handled and falls at each end element, so a top-level record is seen at -1 and
 * its direct children at 0. When a top-level element starts, its name sets one record flag and
 * resets the working object for that kind; child elements then fill the object, and children of an
 * open SOUR or OBJE sub-structure go to HandleSourOrObje instead. When the depth returns to -1 the
 * record goes to its Process method and the per-record lists and levels are cleared. After the
 * whole file is read, a primary key is set on tblPeople and ProcessAccumulatedLists and then
 * ProcessMarriages run.
 */
using Fenvalix.Common;
using DevExpress.Mvvm;
using System.Collections.Generic;
using System.Data;
using System;
using System.Linq;
using System.Xml;

namespace Fenvalix.DataService
{
    #region GEDCOM Parsing Methodology
    // GEDCOM data fields are parsed thorugh a flat-file reader versus an object-property reader to reduce memory overhead.  
    // Rather than having an object where all the properties are fully initialized, the flat file reader is more memory efficient.

    // As you parse through the GEDCOM file, you collect elements/values.  When you hit a sub-element, add it to your list of 
    // elements.  When you hit the end point, you process the accumulated values.  For example, an individual GEDCOM record with 
    // a single source would have:

    // Element Name, value
    // 0 of individual record (@I3969@) = INDI, no value
    // 1 of name = NAME, xxxx
    // 2 of status = SOUR with an idref = Ssss, no value
    #endregion

    public partial class cGEDCOMDataAccess : cBaseDataAccess, IExtDataAccess
    {
        /// <summary>
        /// Returns true when the dataset was built: empty when there is no file path, or filled
        /// from the file. Returns false on a header that failed, a missing reader, an object
        /// reference that is not numeric, a top-level OBJE without an ID, or any exception.
        /// Exceptions are logged and shown to the user before false is returned. All parse state
        /// lives in locals and fields reset at the top, so each call starts from a clean slate
        /// apart from the header, the reader and the object prefix character.
        /// </summary>
        public override Boolean FillDTMgrDataSet()
        {
            //Reset Variables
            mMaxIndixref = 0;
            // The highest numeric ID seen for each record type, and its offset, are zeroed so
            // values from an earlier load do not carry into this one.
            mMaxIndixrefOffset = 0;
            mMaxSOURxref = 0;
            mMaxSOURxrefOffset = 0;
            mMaxREPOxref = 0;
            mMaxREPOxrefOffset = 0;
            mMaxFAMxref = 0;
            mMaxFAMxrefOffset = 0;
            mMaxOBJExref = 0;
            mMaxOBJExrefOffset = 0;

            // New maps per record type from the GEDCOM string ID to a long replace the old
            // instances, so no mapping from an earlier call survives.
            dictINDIxref = new Dictionary<string, long>();
            dictREPOxref = new Dictionary<string, long>();
            dictSOURxref = new Dictionary<string, long>();
            dictOBJExref = new Dictionary<string, long>();
            dictFAMxref = new Dictionary<string, long>();

            // A new cGEDFile replaces any earlier one before parsing starts.
            GEDFile = new cGEDFile();

            // Append mode starts off and is switched on below only when export-only mode continues
            // with a reader.
            InAppendMode = false;

            // With no file path there is nothing to read, so only the schema is built, the export
            // count is zeroed and success is returned. The header check and the reader are never
            // touched on this path.
            if (string.IsNullOrEmpty(this.FilePath))
            {
                //Create DataSet Schema with Sample GEDCOM Collection
                ConstructDataSet();
                PeopleExportedCount = 0;
                return true;
            }

            // In export-only mode an existing reader is kept so parsing continues from where it
            // stopped; the file is opened only when no reader exists yet.
            if (this.ExportOnlyMode)
            {
                //Continue processing from where we left off.
                if (this.gedcomReader == null)
                {
                    this.Open(FilePath);    // Opens GEDCOM file.
                }
                InAppendMode = true;
            }

            // The export count is zeroed only for a fresh run. In append mode it keeps its earlier
            // value until it is recomputed from tblPeople after parsing.
            if (!InAppendMode)
            {
                //New Export, start processing file form the beginning.
                PeopleExportedCount = 0;
            }

            // The header is built from the file only when none is loaded yet, so a resumed export
            // reuses the header from the earlier call.
            if (ExistingHeader == null)
            {
                ExistingHeader = new cGEDHeader(FilePath);
            }

            // A header that failed stops the load before any record is read. The error goes
            // through the dialog service and the method returns false.
            if (!ExistingHeader.HeaderSuccessful)
            {
                _dialogService.ShowErrorMessage("Unable to process GEDCOM file.  Invalid format.", "Error Reading GEDCOM file.");

                return false;
            }

            // Depth of the current element relative to a top-level record: -1 between records and
            // 0 for a record's direct children. Example: for INDI containing BIRT containing DATE,
            // INDI is read at -1, BIRT at 0 and DATE at 1.
            Int32 iLevel = -1;

            // One working object per record kind is reused for every record of that kind.
            // Individuals, families and repositories are reset field by field when the next record
            // of their kind starts. Notes get a new object after each is processed.
            INDI oIndividual = new INDI();
            FAM oFamily = new FAM();
            REPO oRepo = new REPO();
            NOTE oNote = new NOTE();

            #region bool Flags
            // UID starts empty and AcceptName true so the first individual is read the same way as
            // later ones, whose state is reset when the previous INDI closes.
            oIndividual.UID = "";
            oIndividual.AcceptName = true;
            // The record flags are set only by the major breakout, which runs only when none of
            // them is set, and each is cleared when its record closes, so at most one is true at a
            // time. bIsGarbage marks an unrecognised record so that its end is handled like the
            // others.
            Boolean bIsIndi = false;
            Boolean bIsFam = false;
            Boolean bIsSour = false;
            Boolean bIsRepo = false;
            Boolean bIsHeader = false;
            // bParsingHeader is true from a header SOUR until the next CHAR or GEDC. NAME and VERS
            // read inside that span are taken as the sending program's name and version.
            Boolean bParsingHeader = false;
            Boolean bIsObje = false;
            Boolean bIsNote = false;
            Boolean bIsGarbage = false;
            // Counter that makes labels unique for elements without values; it keeps growing over
            // the whole file and is never reset within a call.
            Int32 iNameCount = 0;
            #endregion

            #region Major Level Variables
            // A level of -1 means no SOUR, OBJE or NOTE sub-structure is open. A value n means the
            // structure's children are read at depth n. Example: a SOUR read at level 0 under an
            // INDI sets iSourLevel to 1.
            iSourLevel = -1;
            iObjeLevel = -1;
            // iNoteLevel is local because only top-level NOTE records use it; the source and
            // object levels are fields that HandleSourOrObje also works with.
            Int32 iNoteLevel = -1;
            iEmbeddedSourLevel = -1;
            iEmbeddedObjeLevel = -1;
            // The struct indices point at the current entry of SourceStructs or ObjectStructs and
            // are null while none is open.
            objeStructIdx = null;
            objeEmbeddedStructIdx = null;
            sourStructIdx = null;
            sourEmbeddedStructIdx = null;
            // These lists collect the sub-structures of the current record and are emptied when it
            // closes. The Accum lists and NoteRecords are not cleared per record in this method,
            // so their entries span the whole file.
            Indivs = new List<SharedLink>();
            SourceStructs = new List<SOUR>();
            ObjectStructs = new List<OBJE>();
            EmbdSourceStructs = new List<SOUR>();
            EmbdObjectStructs = new List<OBJE>();
            AccumSourceStructs = new List<SOUR>();
            AccumObjectStructs = new List<OBJE>();
            AccumNoteLinks = new List<NoteLink>();
            NoteRecords = new List<NOTE>();
            #endregion

            // Ten depth labels are cleared. LastLevelName holds one label per nesting depth and
            // supplies the parent name for SOUR, OBJE and _SHAR entries.
            for (Int32 i = 0; i < 10; i++)
            {
                LastLevelName[i] = string.Empty;
            }

            //Create DataSet Schema
            ConstructDataSet();

            try
            {
                // With no reader nothing can be parsed, and the else branch returns false.
                if (this.gedcomReader != null)
                {
                    // Each Read yields one node. Only the root element, element starts and element
                    // ends change state; text, comments and other node types fall through all
                    // branches.
                    while (this.gedcomReader.Read())
                    {
                        // The root GEDCOM element, at its start or its end, pins the depth at -1
                        // and skips the increment at the bottom, so top-level records are read at
                        // -1 and not 0.
                        if (this.gedcomReader.Name == "GEDCOM") { iLevel = -1; }

                        else if (this.gedcomReader.NodeType == XmlNodeType.EndElement)
                        {
                            #region Process Attribute Records, check levels.
                            // Closing an element steps back one level before the checks, so iLevel
                            // now equals the depth at which the closing element started.
                            iLevel -= 1;

                            // A sub-structure closes once the depth drops below the level of its
                            // children. Example: a SOUR read at 0 sets iSourLevel to 1, and iLevel
                            // becomes 1. A child DATE raises it to 2, and its end brings it back
                            // to 1, so the source is still open. The end of SOUR brings it to 0,
                            // which is below 1, so iSourLevel becomes -1.
                            if (iLevel < iSourLevel) { iSourLevel = -1; }
                            if (iLevel < iEmbeddedSourLevel) { iEmbeddedSourLevel = -1; }
                            
                            if (iLevel < iObjeLevel) { iObjeLevel = -1; }
                            if (iLevel < iNoteLevel) { iNoteLevel = -1; }
                            if (iLevel < iEmbeddedObjeLevel) { iEmbeddedObjeLevel = -1; }
                            #endregion

                            #region If Level is back to Head Node, Process Accumulated Values
                            // A depth of -1 means a top-level record has just closed, so its
                            // accumulated values go to the processor for its kind.
                            if (iLevel == -1)
                            {
                                // Closing the header only leaves header mode; its values stay in
                                // the sHeader and sSource fields and are not written here.
                                if (bIsHeader)
                                {
                                    bIsHeader = false;
                                    bParsingHeader = false;
                                }
                                else if (bIsIndi)
                                {
                                    // ProcessINDI receives the shared working object, which is
                                    // cleared only when the next INDI starts.
                                    this.ProcessINDI(oIndividual);
                                    bIsIndi = false;
                                    oIndividual.AcceptName = true; //Reset to true at end of each individual record parsing
                                }
                                else if (bIsFam)
                                {
                                    this.ProcessFAM(oFamily);
                                    bIsFam = false;
                                }
                                else if (bIsSour)
                                {
                                    // A top-level source sets sourStructIdx to 0 when it starts,
                                    // and GetValueOrDefault turns a null index into 0, so slot 0
                                    // of SourceStructs is what gets processed.
                                    this.ProcessSOUR(SourceStructs[sourStructIdx.GetValueOrDefault()]);
                                    bIsSour = false;
                                }
                                else if (bIsRepo)
                                {
                                    this.ProcessREPO(oRepo);
                                    bIsRepo = false;
                                }
                                else if (bIsObje)
                                {
                                    // A top-level object record starts with objeStructIdx at 0 and
                                    // its own entry in slot 0, so that entry is what gets
                                    // processed.
                                    this.ProcessOBJE(ObjectStructs[objeStructIdx.GetValueOrDefault()]);
                                    bIsObje = false;
                                }
                                else if (bIsNote)
                                {
                                    // The note gets a new object once it is processed, so the next
                                    // note starts from empty text and ID.
                                    this.ProcessNOTE(oNote);
                                    oNote = new NOTE();
                                    bIsNote = false;
                                }
                                else if (bIsGarbage)
                                {
                                    bIsGarbage = false;    //Reset Garbage Trashman value at the end of the node.
                                }

                                // Per-record state is cleared so nothing leaks into the next
                                // record. Indivs gets a new list instead of Clear, so a reference
                                // to the old list taken while processing keeps its entries.
                                Indivs = new List<SharedLink>();
                                SourceStructs.Clear();
                                ObjectStructs.Clear();
                                EmbdSourceStructs.Clear();
                                EmbdObjectStructs.Clear();
                                iSourLevel = -1;
                                iObjeLevel = -1;
                                iNoteLevel = -1;
                                iEmbeddedObjeLevel = -1;
                                iEmbeddedSourLevel = -1;
                                objeStructIdx = null;
                                objeEmbeddedStructIdx = null;
                                sourStructIdx = null;
                                sourEmbeddedStructIdx = null;
                            }
                            #endregion
                        }
                        else if (this.gedcomReader.NodeType == XmlNodeType.Element)
                        {
                            // All attribute values are joined in order with " | " between them,
                            // and that string is the element's value for every handler below.
                            // Example: two attributes a and b give "a | b", one attribute a gives
                            // "a", and none gives an empty string.
                            String sElementName = this.gedcomReader.Name;
                            //Grab Attributes - copy them 
                            string sAttributes = "";

                            for (Int32 i = 0; i <= this.gedcomReader.AttributeCount - 1; i++)
                            {
                                sAttributes += this.gedcomReader.GetAttribute(i);
                                // The separator is appended after every value except the last, so
                                // the string never ends in a separator.
                                if (i < this.gedcomReader.AttributeCount - 1 && this.gedcomReader.AttributeCount > 1)
                                {
                                    sAttributes += " | ";
                                }
                            }

                            #region LastLevelName Array
                            // The element's label is stored one slot past the current depth, so
                            // its children find it at LastLevelName[iLevel]. It is recorded only
                            // while iLevel is below 10.
                            if (iLevel < 10)
                            {
                                // An element without values gets the running counter so repeated
                                // tags stay distinct, while an element with values uses the joined
                                // value. Example: the fifth valueless element, a BIRT, is labelled
                                // BIRT5, and a SOUR with value S12 is labelled SOURS12.
                                if (string.IsNullOrEmpty(sAttributes))
                                {
                                    iNameCount += 1;
                                    LastLevelName[iLevel + 1] = sElementName + iNameCount;
                                }
                                else
                                {
                                    LastLevelName[iLevel + 1] = sElementName + sAttributes;
                                }
                            }
                            #endregion

                            // Header tags are upper-cased before matching, so header names match
                            // whatever their case, while the record blocks below compare names
                            // exactly.
                            if (bIsHeader)
                            {
                                #region Parsing Header Mode
                                String str = sElementName.ToUpper();
                    
                                if (str != null)
                                {
                                    switch (str)
                                    {
                                        case "CHAR":
                                            // CHAR ends the sending-program span, so a later NAME
                                            // or VERS in the header is not taken as the program's.
                                            sHeaderCHAR = sAttributes;
                                            bParsingHeader = false;
                                            break;

                                        case "DEST":
                                            sHeaderDEST = sAttributes;
                                            break;

                                        case "DATE":
                                            sHeaderDATE = sAttributes;
                                            break;

                                        case "FORM":
                                            sHeaderFORM = sAttributes;
                                            break;

                                        case "GEDC":
                                            // GEDC also ends the span, so the VERS inside GEDC,
                                            // which gives the GEDCOM version, is not stored as the
                                            // program version.
                                            bParsingHeader = false;
                                            break;

                                        case "NAME":
                                            // A NAME is stored as the source program name only
                                            // inside the span that follows a header SOUR.
                                            if (bParsingHeader) { sSourceName = sAttributes; }
                                            break;

                                        // A header SOUR records the sending program and opens the
                                        // span. A value equal to FTM, compared after upper-casing,
                                        // switches the interface type to the FTM GEDCOM variant.
                                        case "SOUR":
                                            sHeaderSOUR = sAttributes;
                                            bParsingHeader = true; //Set Flag

                                            if (sHeaderSOUR.ToUpper() == "FTM") 
                                            {
                                                this.ExtFileType = Common.EFileInterfaceType.FTMGEDCOM;
                                            }
                                            break;

                                        case "VERS":
                                            if (bParsingHeader) { sSourceVers = sAttributes; }
                                            break;

                                        case "_USED":
                                            // The _USED value is kept unchanged in
                                            // FamHist_HeaderUsed.
                                            FamHist_HeaderUsed = sAttributes;
                                            break;

                                        default :
                                            break;
                                    }
                                }

                                #endregion
                            }
                            else if (bIsIndi)
                            {
                                #region Processing INDI Block
                                // While a SOUR or OBJE under the individual is open, each child
                                // element goes to HandleSourOrObje, so tags such as DATE, NOTE or
                                // PLAC inside a citation never touch the individual's own fields.
                                if (iSourLevel > -1 || iObjeLevel > -1)
                                {
                                    this.HandleSourOrObje(sElementName, sAttributes, iLevel);
                                }
                                else
                                {
                                    switch (sElementName)
                                    {
                                        // Most cases keep only the first value seen for a field
                                        // and clear NFlag and EFlag, so a following CONT, CONC or
                                        // TYPE no longer extends an earlier NOTE or EVEN.
                                        case "ALIA":

                                            if (string.IsNullOrEmpty(oIndividual.ALIA))
                                            {
                                                oIndividual.ALIA = sAttributes;
                                            }

                                            oIndividual.NFlag = false;
                                            oIndividual.EFlag = false;
                                            break;

                                        // BIRT and DEAT choose which event the following DATE and
                                        // PLAC belong to; setting one clears the other, so at most
                                        // one event is open.
                                        case "BIRT":

                                            oIndividual.BIRTFLAG = true;
                                            oIndividual.DEATFLAG = false;
                                            oIndividual.NFlag = false;
                                            oIndividual.EFlag = false;
                                            break;
                                        case "DEAT":

                                            oIndividual.BIRTFLAG = false;
                                            oIndividual.DEATFLAG = true;
                                            oIndividual.NFlag = false;
                                            oIndividual.EFlag = false;
                                            break;

                                        // A DATE is stored only while a birth or death is open,
                                        // and only if that event has no date yet, so the first
                                        // birth date and first death date win. Dates of other
                                        // events are dropped because both flags are false.
                                        case "DATE":

                                            if (oIndividual.BIRTFLAG)
                                            {
                                                if (string.IsNullOrEmpty(oIndividual.BIRIDATE))
                                                {
                                                    oIndividual.BIRIDATE = sAttributes;
                                                }
                                            }
                                            else if (oIndividual.DEATFLAG)
                                            {
                                                if (string.IsNullOrEmpty(oIndividual.DEATDATE))
                                                {
                                                    oIndividual.DEATDATE = sAttributes;
                                                }
                                            }

                                            oIndividual.NFlag = false;
                                            oIndividual.EFlag = false;
                                            break;
                                        
                                        // PLAC follows the same first-wins rule as DATE for the
                                        // open birth or death event.
                                        case "PLAC":
                                            if (oIndividual.BIRTFLAG)
                                            {
                                                if (string.IsNullOrEmpty(oIndividual.BIRIPLAC))
                                                {
                                                    oIndividual.BIRIPLAC = sAttributes;
                                                }
                                            }
                                            else if (oIndividual.DEATFLAG)
                                            {
                                                if (string.IsNullOrEmpty(oIndividual.DEATPLAC))
                                                {
                                                    oIndividual.DEATPLAC = sAttributes;
                                                }
                                            }

                                            oIndividual.NFlag = false;
                                            oIndividual.EFlag = false;
                                            break;

                                        // SEX, REFN, AFN and _FSFTID each keep the first value and
                                        // ignore repeats.
                                        case "SEX":

                                            if (string.IsNullOrEmpty(oIndividual.SEX))
                                            {
                                                oIndividual.SEX = sAttributes;
                                            }
                                            
                                            oIndividual.NFlag = false;
                                            oIndividual.EFlag = false;
                                            break;

                                        case "REFN":

                                            if (string.IsNullOrEmpty(oIndividual.REFN))
                                            {
                                                oIndividual.REFN = sAttributes;
                                            }

                                            oIndividual.NFlag = false;
                                            oIndividual.EFlag = false;
                                            break;
                                        case "AFN":
                                            if (string.IsNullOrEmpty(oIndividual.AFN))
                                            {
                                                oIndividual.AFN = sAttributes;
                                            }

                                            oIndividual.NFlag = false;
                                            oIndividual.EFlag = false;
                                            break;

                                        case "_FSFTID":
                                            if (string.IsNullOrEmpty(oIndividual.FSFTID))
                                            {
                                                oIndividual.FSFTID = sAttributes;
                                            }

                                            oIndividual.NFlag = false;
                                            oIndividual.EFlag = false;
                                            break;

                                        // UID values pile up: hyphens are removed and each further
                                        // value is appended after " | ". INDI sets UID from the
                                        // record's first attribute, so for a record with an ID
                                        // every _UID is appended. Example: record I1 with _UID
                                        // 12-34 gives "I1 | 1234".
                                        case "_UID":

                                            if (string.IsNullOrEmpty(oIndividual.UID))
                                            {
                                                oIndividual.UID = sAttributes.Replace("-", "");
                                            }
                                            else
                                            {
                                                oIndividual.UID = oIndividual.UID + " | " + sAttributes.Replace("-", "");
                                            }
                                            oIndividual.NFlag = false;
                                            oIndividual.EFlag = false;
                                            break;

                                        case "_SHAR":
                                            if (sAttributes.StartsWith("I"))
                                            {
                                                Indivs.Add(new SharedLink { INDIXREF = sAttributes, SOURXREF = LastLevelName[iLevel] });
                                            }
                                            
                                            oIndividual.NFlag = false;
                                            oIndividual.EFlag = false;
                                            break;

                                        // Only the first NAME directly under the individual is
                                        // accepted, because AcceptName is true only while Name is
                                        // still empty. Accepting a name also clears the birth and
                                        // death flags. AcceptName then gates GIVN, SURN, NPFX and
                                        // NSFX, so the parts of a second NAME are ignored. A NAME
                                        // at a deeper level leaves AcceptName unchanged.
                                        case "NAME":

                                            if (iLevel == 0)
                                            {
                                                oIndividual.AcceptName = string.IsNullOrEmpty(oIndividual.Name);

                                                if (oIndividual.AcceptName)
                                                {
                                                    oIndividual.Name = sAttributes;
                                                    oIndividual.BIRTFLAG = false;
                                                    oIndividual.DEATFLAG = false;
                                                }
                                            }

                                            oIndividual.NFlag = false;
                                            oIndividual.EFlag = false;
                                            break;

                                        // A name part is taken only while the current NAME was
                                        // accepted, and only the first of each part is kept.
                                        case "GIVN":

                                            if (oIndividual.AcceptName)
                                            {
                                                if (string.IsNullOrEmpty(oIndividual.GIVN))
                                                {
                                                    oIndividual.GIVN = sAttributes;
                                                }
                                            }

                                            oIndividual.EFlag = false;
                                            oIndividual.NFlag = false;
                                            break;

                                        case "SURN":

                                            if (oIndividual.AcceptName)
                                            {
                                                if (string.IsNullOrEmpty(oIndividual.SURN))
                                                {
                                                    oIndividual.SURN = sAttributes;
                                                }
                                            }

                                            oIndividual.NFlag = false;
                                            oIndividual.EFlag = false;
                                            break;

                                        case "NPFX":

                                            if (oIndividual.AcceptName)
                                            {
                                                if (string.IsNullOrEmpty(oIndividual.NPFX))
                                                {
                                                    oIndividual.NPFX = sAttributes;
                                                }
                                            }

                                            oIndividual.NFlag = false;
                                            oIndividual.EFlag = false;
                                            break;

                                        case "NSFX":

                                            if (oIndividual.AcceptName)
                                            {
                                                if (string.IsNullOrEmpty(oIndividual.NSFX))
                                                {
                                                    oIndividual.NSFX = sAttributes;
                                                }
                                            }

                                            oIndividual.NFlag = false;
                                            oIndividual.EFlag = false;
                                            break;

                                        // NICK is not gated by AcceptName, so the first nickname
                                        // under any NAME is kept.
                                        case "NICK":

                                            if (string.IsNullOrEmpty(oIndividual.NICK))
                                            {
                                                oIndividual.NICK = sAttributes;
                                            }

                                            oIndividual.NFlag = false;
                                            oIndividual.EFlag = false;
                                            break;

                                        // A citation opens a source sub-structure whose children,
                                        // read at iLevel + 1, go to HandleSourOrObje until it
                                        // closes. Without an idref it gets a negative XREF from
                                        // the list size. Example: with two citations already
                                        // listed the XREF is "-3". sourStructIdx is the count
                                        // before Add, which is the new entry's index.
                                        case "SOUR":

                                            iSourLevel = iLevel + 1; //Flag Level for Source Datam as it appears more than once.
                                            iObjeLevel = -1;

                                            String sourIdref = this.gedcomReader.GetAttribute("idref");
                                            if (string.IsNullOrEmpty(sourIdref)) { sourIdref = ((SourceStructs.Count + 1) * -1).ToString(); }
                                            
                                            sourStructIdx = SourceStructs.Count; //increment for array, indicates current record.

                                            // ParentName is the label of the element that holds
                                            // the citation, taken from the depth slot set when
                                            // that element started.
                                            SourceStructs.Add(new SOUR { XREF = sourIdref, ParentName = LastLevelName[iLevel] });

                                            oIndividual.NFlag = false;
                                            oIndividual.EFlag = false;
                                            break;
                                        // An object link opens an object sub-structure. A leading
                                        // letter of the idref is kept in OBJExrefChar and removed,
                                        // and the rest must parse as Int64. Example: O15 gives
                                        // prefix O, XrefID 15 and XREF O15. With no idref and one
                                        // object already listed, XrefID is -2 and the XREF is the
                                        // prefix followed by -2.
                                        case "OBJE":

                                            iSourLevel = -1;
                                            iObjeLevel = iLevel + 1; //Flag Level for Source Datam
                                            String objeID = this.gedcomReader.GetAttribute("idref") ?? string.Empty;
                                            String objID = objeID;
                                            Int64 lObjeXrefID = 0;

                                            if (string.IsNullOrEmpty(objID))
                                            {
                                                lObjeXrefID = ((ObjectStructs.Count + 1) * -1);
                                            }
                                            else
                                            {

                                                // OBJExrefChar is a field, so the last prefix seen
                                                // carries into later objects, including those with
                                                // no idref or no letter of their own.
                                                if (!string.IsNullOrEmpty(objID) && Char.IsLetter(objID.ToCharArray()[0]))
                                                {
                                                    OBJExrefChar = objID.Substring(0, 1);
                                                }

                                                // Replace removes every occurrence of the prefix. A
                                                // remainder that is not a number logs a warning and
                                                // ends the whole load with false.
                                                if (!Int64.TryParse(objID.Replace(OBJExrefChar, string.Empty), out lObjeXrefID))
                                                {
                                                    //Error
                                                    Messenger.Default.Send(
                                                new ImportExportLogMessage
                                                {
                                                    Priority = Common.ELogPriority.Warning,
                                                    Description = "Error reading GEDCOM.  Invalid object reference.",
                                                    TechInfo = String.Format("OBJE Record; objID: {0}", objID),
                                                    exception = new System.Exception(),
                                                    TransferMode = Common.EDataTransferType.Import
                                                }
                                                );
                                                    return false;
                                                }
                                            }

                                            // The XREF is rebuilt from the prefix and the parsed
                                            // number, so leading zeros are dropped. Example: O007
                                            // becomes O7.
                                            String objeRef = OBJExrefChar + lObjeXrefID.ToString();

                                            objeStructIdx = ObjectStructs.Count; // increment for array, indicates current record.

                                            ObjectStructs.Add(new OBJE
                                            {
                                                XREF = objeRef,
                                                XrefID = lObjeXrefID,
                                                ParentName = LastLevelName[iLevel],
                                                ParentID = oIndividual.XREF
                                            });

                                            oIndividual.NFlag = false;
                                            oIndividual.EFlag = false;
                                            break;

                                        // Only a NOTE directly under the individual is used. With
                                        // an idref it becomes a NoteLink owned by this individual
                                        // with type I. Otherwise its text replaces NOTE and NFlag
                                        // lets the following CONT and CONC lines extend it.
                                        case "NOTE":

                                            if (iLevel == 0)
                                            {
                                                String idref = this.gedcomReader.GetAttribute("idref");

                                                if (!string.IsNullOrEmpty(idref))
                                                {
                                                    NoteLink newLink = new NoteLink { NoteID = idref, OwnerID = oIndividual.XREF, OwnerType = "I" };

                                                    AccumNoteLinks.Add(newLink);
                                                }
                                                else
                                                {
                                                    oIndividual.NOTE = sAttributes;
                                                    oIndividual.NFlag = true;
                                                }
                                            }

                                            break;

                                        // CONT adds a line break before its text and CONC joins
                                        // its text directly, but only while NFlag is set by an
                                        // inline NOTE. Most other tags clear NFlag, which ends the
                                        // note. Example: NOTE "Born", CONC " here", CONT "Moved"
                                        // gives "Born here", a line break, then "Moved".
                                        case "CONT":

                                            if (oIndividual.NFlag)
                                            {
                                                oIndividual.NOTE = oIndividual.NOTE + Environment.NewLine + sAttributes;
                                            }

                                            break;

                                        case "CONC":

                                            if (oIndividual.NFlag)
                                            {
                                                oIndividual.NOTE = oIndividual.NOTE + sAttributes;
                                            }

                                            break;

                                        // EVEN stores its value and sets EFlag so that a following
                                        // TYPE can say what the value stands for.
                                        case "EVEN":
                                            oIndividual.EValue = sAttributes;
                                            oIndividual.EFlag = true;
                                            oIndividual.NFlag = false;
                                            break;
                                        // A TYPE of _FSFTID or _UID turns the pending EVEN value
                                        // into FSFTID or an extra UID, with the same first-wins
                                        // and append rules as the direct tags. Example: EVEN 12-34
                                        // followed by TYPE _UID appends 1234 to UID. Other TYPE
                                        // values are ignored.
                                        case "TYPE":

                                            if (oIndividual.EFlag)
                                            {
                                                switch (sAttributes)
                                                {
                                                    case "_FSFTID":
                                                        if (string.IsNullOrEmpty(oIndividual.FSFTID))
                                                        {
                                                            oIndividual.FSFTID = oIndividual.EValue;
                                                        } break;

                                                    case "_UID":
                                                        if (string.IsNullOrEmpty(oIndividual.UID))
                                                        {
                                                            oIndividual.UID = oIndividual.EValue.Replace("-", "");
                                                        }
                                                        else
                                                        {
                                                            oIndividual.UID = oIndividual.UID + " | " + oIndividual.EValue.Replace("-", "");
                                                        } break;

                                                    default:
                                                        break;
                                                }
                                            }

                                            oIndividual.NFlag = false;
                                            break;

                                        // Any other tag read at level 0 starts a fact this block
                                        // does not handle. Birth, death and note state are closed
                                        // so its DATE, PLAC or CONT lines are not taken for them.
                                        // Unknown tags at deeper levels leave the flags unchanged.
                                        default:
                                            //Exceeded Breakpoint for Individual
                                            if (iLevel == 0) // Reset Flags; #39 issue remediation.
                                            {
                                                oIndividual.BIRTFLAG = false;
                                                oIndividual.DEATFLAG = false;
                                                oIndividual.NFlag = false;
                                            }

                                            if (iLevel < iSourLevel) { iSourLevel = -1; }
                                            if (iLevel < iObjeLevel) { iObjeLevel = -1; }
                                            break;

                                    }
                                    // EValue is kept only while EFlag is set. Any element that
                                    // leaves EFlag false clears it, so a TYPE applies only to the
                                    // EVEN that came just before it.
                                    if (!oIndividual.EFlag) { oIndividual.EValue = ""; }
                                }
                                #endregion
                            }
                            else if (bIsFam)
                            {
                                #region Processing FAM Block
                                // While a citation or object link under the family is open, its
                                // children go to HandleSourOrObje and not to the family fields.
                                if (iSourLevel > -1 || iObjeLevel > -1)
                                {
                                    this.HandleSourOrObje(sElementName, sAttributes, iLevel);
                                }
                                else
                                {
                                    switch (sElementName)
                                    {
                                        // HUSB and WIFE fill their own slot first and spill into
                                        // the other when it is taken; a third partner is dropped.
                                        // Example: two HUSB tags give HUSBXREF from the first and
                                        // WIFEXREF from the second. Both tags also close the
                                        // marriage event.
                                        case "HUSB":

                                            oFamily.MARRFLAG = false;

                                            if (string.IsNullOrEmpty(oFamily.HUSBXREF))
                                            {
                                                oFamily.HUSBXREF = sAttributes;
                                            }
                                            else if (string.IsNullOrEmpty(oFamily.WIFEXREF))
                                            {
                                                oFamily.WIFEXREF = sAttributes;
                                            }
                                            break;

                                        case "WIFE":

                                            oFamily.MARRFLAG = false;
                                            if (string.IsNullOrEmpty(oFamily.WIFEXREF))
                                            {
                                                oFamily.WIFEXREF = sAttributes;
                                            }
                                            else if (string.IsNullOrEmpty(oFamily.HUSBXREF))
                                            {
                                                oFamily.HUSBXREF = sAttributes;
                                            }
                                            break;

                                        // MARR opens the marriage event so the following DATE and
                                        // PLAC are stored. HUSB, WIFE, CHIL and any unhandled
                                        // level-0 tag close it.
                                        case "MARR":

                                            oFamily.MARRFLAG = true;

                                            break;

                                        // Only the first marriage date and place are kept. DATE
                                        // and PLAC of other family events are dropped because
                                        // MARRFLAG is false for them.
                                        case "DATE":

                                            if (oFamily.MARRFLAG)
                                            {
                                                if (string.IsNullOrEmpty(oFamily.MARRDATE))
                                                {
                                                    oFamily.MARRDATE = sAttributes;
                                                }
                                            }

                                            break;

                                        case "PLAC":

                                            if (oFamily.MARRFLAG)
                                            {
                                                if (string.IsNullOrEmpty(oFamily.MARRLOC))
                                                {
                                                    oFamily.MARRLOC = sAttributes;
                                                }
                                            }

                                            break;

                                        case "CHIL":

                                            oFamily.MARRFLAG = false;
                                            // The child list is created on the first CHIL, and the
                                            // FAM start sets it back to null, so a family with no
                                            // children reaches ProcessFAM with a null list.
                                            if (oFamily.CHILXREF == null) { oFamily.CHILXREF = new List<String>(); }
                                            oFamily.CHILXREF.Add(sAttributes);

                                            break;

                                        // Same rule as for individual citations. Without an idref
                                        // the first citation in the family gets XREF "-1" and the
                                        // second "-2".
                                        case "SOUR":

                                            iSourLevel = iLevel + 1; //Flag Level for Source Datam

                                            iObjeLevel = -1;

                                            String sourID = this.gedcomReader.GetAttribute("idref");
                                            if (string.IsNullOrEmpty(sourID)) { sourID = ((SourceStructs.Count + 1) * -1).ToString(); }

                                            sourStructIdx = SourceStructs.Count;
                                            SourceStructs.Add(new SOUR
                                            {
                                                XREF = sourID,
                                                ParentName = LastLevelName[iLevel]
                                            });

                                            break;

                                        // Same ID derivation as for individual objects, with the
                                        // family's XREF as ParentID. Here the prefix is taken
                                        // before the empty test, which changes nothing because an
                                        // empty idref has no first letter to take.
                                        case "OBJE":

                                            iSourLevel = -1;
                                            iObjeLevel = iLevel + 1; //Flag Level for Source Datam

                                            String objID = this.gedcomReader.GetAttribute("idref") ?? string.Empty;
                                            
                                            String objeRef;

                                            if (!string.IsNullOrEmpty(objID) && Char.IsLetter(objID.ToCharArray()[0]))
                                            {
                                                OBJExrefChar = objID.Substring(0, 1);
                                            }

                                            Int64 lObjeXrefID = 0;
                                            if (string.IsNullOrEmpty(objID))
                                            {
                                                lObjeXrefID = ((ObjectStructs.Count + 1) * -1);
                                            }
                                            else
                                            {
                                                if (!Int64.TryParse(objID.Replace(OBJExrefChar, string.Empty), out lObjeXrefID))
                                                {
                                                    //Error
                                                    Messenger.Default.Send(
                                                new ImportExportLogMessage
                                                {
                                                    Priority = Common.ELogPriority.Warning,
                                                    Description = "Error reading GEDCOM.  Invalid object reference.",
                                                    TechInfo = String.Format("OBJE Record; objID: {0}", objID),
                                                    exception = new System.Exception(),
                                                    TransferMode = Common.EDataTransferType.Import
                                                }
                                                );
                                                    return false;
                                                }
                                            }
                                            
                                            objeRef = OBJExrefChar + lObjeXrefID.ToString(); //Reject non-integers as error in GEDCOM import;

                                            objeStructIdx = ObjectStructs.Count;

                                            ObjectStructs.Add(new OBJE
                                            {
                                                XREF = objeRef,
                                                XrefID = lObjeXrefID,
                                                ParentName = LastLevelName[iLevel],
                                                ParentID = oFamily.XREF
                                            });

                                            break;

                                        case "_SHAR":

                                            if (sAttributes.StartsWith("I"))
                                            {
                                                Indivs.Add(new SharedLink { INDIXREF = sAttributes, SOURXREF = LastLevelName[iLevel] });
                                            }

                                            break;

                                        // An unhandled level-0 tag, such as another family event,
                                        // closes the marriage event so its DATE and PLAC are not
                                        // taken as marriage data.
                                        default:
                                            //Exceeded Breakpoint for Family
                                            if (iLevel == 0)
                                            {
                                                oFamily.MARRFLAG = false;
                                            }

                                            break;
                                    }
                                }
                                #endregion
                            }
                            else if (bIsSour)
                            {
                                #region Processing SOUR Block
                                // The record start sets iSourLevel to 0, so the children of a
                                // top-level source go to HandleSourOrObje, which works on slot 0
                                // of SourceStructs; nothing is read here directly.
                                if (iSourLevel > -1 || iObjeLevel > -1)
                                {
                                    this.HandleSourOrObje(sElementName, sAttributes, iLevel);
                                }
                                #endregion
                            }
                            else if (bIsRepo)
                            {
                                #region Processing REPO Block
                                // A citation or object link inside the repository sends its
                                // children to HandleSourOrObje; all other children fill the
                                // repository fields.
                                if (iSourLevel > -1 || iObjeLevel > -1)
                                {
                                    this.HandleSourOrObje(sElementName, sAttributes, iLevel);
                                }
                                else
                                {

                                    #region Self Processing

                                    switch (sElementName)
                                    {


                                        // NAME overwrites any earlier value, so the last
                                        // repository name wins, unlike the first-wins rule for
                                        // individuals.
                                        case "NAME":

                                            oRepo.NAME = sAttributes;
                                            oRepo.NFlag = false;

                                            break;

                                        // The free-form ADDR text is kept in NOTE, separated from
                                        // any earlier note text by a blank line, and NFlag lets
                                        // its CONT and CONC lines extend it. Example: ADDR "Main
                                        // St" after note "Open daily" gives "Open daily", a blank
                                        // line, then "Main St".
                                        case "ADDR":

                                            if (string.IsNullOrEmpty(oRepo.NOTE))
                                            {
                                                oRepo.NOTE = sAttributes;
                                            }
                                            else
                                            {
                                                oRepo.NOTE = oRepo.NOTE + Environment.NewLine + Environment.NewLine + sAttributes;
                                            }

                                            oRepo.NFlag = true;
                                            break;

                                        // Each structured address part overwrites its earlier
                                        // value and ends any open note or address continuation.
                                        case "ADR1":
                                            oRepo.ADR1 = sAttributes;
                                            oRepo.NFlag = false;
                                            break;

                                        case "ADR2":
                                            oRepo.ADR2 = sAttributes;
                                            oRepo.NFlag = false;
                                            break;

                                        case "CITY":
                                            oRepo.CITY = sAttributes;
                                            oRepo.NFlag = false;
                                            break;

                                        case "POST":
                                            oRepo.POST = sAttributes;
                                            oRepo.NFlag = false;
                                            break;

                                        case "STAE":
                                            oRepo.STAE = sAttributes;
                                            oRepo.NFlag = false;
                                            break;

                                        case "CTRY":
                                            oRepo.CTRY = sAttributes;
                                            oRepo.NFlag = false;
                                            break;

                                        // Up to two phone numbers are kept and a third is dropped.
                                        // The slots are compared with string.Empty, the value they
                                        // get when the REPO starts.
                                        case "PHON":
                                            if (oRepo.PHON1 == string.Empty)
                                            {
                                                oRepo.PHON1 = sAttributes;
                                            }
                                            else if (oRepo.PHON2 == string.Empty)
                                            {
                                                oRepo.PHON2 = sAttributes;
                                            }

                                            oRepo.NFlag = false;
                                            break;

                                        // _URL and WWW both fill HOMEPAGE, so the last one seen
                                        // wins.
                                        case "_URL":
                                        case "WWW":
                                            oRepo.HOMEPAGE = sAttributes;
                                            oRepo.NFlag = false;
                                            break;

                                        case "EMAIL":
                                            oRepo.EMAIL = sAttributes;
                                            oRepo.NFlag = false;
                                            break;

                                        // A linked note becomes a NoteLink owned by the repository
                                        // with type R. Inline text is appended to NOTE after a
                                        // blank line, as ADDR is, and opens continuation.
                                        case "NOTE":

                                            String noteRef = this.gedcomReader.GetAttribute("idref");

                                            if (!string.IsNullOrEmpty(noteRef))
                                            {
                                                NoteLink newLink = new NoteLink { NoteID = noteRef, OwnerID = oRepo.XREF, OwnerType = "R" };
                                                AccumNoteLinks.Add(newLink);
                                            }
                                            else
                                            {
                                                if (string.IsNullOrEmpty(oRepo.NOTE))
                                                {
                                                    oRepo.NOTE = sAttributes;
                                                }
                                                else
                                                {
                                                    oRepo.NOTE = oRepo.NOTE + Environment.NewLine + Environment.NewLine + sAttributes;
                                                }

                                                oRepo.NFlag = true;
                                            }

                                            break;

                                        // CONT adds a line break and CONC joins directly, and only
                                        // while an ADDR or inline NOTE is being continued.
                                        case "CONT":
                                            if (oRepo.NFlag)
                                            {
                                                oRepo.NOTE = oRepo.NOTE + Environment.NewLine + sAttributes;
                                            }
                                            break;

                                        case "CONC":
                                            if (oRepo.NFlag)
                                            {
                                                oRepo.NOTE = oRepo.NOTE + sAttributes;
                                            }
                                            break;

                                        // An unhandled level-0 tag ends note continuation, so its
                                        // own CONT or CONC lines are not appended to the
                                        // repository note.
                                        default:
                                            //Exceeded Breakpoint for Repository
                                            if (iLevel == 0) {oRepo.NFlag = false;
                                            } //Reset Exclusive Tag Variables at the end of the root..

                                            break;
                                    }

                                    #endregion
                                }
                                #endregion
                            }
                            else if (bIsObje)
                            {
                                #region Processing OBJE Block
                                // The record start sets iObjeLevel to 0, so the children of a
                                // top-level object go to HandleSourOrObje, working on slot 0 of
                                // ObjectStructs.
                                if (iSourLevel > -1 || iObjeLevel > -1)
                                {
                                    this.HandleSourOrObje(sElementName, sAttributes, iLevel);
                                }
                                #endregion
                            }
                            else if (bIsNote)
                            {
                                #region Processing NOTE Block
                                // Continuation lines are taken only while the note level is open
                                // and the element is at or below it. iNoteLevel is 0 for a
                                // top-level note, so a child at level 0 passes because 0 + 1 > 0.
                                // The first other tag closes the note level, and any later CONT or
                                // CONC in the record is ignored.
                                if (iNoteLevel > -1 && iLevel + 1 > iNoteLevel)
                                {
                                    switch (sElementName)
                                    {
                                        case "CONC":
                                            oNote.Text = oNote.Text + sAttributes;
                                            break;
                                        case "CONT":
                                            oNote.Text = oNote.Text + Environment.NewLine + sAttributes;
                                            break;
                                        default:
                                            iNoteLevel = -1;
                                            break;
                                    }
                                }
                                #endregion
                            }
                            else
                            {
                                #region Processing Major Level Breakout
                                // A new record starts only for elements read at level -1. Children
                                // of an unrecognised record, or of a SOUR dropped for lacking an
                                // ID, arrive at deeper levels and are ignored.
                                if (!bIsGarbage && iLevel == -1)
                                {
                                    String str = this.gedcomReader.Name;
                        
                                    if (str != null)
                                    {
                                        switch (str)
                                        {
                                            // The family's XREF is its first attribute, or empty
                                            // if there is none. Every collected field and the
                                            // sub-structure levels are reset so nothing carries
                                            // over from the previous family.
                                            case "FAM":

                                                bIsFam = true;  
                                                oFamily.XREF = (this.gedcomReader.GetAttribute(0)) ?? "";
                                                oFamily.HUSBXREF = "";
                                                oFamily.WIFEXREF = "";
                                                oFamily.MARRDATE = "";
                                                oFamily.MARRLOC = "";
                                                oFamily.MARRFLAG = false;
                                                oFamily.CHILXREF = null;
                                                iSourLevel = -1;
                                                iObjeLevel = -1;
                                                break;

                                            // Header values are cleared before the header's
                                            // children fill them, so a file without some header
                                            // tag leaves that value empty.
                                            case "HEAD":

                                                bIsHeader = true;
                                                sSourceName = "";
                                                sSourceVers = "";
                                                sHeaderSOUR = "";
                                                sHeaderDATE = "";
                                                sHeaderDEST = "";
                                                sHeaderFORM = "";
                                                sHeaderCHAR = "";
                                                iSourLevel = -1;
                                                iObjeLevel = -1;
                                                break;

                                            // UID starts as the first attribute and can be null,
                                            // while XREF uses an empty string when the attribute
                                            // is missing. All other fields and flags are cleared.
                                            // AcceptName is not reset here because the end of the
                                            // previous individual already set it back to true.
                                            case "INDI":

                                                bIsIndi = true;

                                                oIndividual.UID = this.gedcomReader.GetAttribute(0);
                                                oIndividual.XREF = (this.gedcomReader.GetAttribute(0)) ?? "";
                                                oIndividual.Name = "";
                                                oIndividual.GIVN = "";
                                                oIndividual.NPFX = "";
                                                oIndividual.NSFX = "";
                                                oIndividual.SURN = "";
                                                oIndividual.NICK = "";
                                                oIndividual.ALIA = "";
                                                oIndividual.SEX = "";
                                                oIndividual.BIRIDATE = "";
                                                oIndividual.DEATDATE = "";
                                                oIndividual.DEATPLAC = "";
                                                oIndividual.BIRIPLAC = "";
                                                oIndividual.BIRTFLAG = false;
                                                oIndividual.DEATFLAG = false;
                                                oIndividual.REFN = "";
                                                oIndividual.AFN = "";
                                                oIndividual.FSFTID = "";
                                                oIndividual.EValue = "";
                                                oIndividual.NFlag = false;
                                                oIndividual.EFlag = false;
                                                oIndividual.NOTE = "";
                                                iSourLevel = -1;
                                                iObjeLevel = -1;
                                                break;

                                            // A top-level note takes its ID from the first
                                            // attribute and its opening text from the last. Its
                                            // continuation children are read at level 0, which is
                                            // iNoteLevel. Example: attributes N1 and Hello give ID
                                            // N1 and text Hello.
                                            case "NOTE":

                                                bIsNote = true;
                                                iNoteLevel = iLevel + 1;
                                                oNote.Xfer = (this.gedcomReader.GetAttribute(0)) ?? "";
                                                oNote.Text = this.gedcomReader.GetAttribute(this.gedcomReader.AttributeCount-1);
                                                break;

                                            // A source record without an ID logs a warning and is
                                            // skipped. No record flag is set, so its children fall
                                            // through the breakout and its end clears only the
                                            // per-record state; the load continues.
                                            case "SOUR":

                                                bIsSour = true;
                                                String sourID = this.gedcomReader.GetAttribute(0);
                                                sourID = sourID ?? "";

                                                if (string.IsNullOrEmpty(sourID))
                                                {
                                                    bIsSour = false;
                                                    Messenger.Default.Send(
                                                        new ImportExportLogMessage
                                                        {
                                                            Priority = Common.ELogPriority.Warning,
                                                            Description = "GEDCOM Parsing Issue: Major node of SOUR with no ID value",
                                                            TechInfo = string.Empty,
                                                            exception = null,
                                                            TransferMode = !mbDocumentExportInProgress ? Common.EDataTransferType.Import : Common.EDataTransferType.Export
                                                        }
                                                    );
                                                    break;
                                                } 

                                                // The source record itself takes slot 0 of
                                                // SourceStructs with no parent, and iSourLevel 0
                                                // routes its children to HandleSourOrObje.
                                                iSourLevel = 0;
                                                iObjeLevel = -1;
                                                SourceStructs.Clear();
                                                sourStructIdx = 0;
                                                SourceStructs.Add(new SOUR { XREF = sourID, ParentName = "" });
                                                break;

                                            // A repository's XREF is its first attribute or empty,
                                            // and every field is cleared. The phone slots become
                                            // string.Empty, which the PHON case relies on.
                                            case "REPO":

                                                bIsRepo = true;
                                                String repoID = this.gedcomReader.GetAttribute(0);
                                                repoID = repoID ?? "";
                                                oRepo.XREF = repoID;
                                                oRepo.NAME = "";
                                                oRepo.ADR1 = "";
                                                oRepo.ADR2 = "";
                                                oRepo.CITY = "";
                                                oRepo.STAE = "";
                                                oRepo.POST = "";
                                                oRepo.CTRY = "";
                                                oRepo.PHON1 = "";
                                                oRepo.PHON2 = "";
                                                oRepo.HOMEPAGE = "";
                                                oRepo.EMAIL = "";
                                                oRepo.NOTE = "";
                                                oRepo.NFlag = false;
                                                break;

                                            // Unlike a source, an object record without an ID logs
                                            // a warning and ends the whole load with false.
                                            case "OBJE":

                                                bIsObje = true;
                                                String objID = this.gedcomReader.GetAttribute(0);
                                                objID = objID ?? string.Empty;

                                                if (string.IsNullOrEmpty(objID))
                                                {
                                                    bIsObje = false;
                                                    Messenger.Default.Send(
                                                        new ImportExportLogMessage
                                                        {
                                                            Priority = Common.ELogPriority.Warning,
                                                            Description = "GEDCOM Parsing Issue: Major node of OBJE with no ID value",
                                                            TechInfo = string.Empty,
                                                            exception = null,
                                                            TransferMode = !mbDocumentExportInProgress ? Common.EDataTransferType.Import : Common.EDataTransferType.Export
                                                        }
                                                    );
                                                    return false;
                                                }

                                                // Same ID derivation as for object links: the letter
                                                // prefix is kept and removed, the rest must parse as
                                                // Int64, and the XREF is rebuilt from the two.
                                                // Example: O0042 becomes O42 with XrefID 42.
                                                Int64 lObjeLID = 0;
                                                if (!string.IsNullOrEmpty(objID) && Char.IsLetter(objID.ToCharArray()[0]))
                                                {
                                                    OBJExrefChar = objID.Substring(0, 1);
                                                }
                                                if (!Int64.TryParse(objID.Replace(OBJExrefChar, string.Empty), out lObjeLID))
                                                {
                                                    //Error
                                                    Messenger.Default.Send(
                                            new ImportExportLogMessage
                                            {
                                                Priority = Common.ELogPriority.Warning,
                                                Description = "Error reading GEDCOM.  Invalid object reference.",
                                                TechInfo = String.Format("OBJE Record; objID: {0}", objID),
                                                exception = new System.Exception(),
                                                TransferMode = Common.EDataTransferType.Import
                                            }
                                            );
                                                    return false;
                                                }

                                                objID = OBJExrefChar + lObjeLID.ToString();

                                                // UseObjectReferences is set once any top-level
                                                // object record is read. The record takes slot 0 of
                                                // ObjectStructs with no parent, and iObjeLevel 0
                                                // routes its children to HandleSourOrObje.
                                                UseObjectReferences = true;
                                                iSourLevel = -1;
                                                iObjeLevel = 0;
                                                ObjectStructs.Clear();
                                                objeStructIdx = 0;
                                                ObjectStructs.Add(new OBJE
                                                {
                                                    XREF = objID,
                                                    XrefID = lObjeLID,
                                                    ParentName = "",
                                                    ParentID = "",
                                                });
                                                break;

                                            // Any other top-level tag marks the record as
                                            // unrecognised. Its children are ignored and the flag
                                            // is cleared when its end brings the depth back to -1.
                                            default:
                                                bIsGarbage = true; //Set to true to skip structs currently not handles.
                                                break;
                                        }
                                    }

                                }
                                #endregion
                            }

                            // The depth rises only after the element is handled, so every handler
                            // above sees the element's own depth and its children are read one
                            // level deeper.
                            iLevel += 1;
                        }
                    }

                    // The reader is closed once Read reports no more nodes, which is after the
                    // whole file has been processed.
                    this.gedcomReader.Close();
                }
                else
                {
                    return false;
                }

                // LinkedID becomes the primary key of tblPeople only after all people rows are
                // loaded. Duplicate LinkedID values make the DataTable throw here, which the catch
                // block logs and reports as false.
                DataTable tblPeople = dsDataSet.Tables["tblPeople"];
                DataColumn[] keyColumns = new DataColumn[1];
                keyColumns[0] = tblPeople.Columns["LinkedID"];
                tblPeople.PrimaryKey = keyColumns;
                // AcceptChanges commits each stage so the next one starts from unchanged rows.
                dsDataSet.AcceptChanges();

                // Runs only after every record has been read and the people key is set.
                ProcessAccumulatedLists(); //Pre-Process Objects and Sources 5.5.4

                dsDataSet.AcceptChanges();
                // Marriages are processed last, after the accumulated lists, with the rows from
                // every earlier stage committed.
                ProcessMarriages();

                dsDataSet.AcceptChanges();
                // In export-only mode the count becomes the number of people rows now in the
                // table, including any from earlier calls in append mode.
                if (ExportOnlyMode) { PeopleExportedCount = tblPeople.Rows.Count; }
            }
            catch (System.Exception ex)
            {
                //Create Log Files
                LogUtil.LogException(ex);
                // Any exception during parsing or post-processing is logged, shown to the user
                // with its message, and turned into a false result.
                this._dialogService.ShowExceptionMessage("An error occurred while reading the GEDCOM file."
                        , "Contact Fenvalix support.", ex.Message, true);
                return false;
            }

            // Reached only after the whole file and both post-processing steps complete.
            return true;
        }
    }

}
