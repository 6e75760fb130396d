/*
 * Builds the people side of proposed events from a structured document. Each named document
 * subject of the current document becomes either a person child of an event or, for businesses,
 * buildings, ships and artifacts, a line added to the event's description. For a person,
 * CreateEventPerson copies the event's ids and place and the subject's names and roles.
 * ApplyPersonToEvent then rebuilds the shared ContentDir for that subject, and the Get...Detail
 * readers and AddSourceDetail fill in remarks, page, line, column and a comma-joined source
 * citation. BuildDocSubjPlaceSummary picks a location dictionary by role code to derive place
 * text, and FindTargetEventForAssertion and RemovePersonFromEventATM find and detach a person
 * within the event tree.
 */
using System;
using System.Collections.Generic;
using Fenvalix.Common;
using Fenvalix.Models;
using Fenvalix.DataService.Wrappers;
using System.Text;
using System.Windows;
using Document = Fenvalix.DataService.Wrappers.DOCUMENTVM;
using DevExpress.Xpf.Grid;
using Dapper;
using System.Data.Common;
namespace Fenvalix.DataService
{
    /// <summary>
    /// Generates proposed Events from Documents structured in Fenvalix
    /// </summary>
    public partial class EventService : IEventService
    {
        #region Private Methods

        #region Event People

        /// <summary>
        /// Reads the occupation through the current ContentDir and appends the industry in
        /// brackets, so "Farmer" with industry "Agriculture" gives "Farmer (Agriculture)".
        /// </summary>
        private string GetOccupationDetail(DocumentSubjectModelVM docSubj)
        {
            string occupation = this.GetDetailStringValue(docSubj, ContentDir.Occupation, EDocumentDetailContentType.Occupation);
            string industry = "";
            // The industry is looked up only when an occupation exists, so an industry on its own
            // is never returned.
            if (!String.IsNullOrEmpty(occupation))
            {
                industry = this.GetDetailStringValue(docSubj, ContentDir.Industry, EDocumentDetailContentType.Industry);
                if (!String.IsNullOrEmpty(industry))
                {
                    occupation = String.Format("{0} ({1})", occupation, industry);
                }
            }
            return occupation.Trim();
        }

        /// <summary>
        /// Reads the naturalization year through the current ContentDir and trims it. The
        /// naturalization status and immigration year readers below follow the same pattern, so
        /// ContentDir must already be built for docSubj.
        /// </summary>
        private string GetNaturalizationYearDetail(DocumentSubjectModelVM docSubj)
        {
            return this.GetDetailStringValue(docSubj, ContentDir.NaturalizationYear, EDocumentDetailContentType.NaturalizationYear).Trim();
        }

        private string GetNaturalizationStatusDetail(DocumentSubjectModelVM docSubj)
        {
            return this.GetDetailStringValue(docSubj, ContentDir.Naturalization, EDocumentDetailContentType.NaturalizationStatus).Trim();
        }

        private string GetImmigrationYearDetail(DocumentSubjectModelVM docSubj)
        {
            return this.GetDetailStringValue(docSubj, ContentDir.ImmigrationYear, EDocumentDetailContentType.ImmigrationYear).Trim();
        }

