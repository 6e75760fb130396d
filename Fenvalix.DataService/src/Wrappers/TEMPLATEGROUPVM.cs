/*
 * Wraps a TEMPLATEGROUP model in a ModelWrapper so each of its columns can be read, edited and
 * compared with its starting value through one object. Every column appears as three members: a
 * read/write property that goes through the base class's GetValue and SetValue, an OriginalValue
 * property and an IsChanged property. The two companions pass the column name to the base class as
 * a string literal, while GetValue and SetValue take no name, so each literal is kept identical to
 * its property's name. The class adds no state, validation or nested-wrapper setup of its own;
 * storage and tracking live in ModelWrapper.
 */
using System;

namespace Fenvalix.DataService.Wrappers
{
    public class TEMPLATEGROUPVM : ModelWrapper<Fenvalix.Models.TEMPLATEGROUP>
    {
        /// <summary>
        /// The model is handed straight to the base constructor; unlike TEMPLATEVM, this class does
        /// not override InitializeComplexProperties, so nothing here rejects a model or builds
        /// nested wrappers.
        /// </summary>
        public TEMPLATEGROUPVM(Fenvalix.Models.TEMPLATEGROUP model) : base(model) { }
        
        /// <summary>
        /// ID and its two companions show the pattern every column below follows; renaming a column
        /// means changing the property name and both "ID"-style string literals together, or the
        /// companions keep looking up the old name.
        /// </summary>
        public long ID
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }

        public long IDOriginalValue
        {
            get { return GetOriginalValue<long>("ID"); }
        }

        public bool IDIsChanged
        {
            get { return GetIsChanged("ID"); }
        }

        /// <summary>
        /// TEMPLATEGROUPCODE is a non-nullable long here, whereas TEMPLATEVM exposes a
        /// TEMPLATEGROUPCODE of type long?, so code matching templates to groups has to handle a
        /// null on the template side.
        /// </summary>
        public long TEMPLATEGROUPCODE
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }

        public long TEMPLATEGROUPCODEOriginalValue
        {
            get { return GetOriginalValue<long>("TEMPLATEGROUPCODE"); }
        }

        public bool TEMPLATEGROUPCODEIsChanged
        {
            get { return GetIsChanged("TEMPLATEGROUPCODE"); }
        }

        public string GROUPTITLE
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string GROUPTITLEOriginalValue
        {
            get { return GetOriginalValue<string>("GROUPTITLE"); }
        }

        public bool GROUPTITLEIsChanged
        {
            get { return GetIsChanged("GROUPTITLE"); }
        }

        public string SHORTLABEL
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string SHORTLABELOriginalValue
        {
            get { return GetOriginalValue<string>("SHORTLABEL"); }
        }

        public bool SHORTLABELIsChanged
        {
            get { return GetIsChanged("SHORTLABEL"); }
        }

        public string HELPTEXT
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string HELPTEXTOriginalValue
        {
            get { return GetOriginalValue<string>("HELPTEXT"); }
        }

        public bool HELPTEXTIsChanged
        {
            get { return GetIsChanged("HELPTEXT"); }
        }

        public bool USERDEFINED
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool USERDEFINEDOriginalValue
        {
            get { return GetOriginalValue<bool>("USERDEFINED"); }
        }

        public bool USERDEFINEDIsChanged
        {
            get { return GetIsChanged("USERDEFINED"); }
        }

        public bool SHOW
        {
            get { return GetValue<bool>(); }
            set { SetValue(value); }
        }

        public bool SHOWOriginalValue
        {
            get { return GetOriginalValue<bool>("SHOW"); }
        }

        public bool SHOWIsChanged
        {
            get { return GetIsChanged("SHOW"); }
        }

        public long NAVIGATIONCLASS
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }

        public long NAVIGATIONCLASSOriginalValue
        {
            get { return GetOriginalValue<long>("NAVIGATIONCLASS"); }
        }

        public bool NAVIGATIONCLASSIsChanged
        {
            get { return GetIsChanged("NAVIGATIONCLASS"); }
        }

        /// <summary>
        /// IMAGEINDEX is long?, so a missing index is null rather than 0; IMAGEINDEXOriginalValue
        /// is typed the same way and can also return null.
        /// </summary>
        public long? IMAGEINDEX
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? IMAGEINDEXOriginalValue
        {
            get { return GetOriginalValue<long?>("IMAGEINDEX"); }
        }

        public bool IMAGEINDEXIsChanged
        {
            get { return GetIsChanged("IMAGEINDEX"); }
        }

        public string IMAGENAME
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string IMAGENAMEOriginalValue
        {
            get { return GetOriginalValue<string>("IMAGENAME"); }
        }

        public bool IMAGENAMEIsChanged
        {
            get { return GetIsChanged("IMAGENAME"); }
        }

        /// <summary>
        /// LEVEL and SORTORDER are int, unlike the long code columns, so assigning a long value to
        /// them needs an explicit cast.
        /// </summary>
        public int LEVEL
        {
            get { return GetValue<int>(); }
            set { SetValue(value); }
        }

        public int LEVELOriginalValue
        {
            get { return GetOriginalValue<int>("LEVEL"); }
        }

        public bool LEVELIsChanged
        {
            get { return GetIsChanged("LEVEL"); }
        }

        public int SORTORDER
        {
            get { return GetValue<int>(); }
            set { SetValue(value); }
        }

        public int SORTORDEROriginalValue
        {
            get { return GetOriginalValue<int>("SORTORDER"); }
        }

        public bool SORTORDERIsChanged
        {
            get { return GetIsChanged("SORTORDER"); }
        }

        public long GROUPCLASS
        {
            get { return GetValue<long>(); }
            set { SetValue(value); }
        }

        public long GROUPCLASSOriginalValue
        {
            get { return GetOriginalValue<long>("GROUPCLASS"); }
        }

        public bool GROUPCLASSIsChanged
        {
            get { return GetIsChanged("GROUPCLASS"); }
        }

        public string DEFAULTCOLUMNS
        {
            get { return GetValue<string>(); }
            set { SetValue(value); }
        }

        public string DEFAULTCOLUMNSOriginalValue
        {
            get { return GetOriginalValue<string>("DEFAULTCOLUMNS"); }
        }

        public bool DEFAULTCOLUMNSIsChanged
        {
            get { return GetIsChanged("DEFAULTCOLUMNS"); }
        }

        /// <summary>
        /// PARENTGROUPCODE is the only nullable code column in this class; null is a legal value,
        /// and both the property and its OriginalValue companion can return it.
        /// </summary>
        public long? PARENTGROUPCODE
        {
            get { return GetValue<long?>(); }
            set { SetValue(value); }
        }

        public long? PARENTGROUPCODEOriginalValue
        {
            get { return GetOriginalValue<long?>("PARENTGROUPCODE"); }
        }

        public bool PARENTGROUPCODEIsChanged
        {
            get { return GetIsChanged("PARENTGROUPCODE"); }
        }

        /// <summary>
        /// UPDATEDDATE is a nullable DateTime; the class never assigns it itself, so callers set it
        /// through the property like any other column.
        /// </summary>
        public DateTime? UPDATEDDATE
        {
            get { return GetValue<DateTime?>(); }
            set { SetValue(value); }
        }

        public DateTime? UPDATEDDATEOriginalValue
        {
            get { return GetOriginalValue<DateTime?>("UPDATEDDATE"); }
        }

        public bool UPDATEDDATEIsChanged
        {
            get { return GetIsChanged("UPDATEDDATE"); }
        }

    }
}
