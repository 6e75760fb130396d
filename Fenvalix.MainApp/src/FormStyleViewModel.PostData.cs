/*
 * PostData applies one form-field change message to this view model. It ignores the message when
 * the current template's code is 0, while fieldValueLoading is set, or when the message's Level or
 * EditorContext differs from this view model's. Otherwise it stores the raw value in
 * ContentDataRecord under the field ID. At Document level it then copies the value's text into the
 * subject's name parts or ENTITYTYPE, chosen by subject type and info type, and rebuilds the
 * subject name. It then forwards the value to the research or source model by level, and
 * revalidates when the message names a validation.
 */
using System.Dynamic;
using System.Windows;

using DevExpress.Mvvm;

using Fenvalix.Common;
using Fenvalix.DataService;
using Fenvalix.DataAccess;
using Fenvalix.Models;
using DevExpress.XtraReports.Parameters;
using System.Windows.Media.Converters;

namespace Fenvalix.MainApp
{
    public partial class FormStyleViewModel : FenvalixPanelViewModel
    {
        /// <summary>
        /// The message supplies the field ID, the value with its valueType, the Level and
        /// EditorContext used for filtering, the InfoType that selects a branch, and an optional
        /// Validation string. All changes go to the shared ContentDataRecord, or to the data
        /// service.
        /// </summary>
        private void PostData(FormFieldChangeMessage ffcMsg)
        {
            // Nothing is written, not even the raw value, when the template code is 0 or while
            // fieldValueLoading is true.
            if (_DataService.GetCurrentTemplate().TEMPLATECODE == 0 || fieldValueLoading)
                return;
            
            // Both the level and the editor context must match. A message for any other pair
            // leaves this record untouched.
            if (ViewModelLevel != ffcMsg.Level || ViewModelEditorContext != ffcMsg.EditorContext)
                return;

            // The numeric field ID becomes the string key for the record's indexer.
            string fieldNo = ffcMsg.ID.ToString();
            // The text form is built for every message, but only the Document-level branches below
            // use it: for name parts, ENTITYTYPE and sex.
            string txt = _DataService.ObjectToText(ffcMsg.Value, ffcMsg.valueType);
            // The raw value is stored before any name handling, so the record already holds it
            // when the later Validate calls run.
            ContentDataRecord[fieldNo] = ffcMsg.Value;

            //Dealing with Subject Name in the form style tab
            if (ViewModelLevel == ETemplateLevelType.Document)
            {
                // SubjectType is cast to ESubjectType. A subject type with no case here gets only
                // the raw value stored above.
                switch ((ESubjectType)ContentDataRecord.SubjectType)
                {
                    // An Officer's name is built from all four parts. Each name-part edit stores
                    // its text and then reloads the name with the current Surname, GivenName,
                    // Title and Suffix together.
                    case (ESubjectType.Officer):
                        switch (ffcMsg.InfoType)
                        {
                            case Constants.SUBJ_DOC_SURNAME_INFOTYPECODE:
                                ContentDataRecord.Surname = txt;
                                // For example, if GivenName and Title are already set and the
                                // surname is edited, the reload gets the new Surname with the
                                // existing GivenName, Title and Suffix.
                                ReloadActualSubjectName(ContentDataRecord, ContentDataRecord.Surname, ContentDataRecord.GivenName, ContentDataRecord.Title, ContentDataRecord.Suffix);
                                ((ValidatingExpandoVM)ContentDataRecord).Validate();
                                RevalidateFieldModels(Constants.SUBJ_DOC_SURNAME_INFOTYPECODE);
                                break;
                                
                            case Constants.SUBJ_DOC_GIVENNAME_INFOTYPECODE:
                                ContentDataRecord.GivenName = txt;
                                ReloadActualSubjectName(ContentDataRecord, ContentDataRecord.Surname, ContentDataRecord.GivenName, ContentDataRecord.Title, ContentDataRecord.Suffix);
                                ((ValidatingExpandoVM)ContentDataRecord).Validate();
                                RevalidateFieldModels(Constants.SUBJ_DOC_GIVENNAME_INFOTYPECODE);
                                break;
                                
                            // Suffix and prefix edits only reload the name. They do not call
                            // Validate or RevalidateFieldModels, unlike the surname and given-name
                            // edits above.
                            case Constants.SUBJ_DOC_SUFFIXNAME_INFOTYPECODE:
                                ContentDataRecord.Suffix = txt;
                                ReloadActualSubjectName(ContentDataRecord, ContentDataRecord.Surname, ContentDataRecord.GivenName, ContentDataRecord.Title, ContentDataRecord.Suffix);
                                break;
                                
                            case Constants.SUBJ_DOC_PREFIXNAME_INFOTYPECODE:
                                ContentDataRecord.Title = txt;
                                ReloadActualSubjectName(ContentDataRecord, ContentDataRecord.Surname, ContentDataRecord.GivenName, ContentDataRecord.Title, ContentDataRecord.Suffix);
                                break;

                            // Sex is not a name part and is not written to a name property here.
                            // Its text is handed to the data service for this record.
                            case Constants.SUBJ_DOC_SEX_INFOTYPECODE:
                                _DataService.UpdateSubjectSex(ContentDataRecord, txt);
                                break;
                        }
                        break;

                    // For Police, two info codes both write Surname. Each one calls
                    // RevalidateFieldModels with the other code of the pair rather than its own.
                    case (ESubjectType.Police):
                        switch (ffcMsg.InfoType)
                        {
                            case Constants.SUBJ_DOC_BUSINESSNAME_INFOTYPECODE:
                                ContentDataRecord.Surname = txt;
                                // The name is rebuilt from the new text alone; the other three
                                // parts are passed as empty strings.
                                ReloadActualSubjectName(ContentDataRecord, txt, "", "", "");
                                ((ValidatingExpandoVM)ContentDataRecord).Validate();
                                RevalidateFieldModels(Constants.SUBJ_DOC_BussShipBldgNAME_INFOTYPECODE);
                                break;

                            case Constants.SUBJ_DOC_BussShipBldgNAME_INFOTYPECODE:
                                ContentDataRecord.Surname = txt;
                                ReloadActualSubjectName(ContentDataRecord, txt, "", "", "");
                                ((ValidatingExpandoVM)ContentDataRecord).Validate();
                                RevalidateFieldModels(Constants.SUBJ_DOC_BUSINESSNAME_INFOTYPECODE);
                                break;

                            case Constants.SUBJ_DOC_OWNERNAME_INFOTYPECODE:
                                ContentDataRecord.GivenName = txt;
                                // GivenName is stored, but the reload passes only Surname. The
                                // displayed name therefore does not include the owner name.
                                ReloadActualSubjectName(ContentDataRecord, ContentDataRecord.Surname, "", "", "");
                                ((ValidatingExpandoVM)ContentDataRecord).Validate();
                                RevalidateFieldModels(Constants.SUBJ_DOC_OWNERNAME_INFOTYPECODE);
                                break;

                            case Constants.SUBJ_BUSINESSTYPE_INFOTYPECODE:
                                // The type goes under the ENTITYTYPE key with no name reload or
                                // validation. Building, Ship and Company store their type codes
                                // the same way.
                                ContentDataRecord["ENTITYTYPE"] = txt;
                                break;
                        }
                        break;

                    // Building pairs BUILDINGNAME with the shared BussShipBldgNAME code. Each
                    // writes Surname and revalidates the other.
                    case (ESubjectType.Building):
                        switch(ffcMsg.InfoType)
                        {
                            case Constants.SUBJ_DOC_BUILDINGNAME_INFOTYPECODE:
                                ContentDataRecord.Surname = txt;
                                ReloadActualSubjectName(ContentDataRecord, txt, "", "", "");
                                ((ValidatingExpandoVM)ContentDataRecord).Validate();
                                RevalidateFieldModels(Constants.SUBJ_DOC_BussShipBldgNAME_INFOTYPECODE);
                                break;

                            // This code also appears for Police, Alias and Company.
                            // The outer switch on subject type decides which twin field
                            // it is paired with.
                            case Constants.SUBJ_DOC_BussShipBldgNAME_INFOTYPECODE:
                                ContentDataRecord.Surname = txt;
                                ReloadActualSubjectName(ContentDataRecord, txt, "", "", "");
                                ((ValidatingExpandoVM)ContentDataRecord).Validate();
                                RevalidateFieldModels(Constants.SUBJ_DOC_BUILDINGNAME_INFOTYPECODE);
                                break;

                            // House number, street and former name fill GivenName, Title and
                            // Suffix. Each reload still uses Surname alone, so these parts are
                            // stored and validated but not shown in the name.
                            case Constants.SUBJ_DOC_HOUSENUM_INFOTYPECODE:
                                ContentDataRecord.GivenName = txt;
                                ReloadActualSubjectName(ContentDataRecord, ContentDataRecord.Surname, "", "", "");
                                ((ValidatingExpandoVM)ContentDataRecord).Validate();
                                RevalidateFieldModels(Constants.SUBJ_DOC_HOUSENUM_INFOTYPECODE);
                                break;

                            case Constants.SUBJ_DOC_STREET_INFOTYPECODE:
                                ContentDataRecord.Title = txt;
                                ReloadActualSubjectName(ContentDataRecord, ContentDataRecord.Surname, "", "", "");
                                ((ValidatingExpandoVM)ContentDataRecord).Validate();
                                RevalidateFieldModels(Constants.SUBJ_DOC_STREET_INFOTYPECODE);
                                break;

                            case Constants.SUBJ_DOC_FORMERLY_INFOTYPECODE:
                                ContentDataRecord.Suffix = txt;
                                ReloadActualSubjectName(ContentDataRecord, ContentDataRecord.Surname, "", "", "");
                                ((ValidatingExpandoVM)ContentDataRecord).Validate();
                                RevalidateFieldModels(Constants.SUBJ_DOC_FORMERLY_INFOTYPECODE);
                                break;

                            case Constants.SUBJ_BUILDINGTYPE_INFOTYPECODE:
                                ContentDataRecord["ENTITYTYPE"] = txt;
                                break;
                        }
                        break;

                    // Ship pairs the shared BussShipBldgNAME code with SHIPNAME_IR, with the same
                    // cross-revalidation as the other pairs.
                    case (ESubjectType.Ship):
                        switch(ffcMsg.InfoType)
                        {
                            // For Alias and Company, this code is the field edited first
                            // in its pair. Its revalidation target is the type-specific twin, not
                            // itself.
                            case Constants.SUBJ_DOC_BussShipBldgNAME_INFOTYPECODE:
                                ContentDataRecord.Surname = txt;
                                ReloadActualSubjectName(ContentDataRecord, txt, "", "", "");
                                ((ValidatingExpandoVM)ContentDataRecord).Validate();
                                RevalidateFieldModels(Constants.SUBJ_DOC_SHIPNAME_IR_INFOTYPECODE);
                                break;

                            case Constants.SUBJ_DOC_SHIPNAME_IR_INFOTYPECODE:
                                ContentDataRecord.Surname = txt;
                                ReloadActualSubjectName(ContentDataRecord, txt, "", "", "");
                                ((ValidatingExpandoVM)ContentDataRecord).Validate();
                                RevalidateFieldModels(Constants.SUBJ_DOC_BussShipBldgNAME_INFOTYPECODE);
                                break;

                            // Registration, call sign and owner fill GivenName, Title and Suffix.
                            // As with Building, the reload shows only Surname.
                            case Constants.SUBJ_DOC_SHIPREGISTRATION_INFOTYPECODE:
                                ContentDataRecord.GivenName = txt;
                                ReloadActualSubjectName(ContentDataRecord, ContentDataRecord.Surname, "", "", "");
                                ((ValidatingExpandoVM)ContentDataRecord).Validate();
                                RevalidateFieldModels(Constants.SUBJ_DOC_SHIPREGISTRATION_INFOTYPECODE);
                                break;

                            case Constants.SUBJ_DOC_SHIPCALLSIGN_INFOTYPECODE:
                                ContentDataRecord.Title = txt;
                                ReloadActualSubjectName(ContentDataRecord, ContentDataRecord.Surname, "", "", "");
                                ((ValidatingExpandoVM)ContentDataRecord).Validate();
                                RevalidateFieldModels(Constants.SUBJ_DOC_SHIPCALLSIGN_INFOTYPECODE);
                                break;

                            case Constants.SUBJ_DOC_SHIPOWNER_INFOTYPECODE:
                                ContentDataRecord.Suffix = txt;
                                ReloadActualSubjectName(ContentDataRecord, ContentDataRecord.Surname, "", "", "");
                                ((ValidatingExpandoVM)ContentDataRecord).Validate();
                                RevalidateFieldModels(Constants.SUBJ_DOC_SHIPOWNER_INFOTYPECODE);
                                break;

                            case Constants.SUBJ_SHIPTYPE_INFOTYPECODE:
                                ContentDataRecord["ENTITYTYPE"] = txt;
                                break;
                        }
                        break;

                    // Company pairs the shared BussShipBldgNAME code with ARTIFACTNAME. Maker,
                    // original owner and current owner fill the other three parts.
                    case (ESubjectType.Company):
                        switch(ffcMsg.InfoType)
                        {
                            case Constants.SUBJ_DOC_BussShipBldgNAME_INFOTYPECODE:
                                ContentDataRecord.Surname = txt;
                                ReloadActualSubjectName(ContentDataRecord, txt, "", "", "");
                                ((ValidatingExpandoVM)ContentDataRecord).Validate();
                                RevalidateFieldModels(Constants.SUBJ_DOC_ARTIFACTNAME_INFOTYPECODE);
                                break;

                            case Constants.SUBJ_DOC_ARTIFACTNAME_INFOTYPECODE:
                                ContentDataRecord.Surname = txt;
                                ReloadActualSubjectName(ContentDataRecord, txt, "", "", "");
                                ((ValidatingExpandoVM)ContentDataRecord).Validate();
                                RevalidateFieldModels(Constants.SUBJ_DOC_BussShipBldgNAME_INFOTYPECODE);
                                break;

                            // Each of these three parts revalidates only its own code, not the
                            // name pair.
                            case Constants.SUBJ_DOC_ARTIFACTMAKER_INFOTYPECODE:
                                ContentDataRecord.GivenName = txt;
                                ReloadActualSubjectName(ContentDataRecord, ContentDataRecord.Surname, "", "", "");
                                ((ValidatingExpandoVM)ContentDataRecord).Validate();
                                RevalidateFieldModels(Constants.SUBJ_DOC_ARTIFACTMAKER_INFOTYPECODE);
                                break;

                            case Constants.SUBJ_DOC_ARTIFACT_ORIG_OWNER_INFOTYPECODE:
                                ContentDataRecord.Title = txt;
                                ReloadActualSubjectName(ContentDataRecord, ContentDataRecord.Surname, "", "", "");
                                ((ValidatingExpandoVM)ContentDataRecord).Validate();
                                RevalidateFieldModels(Constants.SUBJ_DOC_ARTIFACT_ORIG_OWNER_INFOTYPECODE);
                                break;

                            case Constants.SUBJ_DOC_ARTIFACT_CURRENT_OWNER_INFOTYPECODE:
                                ContentDataRecord.Suffix = txt;
                                ReloadActualSubjectName(ContentDataRecord, ContentDataRecord.Surname, "", "", "");
                                ((ValidatingExpandoVM)ContentDataRecord).Validate();
                                RevalidateFieldModels(Constants.SUBJ_DOC_ARTIFACT_CURRENT_OWNER_INFOTYPECODE);
                                break;

                            case Constants.SUBJ_ARTIFACTTYPE_INFOTYPECODE:
                                ContentDataRecord["ENTITYTYPE"] = txt;
                                break;
                        }
                        break;
                }
            }


            ////here we are dealing with the research model of research tab
            switch (ViewModelLevel)
            {
                case (ETemplateLevelType.Reference):
                    // Reference, Cases and CaseOfficers share one call and differ only in the
                    // level passed, which matches ViewModelLevel in each branch.
                    _DataService.PostToResearchModel(ffcMsg.InfoType, ffcMsg.Value, ffcMsg.valueType, ETemplateLevelType.Reference);
                    break;
                case (ETemplateLevelType.Cases):
                    _DataService.PostToResearchModel(ffcMsg.InfoType, ffcMsg.Value, ffcMsg.valueType, ETemplateLevelType.Cases);
                    break;
                case (ETemplateLevelType.CaseOfficers):
                    _DataService.PostToResearchModel(ffcMsg.InfoType, ffcMsg.Value, ffcMsg.valueType, ETemplateLevelType.CaseOfficers);
                    break;
                case (ETemplateLevelType.Source):
                    // Source values go to a separate model through a call that takes no level
                    // argument.
                    _DataService.PostToSourceModel(ffcMsg.InfoType, ffcMsg.Value, ffcMsg.valueType);
                    break;
            };
            //Refreshing Form Validation
            if (!string.IsNullOrEmpty(ffcMsg.Validation))
            {
                ((ValidatingExpandoVM)ContentDataRecord).Validate();
                // This runs only when the message carries a non-empty Validation. At Document
                // level it can call Validate a second time after a name branch has already called
                // it, then revalidates the edited info type's own field models.
                RevalidateFieldModels(ffcMsg.InfoType);
            }
        }
    }
}
