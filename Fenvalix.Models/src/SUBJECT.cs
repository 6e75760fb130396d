/*
 * Describes one subject record. It holds up to four name parts, each with its own nullable name
 * ID, and three event slots with a date, location and sort date, all as text. It also has place
 * links for six administrative levels, stored both as nullable part IDs and as separate strings,
 * and it ends with audit fields. The properties after the audit block carry [Editable(false)] and
 * hold include flags and export values next to the stored data.
 */
namespace Fenvalix.Models;

using System;
using System.ComponentModel.DataAnnotations;

        public class SUBJECT
        {
            /// <summary>
            /// [Key] marks SUBJECTID as the identity that other rows, such as the subject to
            /// document links, refer to.
            /// </summary>
            [Key]
            public long SUBJECTID { get; set; }

            public int SUBJECTTYPE { get; set; }

            public bool ISCOMPOSITE { get; set; }

            /// <summary>
            /// Name1 to Name4 hold name parts as text. NAMEID1 to NAMEID4 below are separate
            /// nullable longs, and nothing here keeps a text part and an ID in agreement.
            /// </summary>
            public string Name1 { get; set; }

            public string Name2 { get; set; }

            public string Name3 { get; set; }

            public string Name4 { get; set; }

            public Nullable<long> NAMEID1 { get; set; }

            public Nullable<long> NAMEID2 { get; set; }

            public Nullable<long> NAMEID3 { get; set; }

            public Nullable<long> NAMEID4 { get; set; }

            public string ALIAS { get; set; }

            public string NICKNAME { get; set; }

            public string ALTERNATEID { get; set; }

            public string ALTFIELD1 { get; set; }

            public string ALTFIELD2 { get; set; }

            /// <summary>
            /// Each of the three event slots has a date, a location and a sort date, and all three
            /// are strings. Ordering by an EVENTnSORTDATE value therefore compares text unless the
            /// caller parses it first.
            /// </summary>
            public string EVENT1DATE { get; set; }

            public string EVENT1LOCATION { get; set; }

            public string EVENT1SORTDATE { get; set; }

            public string EVENT2DATE { get; set; }

            public string EVENT2LOCATION { get; set; }

            public string EVENT2SORTDATE { get; set; }

            public string EVENT3DATE { get; set; }

            public string EVENT3LOCATION { get; set; }

            public string EVENT3SORTDATE { get; set; }

            /// <summary>
            /// ADM0 to ADM5 part IDs are nullable links. The ADM0PLACE to ADM5PLACE strings further
            /// down cover the same six levels and are set on their own, so one can be filled while
            /// the other is empty.
            /// </summary>
            public Nullable<long> ADM0PLACEPARTID { get; set; }

            public Nullable<long> ADM1PLACEPARTID { get; set; }

            public Nullable<long> ADM2PLACEPARTID { get; set; }

            public Nullable<long> ADM3PLACEPARTID { get; set; }

            public Nullable<long> ADM4PLACEPARTID { get; set; }

            public Nullable<long> ADM5PLACEPARTID { get; set; }

            /// <summary>
            /// Coordinates are stored as strings, so any numeric use needs parsing and must cope
            /// with null or empty values.
            /// </summary>
            public string PLACELATITUDE { get; set; }

            public string PLACELONGITUDE { get; set; }

            public string OTHERSURNAMES { get; set; }

            public string MARRIEDNAMES { get; set; }

            public string SEX { get; set; }

            /// <summary>
            /// ISLIVING is a plain bool, so a subject whose value was never set reads as false.
            /// </summary>
            public bool ISLIVING { get; set; }

            public string REMARKS { get; set; }

            public string EXTRA1 { get; set; }

            public string EXTRA2 { get; set; }

            public string EXTRA3 { get; set; }

            public string DESCRIPTION { get; set; }

            public string ENTITYTYPE { get; set; }

            public Nullable<long> ENTITYTYPEID { get; set; }

            public string UIDLIST { get; set; }

            public string FSFTID { get; set; }

            public string URL { get; set; }

            public Nullable<long> CREATEDBYID { get; set; }

            public Nullable<System.DateTime> CREATEDDATE { get; set; }

            public Nullable<long> UPDATEDBYID { get; set; }

            public Nullable<System.DateTime> UPDATEDDATE { get; set; }

            public string ADM0PLACE { get; set; }

            public string ADM1PLACE { get; set; }

            public string ADM2PLACE { get; set; }

            public string ADM3PLACE { get; set; }

            public string ADM4PLACE { get; set; }

            public string ADM5PLACE { get; set; }
            /// <summary>
            /// Every property from here on has [Editable(false)]. The attribute is only metadata
            /// for tools that read data annotations; it does not stop code from assigning these
            /// properties.
            /// </summary>
            [Editable(false)]
            public string LinkedID { get; set; }
            [Editable(false)]
            public long IDIR { get; set; }
            [Editable(false)]
            public string AFN { get; set; }
            [Editable(false)]
            public string RefNo { get; set; }
            /// <summary>
            /// Include and the Inc flags below are plain bools that default to false, so each one
            /// stays off until it is set explicitly.
            /// </summary>
            [Editable(false)]
            public bool Include { get; set; }
            [Editable(false)]
            public bool IncGiven { get; set; }
            [Editable(false)]
            public bool IncSurname { get; set; }
            [Editable(false)]
            public bool IncPrefix { get; set; }
            [Editable(false)]
            public bool IncSuffix { get; set; }
            [Editable(false)]
            public bool IncNickname { get; set; }
            [Editable(false)]
            public bool IncSex { get; set; }
            [Editable(false)]
            public bool IncBirth { get; set; }
            [Editable(false)]
            public bool IncMarriage { get; set; }
            [Editable(false)]
            public bool IncDeath { get; set; }
            [Editable(false)]
            public bool IncBuried { get; set; }
            [Editable(false)]
            public bool IncChris { get; set; }
            [Editable(false)]
            public bool IncCiteName { get; set; }
            [Editable(false)]
            public bool IncCiteUnspecified { get; set; }
            [Editable(false)]
            public bool IncFamily { get; set; }
            [Editable(false)]
            public string Role { get; set; }
            [Editable(false)]
            public string FamilyPsn { get; set; }
            /// <summary>
            /// citename and citeunspecifiedcomment hold the text that goes with the IncCiteName and
            /// IncCiteUnspecified flags. Their lower-case names must be used as they stand.
            /// </summary>
            [Editable(false)]
            public string citename { get; set; }
            [Editable(false)]
            public string citeunspecifiedcomment { get; set; }
            [Editable(false)]
            public bool IncRefNo { get; set; }
            [Editable(false)]
            public bool IncAFN { get; set; }
            [Editable(false)]
            public bool IncFSID { get; set; }
        }