        /// <summary>
        /// Builds evtSubj.SOURCEDETAIL as a citation string of labelled parts, each followed by ",
        /// ", in a fixed order. Census districts come first, then ship, page/line/column, court,
        /// lot, memorial, Finds-only parts, description, land survey numbers, dwelling/family,
        /// name, petition, certificate, PRO, folio, schedule and roll.
        /// </summary>
        private void AddSourceDetail(DocumentSubjectModelVM docSubj, AssertedTargetModelVM evtSubj, ETemplateGroupClass tClass)
        {
            const string COMMA_SEP_CONST = ", ";

            // Non-person subjects get an empty detail, replacing any earlier value.
            if (evtSubj.SUBJECT1TYPE != (long)ESubjectType.Person)
            {
                evtSubj.SOURCEDETAIL = "";
                return;
            }

            // With no current document the method returns without touching SOURCEDETAIL, so any
            // earlier value stays.
            if (this._DocDataVM == null)
            {
                return;
            }

            SOURCEVM sourceVM = this._DocDataVM.SOURCE;
            // A non-empty override on the document's source replaces the whole built string, and
            // nothing below runs.
            if (!String.IsNullOrEmpty(sourceVM.DETAILOVERRIDE))
            {
                evtSubj.SOURCEDETAIL = sourceVM.DETAILOVERRIDE;
                return;
            }

            // concatenate fields to build a detail string
            StringBuilder sDetail = new StringBuilder();

            // District parts are added only for the Census class. ApplyPersonToEvent passes Vital,
            // so this branch is skipped on that path.
            if (tClass == ETemplateGroupClass.Census)
            {
                string censusLocation = this._dataService.GetPartialPlaceSummary(this._DocDataVM, ESummaryType.District, 1);
                if (!String.IsNullOrEmpty(censusLocation))
                {
                    sDetail.Append(censusLocation + ", ");
                }

                // GetCommonStringForInfoType takes no subject, so these district values come from
                // the document as a whole, not from docSubj.
                string subregistrarsDistrict = this.GetCommonStringForInfoType(EInformationType.CensusSubRegDistrict);
                if (!String.IsNullOrEmpty(subregistrarsDistrict))
                {
                    sDetail.Append("Supr. Registrar's District: " + subregistrarsDistrict + COMMA_SEP_CONST);
                }

                string registrationDistrict = this.GetCommonStringForInfoType(EInformationType.CensusRegDistrict);
                if (!String.IsNullOrEmpty(registrationDistrict))
                {
                    sDetail.Append("Registration District: " + registrationDistrict + COMMA_SEP_CONST);
                }

                string registrarsDistrict = this.GetCommonStringForInfoType(EInformationType.CensusRegistrarDistrict);
                if (!String.IsNullOrEmpty(registrarsDistrict))
                {
                    sDetail.Append("Registrar's District: " + registrarsDistrict + COMMA_SEP_CONST);
                }

                string subDistrict = this.GetCommonStringForInfoType(EInformationType.CensusSubDistrict);
                if (!String.IsNullOrEmpty(subDistrict))
                {
                    sDetail.Append("Sub-District: " + subDistrict + COMMA_SEP_CONST);
                }

                string enumerationDistrict = this.GetCommonStringForInfoType(EInformationType.CensusEnumDistrict);
                if (!String.IsNullOrEmpty(enumerationDistrict))
                {
                    sDetail.Append("Enumeration District: " + enumerationDistrict + COMMA_SEP_CONST);
                }
            }

            string shipName = this.GetCommonStringForInfoType(EInformationType.VesselName);
            if (!String.IsNullOrEmpty(shipName))
            {
                sDetail.Append("Ship Name: " + shipName + COMMA_SEP_CONST);
            }

            // Page, line and column are read from evtSubj, not from docSubj, so the caller must
            // set them before this call, as ApplyPersonToEvent does.
            if (!String.IsNullOrEmpty(evtSubj.Page))
            {
                sDetail.Append("Page " + evtSubj.Page + COMMA_SEP_CONST);
            }
            if (!String.IsNullOrEmpty(evtSubj.Line))
            {
                sDetail.Append("Line " + evtSubj.Line + COMMA_SEP_CONST);
            }
            if (!String.IsNullOrEmpty(evtSubj.Column))
            {
                sDetail.Append("Column " + evtSubj.Column + COMMA_SEP_CONST);
            }

            string courtName = GetDetailStringForInfoType(docSubj, EInformationType.CreditCourtName);
            if (!String.IsNullOrEmpty(courtName))
            {
                sDetail.Append("Court Name: " + courtName + COMMA_SEP_CONST);
            }

            string lotNo = GetDetailStringForInfoType(docSubj, EInformationType.LotNumber);
            if (!String.IsNullOrEmpty(lotNo))
            {
                sDetail.Append("Lot No. " + lotNo + COMMA_SEP_CONST);
            }

            string memorialId = GetDetailStringForInfoType(docSubj, EInformationType.IdionlineMemorialId);
            if (!String.IsNullOrEmpty(memorialId))
            {
                sDetail.Append("Memorial ID: " + memorialId + COMMA_SEP_CONST);
            }

            // Only Finds-type assertions add the actual name, place detail, plot location and
            // contributor.
            if (evtSubj.TargetTypeCode == EAssertionType.Finds)
            {
                string type = GetCurrentSource().COLLECTIONNAME;
                string articleName = GetCurrentSource().ARTICLETITLE;
                if (!String.IsNullOrEmpty(evtSubj.ActualName))
                {
                    sDetail.Append(evtSubj.ActualName.Trim() + COMMA_SEP_CONST);
                }
                if (!String.IsNullOrEmpty(evtSubj.PLACEDETAIL))
                {
                    sDetail.Append(evtSubj.PLACEDETAIL.Trim() + COMMA_SEP_CONST);
                }
                string s = GetDetailStringForInfoType(docSubj, EInformationType.ArticlePlot);
                if (!String.IsNullOrEmpty(s))
                {
                    sDetail.Append("Plot Location: " + s + COMMA_SEP_CONST);
                }
                s = GetDetailStringForInfoType(docSubj, EInformationType.ArticleContributor);
                if (!String.IsNullOrEmpty(s))
                {
                    sDetail.Append("Contributor: " + s + COMMA_SEP_CONST);
                }
            }
            // The general description is preferred, and the judicial record description is used
            // only when the general one is empty. The text is wrapped in single quotes.
            string detail = GetDetailStringForInfoType(docSubj, EInformationType.DescriptionS);
            if (String.IsNullOrEmpty(detail))
            {
                detail = GetDetailStringForInfoType(docSubj, EInformationType.JudicialRecordDescr);
            }

            if (!String.IsNullOrEmpty(detail))
            {
                sDetail.Append("Description: '" + detail + "', ");

            }

            string rangeNo = GetDetailStringForInfoType(docSubj , EInformationType.RangeNumber);
            if (!String.IsNullOrEmpty(rangeNo))
            {
                sDetail.Append("Range No. " + rangeNo + COMMA_SEP_CONST);
            }

            string township = GetDetailStringForInfoType(docSubj, EInformationType.TownshipNumber);
            if (!String.IsNullOrEmpty(township))
            {
                sDetail.Append("Township No. " + township + COMMA_SEP_CONST);
            }

            string section = GetDetailStringForInfoType(docSubj, EInformationType.SectionNumber);
            if (!String.IsNullOrEmpty(section))
            {
                sDetail.Append("Section No. " + section + COMMA_SEP_CONST);
            }

            string dwelling = GetDetailStringForInfoType(docSubj, EInformationType.DwellingNumber);
            if (!String.IsNullOrEmpty(dwelling))
            {
                sDetail.Append("dwelling " + dwelling + COMMA_SEP_CONST);
            }

            string family = GetDetailStringForInfoType(docSubj, EInformationType.FamilyNumber);
            if (!String.IsNullOrEmpty(family))
            {
                sDetail.Append("family " + family + COMMA_SEP_CONST);
            }

            // Given name and surname are joined and trimmed, so a missing part leaves no stray
            // space. Census entries include the name only when the IncludeCensusPersonName option
            // is set.
            string name = string.Format("{0} {1}", evtSubj.ActualGiven, evtSubj.ActualSurname).Trim();
            if (!String.IsNullOrEmpty(name))
            {
                if (tClass != ETemplateGroupClass.Census || this._configService.GetOptions().IncludeCensusPersonName)
                {
                    sDetail.Append(name + COMMA_SEP_CONST);
                }
            }

            string petitionNo = GetDetailStringForInfoType(docSubj, EInformationType.PetitionNo);
            if (!String.IsNullOrEmpty(petitionNo))
            {
                sDetail.Append("Petition # " + petitionNo + COMMA_SEP_CONST);
            }
            

            // The same info-type code is looked up both document-wide and for this subject. The
            // document-wide value wins, and the subject's value is used only when that is empty.
            string certNumber = GetCommonStringForInfoType(Constants.SUBJ_DOC_CERTIFICATENUM_INFOTYPECODE);
            string naturalizationNo = GetDetailStringForInfoType(docSubj, Constants.SUBJ_DOC_CERTIFICATENUM_INFOTYPECODE);
            if (!String.IsNullOrEmpty(certNumber))
            {
                sDetail.Append("Certificate # " + certNumber + COMMA_SEP_CONST);
            }
            else if (!String.IsNullOrEmpty(naturalizationNo))
            {
                sDetail.Append("Certificate # " + naturalizationNo + COMMA_SEP_CONST);
            }

            string proType = GetCommonStringForInfoType(EInformationType.DeathProbDocType);
            string proNumber = GetCommonStringForInfoType(EInformationType.DeathProbDocNo);
            // The PRO part is added only when both type and number exist. It ends with a space
            // rather than ", ", so when it is the last part the final Trim removes the space and
            // no comma is stripped.
            if (!String.IsNullOrEmpty(proType) && !String.IsNullOrEmpty(proNumber))
            {
                sDetail.Append("PRO " + proType + "/" + proNumber + " ");
            }

            string folio = GetDetailStringForInfoType(docSubj, EInformationType.FolioNumber);
            if (!String.IsNullOrEmpty(folio))
            {
                sDetail.Append("folio " + folio + COMMA_SEP_CONST);
            }

            string scheduleNo = GetDetailStringForInfoType(docSubj, EInformationType.ScheduleNumber);
            if (!String.IsNullOrEmpty(scheduleNo))
            {
                sDetail.Append("schedule no. " + scheduleNo + COMMA_SEP_CONST);
            }

            string rollNo = GetDetailStringForInfoType(docSubj, EInformationType.RollNumber);
            if (!String.IsNullOrEmpty(rollNo))
            {
                // A roll number also appends the subject's actual name as a separate comma-joined
                // part.
                sDetail.Append("roll (Elector) number " + rollNo + COMMA_SEP_CONST + docSubj.ACTUALNAME + COMMA_SEP_CONST);
            }

            evtSubj.SOURCEDETAIL = sDetail.ToString().Trim();

            // strip the trailing separator
            if (evtSubj.SOURCEDETAIL.EndsWith(","))
            {
                evtSubj.SOURCEDETAIL = evtSubj.SOURCEDETAIL.Substring(0, evtSubj.SOURCEDETAIL.Length - 1);
            }
        }

