/*
 * Models GEDCOM records and their sub-structures as objects that render themselves as
 * level-numbered GEDCOM lines. Each object keeps its nesting depth in _level and places child
 * lines at _level + 1 or deeper. In most classes, Print writes the object's own lines first and
 * then appends base.Print(), so inherited parts follow in a fixed order: source citations, then
 * multimedia links, then notes, then whatever cGEDObject adds. Add methods build child objects at
 * the matching level and return their index in the owning list. Individual, family and object ids
 * are stored bare and wrapped as @I..@, @F..@ and @O..@ pointers, while source and repository ids
 * are written between @ signs with no letter prefix.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace Fenvalix.DataService;

/// <summary>
/// An INDI record. Print emits names, sex, events, family links, ids and reference numbers, then
/// the inherited citations, multimedia and notes.
/// </summary>
public class cGedcomIndividualRecord : cGedcomObject_NoteMultimediaCitation
{
    public string AFN { get; set; }

    /// <summary>
    /// Families in which this person is a child. Print reads only FamilyID from each entry and
    /// writes it as a FAMC line.
    /// </summary>
    public List<cGedcomChildToFamilyLink> Children { get; set; }

    public List<cGedcomIndividualEventStructure> Events { get; set; }

    public List<cGedcomPersonalNameStructure> Names { get; set; }

    public List<cGedcomUserReferenceNumber> REFNs { get; set; }

    public string Sex { get; set; }

    /// <summary>
    /// Families in which this person is a spouse. As with Children, Print reads only FamilyID and
    /// writes a FAMS line.
    /// </summary>
    public List<cGedcomSpouseToFamilyLink> Spouses { get; set; }

    public string UID { get; set; }

    /// <summary>
    /// Tag used for each UID line. The constructor sets it to "_UID", and callers may replace it.
    /// </summary>
    public string UIDTag { get; set; }

    public string FSFTID { get; set; }

    public string FSIDTag { get; set; }

    public string XREF { get; set; }

    /// <summary>
    /// Every list is created here, so Print and the Add methods can use them without null checks.
    /// The record always starts with one name, built from pName at pLevel + 1.
    /// </summary>
    public cGedcomIndividualRecord(int pLevel, string pXREF, string pName)
    {
        Names = new List<cGedcomPersonalNameStructure>();
        Events = new List<cGedcomIndividualEventStructure>();
        Spouses = new List<cGedcomSpouseToFamilyLink>();
        Children = new List<cGedcomChildToFamilyLink>();
        UIDTag = "_UID";
        FSIDTag = "_FSFTID";
        REFNs = new List<cGedcomUserReferenceNumber>();
        _level = pLevel;
        XREF = pXREF;
        Names.Add(new cGedcomPersonalNameStructure(pLevel + 1, pName));
    }

    /// <summary>
    /// Stores the event object as given and does not change its level, so the caller must have
    /// built it at _level + 1. Returns the new event's index.
    /// </summary>
    public int AddEvent(ref cGedcomIndividualEventStructure pINDIEvent)
    {
        Events.Add(pINDIEvent);
        return Events.Count - 1;
    }

    /// <summary>
    /// Builds the event one level below this record and returns its index. For a record at level 0,
    /// the event's tag line is at level 1.
    /// </summary>
    public int AddEvent(string pEventTag, string pEventType, string pEventDesc, string pEventDate, string pEventPlace, string pEventAddr)
    {
        Events.Add(new cGedcomIndividualEventStructure(_level + 1, pEventTag, pEventType, pEventDesc, pEventDate, pEventPlace, pEventAddr));
        return Events.Count - 1;
    }

    /// <summary>
    /// Adds a second or later name, because the constructor already added the first one. The NAME
    /// value is whatever MGEDCommon.FormatName builds from the parts, and the separate parts are
    /// also stored so that GIVN, SURN, NPFX and NSFX can be printed.
    /// </summary>
    public void AddName(string pGiven, string pSurname, string pPrefix, string pSuffix, string pNote)
    {
        var iName = MGEDCommon.FormatName(pGiven, pSurname, pPrefix, pSuffix);

        Names.Add(new cGedcomPersonalNameStructure(_level + 1, iName));
        int idx = Names.Count - 1;
        Names[idx].Given = pGiven;
        Names[idx].Surname = pSurname;
        Names[idx].Prefix = pPrefix;
        Names[idx].Suffix = pSuffix;
        // A note is attached only when text is given, and it goes under this name rather than
        // under the individual.
        if (!string.IsNullOrEmpty(pNote))
            Names[idx].AddNote(pNote, "");
    }

    public void AddREFN(string pID, string pType = "")
    {
        REFNs.Add(new cGedcomUserReferenceNumber(_level + 1, pID, pType));
    }

    /// <summary>
    /// Lines come out in this order: header, NAME blocks, SEX, events, FAMC links, FAMS links,
    /// _FSFTID, _UID lines, AFN, REFNs, and finally the inherited citation, multimedia and note
    /// lines.
    /// </summary>
    public override StringBuilder Print()
    {
        var sb = new StringBuilder();
        // For level 0 and XREF "12", this writes "0 @I12@ INDI".
        sb.AppendLine(_level.ToString() + " @I" + XREF + "@ INDI");
        foreach (var name in Names)
        {
            sb.Append(name.Print());
        }
        // SEX is requested even when Sex is unset, so what appears then depends on
        // _printLabelValue.
        sb.Append(PrintSex());
        if (Events.Count > 0)
        {
            for (int iIdx = 0; iIdx <= Events.Count - 1; iIdx++)
            {
                sb.Append(Events[iIdx].Print());
            }
        }
        if (Children.Count > 0)
        {
            for (int iIdx = 0; iIdx <= Children.Count - 1; iIdx++)
            {
                sb.AppendLine(PrintFamChildLink(iIdx));
            }
        }
        if (Spouses.Count > 0)
        {
            for (int iIdx = 0; iIdx <= Spouses.Count - 1; iIdx++)
            {
                sb.AppendLine(PrintFamSpouseLink(iIdx));
            }
        }

        if (!string.IsNullOrEmpty(FSFTID))
        {
            sb.Append(_printLabelValue(_level + 1, FSIDTag, FSFTID));
        }

        // A UID holding '|' is split into several UID lines. For "A | B|", RemoveEmptyEntries
        // drops the trailing empty piece and Trim turns " B" into "B", giving two _UID lines with
        // A and B.
        if (!string.IsNullOrEmpty(UID))
        {
            if (UID.Contains("|"))
            {
                var uids = UID.Split(['|'], StringSplitOptions.RemoveEmptyEntries);
                foreach (string oneUID in uids)
                {
                    sb.Append(_printLabelValue(_level + 1, UIDTag, oneUID.Trim()));
                }
            }
            else
            {
                // A UID without '|' is written untrimmed.
                sb.Append(_printLabelValue(_level + 1, UIDTag, UID));
            }
        }

        if (!string.IsNullOrEmpty(AFN))
            sb.Append(_printLabelValue(_level + 1, "AFN", AFN));
        if (REFNs.Count > 0)
        {
            for (int iIdx = 0; iIdx <= REFNs.Count - 1; iIdx++)
            {
                sb.Append(REFNs[iIdx].Print());
            }
        }
        sb.Append(base.Print());
        return sb;
    }

    public string PrintFamChildLink(int pIdx)
    {
        return Convert.ToString(_level + 1) + " FAMC @F" + Children[pIdx].FamilyID + "@";
    }

    /// <summary>
    /// The same as PrintFamChildLink, but for Spouses, with the FAMS tag.
    /// </summary>
    public string PrintFamSpouseLink(int pIdx)
    {
        return Convert.ToString(_level + 1) + " FAMS @F" + Spouses[pIdx].FamilyID + "@";
    }

    public string PrintSex()
    {
        return _printLabelValue(_level + 1, "SEX", Sex);
    }
}

/// <summary>
/// An OBJE link on another structure, either as a pointer to a multimedia record or as an inline
/// block with FORM, TITL, FILE and REFN.
/// </summary>
public class cGedcomMultimediaLink : cGedcomObject_Note
{
    public string File { get; set; }

    public string Form { get; set; }

    public string Title { get; set; }

    public string FilingRef { get; set; }

    public string XREF { get; set; }

    /// <summary>
    /// Inline form. XREF is set to empty, so Print takes the inline branch. Every string passed
    /// here is later trimmed, so none may be null.
    /// </summary>
    public cGedcomMultimediaLink(int pLevel, string pForm, string pTitle, string pFile, string pFilingRef)
    {
        _level = pLevel;
        XREF = "";
        Form = pForm;
        Title = pTitle;
        File = pFile;
        FilingRef = pFilingRef;
    }

    /// <summary>
    /// Pointer form. The inline fields are set to empty strings, so they are never null.
    /// </summary>
    public cGedcomMultimediaLink(int pLevel, string pXREF)
    {
        _level = pLevel;
        XREF = pXREF;
        Form = "";
        Title = "";
        File = "";
        FilingRef = "";
    }

    public override StringBuilder Print()
    {
        var sb = new StringBuilder();

        // A non-empty XREF wins, and only the pointer line is written. For XREF " 7 ", the value
        // is "@O7@".
        if (!string.IsNullOrEmpty(XREF))
        {
            sb.Append(_printLabelValue(_level, "OBJE", "@O" + XREF.Trim() + "@"));
        }
        else
        {
            sb.AppendLine(_level + " OBJE");
            sb.Append(_printLabelValue(_level + 1, "FORM", Form.Trim()));
            sb.Append(_printLabelValue(_level + 1, "TITL", Title.Trim()));
            sb.Append(_printLabelValue(_level + 1, "FILE", File.Trim()));
            sb.Append(_printLabelValue(_level + 1, "REFN", FilingRef.Trim()));
        }
        sb.Append(base.Print());
        return sb;
    }
}

/// <summary>
/// A top-level OBJE record. When FORM is not set, it works out FORM and an optional _TYPE from the
/// file extension.
/// </summary>
public class cGedcomMultimediaRecord : cGedcomObject_NoteCitation
{
    public string File { get; set; }

    public string Form { get; set; }

    public string Title { get; set; }

    public string REFN { get; set; }

    /// <summary>
    /// When true, a _TYPE line is written if the extension maps to a type.
    /// </summary>
    public bool IncType { get; set; }

    /// <summary>
    /// When true, FORM, TITL and _TYPE go at _level + 1, beside FILE. Otherwise they go at _level +
    /// 2, nested under FILE.
    /// </summary>
    public bool ForceGed5 { get; set; }

    public string XREF { get; set; }

    public cGedcomMultimediaRecord(int pLevel, string pXREF, string pFile, string pForm, string pTitle, string pFilingRef)
    {
        _level = pLevel;
        XREF = pXREF;
        File = pFile;
        Form = pForm;
        Title = pTitle;
        REFN = pFilingRef;
    }

    public override StringBuilder Print()
    {
        var sb = new StringBuilder();
        // For level 0 and XREF "3", this writes "0 @O3@ OBJE".
        sb.AppendLine(_level + " @O" + XREF + "@ OBJE");
        string type = "";
        // With no File, only the header and the inherited citation and note lines are written.
        // FORM, TITL, _TYPE and REFN are all skipped.
        if (!string.IsNullOrEmpty(File))
        {
            sb.Append(_printLabelValue(_level + 1, "FILE", File));
            if (string.IsNullOrEmpty(Form))
            {
                // GetExtension returns the extension with its dot, and the switch compares strings
                // exactly, so ".JPG" or ".tiff" fall to default. The chosen Form is written back
                // to the property, so a later Print finds Form set, skips the switch and leaves
                // type empty.
                switch (System.IO.Path.GetExtension(File))
                {
                    case ".bmp":
                        {
                            Form = "bmp";
                            type = "PHOTO";
                            break;
                        }

                    case ".gif":
                        {
                            Form = "gif";
                            type = "PHOTO";
                            break;
                        }

                    case ".jpg":
                    case ".jpeg":
                        {
                            Form = "jpg";
                            type = "PHOTO";
                            break;
                        }

                    case ".ole":
                        {
                            Form = "ole";
                            type = "OTHER";
                            break;
                        }

                    case ".pcx":
                        {
                            Form = "pcx";
                            type = "PHOTO";
                            break;
                        }

                    case ".tif":
                        {
                            Form = "tif";
                            type = "PHOTO";
                            break;
                        }

                    case ".wav":
                        {
                            Form = "wav";
                            type = "SOUND";
                            break;
                        }

                    // Sound and document extensions set only type. Form stays empty, so no FORM
                    // line is written for them.
                    case ".mp3":
                        {
                            type = "SOUND";
                            break;
                        }

                    case ".pdf":
                    case ".doc":
                    case ".txt":
                        {
                            type = "DOCUMENT";
                            break;
                        }

                    // An unknown extension gives no FORM and no type.
                    default:
                        {
                            Form = "";
                            break;
                        }
                }

            }

            if (!string.IsNullOrEmpty(Form))
            {
                if (ForceGed5)
                {
                    sb.Append(_printLabelValue(_level + 1, "FORM", Form));
                }
                else
                {
                    // Without ForceGed5, a record at level 0 gets FILE at 1 and FORM at 2.
                    sb.Append(_printLabelValue(_level + 2, "FORM", Form));
                }
            }
            if (!string.IsNullOrEmpty(Title))
            {
                if (ForceGed5)
                {
                    sb.Append(_printLabelValue(_level + 1, "TITL", Title));
                }
                else
                {
                    sb.Append(_printLabelValue(_level + 2, "TITL", Title));
                }
            }

            if (IncType)
            {
                if (!string.IsNullOrEmpty(type))
                {
                    if (ForceGed5)
                    {
                        sb.Append(_printLabelValue(_level + 1, "_TYPE", type));
                    }
                    else
                    {
                        sb.Append(_printLabelValue(_level + 2, "_TYPE", type));
                    }
                }
            }

            // REFN is written at _level + 1 whenever File is set, even if REFN is empty.
            sb.Append(_printLabelValue(_level + 1, "REFN", REFN));
        }
        sb.Append(base.Print());
        return sb;
    }
}

/// <summary>
/// A witness identified by name rather than by pointer. Its Print adds nothing and defers wholly to
/// cGedcomEventWitness.
/// </summary>
public class cGedcomNamedWitness : cGedcomEventWitness {
    public string Given { get; set; }

    public string Surname { get; set; }

    /// <summary>
    /// Given and Surname are set to empty first. If pLevel does not parse as an int, the
    /// constructor returns early: the names stay empty, Role is not set, and _level keeps whatever
    /// value the base left.
    /// </summary>
    public cGedcomNamedWitness(string pLevel, string pGiven, string pSurname, string pRole)
    {
        Given = "";
        Surname = "";
        var iWork = 0;
        var works = int.TryParse(pLevel, out iWork);
        if (!works) return;
        _level = iWork;
        Given = pGiven;
        Surname = pSurname;
        Role = pRole;
    }

    public override StringBuilder Print()
    {
        var sb = new StringBuilder();
        sb.Append(base.Print());
        return sb;
    }
}

/// <summary>
/// Witness variant that puts the full name on a single _SHAN line.
/// </summary>
public class cGedcomNamedWitness_FH : cGedcomNamedWitness {
    public cGedcomNamedWitness_FH(string pLevel, string pGiven, string pSurname, string pRole)
        : base(pLevel, pGiven, pSurname, pRole)
    {
    }

    public override StringBuilder Print()
    {
        string iName = "";
        var sb = new StringBuilder();
        // Given and Surname must not be null, because both are trimmed. Given " John " with
        // Surname "Smith" gives "John Smith". If Given is blank, only the surname is used; if both
        // are blank, the line ends after "_SHAN ".
        if (Given.Trim().Length > 0)
            iName = Given.Trim();
        if (Surname.Trim().Length > 0)
            iName = iName.Length > 0 ? iName + " " + Surname.Trim() : Surname.Trim();
        sb.AppendLine(_level + " _SHAN " + iName);
        sb.Append(base.Print());
        return sb;
    }
}

/// <summary>
/// Witness variant that writes a _SHAR line with GIVN and SURN sub-lines under it.
/// </summary>
public class cGedcomNamedWitness_RM : cGedcomNamedWitness {

    public cGedcomNamedWitness_RM(string pLevel, string pGiven, string pSurname, string pRole)
        : base(pLevel, pGiven, pSurname, pRole)
    {
    }

    public override StringBuilder Print()
    {
        var sb = new StringBuilder();
        sb.AppendLine(_level + " _SHAR");
        sb.Append(_printLabelValue(_level + 1, "GIVN", Given.Trim()));
        sb.Append(_printLabelValue(_level + 1, "SURN", Surname.Trim()));
        sb.Append(base.Print());
        return sb;
    }
}

/// <summary>
/// A NOTE line with its own source citations below it. Long text is handled by _printLongText.
/// </summary>
public class cGedcomNoteStructure : cGedcomObject_Citation
{
    public string Text { get; set; }

    /// <summary>
    /// The level may be an int or a numeric string. A string that does not parse gives -1. Any
    /// other type leaves _level untouched. pLevel and pText must not be null, because GetType and
    /// ToString are called on them.
    /// </summary>
    public cGedcomNoteStructure(object pLevel, object pText)
    {
        if (pLevel.GetType() == typeof(int))
        {
            _level = (int)pLevel;
        }
        else if (pLevel.GetType() == typeof(string))
        {
            int iLevel;
            if (int.TryParse((string)pLevel, out iLevel))
            {
                _level = iLevel;
            }
            else
            {
                _level = -1;
            }
        }

        Text = pText.ToString();
    }

    public override StringBuilder Print()
    {
        var sb = new StringBuilder();
        sb.Append(_printLongText(_level, "NOTE", Text));
        sb.Append(base.Print());
        return sb;
    }
}

/// <summary>
/// Base class that gives an object a list of source citations and prints them ahead of the base
/// output.
/// </summary>
public class cGedcomObject_Citation : cGEDObject
{
    public List<cGedcomSourceCitation> SourceCitation { get; set; } = new List<cGedcomSourceCitation>();

    public int AddSourceCitation(string pSourceID)
    {
        var sourceList = SourceCitation;
        // The list is passed by ref and read back afterwards, so if _AddSourceCitation replaces
        // the list, the property holds the replacement.
        int iIdx = _AddSourceCitation(pSourceID, ref sourceList);
        SourceCitation = sourceList;
        return iIdx;
    }

    public override StringBuilder Print()
    {
        var sb = new StringBuilder();
        sb.Append(_printList(SourceCitation));
        sb.Append(base.Print());
        return sb;
    }
}

/// <summary>
/// Base class for structures that can carry NOTE children. Note stays null until AddNote is first
/// called.
/// </summary>
public class cGedcomObject_Note : cGEDObject
{
    public List<cGEDObject> Note;

    public void AddNote(string pText, string pSourceID = "")
    {
        if (Note == null)
        {
            Note = new List<cGEDObject>();
        }

        // The check uses the exact runtime type name. Notes on an object whose type is exactly
        // cGedcomEventDetail go at the same level as it, and notes on every other type, including
        // subclasses of cGedcomEventDetail, go one level deeper.
        if (this.GetType().Name != "cGedcomEventDetail")
        {
            Note.Add(new cGedcomNoteStructure(_level + 1, pText));
        }
        else
        {
            Note.Add(new cGedcomNoteStructure(_level, pText));
        }
    }

    public override StringBuilder Print()
    {
        var sb = new StringBuilder();
        // Notes are printed before anything the base class adds, and after the lines of every
        // class derived from this one.
        sb.Append(_printList(Note));
        sb.Append(base.Print());
        return sb;
    }
}

/// <summary>
/// Adds source citations on top of notes. The citations print before the notes.
/// </summary>
public class cGedcomObject_NoteCitation : cGedcomObject_Note
{
    public List<cGedcomSourceCitation> SourceCitation { get; set; }

    public cGedcomObject_NoteCitation()
    {
        SourceCitation = new List<cGedcomSourceCitation>();
    }

    /// <summary>
    /// Same write-back pattern as in cGedcomObject_Citation: the list may be replaced through the
    /// ref and is stored back afterwards.
    /// </summary>
    public int AddSourceCitation(string pSourceID)
    {
         var sourceList = SourceCitation;
         int iIdx = _AddSourceCitation(pSourceID, ref sourceList);
         SourceCitation = sourceList;
         return iIdx;
    }

    public override StringBuilder Print()
    {
        var sb = new StringBuilder();
        sb.Append(_printList(SourceCitation));
        sb.Append(base.Print());
        return sb;
    }
}

/// <summary>
/// Adds multimedia links on top of notes. The links print before the notes.
/// </summary>
public class cGedcomObject_NoteMultimedia : cGedcomObject_Note
{
    public List<cGEDObject> Multimedia { get; set; }

    public cGedcomObject_NoteMultimedia()
    {
        Multimedia = new List<cGEDObject>();
    }

    /// <summary>
    /// The null check is needed because the public setter can clear the list. The level follows the
    /// same exact type-name rule as AddNote. Returns the new link's index.
    /// </summary>
    public virtual int AddMultimediaLink(string pForm, string pTitle, string pFile, string pFilingRef)
    {
        if (Multimedia == null)
        {
            Multimedia = new List<cGEDObject>();
        }

        if (GetType().Name != "cGedcomEventDetail")
        {
            Multimedia.Add(new cGedcomMultimediaLink(_level + 1, pForm, pTitle, pFile, pFilingRef));
        }
        else
        {
            Multimedia.Add(new cGedcomMultimediaLink(_level, pForm, pTitle, pFile, pFilingRef));
        }
        return Multimedia.Count - 1;
    }

    /// <summary>
    /// Pointer-form counterpart of the overload above, with the same level rule and the same return
    /// value.
    /// </summary>
    public virtual int AddMultimediaLink(string pXREF)
    {
        if (Multimedia == null)
        {
            Multimedia = new List<cGEDObject>();
        }

        if (GetType().Name != "cGedcomEventDetail")
        {
            Multimedia.Add(new cGedcomMultimediaLink(_level + 1, pXREF));
        }
        else
        {
            Multimedia.Add(new cGedcomMultimediaLink(_level, pXREF));
        }
        return Multimedia.Count - 1;
    }

    public override StringBuilder Print()
    {
        var sb = new StringBuilder();
        sb.Append(_printList(Multimedia));
        sb.Append(base.Print());
        return sb;
    }
}

/// <summary>
/// Combines citations, multimedia and notes, printed in that order.
/// </summary>
public class cGedcomObject_NoteMultimediaCitation : cGedcomObject_NoteMultimedia
{
    public List<cGedcomSourceCitation> SourceCitation { get; set; } = new List<cGedcomSourceCitation>();

    public int AddSourceCitation(string pSourceID)
    {
        var sourceList = SourceCitation;
        int iIdx = _AddSourceCitation(pSourceID, ref sourceList);
        SourceCitation = sourceList;
        return iIdx;
    }

    public override StringBuilder Print()
    {
        var sb = new StringBuilder();
        sb.Append(_printList(SourceCitation));
        sb.Append(base.Print());
        return sb;
    }
}

/// <summary>
/// A NAME structure. The full name goes on the NAME line, and the separate parts go one level
/// deeper.
/// </summary>
public class cGedcomPersonalNameStructure : cGedcomObject_NoteCitation
{
    public string Given { get; set; }

    public string Name { get; set; }

    public string Nickname { get; set; }

    public string Alias { get; set; }

    public string Prefix { get; set; }

    public string Suffix { get; set; }

    public string Surname { get; set; }

    public string SurnamePrefix { get; set; }

    public cGedcomPersonalNameStructure(int pLevel, string pName)
    {
        _level = pLevel;
        Name = pName;
    }

    /// <summary>
    /// Every part is sent to _printLabelValue, even when it was never set, so how missing parts
    /// appear depends on that helper.
    /// </summary>
    public override StringBuilder Print()
    {
        var sb = new StringBuilder();
        sb.Append(_printLabelValue(_level, "NAME", Name));
        sb.Append(_printLabelValue(_level + 1, "NPFX", Prefix));
        sb.Append(_printLabelValue(_level + 1, "GIVN", Given));
        sb.Append(_printLabelValue(_level + 1, "NICK", Nickname));
        sb.Append(_printLabelValue(_level + 1, "SPFX", SurnamePrefix));
        sb.Append(_printLabelValue(_level + 1, "SURN", Surname));
        sb.Append(_printLabelValue(_level + 1, "NSFX", Suffix));
        sb.Append(base.Print());

        return sb;
    }
}

/// <summary>
/// A PLAC structure with an optional FORM hierarchy line below it.
/// </summary>
public class cGedcomPlaceStructure : cGedcomObject_NoteCitation
{
    public string PlaceHierarchy { get; set; }

    public string PlaceValue { get; set; }

    public cGedcomPlaceStructure(int pLevel, string pPlaceValue)
    {
        _level = pLevel;
        PlaceValue = pPlaceValue;
        PlaceHierarchy = "";
    }

    /// <summary>
    /// A place counts as empty only when both the value and the hierarchy are null or empty.
    /// </summary>
    public bool IsEmpty()
    {
        return string.IsNullOrEmpty(PlaceValue) && string.IsNullOrEmpty(PlaceHierarchy);
    }

    public override StringBuilder Print()
    {
        var sb = new StringBuilder();
        // An empty place produces no output at all, including no citations or notes. Otherwise
        // both strings are trimmed, so each must be non-null.
        if (!IsEmpty())
        {
            sb.Append(_printLabelValue(_level, "PLAC", PlaceValue.Trim()));
            sb.Append(_printLabelValue(_level + 1, "FORM", PlaceHierarchy.Trim()));
            sb.Append(base.Print());
        }
        else
        {
            sb.Append("");
        }
        return sb;
    }
}

/// <summary>
/// A REPO record. Address must be assigned before Print is called, because the constructor does not
/// set it and Print uses it without a check.
/// </summary>
public class cGedcomRepositoryRecord : cGedcomObject_Note
{
    public cGedcomAddressStructure Address { get; set; }

    public string Name { get; set; }

    public string XREF { get; set; }

    public cGedcomRepositoryRecord(int pLevel, string pXREF, string pName)
    {
        _level = pLevel;
        XREF = pXREF;
        Name = pName;
    }

    public override StringBuilder Print()
    {
        var sb = new StringBuilder();
        // For level 0 and XREF "R1", this writes "0 @R1@ REPO". No letter is added to the id.
        sb.AppendLine(_level + " @" + XREF + "@ REPO");
        sb.Append(_printLabelValue(_level + 1, "NAME", Name));

        sb.Append(Address.Print());
        sb.Append(base.Print());
        return sb;
    }
}

/// <summary>
/// A SOUR citation with page, event, role, DATA block and quality lines.
/// </summary>
public class cGedcomSourceCitation : cGedcomObject_NoteMultimedia
{
    public string CitDate { get; set; }

    public string CitEventRole { get; set; }

    public string CitEventType { get; set; }

    public string CitPage { get; set; }

    public string CitQuay { get; set; }

    public string CitSourceID { get; set; }

    public List<string> CitText { get; set; }

    /// <summary>
    /// Every string field and CitText start out empty rather than null, so Print can test
    /// CitDate.Length and CitText.Count safely unless the caller later sets them to null.
    /// </summary>
    public cGedcomSourceCitation(int pLevel, string pSourceID)
    {
        CitPage = "";
        CitEventType = "";
        CitEventRole = "";
        CitDate = "";
        CitText = new List<string>();
        CitQuay = "";
        _level = pLevel;
        CitSourceID = pSourceID;
    }

    public override StringBuilder Print()
    {
        var sb = new StringBuilder();
        sb.AppendLine(_level + " SOUR @" + CitSourceID + "@");
        sb.Append(_printLabelValue(_level + 1, "PAGE", CitPage));
        sb.Append(_printLabelValue(_level + 1, "EVEN", CitEventType));
        // ROLE goes at _level + 2, nested under EVEN.
        sb.Append(_printLabelValue(_level + 2, "ROLE", CitEventRole));
        // The single | evaluates both tests. A DATA line is written when there is a date or at
        // least one text, with DATE and each TEXT entry at _level + 2.
        if (CitDate.Length > 0 | CitText.Count > 0)
        {
            sb.AppendLine((_level + 1) + " DATA");
            sb.Append(_printLabelValue(_level + 2, "DATE", CitDate));
            for (int iIdx = 0; iIdx <= CitText.Count - 1; iIdx++)
            {
                sb.Append(_printLongText(_level + 2, "TEXT", CitText[iIdx]));
            }
        }

        sb.Append(_printLabelValue(_level + 1, "QUAY", CitQuay));
        sb.Append(base.Print());
        return sb;
    }
}

/// <summary>
/// A top-level SOUR record. It can carry multimedia links and notes, but no source citations of its
/// own.
/// </summary>
public class cGedcomSourceRecord : cGedcomObject_NoteMultimedia
{
    public string Abbreviation { get; set; }

    public string Author { get; set; }

    public string PublicationFacts { get; set; }

    public cGedcomSourceRepositoryCitation RepositoryCitation { get; set; }

    public string TextFromSource { get; set; }

    public string Title { get; set; }

    public string REFN { get; set; }

    public string XREF { get; set; }

    public cGedcomSourceRecord(int pLevel, string pXREF, string pAuthor, string pTitle, string pAbbreviation, string pPublicationFacts, string pFilingRef,
                string pTextFromSource)
    {
        _level = pLevel;
        XREF = pXREF;
        Author = pAuthor;
        Title = pTitle;
        Abbreviation = pAbbreviation;
        PublicationFacts = pPublicationFacts;
        TextFromSource = pTextFromSource;
        REFN = pFilingRef;
    }

    /// <summary>
    /// Only one repository citation is kept, so a second call replaces the first.
    /// </summary>
    public void AddRepositoryCitation(string pID, string pCallNumber, string pMediaType)
    {
        RepositoryCitation = new cGedcomSourceRepositoryCitation(_level + 1, pID, pCallNumber, pMediaType);
    }

    public override StringBuilder Print()
    {
        var sb = new StringBuilder();
        sb.AppendLine(_level + " @" + XREF + "@ SOUR");
        // Every text field goes through _printLongText at _level + 1, whether or not it is set.
        sb.Append(_printLongText(_level + 1, "AUTH", Author));
        sb.Append(_printLongText(_level + 1, "TITL", Title));
        sb.Append(_printLongText(_level + 1, "ABBR", Abbreviation));
        sb.Append(_printLongText(_level + 1, "PUBL", PublicationFacts));
        sb.Append(_printLongText(_level + 1, "REFN", REFN));
        sb.Append(_printLongText(_level + 1, "TEXT", TextFromSource));
        if (RepositoryCitation != null)
        {
            sb.Append(RepositoryCitation.Print());
        }

        sb.Append(base.Print());
        return sb;
    }
}

/// <summary>
/// A REPO pointer inside a source record, with CALN and MEDI below it.
/// </summary>
public class cGedcomSourceRepositoryCitation : cGedcomObject_Note
{
    public string CallNumber { get; set; }

    public string ID { get; set; }

    public string MediaType { get; set; }

    public cGedcomSourceRepositoryCitation(int pLevel, string pID, string pCallNumber, string pMediaType)
    {
        _level = pLevel;
        ID = pID;
        CallNumber = pCallNumber;
        MediaType = pMediaType;
    }

    public override StringBuilder Print()
    {
        var sb = new StringBuilder();
        sb.AppendLine(string.Format("{0} REPO @{1}@", _level, ID));
        // The notes are printed here, between the REPO line and CALN, unlike most classes, where
        // they come last. MEDI sits at _level + 2, under CALN.
        sb.Append(base.Print());
        sb.Append(_printLabelValue(_level + 1, "CALN", CallNumber));
        sb.Append(_printLabelValue(_level + 2, "MEDI", MediaType));
        return sb;
    }
}

/// <summary>
/// A spouse-to-family link. The constructor does not set _level, so Print uses whatever level the
/// base leaves.
/// </summary>
public class cGedcomSpouseToFamilyLink : cGedcomObject_Note
{
    public string FamilyID { get; set; }

    public cGedcomSpouseToFamilyLink(object pfamilyid)
    {
        // Accepts any id type by formatting it. A null id becomes an empty string, because
        // string.Format treats a null argument as empty.
        FamilyID = string.Format("{0}", pfamilyid);
    }

    public override StringBuilder Print()
    {
        var sb = new StringBuilder();
        sb.Append(_printLabelValue(_level, "FAMS", "@F" + FamilyID.Trim() + "@"));
        sb.Append(base.Print());
        return sb;
    }
}

/// <summary>
/// A REFN line with an optional TYPE line one level below it.
/// </summary>
public class cGedcomUserReferenceNumber : cGEDObject
{
    public string ID { get; set; }

    public string Type { get; set; }

    public cGedcomUserReferenceNumber(int pLevel, string pID, string pType = "")
    {
        _level = pLevel;
        ID = pID;
        Type = pType;
    }

    public override StringBuilder Print()
    {
        var sb = new StringBuilder();
        sb.Append(_printLabelValue(_level, "REFN", ID));
        sb.Append(_printLabelValue(_level + 1, "TYPE", Type));
        sb.Append(base.Print());
        return sb;
    }
}

/// <summary>
/// A witness given by a pointer to an individual. A level string that does not parse gives -1.
/// </summary>
public class cGedcomWitness : cGedcomEventWitness
{
    public string ID { get; set; }

    public cGedcomWitness(string pLevel, string pID, string pRole)
    {
        int iLevel;
        if (int.TryParse(pLevel, out iLevel))
        {
            _level = iLevel;
        }
        else
        {
            _level = -1;
        }
        ID = pID;
        Role = pRole;
    }

    public override StringBuilder Print()
    {
        var sb = new StringBuilder();
        // For level "2" and ID "9", this writes "2 _SHAR @I9@", followed by whatever the base
        // witness class prints.
        sb.AppendLine(string.Format("{0} _SHAR @I{1}@", _level, ID));
        sb.Append(base.Print());
        return sb;
    }
}
