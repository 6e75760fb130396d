/*
 * Builds GEDCOM text for event details, witnesses, family and individual events, family records,
 * addresses and child-to-family links. Each class keeps a `_level` and string fields, and its
 * `Print` returns a `StringBuilder` of lines in the form "level TAG value". Nested structures
 * print at deeper levels, and each appends its base class's `Print` output last. A family record
 * prints its events, each event prints its detail, and the detail prints its place, address and
 * witnesses, so one `Print` call on the outer object yields the whole block. `CitationFields` and
 * `Field` are the shapes `XmlSerializer` maps to a Root element holding a Fields array.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Text;

namespace Fenvalix.DataService
{
    public class cGedcomEventDetail : cGedcomObject_NoteMultimediaCitation
    {
        public cGedcomAddressStructure EventAddress { get; set; }
        public string EventAge { get; set; }
        public string EventAgency { get; set; }
        public string EventCause { get; set; }

        public string EventDate { get; set; }
        public List<string> EventPersonAges { get; set; }
        public cGedcomPlaceStructure EventPlace { get; set; }
        public string EventType { get; set; }
        public List<cGedcomEventWitness> EventWitnesses { get; set; }

        /// <summary>
        /// `EventAge`, `EventAgency` and `EventCause` start empty so that `Print` can call `Trim`
        /// on them. The place and address are created at the detail's own level, not one deeper.
        /// `EventWitnesses` stays null until the first `AddWitness` call.
        /// </summary>
        public cGedcomEventDetail(int pLevel, string pEventType, string pEventDate, string pPlaceValue, string pAddrLine)
        {
            EventAge = string.Empty;
            EventAgency = "";
            EventCause = "";
            _level = pLevel;
            EventType = pEventType;
            EventDate = pEventDate;
            EventPlace = new cGedcomPlaceStructure(_level, pPlaceValue);
            EventAddress = new cGedcomAddressStructure(_level, pAddrLine);
            EventPersonAges = new List<string>();
        }

        /// <summary>
        /// The witness gets this detail's level as a string. It can be added to a list of
        /// `cGedcomEventWitness`, so `cGedcomWitness` derives from that type. A note is attached
        /// only when `pIncRemarks` is true and the remarks are non-empty. The method always returns
        /// null.
        /// </summary>
        public object AddWitness(string pID, string pRole, bool pIncRemarks, string pRemarks)
        {
            cGedcomWitness witness = new cGedcomWitness(_level.ToString(), pID, pRole);
            if (EventWitnesses == null)
            {
                EventWitnesses = new List<cGedcomEventWitness>();
            }
            if (pIncRemarks && !string.IsNullOrEmpty(pRemarks))
            {
                witness.AddNote(pRemarks, "");
            }
            EventWitnesses.Add(witness);
            return null;
        }

        // Alt version of AddWitness for FamilyHistoryGedcom and RootsMagicGedcom
        public object AddWitness(string pGiven, string pSurname, string pRole, bool pIncRemarks, string pRemarks, Common.EFileInterfaceType pExtFileType)
        {
            if (EventWitnesses == null)
            {
                EventWitnesses = new List<cGedcomEventWitness>();
            }
            // Only `RootsMagicDB` and `FamilyHistoryDB` add a named witness. Any other file type
            // adds nothing, but the list was already created above, so `EventWitnesses` ends up as
            // an empty non-null list.
            switch (pExtFileType)
            {
                case Common.EFileInterfaceType.RootsMagicDB:
                {
                    cGedcomNamedWitness_RM witness = new cGedcomNamedWitness_RM(_level.ToString(), pGiven, pSurname, pRole);

                    if (pIncRemarks && !string.IsNullOrEmpty(pRemarks))
                    {
                        witness.AddNote(pRemarks, "");
                    }

                    EventWitnesses.Add(witness);
                    break;
                }
                case Common.EFileInterfaceType.FamilyHistoryDB:
                {
                    cGedcomNamedWitness_FH witness = new cGedcomNamedWitness_FH(_level.ToString(), pGiven, pSurname, pRole);

                    if (pIncRemarks && !string.IsNullOrEmpty(pRemarks))
                    {
                        witness.AddNote(pRemarks, "");
                    }

                    EventWitnesses.Add(witness);
                    break;
                }
            }

            // This has to be here to keep the method returning something
            return null;
        }
        /// <summary>
        /// Output order is TYPE, DATE, place, address, ages, AGNC, CAUS, then witnesses, then the
        /// base output. `EventType` and `EventDate` are trimmed directly, so they must not be null.
        /// </summary>
        public override StringBuilder Print()
        {
            StringBuilder sb = new StringBuilder();

            sb.Append(_printLabelValue(_level, "TYPE", EventType.Trim()));

            sb.Append(_printLabelValue(_level, "DATE", EventDate.Trim()));

            sb.Append(EventPlace.Print());
            sb.Append(EventAddress.Print());

            // A non-empty `EventPersonAges` replaces the single AGE line with per-spouse ages.
            // Index 0 goes under HUSB and index 1 under WIFE, each followed by an AGE one level
            // deeper. Index 1 is read whenever the list is non-empty, so the list must hold both
            // entries, using an empty string for an absent age. For example, ["34", ""] gives a
            // HUSB entry with AGE 34 and no WIFE entry.
            if (EventPersonAges.Count > 0)
            {
                if (!String.IsNullOrEmpty(EventPersonAges[0]))
                {
                    sb.Append(_printLabelValue(_level, "HUSB", " "));
                    sb.Append(_printLabelValue(_level + 1, "AGE", EventPersonAges[0].Trim()));
                }
                if (!String.IsNullOrEmpty(EventPersonAges[1]))
                {
                    sb.Append(_printLabelValue(_level, "WIFE", " "));
                    sb.Append(_printLabelValue(_level + 1, "AGE", EventPersonAges[1].Trim()));
                }
            }
            else
            {
                sb.Append(_printLabelValue(_level, "AGE", EventAge.Trim()));
            }

            sb.Append(_printLabelValue(_level, "AGNC", EventAgency.Trim()));

            sb.Append(_printLabelValue(_level, "CAUS", EventCause.Trim()));

            // Witnesses appear only after at least one `AddWitness` call has created the list.
            if (EventWitnesses != null)
            {
                foreach (cGedcomEventWitness item in EventWitnesses)
                {
                    sb.Append(item.Print());
                }
            }
            sb.Append(base.Print());

            return sb;
        }
    }

    /// <summary>
    /// Defaults to level 0 with an empty role. Derived witness types receive their level through
    /// their own constructors.
    /// </summary>
    public class cGedcomEventWitness : cGedcomObject_Note
    {
        public string Role { get; set; }
        public cGedcomEventWitness()
        {
            Role = "";
            _level = 0;
        }

        /// <summary>
        /// The ROLE line is built by hand rather than through `_printLabelValue`, so it is written
        /// even when `Role` is empty. At level 2 with role "Godparent", the line is "3 ROLE
        /// Godparent".
        /// </summary>
        public override StringBuilder Print()
        {
           StringBuilder sb = new StringBuilder();
            sb.AppendLine((_level + 1) + " ROLE " + Role);
            sb.Append(base.Print());

            return sb;
        }
    }

    /// <summary>
    /// A family event line whose tag already carries the description. The detail sits one level
    /// deeper.
    /// </summary>
    public class cGedcomFamilyEventStructure : cGEDObject
    {
        public string EventDesc { get; set; }
        public cGedcomEventDetail EventDetail { get; set; }
        public string EventTag { get; set; }
        public cGedcomFamilyEventStructure(int pLevel, string pEventTag, string pEventType, string pEventDate,
            string pEventPlace, string pEventAddr, string pEventDesc)
        {
            _level = pLevel;
            // Tag and description are joined and trimmed here. "MARR" with "Y" gives "MARR Y", and
            // "MARR" with "" gives "MARR". `EventDesc` is then cleared, so `Print` adds nothing
            // more unless it is set later.
            EventTag = (pEventTag + " " + pEventDesc).Trim();
            EventDesc = "";

            EventDetail = new cGedcomEventDetail(_level + 1, pEventType, pEventDate, pEventPlace, pEventAddr);
        }
        public override StringBuilder Print()
        {
            StringBuilder sb = new StringBuilder();

            // Throws if EventDesc is later set to null; the constructor starts it empty.
            // Print also rewrites the property each time, so a second Print adds no extra space,
            // since the value is trimmed first.
            if (EventDesc.Trim().Length <= 0)
            {
                EventDesc = "";
            }
            else
            {
                EventDesc = " " + EventDesc.Trim();
            }

            // This line always ends with a trailing space after the tag and description, unlike
            // the individual event line.
            sb.AppendLine(_level + " " + EventTag + EventDesc + " ");
            sb.Append(EventDetail.Print());
            sb.Append(base.Print());

            return sb;
        }
    }

    /// <summary>
    /// A top-level FAM record whose spouse links use the tags HUSB and WIFE. The spouse ages,
    /// spouse IDs and child count are stored exactly as passed.
    /// </summary>
    public class cGedcomFamRecord : cGedcomObject_NoteMultimediaCitation
    {
        public List<string> ChildIDs { get; set; }
        public List<cGedcomIndividualEventStructure> Events { get; set; }
        public string NumberOfChildren { get; set; }
        public string SpouseAge_1 { get; set; }
        public string SpouseAge_2 { get; set; }
        public string SpouseID_1 { get; set; }
        public string SpouseID_2 { get; set; }
        public string SpouseTag_1 { get; set; }
        public string SpouseTag_2 { get; set; }
        public string XREF { get; set; }

        public cGedcomFamRecord(string pXREF, string pSpouseID_1, string pSpouseAge_1, string pSpouseID_2,
            string pSpouseAge_2, string pNumberOfChildren)
        {
            Events = new List<cGedcomIndividualEventStructure>();
            SpouseTag_1 = "HUSB";
            SpouseTag_2 = "WIFE";
            ChildIDs = new List<string>();
            _level = 0;
            XREF = pXREF;
            SpouseID_1 = pSpouseID_1;
            SpouseAge_1 = pSpouseAge_1;
            SpouseID_2 = pSpouseID_2;
            SpouseAge_2 = pSpouseAge_2;
            NumberOfChildren = pNumberOfChildren;
        }

        public void AddChild(string pChildID)
        {
            if (ChildIDs == null)
            {
                ChildIDs = new List<string>();
            }
            ChildIDs.Add(pChildID);
        }

        /// <summary>
        /// Appends the event and returns its index in `Events`, so the first event returns 0 and
        /// the second returns 1.
        /// </summary>
        public int addevent(ref cGedcomIndividualEventStructure pEvent)
        {
            Events.Add(pEvent);
            return Events.Count - 1;
        }

        public override StringBuilder Print()
        {
            StringBuilder sb = new StringBuilder();

            sb.AppendLine(_level + " @F" + XREF + "@ FAM");
            if (Events != null && Events.Count > 0)
            {
                int eventIdx = 0;
                for (eventIdx = 0; eventIdx <= Events.Count - 1; eventIdx++)
                {
                    cGedcomIndividualEventStructure iEvent = Events[eventIdx];
                    sb.Append(iEvent.Print());
                }
            }

            // `Length` is read without a null check, so both spouse ages must be non-null. The
            // HUSB/WIFE age pairs are written at levels `_level`+2 and `_level`+3, directly after
            // the events.
            if (SpouseAge_1.Length > 0)
            {
                sb.AppendLine((_level + 2) + " " + SpouseTag_1);
                sb.AppendLine((_level + 3) + " AGE " + SpouseAge_1);
            }

            if (SpouseAge_2.Length > 0)
            {
                sb.AppendLine((_level + 2) + " " + (SpouseTag_2));
                sb.AppendLine((_level + 3) + " AGE " + SpouseAge_2);
            }

            // Spouse IDs are wrapped as individual references, so "12" becomes "@I12@". A null or
            // empty ID writes no link.
            if (!string.IsNullOrEmpty(SpouseID_1))
            {
                sb.Append(_printLabelValue(_level + 1, SpouseTag_1, "@I" + SpouseID_1 + "@"));
            }

            if (!string.IsNullOrEmpty(SpouseID_2))
            {
                sb.Append(_printLabelValue(_level + 1, SpouseTag_2, "@I" + SpouseID_2 + "@"));
            }

            // Children print in the order `AddChild` added them, each as CHIL "@I<id>@".
            if (ChildIDs != null && ChildIDs.Count > 0)
            {
                for (int childCounter = 0; childCounter <= ChildIDs.Count - 1; childCounter++)
                {
                    string childId = ChildIDs[childCounter];
                    sb.Append(_printLabelValue(_level + 1, "CHIL", "@I" + childId + "@"));
                }
            }
            // NCHI always takes `NumberOfChildren` as given. It is not derived from the `ChildIDs`
            // count.
            sb.Append(_printLabelValue((_level + 1), "NCHI", NumberOfChildren));

            sb.Append(base.Print());

            return sb;
        }
    }

    /// <summary>
    /// An individual event line with an optional family reference. The detail sits one level
    /// deeper.
    /// </summary>
    public class cGedcomIndividualEventStructure : cGEDObject
    {
        public string EventDesc { get; set; }
        public cGedcomEventDetail EventDetail { get; set; }
        public string EventFam { get; set; }
        public string EventTag { get; set; }

        public cGedcomIndividualEventStructure(int pLevel, string pEventTag, string pEventType, string pEventDesc,
            string pEventDate, string pEventPlace, string pEventAddr)
        {
            _level = pLevel;
            EventTag = pEventTag;
            EventDesc = pEventDesc;
            EventDetail = new cGedcomEventDetail(_level + 1, pEventType, pEventDate, pEventPlace, pEventAddr);
        }
  
        public override StringBuilder Print()
        {
            StringBuilder sb = new StringBuilder();

            // Same normalisation as the family event. `EventDesc` comes straight from the
            // constructor, so a null description throws here. Repeated `Print` calls do not add
            // extra leading spaces.
            if (EventDesc.Trim().Length <= 0)
            {
                EventDesc = "";
            }
            else
            {
                EventDesc = " " + EventDesc.Trim();
            }

            sb.AppendLine(_level + " " + EventTag + EventDesc);
            sb.Append(EventDetail.Print());

            // `EventFam` is wrapped only in "@", with no "F" prefix. The stored value must already
            // carry whatever prefix the family xref uses, unlike `cGedcomChildToFamilyLink`, which
            // adds "F" itself.
            if (EventFam != null)
            {
                sb.Append(_printLabelValue(_level + 1, "FAMC", "@" + EventFam + "@"));
            }

            sb.Append(base.Print());

            return sb;
        }
    }

    /// <summary>
    /// `XmlSerializer` reads and writes this as a Root element containing a Fields array of `Field`
    /// items. `IsNullable` lets the root be written as nil.
    /// </summary>
    [System.Xml.Serialization.XmlRoot("Root", IsNullable = true)]
    public class CitationFields
    {
        [System.Xml.Serialization.XmlArray("Fields")]
        public Field[] Fields;
    }

    /// <summary>
    /// Public fields, so `XmlSerializer` maps each `Field` to Name and Value child elements.
    /// </summary>
    public class Field
    {
        public string Name;
        public string Value;
    }

    public class cGedcomAddressStructure : cGEDObject
    {
        public string City { get; set; }
        public string Country { get; set; }
        public string Email1 { get; set; }
        public string Email2 { get; set; }
        public string Email3 { get; set; }
        public string Fax1 { get; set; }
        public string Fax2 { get; set; }
        public string Fax3 { get; set; }
        public string Line { get; set; }
        public string Line1 { get; set; }
        public string Line2 { get; set; }
        public string Phone1 { get; set; }
        public string Phone2 { get; set; }
        public string Phone3 { get; set; }
        public string PostalCode { get; set; }
        public string State { get; set; }
        public string Url1 { get; set; }
        public string Url2 { get; set; }
        public string Url3 { get; set; }
        /// <summary>
        /// Every field starts empty so that `Print` can `Trim` them. `Line` is then replaced by
        /// `pLine`, so a null `pLine` makes `Print` throw at `Line.Length` whenever any other field
        /// is filled.
        /// </summary>
        public cGedcomAddressStructure(int pLevel, string pLine)
        {
            Line = "";
            Line1 = "";
            Line2 = "";
            City = "";
            State = "";
            PostalCode = "";
            Country = "";
            Phone1 = "";
            Phone2 = "";
            Phone3 = "";
            Email1 = "";
            Email2 = "";
            Email3 = "";
            Fax1 = "";
            Fax2 = "";
            Fax3 = "";
            Url1 = "";
            Url2 = "";
            Url3 = "";
            
            _level = pLevel;
            Line = pLine;
        }

        /// <summary>
        /// Returns true only when all 19 strings are null or empty. The mix of &amp; and &amp;&amp;
        /// gives the same result on these booleans. Whitespace-only values count as content, so an
        /// address holding " " still prints.
        /// </summary>
        public bool IsEmpty()
        {
            if (string.IsNullOrEmpty(Line) && string.IsNullOrEmpty(Line1) && string.IsNullOrEmpty(Line2) && string.IsNullOrEmpty(City) &&
                string.IsNullOrEmpty(State) & string.IsNullOrEmpty(PostalCode) && string.IsNullOrEmpty(Country) && string.IsNullOrEmpty(Phone1) &&
                string.IsNullOrEmpty(Phone2) && string.IsNullOrEmpty(Phone3) & string.IsNullOrEmpty(Email1) && string.IsNullOrEmpty(Email2) &&
                string.IsNullOrEmpty(Email3) && string.IsNullOrEmpty(Fax1) && string.IsNullOrEmpty(Fax2) & string.IsNullOrEmpty(Fax3) && string.IsNullOrEmpty(Url1) &&
                string.IsNullOrEmpty(Url2) & string.IsNullOrEmpty(Url3))
                return true;
            else
                return false;
        }

        /// <summary>
        /// An empty address yields an empty builder, so an event detail prints nothing for it, not
        /// even the base output.
        /// </summary>
        public override StringBuilder Print()
        {
            StringBuilder sb = new StringBuilder();

            if (!this.IsEmpty())
            {

                // With no free-text line a bare "ADDR" line is written, so the ADR1 to CTRY parts
                // still have a parent.
                if (Line.Length <= 0)
                {
                    sb.AppendLine(_level + " ADDR");
                }
                else
                {
                    sb.Append(_printLongText(_level, "ADDR", Line));
                }

                // ADR1 through CTRY sit one level under ADDR. PHON, EMAIL, FAX and WWW are written
                // at the same level as ADDR, as its siblings.
                sb.Append(_printLabelValue(_level + 1, "ADR1", Line1.Trim()));
                sb.Append(_printLabelValue(_level + 1, "ADR2", Line2.Trim()));
                sb.Append(_printLabelValue(_level + 1, "CITY", City.Trim()));
                sb.Append(_printLabelValue(_level + 1, "STAE", State.Trim()));
                sb.Append(_printLabelValue(_level + 1, "POST", PostalCode.Trim()));
                sb.Append(_printLabelValue(_level + 1, "CTRY", Country.Trim()));
                sb.Append(_printLabelValue(_level, "PHON", Phone1.Trim()));
                sb.Append(_printLabelValue(_level, "PHON", Phone2.Trim()));
                sb.Append(_printLabelValue(_level, "PHON", Phone3.Trim()));
                sb.Append(_printLabelValue(_level, "EMAIL", Email1.Trim()));
                sb.Append(_printLabelValue(_level, "EMAIL", Email2.Trim()));
                sb.Append(_printLabelValue(_level, "EMAIL", Email3.Trim()));
                sb.Append(_printLabelValue(_level, "FAX", Fax1.Trim()));
                sb.Append(_printLabelValue(_level, "FAX", Fax2.Trim()));
                sb.Append(_printLabelValue(_level, "FAX", Fax3.Trim()));
                sb.Append(_printLabelValue(_level, "WWW", Url1.Trim()));
                sb.Append(_printLabelValue(_level, "WWW", Url2.Trim()));
                sb.Append(_printLabelValue(_level, "WWW", Url3.Trim()));
                sb.Append(base.Print());
            }
            else
            {
                sb.Append("");
            }

            return sb;
        }
    }

    public class cGedcomChildToFamilyLink : cGedcomObject_Note
    {
        public string FamilyID { get; set; }
        public cGedcomChildToFamilyLink(object pfamilyid)
        {
            FamilyID = "";
            FamilyID = pfamilyid.ToString();
        }

        public override StringBuilder Print()
        {
            StringBuilder sb = new StringBuilder();

            sb.Append(_printLabelValue(_level, "FAMC", "@F" + FamilyID.Trim() + "@"));
            sb.Append(base.Print());

            return sb;
        }
    }

}