        #region GetDetailStringValue ...

        /// <summary>
        /// Picks the remarks content type from the current template format. Standard and Evidential
        /// templates read different remark fields, and any other format yields an empty string.
        /// </summary>
        private string GetRemarksDetail(DocumentSubjectModelVM docSubj)
        {
            switch (this._dataService.CurrentTemplateFormat())
            {
                case ETemplateFormatType.Standard:
                    return this.GetDetailStringValue(docSubj, ContentDir.Remarks, EDocumentDetailContentType.PersonRemarks).Trim();

                case ETemplateFormatType.Evidential:
                    return this.GetDetailStringValue(docSubj, ContentDir.Remarks, EDocumentDetailContentType.EvdPersonRemarks).Trim();

                default:
                    return "";

            }
        }

        /// <summary>
        /// Whether the role is a relationship is decided by ContentDir, not by the caller. The flag
        /// is returned through roleIsRelation, and the relationship field or the individual-role
        /// field is read to match.
        /// </summary>
        private string GetRoleDetail(DocumentSubjectModelVM docSubj, out bool roleIsRelation)
        {
            roleIsRelation = ContentDir.RoleIsRelation;
            string role;
            if (roleIsRelation)
            {
                role = this.GetDetailStringValue(docSubj, ContentDir.Relationship, EDocumentDetailContentType.Relationship).Trim();
            }
            else
            {
                role = this.GetDetailStringValue(docSubj, ContentDir.Role, EDocumentDetailContentType.IndividualRole).Trim();
            }
            return role;
        }
        #endregion

