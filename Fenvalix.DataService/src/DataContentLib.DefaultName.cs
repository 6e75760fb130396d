/*
 * Copies the name values entered in a subject's detail fields into the subject's own name
 * properties and its ACTUALNAME entry. FillDefaultName walks every field on every page of the
 * details layout and keeps only the fields whose code passes IsNameColumn. It reads each kept
 * field's value by indexing the subject with that code. Which type codes matter, and how they are
 * applied, depends on the subject's kind, so one call can update the same subject several times,
 * once per matching field, in page and field order.
 */
using System.Windows;
using Fenvalix.DataService.Wrappers;
using Fenvalix;
using Fenvalix.Common;
using Fenvalix.DataAccess;
using Fenvalix.Models;

namespace Fenvalix.DataService
{
    public partial class DataContentLib
    {
        /// <summary>
        /// isLocked is consulted only for a person, and it guards the four name parts. When it is
        /// true, a stored part that already has text is kept. When it is false, every matching
        /// field overwrites the stored part. For example, with Surname "Lee" and isLocked true the
        /// surname stays "Lee"; with isLocked false it takes the field's value.
        /// </summary>
        public void FillDefaultName(dynamic subject, bool isLocked)
        {
            // The layout comes from _TemplateLib and is fetched once, when the loop starts.
            foreach (FieldSetModelVM page in _TemplateLib.GetDetailsLayout().Pages)
            {
                foreach (FieldModelVM field in page.Fields)
                {
                     // The field's INFODESCCODE serves both as the name-column test and as the key
                     // for reading the entered value from the subject. A null value under this key
                     // makes the later ToString call throw.
                     string key = $"{field.INFODESCCODE}";
                         if (IsNameColumn(key))
                        {
                            // The subject kind decides the rule: for a person each entered
                            // part may overwrite the stored part and the full name is always
                            // rebuilt; for the other kinds only the surname is copied and the full
                            // name is set only while it is still empty.
                            switch ((ESubjectType)subject.SubjectType)
                            {
                                // Inside this switch, continue moves straight to the next field of
                                // the inner loop and leaves the subject unchanged.
                                case ESubjectType.Undefined:
                                    continue;
                                case ESubjectType.Person:
                                    switch (field.INFOTYPECODE)
                                    {
                                        case Constants.SUBJ_DOC_SURNAME_INFOTYPECODE:
                                            if (string.IsNullOrEmpty(subject.Surname) || !isLocked)
                                            {
                                                subject.Surname = subject[key].ToString();
                                            }
                                            // The full name is rebuilt even when a locked surname
                                            // was kept. As a result, ACTUALNAME matches the
                                            // current surname, given name, title and suffix after
                                            // any person name field.
                                            subject["ACTUALNAME"] = TextUtils.BuildFullName(subject.Surname, subject.GivenName, subject.Title, subject.Suffix, ESubjectType.Person);
                                            break;
                                        case Constants.SUBJ_DOC_GIVENNAME_INFOTYPECODE:
                                            if (string.IsNullOrEmpty(subject.GivenName) || !isLocked)
                                            {
                                                subject.GivenName = subject[key].ToString();
                                            }
                                            subject["ACTUALNAME"] = TextUtils.BuildFullName(subject.Surname, subject.GivenName, subject.Title, subject.Suffix, ESubjectType.Person);
                                            break;
                                        case Constants.SUBJ_DOC_PREFIXNAME_INFOTYPECODE:
                                            if (string.IsNullOrEmpty(subject.Title) || !isLocked)
                                            {
                                                subject.Title = subject[key].ToString();
                                            }
                                            subject["ACTUALNAME"] = TextUtils.BuildFullName(subject.Surname, subject.GivenName, subject.Title, subject.Suffix, ESubjectType.Person);
                                            break;
                                        case Constants.SUBJ_DOC_SUFFIXNAME_INFOTYPECODE:
                                            if (string.IsNullOrEmpty(subject.Suffix) || !isLocked)
                                            {
                                                subject.Suffix = subject[key].ToString();
                                            }
                                            subject["ACTUALNAME"] = TextUtils.BuildFullName(subject.Surname, subject.GivenName, subject.Title, subject.Suffix, ESubjectType.Person);
                                            break;
                                        // A person field whose type code is none of the four name
                                        // parts changes nothing.
                                        default:
                                            continue;
                                    }
                                    // Leaves the outer switch so the loop goes on with the next
                                    // field.
                                    break;
                                case ESubjectType.ProSolution:
                                    // For this and the remaining kinds isLocked is ignored, and a
                                    // matching field always overwrites Surname.
                                    if (field.INFOTYPECODE == Constants.SUBJ_DOC_BUSINESSNAME_INFOTYPECODE)
                                        {
                                            subject.Surname = subject[key].ToString();
                                            // ACTUALNAME is filled only while it is still empty,
                                            // and then from the surname alone. For example, an
                                            // empty ACTUALNAME with field value "Harbor Works" is
                                            // built from "Harbor Works" with empty other parts. A
                                            // full name that is already set is kept even if the
                                            // surname changes.
                                            if (string.IsNullOrEmpty(subject["ACTUALNAME"].ToString()))
                                                subject["ACTUALNAME"] = TextUtils.BuildFullName(subject.Surname, "", "", "", ESubjectType.ProSolution);
                                        }
                                    break;
                                case ESubjectType.TSE:
                                    // Same rule as the business-name case, keyed on the
                                    // building-name type code.
                                    if (field.INFOTYPECODE == Constants.SUBJ_DOC_BUILDINGNAME_INFOTYPECODE)
                                        {
                                            subject.Surname = subject[key].ToString();
                                            if (string.IsNullOrEmpty(subject["ACTUALNAME"].ToString()))
                                                subject["ACTUALNAME"] = TextUtils.BuildFullName(subject.Surname, "", "", "", ESubjectType.TSE);
                                        }
                                    break;
                                case ESubjectType.STP:
                                    // Same rule, keyed on the ship-name type code.
                                    if (field.INFOTYPECODE == Constants.SUBJ_DOC_SHIPNAME_IR_INFOTYPECODE)
                                        {
                                            subject.Surname = subject[key].ToString();
                                            if (string.IsNullOrEmpty(subject["ACTUALNAME"].ToString()))
                                                subject["ACTUALNAME"] = TextUtils.BuildFullName(subject.Surname, "", "", "", ESubjectType.STP);
                                        }
                                    break;
                                    
                                case ESubjectType.Artifact:
                                    // Same rule, keyed on the artifact-name type code.
                                    if (field.INFOTYPECODE == Constants.SUBJ_DOC_ARTIFACTNAME_INFOTYPECODE)
                                        {
                                            subject.Surname = subject[key].ToString();
                                            if (string.IsNullOrEmpty(subject["ACTUALNAME"].ToString()))
                                                subject["ACTUALNAME"] = TextUtils.BuildFullName(subject.Surname, "", "", "", ESubjectType.Artifact);
                                        }
                                    break;
                                // A subject of any kind not listed here skips the field without
                                // change.
                                default:
                                    continue;
                            }
                        }
                    }
                }
            }
        }
    }
