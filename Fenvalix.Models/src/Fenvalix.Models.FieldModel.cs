/*
 * Models for data-entry templates: FieldModel flattens one field's layout and behavior settings
 * into a single object. FieldSetModel groups fields under one page number, and FieldPagesSetModel
 * groups those sets under one template code and level. FieldDataModel holds a value in string,
 * integer and boolean slots. Many FieldModel properties match INFORMATIONDESCRIPTOR and
 * INFORMATIONTYPE columns by name but not always by type, so copying between them needs
 * conversions.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.Windows;
using Fenvalix.Common;

namespace Fenvalix.Models
{
    public class FieldModel
    {
        /// <summary>
        /// Describes a field within a template used to enter data.
        /// This is used, as is, for Log detail fields, 
        /// or displayed as a header field for a repeating field list (Events, Places, People, Source).
        /// </summary>
        public bool IsRepeatingField { get; set; }

        // members from DB
        public long DESCID { get; set; }

        public long INFODESCCODE { get; set; }

        public long INFOTYPECODE { get; set; }

        // Member from Information Type
        public long TEMPLATECODE { get; set; }

        public string HEADERFORMAT { get; set; }

        public long SUBJECTTYPE { get; set; }

        // Member from Info Desc
        public bool ISDETAIL { get; set; }

        /// <summary>
        /// Typed as HeaderCellFormat here, whereas INFORMATIONDESCRIPTOR stores HEADERCELLFORMAT as
        /// a string. The constructor gives each new FieldModel its own instance, so it is non-null
        /// until reassigned.
        /// </summary>
        public HeaderCellFormat HEADERCELLFORMAT { get; set; }       

        public string HEADERLABEL { get; set; }

        public long? ROLECODE { get; set; }

        public double LABELWIDTH { get; set; }

        public double CONTROLHEIGHT { get; set; }

        public double CONTROLWIDTH { get; set; }

        /// <summary>
        /// XPOSITION, YPOSITION and PAGE are int here but long in INFORMATIONDESCRIPTOR; an
        /// unchecked cast of a value outside the int range wraps instead of failing.
        /// </summary>
        public int XPOSITION { get; set; }

        public int YPOSITION { get; set; }

        public string HINT { get; set; }

        public int PAGE { get; set; }

        public bool REQUIRED { get; set; }

        public bool IMPORTANTFIELD { get; set; } // flag tells whether to color the field

        public bool INMAINGRID { get; set; }

        public bool ISVISIBLE { get; set; }

        public bool ALLPAGES { get; set; }

        public bool FREEZECOL { get; set; }

        public string PRESETVALUE { get; set; }

        public long C3FIELDID { get; set; }

        public string HEADERRTE { get; set; }

        public long LANGUAGE { get; set; }

        public bool COPYNEXT { get; set; }

        public bool INCREMENT { get; set; }

        public short AUTOCAPS { get; set; }

        public long C3TABLENAMEID { get; set; }

        public int COLSORTORDER { get; set; }

        public bool INPLACESUMMARY { get; set; }

        public DateTime? UPDATEDDESCDATE { get; set; }

        // members from Info Type
        public long ITID { get; set; }

        public string LABEL { get; set; }

        public string HELPTEXT { get; set; }
   
        public string SAMPLEINPUT { get; set; }
       
        public string VALIDATION { get; set; }
       
        /// <summary>
        /// VALUETYPE, TEXTALIGN, CONTROLTYPE, BASELANGUAGE and SORTTYPE are enums here but long in
        /// INFORMATIONTYPE. Moving between them takes a cast, and a number with no matching enum
        /// member still casts without error.
        /// </summary>
        public EInfoValueType VALUETYPE { get; set; }
       
        public int MAXTEXTWIDTH { get; set; }
    
        public TextAlignment TEXTALIGN { get; set; }
       
        public EInfoControlType CONTROLTYPE { get; set; }
       
        public ELangType BASELANGUAGE { get; set; }
       
        public bool ISPLACETYPE { get; set; }
       
        public bool ISSOURCEDETAIL { get; set; }
       
        public bool ISSOURCEFIELD { get; set; }
       
        public bool CONSTRAINEDIT { get; set; }
       
        public bool AUTOFILL { get; set; }
       
        public bool HISTORY { get; set; }
       
        public int SORTORDER { get; set; }
       
        public bool SORTABLE { get; set; }
       
        public ESortType SORTTYPE { get; set; }
       
        public long TABLENAMEID { get; set; }
       
        public long USAGECATEGORY { get; set; }
       
        public long CONTENTTYPE { get; set; }
      
        public long REPORTINGPRIORITY { get; set; }
       
        public string REPORTINGLABEL { get; set; }
       
        public DateTime? UPDATEDTYPEDATE { get; set; }

        public FieldModel()
        {
            HEADERCELLFORMAT = new HeaderCellFormat();
        }
    }

    public class FieldPagesSetModel
    {
        public long TemplateCode { get; set; }
        public ETemplateLevelType TemplateLevelType { get; set; }
        /// <summary>
        /// Each FieldSetModel carries its own TemplateCode and TemplateLevelType, and nothing here
        /// keeps them equal to the parent's. No constructor creates this list, so it starts null,
        /// as does FieldSetModel.Fields.
        /// </summary>
        public List<FieldSetModel> Pages { get; set; }
    }

    public class FieldSetModel
    {
        public long TemplateCode { get; set; }
        public ETemplateLevelType TemplateLevelType { get; set; }
        public int Page { get; set; }
        public List<FieldModel> Fields { get; set; }
    }

    public class FieldDataModel
    {
        public string StrValue { get; set; }
        public long IntValue { get; set; }
        public bool BoolValue { get; set; }

        /// <summary>
        /// Returns StrValue when it is non-null and non-empty, otherwise IntValue as text; for
        /// example, StrValue "" with IntValue 42 gives "42". BoolValue never affects the result.
        /// </summary>
        public override string ToString()
        {
            if (!String.IsNullOrEmpty(StrValue))
                return StrValue;
            else
                return IntValue.ToString();
        }
    }
}