        #region Event Types
        private StringBuilder GetPersonEventSummary(DocumentSubjectModelVM docSubj)
        {
            return new StringBuilder();
        }


        private void ProcessCensus(DocumentSubjectModelVM docSubj)
        {

        }

        private void ProcessGeneric(DocumentSubjectModelVM docSubj)
        {

        }

        private void ProcessResidence(DocumentSubjectModelVM docSubj)
        {
        }



        private void ProcessReligion(DocumentSubjectModelVM docSubj)
        {
        }

        private void ProcessEducation(DocumentSubjectModelVM docSubj)
        {
        }

        private void ProcessTaxes(DocumentSubjectModelVM docSubj)
        {
        }

        private void ProcessBaptism(DocumentSubjectModelVM docSubj)
        {
        }

        private void ProcessConfirmation(DocumentSubjectModelVM docSubj)
        {
        }

        private void ProcessMarriage(DocumentSubjectModelVM docSubj)
        {
        }

        private void ProcessBurial(DocumentSubjectModelVM docSubj)
        {
        }

        private void ProcessCorrespondence(DocumentSubjectModelVM docSubj)
        {
        }

        private void ProcessInterview(DocumentSubjectModelVM docSubj)
        {
        }

        private void ProcessNaturalization(DocumentSubjectModelVM docSubj)
        {

        }

        private void ProcessImmigration(DocumentSubjectModelVM docSubj)
        {
        }

        private void ProcessTravel(DocumentSubjectModelVM docSubj)
        {
        }

        private void ProcessDeed(DocumentSubjectModelVM docSubj)
        {

        }

        private void ProcessBirth(DocumentSubjectModelVM docSubj)
        {

        }

