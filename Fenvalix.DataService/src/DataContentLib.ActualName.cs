/*
 * Recomputes a subject's ACTUALNAME from the subject's own name fields. It walks every field of
 * every page in the detail layout from _TemplateLib and keeps only the fields that IsNameColumn
 * accepts. For each kept field, the subject's type decides which info type codes supply a name
 * part. The parts are then combined by TextUtils.BuildFullName. The subject is dynamic: it is read
 * and written by string key.
 */
using System.Collections.Generic;
using Fenvalix.AccessSupport;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.Models;
using Dapper;
using DevExpress.Mvvm;

namespace Fenvalix.DataService
{
    public partial class DataContentLib
    {
        /// <summary>
        /// The subject must expose SubjectType, castable to ESubjectType, and a string indexer that
        /// serves both the field reads and the final write.
        /// </summary>
        public void UpdateActualName(dynamic subject)
        {
            // All four parts start empty, so any part that no field fills reaches BuildFullName as
            // an empty string.
            string FirstName = string.Empty;
            string MidName = string.Empty;

            string LastName = string.Empty;
            string OrgName = string.Empty;

            // This is read once, before the loops, and picks which branch of the switch applies to
            // every field.
            ESubjectType subjectType = (ESubjectType)subject.SubjectType;
            //Get LayoutList in detail
            foreach (var row in _TemplateLib.GetDetailsLayout().Pages)
            {
                //Get Field List
                foreach (var fieldVM in row.Fields)
                {
                    var code = fieldVM.INFODESCCODE.ToString();
                    var type = fieldVM.INFOTYPECODE;
                    // Description codes are filtered first, so a field with a matching info type
                    // but a code that IsNameColumn rejects is never read.
                    if (IsNameColumn(code))
                    {
                        switch (subjectType)
                        {
                            case ESubjectType.Investigation:
                            case ESubjectType.Thing:
                            // Investigation, Thing and any unlisted kind read no
                            // field, so BuildFullName gets four empty strings for them.
                            default:
                                break;
                            case ESubjectType.Person:
                                // For a person, four info type codes each fill one of the four
                                // parts. If the layout holds two fields with the same info type,
                                // the later one in page-then-field order wins.
                                switch (fieldVM.INFOTYPECODE)
                                {
                                    case Constants.SUBJ_DOC_SURNAME_INFOTYPECODE:
                                        FirstName = subject[code].ToString();
                                        break;
                                    case Constants.SUBJ_DOC_GIVENNAME_INFOTYPECODE:
                                        MidName = subject[code].ToString();
                                        break;
                                    case Constants.SUBJ_DOC_PREFIXNAME_INFOTYPECODE:
                                        LastName = subject[code].ToString();
                                        break;
                                    case Constants.SUBJ_DOC_SUFFIXNAME_INFOTYPECODE:
                                        OrgName = subject[code].ToString();
                                        break;
                                }
                                break;
                            // Business, Tracking, Ship and Artifact each match a single info type
                            // code and fill only the first part, leaving the other three empty.
                            case ESubjectType.Business:
                                if (fieldVM.INFOTYPECODE == Constants.SUBJ_DOC_BUSINESSNAME_INFOTYPECODE)
                                {
                                    FirstName = subject[code].ToString();
                                }
                                break;
                            case ESubjectType.Tracking:
                                if (fieldVM.INFOTYPECODE == Constants.SUBJ_DOC_BUILDINGNAME_INFOTYPECODE)
                                {
                                    FirstName = subject[code].ToString();
                                }
                                break;
                            case ESubjectType.Ship:
                                if (fieldVM.INFOTYPECODE == Constants.SUBJ_DOC_SHIPNAME_IR_INFOTYPECODE)
                                {
                                    FirstName = subject[code].ToString();
                                }
                                break;
                            case ESubjectType.Artifact:
                                if (fieldVM.INFOTYPECODE == Constants.SUBJ_DOC_ARTIFACTNAME_INFOTYPECODE)
                                {
                                    FirstName = subject[code].ToString();
                                }
                                break;
                        }
                    }
                }
            }

            // This runs even when no field matched, so ACTUALNAME is always overwritten with
            // BuildFullName's result for whatever parts were collected.
            subject["ACTUALNAME"] = TextUtils.BuildFullName(FirstName, MidName, LastName, OrgName, subjectType);

        }

    }
}
