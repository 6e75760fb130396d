using System;
using System.Linq;
using Fenvalix.Common;
using Fenvalix.Models;
using System.Windows;
using Fenvalix.AccessSupport;

namespace Fenvalix.DataService
{
    public partial class SQLiteDataService : IDataService
    {
        /// <summary>
        /// Updates the subject Sex based on the current SubjectType and ContentRecord values.
        /// </summary>
        /// <param name="contentRecord">The content record from which to retrieve the subject type.</param>
        /// <param name="newValue">An optional new value for the subject's sex.</param>
        public void UpdateSubjectSex(dynamic contentRecord, string newValue = "")
        {
            // Nothing changes when the record is null or its sex is locked; the locked check is
            // read dynamically, so the record must expose SexLocked.
            if (contentRecord != null && !contentRecord.SexLocked) {
                string TheValue = String.Empty;
                // The document value is applied only when FindDocSubjSex reports success;
                // otherwise the record is left as it is.
                if (FindDocSubjSex(contentRecord, out TheValue)) {
                    // The caller's value is a fallback, used only when the document yields an
                    // empty sex.
                    if (string.IsNullOrEmpty(TheValue) && !string.IsNullOrEmpty(newValue)) {
                        TheValue = newValue;
                    }
                    switch ((ESubjectType)contentRecord.SubjectType) {
                        case ESubjectType.Person:
                            if (!string.IsNullOrEmpty(TheValue)) {
                                contentRecord.Sex = TheValue;
                            }
                            // Runs even when no new value was found, so the SEX field is resynced
                            // from the current Sex property.
                            contentRecord["SEX"] = string.Copy(contentRecord.Sex);

                            break;
                        // Non-person subject types leave their sex untouched.
                        case ESubjectType.Organization:
                        case ESubjectType.HOUSEHOLD:
                        case ESubjectType.FILE:
                        case ESubjectType.NONPERSON:
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Determines whether the specified subject detail allows selection change based on the current view type.
        /// </summary>
        /// <param name="subjectDetail">The subject detail object to check.</param>
        /// <param name="currentViewType">The current view type of the form.</param>
        /// <returns>True if selection change is allowed; otherwise, false.</returns>
        public bool AllowSelectionChange(dynamic subjectDetail, EFormViewTypes currentViewType)
        {
            // Only a new record is validated; existing records and a null detail always allow the
            // move.
            if(subjectDetail != null && currentViewType == EFormViewTypes.New)
                return NameValidationMonitor(subjectDetail, EFormViewTypes.New);

            return true;
        }

    }
}
