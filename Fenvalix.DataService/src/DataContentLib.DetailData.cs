/*
 * Fills a new record from the previous one when copy mode is on, walking every field on every page
 * of the details layout. Fields marked COPYNEXT take the previous value when the new one is empty,
 * and matching info types also carry it into Surname. Fields marked INCREMENT receive an
 * incremented copy of the previous value. After the walk, the record's CopyFlag is cleared.
 */
namespace Fenvalix.DataService
{
    using System;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Media.Animation;

    using DevExpress.Xpf.Grid;

    using Fenvalix.Common;

    using Fenvalix.DataService.Wrappers;
    using Fenvalix.DataAccess;
    using Fenvalix.AccessSupport;
    using DevExpress.Xpf.Printing;
    using DevExpress.XtraReports.UI;


	public partial class DataContentLib
    {
        public void PrepareDetailData(bool IsLink, bool CopyModeOn, dynamic prevRec, dynamic newRec)
        {
            // If SUBJECTTYPE does not parse as a number, the subject type stays ALL.
            long subjType = 0;
            ESubjectType subjecttype = ESubjectType.ALL;
            if (Int64.TryParse(newRec["SUBJECTTYPE"].ToString(), out subjType))
                subjecttype = (ESubjectType)subjType;

			foreach (FieldSetModelVM fieldset in _TemplateLib.GetDetailsLayout().Pages)
			{							
				foreach (FieldModelVM field in fieldset.Fields)
				{
					string infodesccode = field.INFODESCCODE.ToString();

					bool IsSpecial = false;
					// These info types count as special only when IsLink is true, which keeps them
					// out of both copying and incrementing.
					switch (field.INFOTYPECODE)
					{
						case EDetailInfoTypes.Connection:
						case EDetailInfoTypes.Company:
						case EDetailInfoTypes.Person:
						case EDetailInfoTypes.Prospect:
						case EDetailInfoTypes.InvoiceInfo:
						case EDetailInfoTypes.Company_C:
						case EDetailInfoTypes.Person_C:
						case EDetailInfoTypes.Prospect_C:
						case EDetailInfoTypes.SalesOrderInfo_C:
						case EDetailInfoTypes.InvoiceInfo_C:
						case EDetailInfoTypes.GoodsDevice:
						case EDetailInfoTypes.ResultDefRefLinks:
							IsSpecial = IsLink;
							break;
					}

					// Copies only into an empty target, and Convert.ToString turns a null value
					// into an empty string. Repeating fields are copied only on page 0.
					if (CopyModeOn && field.COPYNEXT && !(field.IsRepeatingField && fieldset.Page > 0) && !IsSpecial && string.IsNullOrEmpty(Convert.ToString((object)newRec[infodesccode])))
					{                        
						newRec[infodesccode] = prevRec[infodesccode];
						// When a field's info type matches the record's subject type, the copied
						// value also goes into Surname, for example a Company field on an
						// Organization record. The _C subject types never set Surname.
						switch (subjecttype)
						{
							case ESubjectType.Person_C:
							case ESubjectType.Prospect_C:
							case ESubjectType.Organization_C:
							case ESubjectType.Interaction_C:
							break;
							
							case ESubjectType.Person:
							{
								if (field.INFOTYPECODE == EDetailInfoTypes.Person)
									newRec.Surname = prevRec[infodesccode];
							}
							break;
							
							case ESubjectType.Organization:
							{
								if (field.INFOTYPECODE == EDetailInfoTypes.Company)
									newRec.Surname = prevRec[infodesccode];
							}
							break;

							case ESubjectType.Prospect:
							{
								if (field.INFOTYPECODE == EDetailInfoTypes.Prospect)																	
									newRec.Surname = prevRec[infodesccode];																	
							}
							break;

							case ESubjectType.SalesOrder:
							{
								if (field.INFOTYPECODE == EDetailInfoTypes.SalesOrderInfo)								
									newRec.Surname = prevRec[infodesccode];								
							}
							break;
							
							case ESubjectType.Invoice:
							{
								if (field.INFOTYPECODE == EDetailInfoTypes.InvoiceInfo)
									newRec.Surname = prevRec[infodesccode];

							}
							break;

							case ESubjectType.ALL:
							{
								if (field.INFOTYPECODE == EDetailInfoTypes.ConnectionName) 								
									newRec.Surname = prevRec[infodesccode];								
							}
							break;
						}

					}
					// Unlike copying, incrementing also requires the field's subject type to be
					// ALL or the record's own.
					if (field.SUBJECTTYPE == (long)ESubjectType.ALL || field.SUBJECTTYPE == (long)subjecttype)
						if (CopyModeOn && field.INCREMENT && !(field.IsRepeatingField && fieldset.Page > 0) && !IsSpecial && string.IsNullOrEmpty(newRec[infodesccode].ToString()))                        
							newRec[infodesccode] = IncrementStringValue(prevRec[infodesccode].ToString());						                    
				}

			}
			((ExpandoVM)newRec).CopyFlag = false;
        }

     
    }
}