        private void ProcessDeath(DocumentSubjectModelVM docSubj)
        {
        }

        private void ProcessFuneral(DocumentSubjectModelVM docSubj)
        {

        }

        #endregion



        /// <summary>
        /// Applies every subject of the current document to aEvent, always as non-user-defined.
        /// </summary>
        private void ApplyPeopleToEvent(AssertedTargetModelVM aEvent)
        {
            foreach (DocumentSubjectModelVM docSubj in this._DocDataVM.DocSubjects)
            {
                if (!string.IsNullOrWhiteSpace(docSubj.NAME))
                {
                    ApplyPersonToEvent(docSubj, aEvent, false);
                }
                else
                {
                    // One warning dialog is shown for each subject whose name is null, empty or
                    // whitespace, so several unnamed subjects produce several dialogs.
                    _dialogService.ShowWarningMessage("Skipping particpants with no name.", "Event Generation Warning");
                }
            }
        }

        /// <summary>
        /// Dispatches on subject type. Persons are added as a new child of aEvent and returned.
        /// Business, building, ship and artifact subjects are only described in aEvent.DESCRIPTION,
        /// and null is returned for every non-person type.
        /// </summary>
        private AssertedTargetModelVM ApplyPersonToEvent(DocumentSubjectModelVM docSubj, AssertedTargetModelVM aEvent, bool userDefined = false)
        {
            switch ((ESubjectType)docSubj.Subject.SUBJECTTYPE)
            {
                case ESubjectType.Person:

                    // The person record is built before ContentDir is rebuilt below. Its role
                    // comes from GetRoleForPerson, which reads _DocDataVM directly rather than
                    // through ContentDir.
                    AssertedTargetModelVM person = new AssertedTargetModelVM(CreateEventPerson(docSubj, aEvent));
                    person.IsUserdefineable = userDefined;

                    person.Sex = this.GetDetailStringForInfoType(docSubj, EInformationType.Sex);
                    if (person != null)
                    {
                        aEvent.SubGroups.Add(person);
                    }

                    // Sequence numbers step by two from the child count after adding, so the third
                    // person gets 6.
                    person.SEQUENCENO = aEvent.SubGroups.Count * 2;

                    // ContentDir is rebuilt for this subject before the remarks, page, line and
                    // column readers run, because those readers resolve fields through it. Reading
                    // first would use the previous subject's directory.
                    this.ContentDir = new DocContentDir();
                    this.ContentDir.BuildContentDirectory(ESubjectType.Person, docSubj, this._DocDataVM);

                    person.REMARKS = this.GetRemarksDetail(docSubj);
                    person.Page = this.GetPageDetail(docSubj);
                    person.Line = this.GetLineDetail(docSubj);
                    person.Column = this.GetColumnDetail(docSubj);

                    // AddSourceDetail needs Page, Line and Column already set on person, which is
                    // why it runs after them.
                    AddSourceDetail(docSubj, person, ETemplateGroupClass.Vital);


                    return person;

                case ESubjectType.Business:

                    // An existing description gets an extra line break first. For example, "A"
                    // plus ship "Y" gives "A", a blank line, then "This event involved a ship: Y."
                    // followed by a newline.
                    if (aEvent.DESCRIPTION.Length > 0)
                        aEvent.DESCRIPTION = aEvent.DESCRIPTION + System.Environment.NewLine;
                    aEvent.DESCRIPTION = aEvent.DESCRIPTION + (String.Format("This event involved a business: {0}.", docSubj.NAME) + System.Environment.NewLine);
                    break;

                case ESubjectType.Building:

                    if (aEvent.DESCRIPTION.Length > 0)
                        aEvent.DESCRIPTION = aEvent.DESCRIPTION + System.Environment.NewLine;
                    aEvent.DESCRIPTION = aEvent.DESCRIPTION + (String.Format("This event involved real estate: {0}.", docSubj.NAME) + System.Environment.NewLine);
                    break;


                case ESubjectType.Ship:

                    if (aEvent.DESCRIPTION.Length > 0)
                        aEvent.DESCRIPTION = aEvent.DESCRIPTION + System.Environment.NewLine;
                    aEvent.DESCRIPTION = aEvent.DESCRIPTION + (String.Format("This event involved a ship: {0}.", docSubj.NAME) + System.Environment.NewLine);
                    break;


                case ESubjectType.Artifact:

                    if (aEvent.DESCRIPTION.Length > 0)
                        aEvent.DESCRIPTION = aEvent.DESCRIPTION + System.Environment.NewLine;
                    aEvent.DESCRIPTION = aEvent.DESCRIPTION + (String.Format("This event involved an artifact: {0}.", docSubj.NAME) + System.Environment.NewLine);
                    break;

                // These subject types leave aEvent unchanged and fall through to return null.
                case ESubjectType.Unknown:
                    break;

                case ESubjectType.Group:
                    break;

                case ESubjectType.SpecialGroup:
                    break;

                case ESubjectType.PersonGroup:
                    break;

                case ESubjectType.FamilyGroup:
                    break;
            }

            return null;
        }

