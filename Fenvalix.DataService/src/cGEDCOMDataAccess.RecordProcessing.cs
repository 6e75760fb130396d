/*
 * Turns parsed GEDCOM records into rows of the shared DataSet: people, repositories, sources,
 * media and the tables that link them, plus marriage and note text on rows that already exist. The
 * INDI, OBJE and SOUR handlers call ProcessLinks before writing rows or links. ProcessLinks gives
 * each pending source and media structure that has a negative ID either a matching row's ID or a
 * new negated counter value, and queues the new ones in the Accum lists. ProcessAccumulatedLists
 * renumbers the queued IDs and rewrites only the link rows present when it runs.
 * SelectGEDCOMFilename separately picks an export file.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Linq.Expressions;

using Fenvalix.Common;
using DevExpress.Mvvm;
using Microsoft.Win32;


namespace Fenvalix.DataService
{
  public partial class cGEDCOMDataAccess : cBaseDataAccess, IExtDataAccess
  {
    /// <summary>
    /// Adds one tblPeople row for an INDI record with a non-empty NAME. It then writes source links
    /// and media links for this individual and for other individuals in Indivs that name the same
    /// parent. The row is built only when Name is set, but the link loops run in either case.
    /// </summary>
    protected virtual void ProcessINDI(cGEDCOMDataAccess.INDI ind)
    {
      System.Data.DataRow drPeople = this.dsDataSet.Tables["tblPeople"].NewRow();

      #region Build Given and GivenT - the display Given

      if (!string.IsNullOrEmpty(ind.Name))
      {
        string Given = "";
        string Surn = "";     // last name block enclosed by / /
        string Suffix = "";   // something supposed to follow last slash
        string GivenT = "";
        string drPeopleUniqueID = "";

        // GEDCOM NAME values set the surname between slashes, so "John /Smith/ Jr" splits into
        // "John ", "Smith" and " Jr", giving Given "John", Surn "Smith" and Suffix "Jr".
        string[] arAllNames = ind.Name.Split(new string[] { "/" }, StringSplitOptions.None);

        // With four or more parts, as from a name holding three slashes, all three pieces stay
        // empty and Given falls back to GIVN below.
        if( arAllNames.Length <= 3 )
        {
          if (arAllNames.Length == 3)
          {
            Given = string.IsNullOrEmpty(arAllNames[0]) ? "" : arAllNames[0].Trim();
            Surn = string.IsNullOrEmpty(arAllNames[1]) ? "" : arAllNames[1].Trim();
            Suffix = string.IsNullOrEmpty(arAllNames[2]) ? "" : arAllNames[2].Trim();
          }
          else if (arAllNames.Length == 2)
          {
            Given = string.IsNullOrEmpty(arAllNames[0]) ? "" : arAllNames[0].Trim();
            Surn = string.IsNullOrEmpty(arAllNames[1]) ? "" : arAllNames[1].Trim();
            Suffix = "";
          }

          // A name without a slash yields one part, which is taken whole as the given name.
          if(arAllNames.Length == 1)
          {
            Given = string.IsNullOrEmpty(arAllNames[0]) ? "" : arAllNames[0].Trim();
          }
        }

        // A missing GIVN is filled from the text before the first slash, which changes the INDI
        // itself. Split on a non-empty string returns at least one element, so the guard passes.
        // The Given column stores this value, not the display form.
        if (string.IsNullOrEmpty(ind.GIVN))
        {
          if (arAllNames.Length > 0)
          {
            ind.GIVN = arAllNames[0].Trim();
          }
        }

        if (string.IsNullOrEmpty(Given))
        {
          Given = string.IsNullOrEmpty(ind.GIVN) ? "" : ind.GIVN;
        }

        // The prefix is prepended unless Given already starts with it, and that check is
        // case-sensitive.
        if (ind.NPFX.Length > 0)
        {
          if (!Given.StartsWith(ind.NPFX))
          {
            Given = ind.NPFX.Trim() + " " + Given;
          }
        }

        // An explicit NSFX wins over the suffix taken from the name. Example: NPFX "Dr", an empty
        // NSFX and the name "John /Smith/ Jr" give GivenT "Dr John, Jr".
        if (ind.NSFX.Length > 0)
        {
          Given = Given + ", " + ind.NSFX.Trim();
        }
        else
        {
          if (Suffix.Length > 0)
          {
            Given = Given + ", " + Suffix;
          }
        }

        GivenT = Given;

        // When GetIDFromXREF returns -1, LinkedID is stored as 0 and UniqueID as an empty string
        // instead of the XREF text.
        drPeopleUniqueID = ind.XREF == null ? "" : ind.XREF;
        long ixref = this.GetIDFromXREF(ind.XREF, "I");
        if (ixref == -1)
        {
          ixref = 0;
          drPeopleUniqueID = "";
        }
        drPeople["LinkedID"] = ixref;
        drPeople["UniqueID"] = drPeopleUniqueID;

        // A UID holding a bar is split at the first bar: "abc | def" leaves ind.UID as "abc" and
        // puts "def" in the UID column. Without a bar, the column is left unset.
        string UID = ""; 
        if( ind.UID.Contains("|") )
        {
          int Loc = ind.UID.IndexOf('|');
          UID = ind.UID.Substring(Loc + 1, ind.UID.Length - (Loc + 1)).Trim();
          ind.UID = ind.UID.Substring(0, Loc).Trim();
        }


        // Surname prefers the SURN tag over the slash-delimited part. The marriage columns start
        // empty and are filled by ProcessMarriages.
        drPeople["Surname"]     = string.IsNullOrEmpty(ind.SURN) ? Surn : ind.SURN;
        drPeople["GivenT"]      = GivenT.Trim();
        drPeople["Given"]       = ind.GIVN;
        drPeople["Prefix"]      = string.IsNullOrEmpty(ind.NPFX) ? "" : ind.NPFX;
        drPeople["Suffix"]      = string.IsNullOrEmpty(ind.NSFX) ? Suffix : ind.NSFX;
        drPeople["Nickname"]    = ind.NICK;
        drPeople["Alias"]       = ind.ALIA;
        drPeople["BirthYear"]   = ind.BIRIDATE;
        drPeople["BirthLoc"]    = ind.BIRIPLAC;
        drPeople["DeathYear"]   = ind.DEATDATE;
        drPeople["DeathLoc"]    = ind.DEATPLAC;
        drPeople["MarriageYear"] = "";
        drPeople["MarriedNames"] = "";
        drPeople["MarriageLoc"] = "";
        drPeople["MarriageSpouse"] = "";
        drPeople["Sex"]         = string.IsNullOrEmpty(ind.SEX) ? "" : ind.SEX;
        // RefNo, AFN, FSID and UID are assigned only when non-empty; otherwise those columns keep
        // the table's default.
        if (!string.IsNullOrEmpty(ind.REFN))
        {
          drPeople["RefNo"] = ind.REFN;
        }
        if (!string.IsNullOrEmpty(ind.AFN))
        {
          drPeople["AFN"] = ind.AFN;
        }
        if (!string.IsNullOrEmpty(ind.FSFTID))
        {
          drPeople["FSID"] = ind.FSFTID;
        }
        if (!string.IsNullOrEmpty(UID))
        {
          drPeople["UID"] = UID;
        }
        drPeople["Remarks"] = ind.NOTE;
        this.dsDataSet.Tables["tblPeople"].Rows.Add(drPeople);
      }
      #endregion

      // Resolves pending source and object IDs before any link row is written, so the links below
      // carry an existing ID or a negative one that ProcessAccumulatedLists renumbers later.
      this.ProcessLinks();

      // Each pending source is linked to this individual. It is also linked to every individual in
      // Indivs whose SOURXREF matches the source's ParentName, compared without regard to case.
      foreach (cGEDCOMDataAccess.SOUR source in this.SourceStructs)
      {
        this.AddLinkToDataset(ind.XREF, source);
        foreach(cGEDCOMDataAccess.SharedLink li in this.Indivs)
       {
          if(string.Compare(li.SOURXREF, source.ParentName, true)==0)
          {
            this.AddLinkToDataset(li.INDIXREF, source);
          }
        }
      }
      foreach(cGEDCOMDataAccess.SOUR embo in this.EmbdSourceStructs)
      {
        this.AddLinkToDataset(ind.XREF, embo);
      }
      foreach (cGEDCOMDataAccess.OBJE embo in this.EmbdObjectStructs)
      {
        long ownerID;
        // ParentID loses a leading letter before parsing, so "S12" and "12" both give owner 12
        // with owner type "S". A value that still fails to parse is logged as a warning instead of
        // linked.
        string p = char.IsLetter(embo.ParentID, 0) ? embo.ParentID.Substring(1) : embo.ParentID;
        if (long.TryParse(p, out ownerID))
        {
          this.AddMediaLinkToDataset(ownerID, "S", embo.XREF);
        }
        else
        {
          DevExpress.Mvvm.MessengerExtensions.Send<ImportExportLogMessage>(
            DevExpress.Mvvm.Messenger.Default, new ImportExportLogMessage() { Priority = ELogPriority.Warning, Description = "Fenvalix had an internal issue parsing the GEDCOM.", TechInfo = "Found malformed ParentID for media object (under source).", exception = null, TransferMode = this.mbDocumentExportInProgress ? EDataTransferType.Export : EDataTransferType.Import });
        }
      }
      // Each pending object gets a "U" media link to this individual when the individual's ID is
      // non-negative. It also gets one for each individual in Indivs whose SOURXREF matches the
      // object's ParentName.
      foreach (cGEDCOMDataAccess.OBJE obje in this.ObjectStructs)
      {
        if (this.GetIDFromXREF(ind.XREF, "I") >= 0)
        {
          this.AddMediaLinkToDataset(this.GetIDFromXREF(ind.XREF, "I"), "U", obje.XREF);
        }
        foreach (cGEDCOMDataAccess.SharedLink li in this.Indivs)
        {
          if (string.Compare(li.SOURXREF, obje.ParentName, true) == 0)
          {
            long ownerID = this.GetIDFromXREF(li.INDIXREF, "I");
            if (ownerID >= 0)
            {
              this.AddMediaLinkToDataset(ownerID, "U", obje.XREF);
            }
          }
        }
      }
    }

    /// <summary>
    /// Fills the marriage summary columns of tblPeople from each tblMarriages row, so the people
    /// rows must exist first. Each spouse found by LinkedID gets the marriage date, the place and
    /// the other spouse's name appended with " | " separators. Only the first matching person row
    /// is used.
    /// </summary>
    protected virtual void ProcessMarriages()
    {
      System.Data.DataRow drHusb = null;
      System.Data.DataRow drWife = null;
      string CurrentValue, DateValue, PlaceValue, HusbName="", WifeName="", husbXref, wifeXref;
      string HusbSurname = "";
      System.Data.DataTable dtPeople = this.dsDataSet.Tables["tblPeople"];
      foreach (System.Data.DataRow drMarr in this.dsDataSet.Tables["tblMarriages"].Rows)
      {
        drHusb = null;
        HusbName = "";
        WifeName = "";
        // Per-marriage values are reset here. drWife is not reset, but it is only read inside the
        // block that assigns it.
        HusbSurname = "";

        DateValue = TextUtils.ObjectToString( drMarr["MarrDate"] );
        PlaceValue = TextUtils.ObjectToString( drMarr["MarrLoc"] );

        husbXref = TextUtils.ObjectToString( drMarr["HusbXRef"] );
        // The XRef text goes into the filter unquoted, so it is compared as a number with
        // LinkedID.
        System.Data.DataRow[] drSelHusb = dtPeople.Select("LinkedID = " + husbXref );
        if( drSelHusb.Length > 0 )
        {
          drHusb = drSelHusb[0];
          HusbSurname = TextUtils.ObjectToString(drHusb["Surname"]);
          HusbName = string.Format("{0} {1}", TextUtils.ObjectToString(drHusb["Given"]), TextUtils.ObjectToString(drHusb["Surname"])).Trim();
          CurrentValue = TextUtils.ObjectToString( drHusb["MarriageYear"] );
          if(!string.IsNullOrEmpty(CurrentValue))
          {
            // Repeated marriages accumulate: an existing value "X" plus a new date "Y" becomes "X
            // | Y". The place column follows the same rule.
            drHusb["MarriageYear"] = CurrentValue + " | " +  DateValue;
          }
          else
          {
            drHusb["MarriageYear"] = DateValue;
          }
          CurrentValue = TextUtils.ObjectToString( drHusb["MarriageLoc"] );
          if(!string.IsNullOrEmpty(CurrentValue))
          {
            drHusb["MarriageLoc"] = CurrentValue + " | " +  PlaceValue;
          }
          else
          {
            drHusb["MarriageLoc"] = PlaceValue;
          }
        }

        wifeXref = drMarr["WifeXRef"].ToString();
        System.Data.DataRow[] drSelWife = dtPeople.Select("LinkedID = " + wifeXref );
        if( drSelWife.Length > 0 )
        {
          drWife = drSelWife[0];
          WifeName = string.Format("{0} {1}", TextUtils.ObjectToString(drWife["Given"]), TextUtils.ObjectToString(drWife["Surname"])).Trim();
          CurrentValue = TextUtils.ObjectToString( drWife["MarriageYear"] );
          if(!string.IsNullOrEmpty(CurrentValue))
          {
            drWife["MarriageYear"] = CurrentValue + " | " +  DateValue;
          }
          else
          {
            drWife["MarriageYear"] = DateValue;
          }
          CurrentValue = TextUtils.ObjectToString( drWife["MarriageLoc"] );
          if(!string.IsNullOrEmpty(CurrentValue))
          {
            drWife["MarriageLoc"] = CurrentValue + " | " +  PlaceValue;
          }
          else
          {
            drWife["MarriageLoc"] = PlaceValue;
          }

          // The husband's name is appended to the wife's spouse list. If no husband row matched,
          // HusbName is empty and the appended entry is blank.
          CurrentValue = TextUtils.ObjectToString( drWife["MarriageSpouse"] );
          if(!string.IsNullOrEmpty(CurrentValue))
          {
            drWife["MarriageSpouse"] = CurrentValue + " | " + HusbName;
          }
          else
          {
            drWife["MarriageSpouse"] = HusbName;
          }

          // Married names are recorded only when Sex is "F", ignoring case. The husband's surname
          // is skipped when it already appears as a substring, so "Smith" is not added twice.
          if( string.Compare(TextUtils.ObjectToString(drWife["Sex"]), "F", true) == 0 )
          {
            CurrentValue = TextUtils.ObjectToString( drWife["MarriedNames"] );
            if(string.IsNullOrEmpty(CurrentValue))
            {
              drWife["MarriedNames"] = HusbSurname;
            }
            else 
            {
              if( !CurrentValue.Contains(HusbSurname) )
              {
                drWife["MarriedNames"] = CurrentValue + " | " +  HusbSurname;
              }
            }
          }
        }

        // The husband's spouse entry is written only here, after the wife lookup, because WifeName
        // is known only at this point.
        if (drHusb != null)
        {
          CurrentValue = TextUtils.ObjectToString(drHusb["MarriageSpouse"]);
          if (!string.IsNullOrEmpty(CurrentValue))
          {
            drHusb["MarriageSpouse"] = CurrentValue + " | " + WifeName;
          }
          else
          {
            drHusb["MarriageSpouse"] = WifeName;
          }
        }

      }
    }

    #region ObjectStruct
    /// <summary>
    /// Resolves pending IDs, then adds a tblMedia row unless the object was marked as matching an
    /// existing caption and path. mMaxOBJExref keeps the highest object ID seen.
    /// </summary>
    protected virtual void ProcessOBJE(cGEDCOMDataAccess.OBJE media)
    {
      this.ProcessLinks();
      if (!media.AlreadyExists)
      {
        if (media.XrefID > this.mMaxOBJExref)
        {
          this.mMaxOBJExref = media.XrefID;
        }
        this.AddMediaToDataset(media);
      }
    }
    #endregion objectstruct

    /// <summary>
    /// Looks up tblMedia by exact caption and file path and records the outcome on AlreadyExists as
    /// a side effect. It returns the first match's OBJEID, or -1 when there is none. Title and path
    /// pass through ApostropheDoubler because they sit inside quoted Select literals.
    /// </summary>
    private long GetExistingMediaID(cGEDCOMDataAccess.OBJE media)
    {
      string TestTitle = TextUtils.ApostropheDoubler(media.TITL);
      string TestFilePath = TextUtils.ApostropheDoubler(media.FILE);
      string Selector = "(CAPTION = '" + TestTitle + "') AND (FILEPATH = '" + TestFilePath + "')";
      System.Data.DataRow[] drFound = this.dsDataSet.Tables["tblMedia"].Select(Selector);
      if(drFound!=null && drFound.Count() > 0)
      {
        media.AlreadyExists = true;
        return TextUtils.ObjectToLong(drFound[0]["OBJEID"]);
      }
      media.AlreadyExists = false;
      return -1;
    }
    /// <summary>
    /// Matches a source only when title, label (ABBR) and author are all equal. It returns the
    /// first match's ExternalID, or -1 with alreadyExists set to false.
    /// </summary>
    private long GetExistingSourceID(cGEDCOMDataAccess.SOUR src, out bool alreadyExists )
    {
      string TestTitle = TextUtils.ApostropheDoubler(src.TITL);
      string TestLabel = TextUtils.ApostropheDoubler(src.ABBR);
      string TestAuth = TextUtils.ApostropheDoubler(src.AUTH);
      string Selector = "SourceTitle = '" + TestTitle + "' AND SourceLabel = '" + TestLabel + "' AND SourceAuthor = '" + TestAuth + "'";
      System.Data.DataRow[] drFound = this.dsDataSet.Tables["tblSource"].Select(Selector);
      if(drFound!=null && drFound.Count() > 0)
      {
        alreadyExists = true;
        return TextUtils.ObjectToLong(drFound[0]["ExternalID"]);
      }
      alreadyExists = false;
      return -1;
    }

    /// <summary>
    /// Adds a tblRepos row only when the XREF resolves to a non-negative ID, storing empty fields
    /// as empty strings. Notes linked by reference are appended later by ProcessAccumulatedLists.
    /// </summary>
    protected virtual void ProcessREPO(cGEDCOMDataAccess.REPO repos)
    {
      long reposXref = this.GetIDFromXREF(repos.XREF, "R");
      System.Data.DataRow drRepos = this.dsDataSet.Tables["tblRepos"].NewRow();
      if (reposXref >= 0)
      {
        drRepos["IDAR"]      = reposXref;
        drRepos["XREFID"]    = string.IsNullOrEmpty(repos.XREF) ? "" : repos.XREF;
        drRepos["AddrName"]  = string.IsNullOrEmpty(repos.NAME) ? "" : repos.NAME;
        drRepos["Address1"]  = string.IsNullOrEmpty(repos.ADR1) ? "" : repos.ADR1;
        drRepos["Address2"]  = string.IsNullOrEmpty(repos.ADR2) ? "" : repos.ADR2;
        drRepos["City"]      = string.IsNullOrEmpty(repos.CITY) ? "" : repos.CITY;
        drRepos["State"]     = string.IsNullOrEmpty(repos.STAE) ? "" : repos.STAE;
        drRepos["ZipCode"]   = string.IsNullOrEmpty(repos.POST) ? "" : repos.POST;
        drRepos["Country"]   = string.IsNullOrEmpty(repos.CTRY) ? "" : repos.CTRY;
        drRepos["Phone1"]    = string.IsNullOrEmpty(repos.PHON1) ? "" : repos.PHON1;
        drRepos["Phone2"]    = string.IsNullOrEmpty(repos.PHON2) ? "" : repos.PHON2;
        drRepos["Email"]     = string.IsNullOrEmpty(repos.EMAIL) ? "" : repos.EMAIL;
        drRepos["HomePage"]  = string.IsNullOrEmpty(repos.HOMEPAGE) ? "" : repos.HOMEPAGE;
        drRepos["AddrNotes"] = string.IsNullOrEmpty(repos.NOTE) ? "" : repos.NOTE;
        this.dsDataSet.Tables["tblRepos"].Rows.Add(drRepos);
      }
    }

    #region SOUR
    /// <summary>
    /// Adds the source unless ProcessLinks found a match. It then adds "S" media links for embedded
    /// objects whose ParentID parses after a leading letter is dropped. Unlike ProcessINDI, this
    /// loop skips unparsable ParentIDs without logging anything.
    /// </summary>
    protected virtual void ProcessSOUR(cGEDCOMDataAccess.SOUR source)
    {
      this.ProcessLinks();
      if (!source.AlreadyExists)
      {
        this.AddSourceToDataset(source);
      }
      foreach (cGEDCOMDataAccess.OBJE embo in this.EmbdObjectStructs)
      {
        long ownerID;
        string p = char.IsLetter(embo.ParentID, 0) ? embo.ParentID.Substring(1) : embo.ParentID;
        if (long.TryParse(p, out ownerID))
        {
          this.AddMediaLinkToDataset(ownerID, "S", embo.XREF);
        }
      }
    }
    /// <summary>
    /// Only stores the note. Its text reaches people, repositories and sources through
    /// AccumNoteLinks in ProcessAccumulatedLists.
    /// </summary>
    protected virtual void ProcessNOTE(cGEDCOMDataAccess.NOTE curNote)
    {
      this.NoteRecords.Add(curNote);
    }
    #endregion SOUR

    #region ProcessLinks
    /// <summary>
    /// Handles pending structures whose ID is still negative. A match in the tables reuses the
    /// existing ID; otherwise the structure takes the negated next counter value and is added to an
    /// Accum list. Structures with non-negative IDs are left as they are.
    /// </summary>
    protected virtual void ProcessLinks()
    {
      long currID;
      bool found;
      foreach (cGEDCOMDataAccess.SOUR src in this.SourceStructs)
      {
        currID = GetExistingSourceID(src, out found);
        // Source IDs are kept as text, so a leading minus marks a source still pending.
        if (src.XREF.StartsWith("-"))
        {
          if (found)
          {
            // Only top-level sources are marked AlreadyExists; embedded sources that match below
            // only take the existing ID.
            src.AlreadyExists = true;
            src.XREF = currID.ToString();
          }
          else
          {
            src.XREF = (this.CreateNextSOURXREF() * -1).ToString();
            this.AccumSourceStructs.Add(src);
          }
        }
      }
      foreach (cGEDCOMDataAccess.OBJE src in this.ObjectStructs)
      {
        // GetExistingMediaID sets AlreadyExists on every object, including those whose ID is
        // already non-negative.
        long oID = GetExistingMediaID(src);
        if (src.XrefID < 0)
        {
          if (src.AlreadyExists)
          {
            // OBJExrefChar is the same prefix that AddMediaToDataset and AddMediaLinkToDataset
            // pass to GetIDFromXREF.
            src.XREF = this.OBJExrefChar + oID.ToString();
            src.XrefID = oID;
          }
          else
          {
            src.XrefID = this.CreateNextOBJEXREF() * -1;
            src.XREF = this.OBJExrefChar + src.XrefID.ToString();
            this.AccumObjectStructs.Add(src);
          }
        }
      }
      foreach (cGEDCOMDataAccess.SOUR embSrc in this.EmbdSourceStructs)
      {
        long currID2;
        bool found2;
        currID2 = GetExistingSourceID(embSrc, out found2);
        if (embSrc.XREF.StartsWith("-"))
        {
          if (found2)
          {
            embSrc.XREF = currID2.ToString();
          }
          else
          {
            embSrc.XREF = (this.CreateNextSOURXREF() * -1).ToString();
            this.AccumSourceStructs.Add(embSrc);
          }
        }
      }
      foreach (cGEDCOMDataAccess.OBJE src in this.EmbdObjectStructs)
      {
        long oID = GetExistingMediaID(src);
        if (src.XrefID < 0)
        {
          if (src.AlreadyExists)
          {
            src.XREF = this.OBJExrefChar + oID.ToString();
            src.XrefID = oID;
          }
          else
          {
            src.XrefID = this.CreateNextOBJEXREF() * -1;
            src.XREF = this.OBJExrefChar + src.XrefID.ToString();
            this.AccumObjectStructs.Add(src);
          }
        }
      }
    }
    #endregion ProcessLinks
    /// <summary>
    /// Gives queued sources and objects positive IDs after the current maxima and adds their rows.
    /// It then rewrites negative IDs in the link tables through the old-to-new maps and appends
    /// referenced note text to the rows that own it.
    /// </summary>
    private void ProcessAccumulatedLists()
    {
      Dictionary<long, long> xSources = new Dictionary<long, long>();
      Dictionary<long, long> xObjects = new Dictionary<long, long>();

      //Create new XRefs for each of these that appears in the Accum Lists
      long nextSOURxref = 1;
      System.Data.DataTable dtSources = this.dsDataSet.Tables["tblSource"];
      if ( dtSources.Rows.Count > 0 )
      {
        // Numbering continues after the highest SourceID: with a maximum of 41, the first queued
        // source gets 42, and an empty table starts at 1. OBJEID below follows the same rule.
        nextSOURxref = dsDataSet.Tables["tblSource"].AsEnumerable().Max(x => x.Field<long>("SourceID")) + 1;
      }
      
      long nextOBJExref = 1;
      System.Data.DataTable dtObjects = this.dsDataSet.Tables["tblMedia"];
      if (dtObjects.Rows.Count > 0)
      {
        nextOBJExref = dsDataSet.Tables["tblMedia"].AsEnumerable().Max(x => x.Field<long>("OBJEID")) + 1;
      };

      // A repeated negative ID maps to the same new ID, so XREFs "-3", "-5" and "-3" become 42, 43
      // and 42. The repeat still calls AddSourceToDataset, which skips IDs for which SourceExists
      // is true.
      foreach (cGEDCOMDataAccess.SOUR src in this.AccumSourceStructs)
      {
        long oldRef=0, newRef=0, lngXref;
        if(long.TryParse(src.XREF, out lngXref))
        {
          if (lngXref < 0)
          {
            oldRef = lngXref;
            if (xSources.ContainsKey(oldRef))
            {
              newRef = xSources[oldRef];
            }
            else
            {
              newRef = nextSOURxref;
              xSources.Add(oldRef, newRef);
              nextSOURxref++;
            }
            src.XREF = newRef.ToString();
            this.AddSourceToDataset(src);
          }
          else
          {
            // A queued source with a non-negative XREF is logged as a warning and not added. An
            // XREF that does not parse as a number is skipped without a message.
            DevExpress.Mvvm.MessengerExtensions.Send<ImportExportLogMessage>(
              DevExpress.Mvvm.Messenger.Default, new ImportExportLogMessage() { Priority = ELogPriority.Warning, Description = "Fenvalix had an internal issue parsing the GEDCOM.", TechInfo = "AccumSourceStruct had unexpected positive XREF.", exception = null, TransferMode = this.mbDocumentExportInProgress ? EDataTransferType.Export : EDataTransferType.Import });
          }
        }
      }

      foreach (cGEDCOMDataAccess.OBJE src in this.AccumObjectStructs)
      {
        long oldRef=0, newRef=0;
        if (src.XrefID < 0)
        {
          oldRef = src.XrefID;
          if (xObjects.ContainsKey(oldRef))
          {
            newRef = xObjects[oldRef];
          }
          else
          {
            newRef = nextOBJExref;
            xObjects.Add(oldRef, newRef);
            nextOBJExref++;
          }
          // Only XREF is renumbered here; XrefID keeps its negative value.
          src.XREF = this.OBJExrefChar + newRef.ToString();
          this.AddMediaToDataset(src);
        }
        else
        {
          DevExpress.Mvvm.MessengerExtensions.Send<ImportExportLogMessage>(
            DevExpress.Mvvm.Messenger.Default, new ImportExportLogMessage() { Priority = ELogPriority.Warning, Description = "Fenvalix had an internal issue parsing the GEDCOM.", TechInfo = "AccumObjectStruct had unexpected positive XREF.", exception = null, TransferMode = this.mbDocumentExportInProgress ? EDataTransferType.Export : EDataTransferType.Import });
        }
      }
      //  Fix links
      if (xSources.Count > 0)
      {
        // Each negative SOURID in the link table is looked up in the map, so each must belong to a
        // queued source, or the lookup throws KeyNotFoundException. ToList materializes the query
        // before the rows are changed. The media links below follow the same rule.
        System.Data.DataTable dtLinks = this.dsDataSet.Tables["tblIndiSourceLinks"];
        var linkResults = from s in dtLinks.AsEnumerable()
                          where s.Field<long>("SOURID") < 0
                          select s;
        linkResults.ToList().ForEach(x => { x.SetField<long>("SOURID", xSources[x.Field<long>("SOURID")]); });
      }
      if (xObjects.Count > 0)
      {
        System.Data.DataTable dtLinks = this.dsDataSet.Tables["tblMediaLinks"];
        var linkResults = from m in dtLinks.AsEnumerable()
                          where m.Field<long>("OBJEID") < 0
                          select m;
        linkResults.ToList().ForEach(x => { x.SetField<long>("OBJEID", xObjects[x.Field<long>("OBJEID")]); });
      }
      //  Fix Note connections
      foreach(cGEDCOMDataAccess.NoteLink nl in this.AccumNoteLinks)
      {
        // The first note whose Xfer matches NoteID, ignoring case, supplies the text. Unmatched or
        // empty notes add nothing.
        string nText = string.Empty;
        foreach(cGEDCOMDataAccess.NOTE n in this.NoteRecords)
        {
          if( string.Compare(nl.NoteID, n.Xfer, true) == 0 )
          {
            nText = n.Text;
            break;
          }
        }
        if (!string.IsNullOrEmpty(nText))
        {
          string curText = string.Empty;
          // The owner ID is mapped through the XREF dictionary for its type to the row key. The
          // text is appended after a blank line when the field already has content, and
          // AcceptChanges marks each edited row as unchanged. Owner types other than I, R and S
          // are ignored.
          switch (nl.OwnerType)
          {
            case "I":
            {
              System.Data.DataRow[] drFoundP = this.dsDataSet.Tables["tblPeople"].Select("LinkedID = " + this.dictINDIxref[nl.OwnerID].ToString());
              foreach (System.Data.DataRow dr in drFoundP)
              {
                curText = dr["Remarks"].ToString();
                if (!string.IsNullOrEmpty(curText))
                {
                  curText += Environment.NewLine + Environment.NewLine;
                }
                curText += nText;
                dr["Remarks"] = curText;
                dr.AcceptChanges();
              }
              break;
            }
            case "R":
            {
              System.Data.DataRow[] drFoundR = this.dsDataSet.Tables["tblRepos"].Select("IDAR = " + this.dictREPOxref[nl.OwnerID].ToString());
              foreach (System.Data.DataRow dr in drFoundR)
              {
                curText = dr["AddrNotes"].ToString();
                if (!string.IsNullOrEmpty(curText))
                {
                  curText += Environment.NewLine + Environment.NewLine;
                }
                curText += nText;
                dr["AddrNotes"] = curText;
                dr.AcceptChanges();
              }
              break;
            }
            case "S":
            {
              System.Data.DataRow[] drFoundS = this.dsDataSet.Tables["tblSource"].Select("SourceID = " + this.dictSOURxref[nl.OwnerID].ToString());
              foreach (System.Data.DataRow dr in drFoundS)
              {
                curText = dr["SrcNote"].ToString();
                if (!string.IsNullOrEmpty(curText))
                {
                  curText += Environment.NewLine + Environment.NewLine;
                }
                curText += nText;
                dr["SrcNote"] = curText;
                dr.AcceptChanges();
              }
              break;
            }
          }
        }
      }
    }
    /// <summary>
    /// Adds a tblIndiSourceLinks row only when the source XREF resolves to a non-negative ID and
    /// the individual to a positive one, so individual ID 0 gets no link. OWNERNAME keeps the
    /// source's ParentName and TARGETDETAIL the cited page.
    /// </summary>
    private void AddLinkToDataset(string indiXref, cGEDCOMDataAccess.SOUR source)
    {
      if (!string.IsNullOrEmpty(source.XREF))
      {
        long xID = this.GetIDFromXREF(source.XREF, "S");
        if (xID >= 0)
        {
          long ixID = this.GetIDFromXREF(indiXref, "I");
          if (ixID > 0)
          {
            System.Data.DataRow drLink = this.dsDataSet.Tables["tblIndiSourceLinks"].NewRow();
            drLink["INDIID"] = ixID;
            drLink["SOURID"] = xID;
            drLink["OWNERNAME"] = source.ParentName;
            drLink["TARGETDETAIL"] = string.IsNullOrEmpty(source.TargetPage) ? "" : source.TargetPage;
            this.dsDataSet.Tables["tblIndiSourceLinks"].Rows.Add(drLink);
          }
        }
      }
    }
    /// <summary>
    /// Unlike AddMediaToDataset, this stores the resolved object ID even when it is negative. Such
    /// IDs are rewritten by ProcessAccumulatedLists once the object is numbered.
    /// </summary>
    private void AddMediaLinkToDataset(long ownerID, string ownerType, string xref)
    {
      long oID = this.GetIDFromXREF(xref, this.OBJExrefChar);
      System.Data.DataRow drLink = dsDataSet.Tables["tblMediaLinks"].NewRow();
      drLink["OWNERID"] = ownerID;
      drLink["OWNERTYPE"] = ownerType;
      drLink["OBJEID"] = oID;
      this.dsDataSet.Tables["tblMediaLinks"].Rows.Add(drLink);
    }


    /// <summary>
    /// Adds a tblMedia row only for a non-negative ID; objects with negative IDs wait in
    /// AccumObjectStructs.
    /// </summary>
    private void AddMediaToDataset(cGEDCOMDataAccess.OBJE obje)
    {
      long oID = this.GetIDFromXREF(obje.XREF, this.OBJExrefChar);
      if (oID >= 0)
      {
        //Relative paths are processed as relative to the path of the GEDCOM...not as vendor links
        if ((this.ExtFileType == EFileInterfaceType.GEDCOM) && obje.FILE.ToLower().StartsWith(@"media\"))
        {
          // Example: a GEDCOM at Trees\family.ged with FILE "Media\photo.jpg" stores
          // Trees\Media\photo.jpg. The prefix test ignores case, and other file types keep the
          // path as given.
          string root = System.IO.Path.GetDirectoryName(this.FilePath);
          obje.FILE = System.IO.Path.Combine(root, obje.FILE);
        }

        System.Data.DataRow drMedia = this.dsDataSet.Tables["tblMedia"].NewRow();
        drMedia["OBJEID"] = oID;
        drMedia["CAPTION"] = obje.TITL;
        drMedia["FILEPATH"] = obje.FILE;
        drMedia["DESCRIPTION"] = obje.NOTE; 
        this.dsDataSet.Tables["tblMedia"].Rows.Add(drMedia);
      }
    }

    /// <summary>
    /// Adds a source row for a non-negative ID unless SourceExists reports it. SourceID and
    /// ExternalID both get that ID, so a later GetExistingSourceID match returns it.
    /// </summary>
    private void AddSourceToDataset(cGEDCOMDataAccess.SOUR source)
    {
      System.Data.DataRow drSource = this.dsDataSet.Tables["tblSource"].NewRow();

      long sourceXref = this.GetIDFromXREF(source.XREF, "S");
      if (sourceXref >= 0)
      {
        if (!this.SourceExists(sourceXref))
        {
          string Abbr = string.IsNullOrEmpty(source.ABBR) ? "" : source.ABBR;
          string Title = string.IsNullOrEmpty(source.TITL) ? "" : source.TITL;

          // SourceName defaults to ABBR with TITL as the fallback, and SourceTitle mode flips that
          // order. With ABBR "Reg" and TITL "Parish Register", the default gives "Reg" and
          // SourceTitle mode gives "Parish Register".
          string SRefNAME = string.IsNullOrEmpty(Abbr) ? Title : Abbr;
        if (this._configService.GetOptions().SourceTitlingMode == ESourceTitlingMode.SourceTitle)
        {
          SRefNAME = string.IsNullOrEmpty(Title) ? Abbr : Title;
        }


        drSource["SourceID"] = sourceXref;
          drSource["ExternalID"] = sourceXref;
          drSource["SourceTitle"] = string.IsNullOrEmpty(source.TITL) ? "" : source.TITL;
          drSource["SourceAuthor"] = string.IsNullOrEmpty(source.AUTH) ? "" : source.AUTH;
          drSource["SourceLabel"] = string.IsNullOrEmpty(source.ABBR) ? "" : source.ABBR;
          drSource["URL"] = string.Empty;
          drSource["BulkCapture"] = string.IsNullOrEmpty(source.BULK) ? "" : source.BULK;

          drSource["SourceName"] = SRefNAME;

          // An unresolved repository XREF stores IDAR 0.
          long xRepo = this.GetIDFromXREF(source.REPOXREF, "R");
          if (xRepo < 0)
          {
            xRepo = 0;
          }
          drSource["IDAR"] = xRepo;

          
          drSource["SrcNote"] = string.IsNullOrEmpty(source.NOTE) ? "" : source.NOTE;
          drSource["TemplateCode"] = Constants.SOURCE_TEMPLATE_DOCUMENT;

          this.dsDataSet.Tables["tblSource"].Rows.Add(drSource);
        }
      }
    }

    /// <summary>
    /// Shows a save dialog for a GEDCOM export and returns the chosen path, or an empty string when
    /// cancelled. A name equal to the linked FilePath, ignoring case, triggers a warning and
    /// reopens the dialog. A valid choice stores its folder as the next export path.
    /// </summary>
    public virtual string SelectGEDCOMFilename()
    {
      SaveFileDialog  dlgExportGED = new SaveFileDialog();
      bool Valid = false;
      string retval="";

      // The stored export path wins, and the options' StartingExportFolderPath is the fallback.
      string StartingPath = this._parentService.GetCurrentFenvalixDataService().GetDataAccess().GetGedcomExportPath();
      if (string.IsNullOrEmpty(StartingPath))
      {
        StartingPath = this._configService.GetOptions().StartingExportFolderPath;
      }

      string planAImpExpType;
      switch (this.ExtFileType)
      {
        case EFileInterfaceType.ERM: { planAImpExpType = "RootsMagic"; break; }
        case EFileInterfaceType.PAF: { planAImpExpType = "AncQuest"; break; }
        case EFileInterfaceType.FTM: { planAImpExpType = "FTM"; break; }
        default: { planAImpExpType = ""; break; }
      }
      try
      {
        // A missing stored folder falls back to the option folder, and a missing option folder
        // clears the start folder. The dialog then opens without an InitialDirectory.
        if (!string.IsNullOrEmpty(StartingPath) && !System.IO.Directory.Exists(StartingPath))
        {
          if (string.Compare(StartingPath, this._configService.GetOptions().StartingExportFolderPath, true) == 0)
          {
            StartingPath = "";
          }
          else
          {
            StartingPath = this._configService.GetOptions().StartingExportFolderPath;
          }
        }
        if (!string.IsNullOrEmpty(StartingPath) && !System.IO.Directory.Exists(StartingPath))
        {
          StartingPath = "";
        }
      }
      catch (Exception ex)
      {
        // An exception while checking folders warns the user and clears the stored export path.
        // StartingPath keeps whatever value it had.
        this._dialogService.ShowWarningMessage("The starting folder location in your Fenvalix options for GEDCOM exports is invalid or could not be found.", "Invalid Starting Folder Option");
        this._parentService.GetCurrentFenvalixDataService().GetDataAccess().SetGedcomExportPath(string.Empty);
      }
      if (!string.IsNullOrEmpty(StartingPath))
      {
        dlgExportGED.InitialDirectory = StartingPath;
      }

      dlgExportGED.OverwritePrompt = true;
      dlgExportGED.DefaultExt = "ged";
      // The default name is built from the data type and the target program: an empty
      // ExportDataType with PAF gives "FenvalixExportToAncQuest.ged".
      System.Text.StringBuilder newFilename = new System.Text.StringBuilder("FenvalixExport");
      if (!string.IsNullOrEmpty(ExportDataType))
      {
        newFilename.Append(ExportDataType);
      }
      if (!string.IsNullOrEmpty(planAImpExpType))
      {
        newFilename.Append("To");
        newFilename.Append(planAImpExpType);
      }
      newFilename.Append(".ged");
      dlgExportGED.FileName = newFilename.ToString();
      dlgExportGED.Filter = "GEDCOM (*.ged)|*.ged";

      // The loop repeats only after a rejected name; cancelling ends it with an empty result.
      while (!Valid)
      {
        if ( dlgExportGED.ShowDialog() == false)
        {
          retval = "";
          Valid = true;
        }
        else
        {
          retval = dlgExportGED.FileName;
          if (string.Compare(retval, this.FilePath, true) != 0)
          {
            Valid = true;

            string tempFolder = System.IO.Path.GetDirectoryName(retval);
            if (!string.IsNullOrEmpty(tempFolder))
            {
              this._parentService.GetCurrentFenvalixDataService().GetDataAccess().SetGedcomExportPath(tempFolder);
            }
          }
          else
          {
            this._dialogService.ShowWarningMessage("The file name cannot be the same as the linked file name.  Please choose another name.", "GEDCOM Filename");
            // The retry suggests the plain default name, without the data type or target program
            // parts.
            dlgExportGED.FileName = "FenvalixExport.ged";
            retval = "";
          }
        }
      }

      return retval;
    }
  }
}