        /// <summary>
        /// Returns the node whose SubGroups directly holds pATMVM, searching two levels under each
        /// event. A match under a target item returns that target item, and a direct match returns
        /// the top-level event. A target item itself is only searched into, never compared with
        /// pATMVM, and null means no match.
        /// </summary>
        private AssertedTargetModelVM FindTargetEventForAssertion(AssertedTargetModelVM pATMVM)
        {
            foreach (AssertedTargetModelVM ae in _DocDataVM.Events)
            {
                foreach (AssertedTargetModelVM tae in ae.SubGroups)
                {
                    if (tae.IsTargetItem)
                    {
                        foreach (AssertedTargetModelVM targetItem in tae.SubGroups)
                        {
                            if (targetItem == pATMVM)
                            {
                                return tae;
                            }
                        }
                    }
                    else if (tae == pATMVM)
                    {
                        return ae;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Detaches pATMVM from the container found by FindTargetEventForAssertion. It returns
        /// false and logs when no container holds it.
        /// </summary>
        private bool RemovePersonFromEventATM(AssertedTargetModelVM pATMVM)
        {
            AssertedTargetModelVM eventSubj = FindTargetEventForAssertion(pATMVM);
            if (eventSubj != null)
            {
                eventSubj.SubGroups.Remove(pATMVM);
                return true;
            }
            LogUtil.Log(@"ExternalAccess: Removing Person from Event - Target Event not found.");
            return false;
        }

        /// <summary>
        /// Combines the individual-role field and the relation-to-head-of-household field for
        /// docSubj, joined by ", ". Role "Head" and relation "Self" give "Head, Self", and either
        /// one alone is returned as is, with "" when both are missing.
        /// </summary>
        private string GetRoleForPerson(DocumentSubjectModelVM docSubj)
        {
            long? contentInfoDesc = this._DocDataVM.GetContentInfoDesc(EDocumentFieldCode.INDVROLE, true);
            string role = string.Empty;
            if (contentInfoDesc != null)
            {
                DOCUMENTDETAILSCONTENTVM dOCUMENTDETAILSCONTENTVM = this._DocDataVM.GetDetailContentRec(contentInfoDesc.GetValueOrDefault(), docSubj);
                if (dOCUMENTDETAILSCONTENTVM != null && !string.IsNullOrEmpty(dOCUMENTDETAILSCONTENTVM.VALUESTRING))
                {
                    role = string.Copy(dOCUMENTDETAILSCONTENTVM.VALUESTRING);
                }
            }
            contentInfoDesc = this._DocDataVM.GetContentInfoDesc(EDocumentFieldCode.RELTOHH, true);

            if (contentInfoDesc != null)
            {
                DOCUMENTDETAILSCONTENTVM dOCUMENTDETAILSCONTENTVM = this._DocDataVM.GetDetailContentRec(contentInfoDesc.GetValueOrDefault(), docSubj);
                if (dOCUMENTDETAILSCONTENTVM != null && !string.IsNullOrEmpty(dOCUMENTDETAILSCONTENTVM.VALUESTRING))
                {
                    if (string.IsNullOrEmpty(role))
                    {
                        role = string.Copy(dOCUMENTDETAILSCONTENTVM.VALUESTRING);
                    }
                    else
                    {
                        role = role + ", " + string.Copy(dOCUMENTDETAILSCONTENTVM.VALUESTRING);
                    }
                }
            }
            return role;
        }

        /// <summary>
        /// Returns only the relation-to-head-of-household value, or "" when that field or its value
        /// is missing.
        /// </summary>
        private string GetRelationForPerson(DocumentSubjectModelVM docSubj)
        {
            long? contentInfoDesc = this._DocDataVM.GetContentInfoDesc(EDocumentFieldCode.RELTOHH, true);
            if (contentInfoDesc != null)
            {
                DOCUMENTDETAILSCONTENTVM dOCUMENTDETAILSCONTENTVM = this._DocDataVM.GetDetailContentRec(contentInfoDesc.GetValueOrDefault(), docSubj);
                if (dOCUMENTDETAILSCONTENTVM != null && !string.IsNullOrEmpty(dOCUMENTDETAILSCONTENTVM.VALUESTRING))
                {
                    return dOCUMENTDETAILSCONTENTVM.VALUESTRING;
                }
            }
            return "";
        }

        /// <summary>
        /// Builds a new person assertion under evt's document, item and assertion type. It copies
        /// the event's target type, title and place, and the subject's ids, names, role and
        /// principal flag. It returns null when either argument is null.
        /// </summary>
        private AssertedTargetModel CreateEventPerson(DocumentSubjectModelVM docSubj, AssertedTargetModelVM evt)
        {
            if (evt == null || docSubj == null)
            {
                return null;
            }
            AssertedTargetModel person = this._dataService.GetNewAssertedTargetModel(evt.DOCUMENTID, false, evt.ItemID, evt.AssertType);
            person.TargetTypeCode = evt.TargetTypeCode;
            person.TargetTitle = evt.TargetTitle;
            person.SUBJECT1TYPE = docSubj.Subject.SUBJECTTYPE;
            person.SUBJECT1ID = docSubj.Subject.SUBJECTID;
            person.ROLE1CODE = docSubj.SUBJDOCLINK.ROLECODE;
            person.Role1 = this.GetRoleForPerson(docSubj);

            // When the link has no primary role code but role text was found, the link's second
            // role code is used instead.
            if (person.ROLE1CODE is null && !string.IsNullOrEmpty(person.Role1))
            {
                person.ROLE1CODE = docSubj.SUBJDOCLINK.ROLECODE2;
            }
            person.RATIONALE = "";
            person.INFORMANT = "";
            person.ISPRINCIPAL = docSubj.SUBJDOCLINK.ISPRINCIPALSUBJECT;
            person.SubjectName = docSubj.NAME;
            person.ActualName = docSubj.ACTUALNAME;
            person.Surname = docSubj.Subject.Name1;
            person.GivenName = docSubj.Subject.Name2;
            person.PLACEDETAIL = evt.PLACEDETAIL;
            person.PLACESUMMARY = evt.PLACESUMMARY;
            return person;
        }

        private void FillEventLocations(AssertedTargetModelVM eventATM, Nullable<long> RoleCode, DocumentSubjectModelVM primaryDocSubj)
        {
            
        }

        /// <summary>
        /// Returns the place summary for a subject in the role given by roleCode, and sets
        /// evtPlaceDetail to the finer detail text. isMainEvent is passed on as the noUnknowns flag
        /// and also controls whether a place name is prefixed.
        /// </summary>
        private string BuildDocSubjPlaceSummary(DocumentSubjectModelVM docSubject, long roleCode, bool isMainEvent, out string evtPlaceDetail, out bool bChanged)
        {
            bChanged = false;
            bool noUnknowns = isMainEvent;
            evtPlaceDetail = "";
            string s, e;
            string evtPlaceName = "";
            bool hasVariablePlace = false;
            var t = this._dataService.GetCurrentTemplate();
            // Without a current template it returns "" with evtPlaceDetail "" and bChanged false.
            if (t == null)
            {
                return "";
            }
            // Each role code selects its own location dictionary from ContentDir, and any unlisted
            // code uses EventLocDict.
            switch (roleCode)
            {
                case EDocumentAssertionType.Resided_in:
                    s = this.GetDocSubjPlaceSummary(t.PLACEFORMATCODE.GetValueOrDefault(), docSubject,
                        roleCode, this.ContentDir.Residence1935LocDict, noUnknowns, out hasVariablePlace, out e, out bChanged);
                    break;
                case EDocumentAssertionType.Born:
                    s = this.GetDocSubjPlaceSummary(t.PLACEFORMATCODE.GetValueOrDefault(), docSubject,
                        roleCode, this.ContentDir.BirthLocDict, noUnknowns, out hasVariablePlace, out e, out bChanged);
                    break;
                case EDocumentAssertionType.Buried:
                    s = this.GetDocSubjPlaceSummary(t.PLACEFORMATCODE.GetValueOrDefault(), docSubject,
                        roleCode, this.ContentDir.BurialLocDict, noUnknowns, out hasVariablePlace, out e, out bChanged);

                    // A burial with no location summary falls back to the burial address field.
                    // bChanged keeps the value from the location call.
                    if (string.IsNullOrEmpty(s))
                    {
                        var d = this.ContentDir.BurialAddress;
                        s = GetDetailStringValue(docSubject, d, EDocumentDetailContentType.Address, roleCode);
                    }
                    break;
                case EDocumentAssertionType.Died:
                    s = this.GetDocSubjPlaceSummary(t.PLACEFORMATCODE.GetValueOrDefault(), docSubject,
                        roleCode, this.ContentDir.DeathLocDict, noUnknowns, out hasVariablePlace, out e, out bChanged);
                    break;
                case EDocumentAssertionType.Father:
                    s = this.GetDocSubjPlaceSummary(t.PLACEFORMATCODE.GetValueOrDefault(), docSubject,
                        roleCode, this.ContentDir.ResidenceFatherLocDict, noUnknowns, out hasVariablePlace, out e, out bChanged);
                    break;
                case EDocumentAssertionType.FuneralOf:
                    s = this.GetDocSubjPlaceSummary(t.PLACEFORMATCODE.GetValueOrDefault(), docSubject,
                        roleCode, this.ContentDir.FuneralLocDict, noUnknowns, out hasVariablePlace, out e, out bChanged);
                    break;
                case EDocumentAssertionType.Married:
                    s = this.GetDocSubjPlaceSummary(t.PLACEFORMATCODE.GetValueOrDefault(), docSubject,
                        roleCode, this.ContentDir.MarriageLocDict, noUnknowns, out hasVariablePlace, out e, out bChanged);
                    break;
                case EDocumentAssertionType.Mother:
                    s = this.GetDocSubjPlaceSummary(t.PLACEFORMATCODE.GetValueOrDefault(), docSubject,
                        roleCode, this.ContentDir.ResidenceMotherLocDict, noUnknowns, out hasVariablePlace, out e, out bChanged);
                    break;
                case EDocumentAssertionType.Original_Address:
                    s = this.GetDocSubjPlaceSummary(t.PLACEFORMATCODE.GetValueOrDefault(), docSubject,
                        roleCode, this.ContentDir.PrevResidenceLocDict, noUnknowns, out hasVariablePlace, out e, out bChanged);
                    break;
                case EDocumentAssertionType.Resident_of:
                    s = this.GetDocSubjPlaceSummary(t.PLACEFORMATCODE.GetValueOrDefault(), docSubject,
                        roleCode, this.ContentDir.ResidenceLocDict, noUnknowns, out hasVariablePlace, out e, out bChanged);
                    break;

                default:

                    s = this.GetDocSubjPlaceSummary(t.PLACEFORMATCODE.GetValueOrDefault(), docSubject,
                        roleCode, this.ContentDir.EventLocDict, noUnknowns, out hasVariablePlace, out e, out bChanged);
                    break;

            }



            // A subject-level place name is preferred over the document-wide one.
            evtPlaceName = GetDetailStringValue(docSubject, ContentDir.PlaceName, EDocumentDetailContentType.PlaceName, roleCode);
            if (string.IsNullOrEmpty(evtPlaceName))
            {
                evtPlaceName = GetCommonStringValue(ContentDir.cPlaceName, EDocumentDetailContentType.PlaceName);
            }
            // Only the main event gets the place name prefixed. Name "St. Mary's" with e "Main St"
            // gives "St. Mary's, Main St", and with e empty just the name.
            if (!String.IsNullOrEmpty(evtPlaceName) & isMainEvent)
            {
                if (!String.IsNullOrEmpty(e))
                {
                    e = String.Format("{0}, {1}", evtPlaceName, e);
                }
                else
                {
                    e = evtPlaceName;
                }
            }
            evtPlaceDetail = e;
            // When the location is variable, the summary is moved into the detail after "; ". With
            // e "St. Mary's, Main St" and s "Boston", the detail becomes "St. Mary's, Main St;
            // Boston", and the document's own PLACESUMMARY is returned in place of s.
            if (hasVariablePlace)
            {
                if (!String.IsNullOrEmpty(s))
                {
                    if (!String.IsNullOrEmpty(e))
                    {
                        evtPlaceDetail = String.Format("{0}; {1}", e, s);
                    }
                    else
                    {
                        evtPlaceDetail = s;
                    }
                }
                return _DocDataVM.PLACESUMMARY;
            }
            return s;
        }
        #endregion

        #endregion
    }
 }
