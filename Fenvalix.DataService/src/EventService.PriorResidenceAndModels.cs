using System;
using System.Collections.Generic;
using System.Windows;
using OpenFileDialog = Microsoft.Win32.OpenFileDialog;
using Fenvalix.DataAccess;
using System.Windows.Controls;
using DevExpress.Xpf.Grid;

using DevExpress.Xpf.Core;
using Fenvalix.AccessSupport;
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using Fenvalix.Models;
using System.Security.Policy;

namespace Fenvalix.DataService
{
    public partial class EventService :IEventService

    {
        /* Since the IEventService interface is not extending any other interface ... it is this class that has to 
         * have all the access functions */

        #region EventGridFilling

        #region Helpers

        private bool BuildPrevResidenceEvent(DocumentSubjectModelVM docSubj, AssertedTargetModelVM mainEvent, out AssertedTargetModelVM newEvent)
        {
            // newEvent is null on every false return; callers should use it only when the method
            // returns true.
            newEvent = null;

            // Factors to check:
            // -) Only time for this is when a WW1 draft registration is being imported.
            // -) If event is already a residence type event and it's the principal event, then we don't want to create one
            if (docSubj.Subject.SUBJECTTYPE != (long)ESubjectType.Person) return false;

            // The template group's class is read before any place checks and is later passed to
            // AddSourceDetail.
            ETemplateGroupClass groupClass = (ETemplateGroupClass)((int)_CurrentTemplateGroup.GROUPCLASS);

            // A null main event does not stop the build; the residence check applies only when
            // there is one.
            if (mainEvent != null)
            {
                // Returns false when the main event is already a Residence, so no second residence
                // event is made for it.
                if (mainEvent.TargetTypeCode == Constants.RESIDENCE_EVENTTYPE) // Residence
                    return false;
            }

            string fullStreet = "";
            string street = "";


            fullStreet = GetDetailStringForInfoType(docSubj,
                EInformationInfoType.CI_WW1DRAFT_ATSIGNING_STREET,
                Constants.ROLECODE_PREVRESIDENCE).Trim();

            street = GetDetailStringForInfoType(docSubj,
               EInformationInfoType.CI_WW1D_STREET,
               Constants.ROLECODE_PREVRESIDENCE).Trim();

            // Street number and draft street are joined as "street fullStreet" and trimmed, so
            // either part alone still gives a clean value; "12" and "Main St" become "12 Main St",
            // and two empty parts become "".
            fullStreet = string.Format("{0} {1}", street, fullStreet).Trim();
            if (string.IsNullOrEmpty(fullStreet))
            {
                fullStreet = GetDetailStringForInfoType(docSubj,
               EInformationInfoType.CI_STREET,
               Constants.ROLECODE_PREVRESIDENCE).Trim();
            }

            bool placeExists = false;
            string placeSummary = "";
            string placeDetail = "";

            placeSummary = BuildDocSubjPlaceSummary(docSubj, 
                Constants.ROLECODE_PREVRESIDENCE,
                false, out placeDetail,out placeExists).Trim();

            // The street stands in for place detail only when the place summary produced none, so
            // a detail built from the place fields is never overwritten.
            if (!string.IsNullOrEmpty(fullStreet) && string.IsNullOrEmpty(placeDetail))
            {
                placeDetail = fullStreet;
            }

            // Examine the document tiems for this registration
            if (!string.IsNullOrEmpty(placeSummary))
            {
                // Ok we're good here. Create the event
                newEvent = new AssertedTargetModelVM(BuildNewEvent(
                                                    _DocDataVM.DocumentID,
                                                    Constants.RESIDENCE_EVENTTYPE)); // Residence

                // Set the date of the event
                bool prior;
                // The prior flag returned by ApplyEventDate is not used by this method.
                ApplyEventDate(newEvent, docSubj, out prior, false);

                // See if there's a departure date
                string depDate = GetDepartureDate();
                // A departure date, when present, replaces the date ApplyEventDate set, and no
                // "Before" prefix is added to it.
                if (!string.IsNullOrEmpty(depDate))
                {
                    newEvent.TargetDATE = depDate;
                }
                else
                {
                    if(!string.IsNullOrEmpty(newEvent.TargetDATE))
                    {
                        // Only the principal subject's date gets the "Before " prefix, so "1917"
                        // becomes "Before 1917"; other subjects keep the record date unchanged. An
                        // empty date stays empty.
                        if (docSubj.SUBJDOCLINK.ISPRINCIPALSUBJECT)
                        {
                            newEvent.TargetDATE = "Before " + newEvent.TargetDATE;
                        }
                        else
                        {
                            newEvent.TargetDATE = newEvent.TargetDATE;
                        }
                    }
                }

                
                int rearrangeDateForSorting;
                string sortableDateString;
                // FormatDate runs after any prefix is added, so the prefixed text is what gets
                // normalised and turned into the sort key.
                newEvent.TargetDATE = FormatDate(newEvent.TargetDATE, out rearrangeDateForSorting,out sortableDateString);
                // TargetSORTDATE takes the rearranged integer from FormatDate; the sortable string
                // output is not used here.
                newEvent.TargetSORTDATE = rearrangeDateForSorting;

                // Set the rest of the information about the place
                newEvent.PLACESUMMARY = placeSummary;
                newEvent.PLACEDETAIL = placeDetail;
                newEvent.DESCRIPTION = "";

                // Set the roles

                // The place type stays as an assertion
                // Remember who they are used for
                AssertedTargetModelVM pers = ApplyPersonToEvent(docSubj, newEvent, false);
                pers.ISPRINCIPAL = true;
                pers.ROLE1CODE = ECensusEventRoles.Resident;
                // The role is stored without a trailing period because some templates append text
                // such as "Resident's ..." to it on labels.
                pers.Role1 = "Resident"; // No period because some tempaltes add "Resident's ..") to be put on the labels

                // Set the source line
                pers.REMARKS = GetRemarksDetail(docSubj);
                pers.Page = GetPageDetail(docSubj);
                pers.Line = GetLineDetail(docSubj);
                pers.Column = GetColumnDetail(docSubj);

                // ISPRINCIPAL is set a second time after the source-line getters; the value is
                // still true.
                pers.ISPRINCIPAL = true; // This wasn't being set in the code above (it does do for census), probably doesn't work well for the opposite person in WWD

                // Show age if we have it
                pers.AGE = GetAge(docSubj);

                // AddSourceDetail runs after page, line, column, remarks and age are on pers, so
                // the source detail can draw on them.
                AddSourceDetail(docSubj, pers, groupClass);

                // Add extra coments for tool tip
                pers.SOURCEDETAILCOMMENTS = _DocDataVM.DESCRIPTION;


                return true;
            }

            return false;
        }

        private bool BuildParentResidenceEvent(
            DocumentSubjectModelVM docSubj,
            AssertedTargetModelVM mainEvent,
            long? subjectRoleCode
            , out AssertedTargetModelVM newEvent)
        {
            newEvent = null;

            // Factors to check:
            // -) Only time for this is when a WW1 draft registration is being imported.
            // -) If event is already a residence type event and it's the principal event, then we don't want to create one
            if (docSubj.Subject.SUBJECTTYPE != (long)ESubjectType.Person) return false;

            ETemplateGroupClass groupClass = (ETemplateGroupClass)((int)_CurrentTemplateGroup.GROUPCLASS);

            if (mainEvent != null)
            {
                if (mainEvent.TargetTypeCode == Constants.RESIDENCE_EVENTTYPE) // Residence
                    return false;
            }

            // Determine whether the subject role was father or mother
            string placeSummary = "";
            string placeDetail = "";
            // Only these two subject role codes lead on; each picks its own place info type. Any
            // other role, or a null role, returns false with newEvent left null.
            if (subjectRoleCode == Constants.ROLECODE_MOTHER)
            {
                bool placeExists = false;
                placeSummary = BuildDocSubjPlaceSummary(docSubj,
                    Constants.ROLECODE_MOTHERRESIDENCE,
                    false, out placeDetail, out placeExists);
            }
            else if (subjectRoleCode == Constants.ROLECODE_FATHER)
            {
                bool placeExists = false;

                placeSummary = BuildDocSubjPlaceSummary(docSubj,
                    Constants.ROLECODE_FATHERRESIDENCE,
                    false, out placeDetail,out placeExists);
            }
            else
            {
                return false;
            }

            // Examine the document tiems for this registration
            if (!string.IsNullOrEmpty(placeSummary))
            {
                // Ok we're good here. Create the event
                newEvent = new AssertedTargetModelVM(BuildNewEvent(
                                                    _DocDataVM.DocumentID,
                                                    Constants.RESIDENCE_EVENTTYPE)); // Residence

                // Set the date of the event
                bool isPrior;
                // Unlike the draft build, this event keeps the record date as ApplyEventDate sets
                // it, with no departure-date or "Before" handling and no FormatDate pass.
                ApplyEventDate(newEvent, docSubj, out isPrior, false);
                // Title and type name are set here by hand to "Residence".
                newEvent.TargetTitle = "Residence";
                newEvent.TargetTypeName = "Residence";

                // Set the rest of the information about the place
                newEvent.PLACESUMMARY = placeSummary;
                newEvent.PLACEDETAIL = placeDetail;
                newEvent.DESCRIPTION = "";

                // Set the roles

                // The place type stays as an assertion
                // Remember who they are used for
                AssertedTargetModelVM pers = ApplyPersonToEvent(docSubj, newEvent, false);
                pers.ISPRINCIPAL = true;
                pers.ROLE1CODE = ECensusEventRoles.Resident;
                pers.Role1 = "Resident"; // Not period so it won't put period in odd position

                // Set the source line
                pers.REMARKS = GetRemarksDetail(docSubj);
                pers.Page = GetPageDetail(docSubj);
                pers.Line = GetLineDetail(docSubj);
                pers.Column = GetColumnDetail(docSubj);

                pers.ISPRINCIPAL = true; // This wasn't being set in the code above (it does do for census), probably doesn't work well for the opposite person in WWD

                // Show age if we have it
                pers.AGE = GetAge(docSubj);

                AddSourceDetail(docSubj, pers, groupClass);

                // Add extra comments for tool tip
                pers.SOURCEDETAILCOMMENTS = _DocDataVM.DESCRIPTION;


                return true;
            }

            return false;
        }

        private bool Build1935ResidenceEvent(DocumentSubjectModelVM docSubj, 
                                                        AssertedTargetModelVM mainEvent, 
                                                        out AssertedTargetModelVM newEvent)
        {
            newEvent = null;

            // -) If event is already a residence type event and it's the principal event, then we don't want to create one
            if (docSubj.Subject.SUBJECTTYPE != (long)ESubjectType.Person) return false;

            ETemplateGroupClass groupClass = (ETemplateGroupClass)((int)_CurrentTemplateGroup.GROUPCLASS);

            string tempDate = "";
            // The template code picks the fixed date: one template gives "1 April 1935", the other
            // only "1935". Any other template returns false before any place lookup is done.
            if (_DocDataVM.TEMPLATECODE == 50922030589289260)
            {
                tempDate = "1 April 1935";
            }
            else if (_DocDataVM.TEMPLATECODE == 50922030588910371)
            {
                tempDate = "1935";
            }
            else
            {
                return false;
            }


            string placeSummary = "";
            string placeDetail = "";

            bool placeExists = false;
            // The place summary is trimmed, so a summary of spaces only counts as empty and
            // creates no event.
            placeSummary = BuildDocSubjPlaceSummary(docSubj,
                Constants.ROLECODE_1935RESIDENCE,
                false, out placeDetail,out placeExists).Trim();


            // Examine the document tiems for this registration
            if (!string.IsNullOrEmpty(placeSummary))
            {
                // Ok we're good here. Create the event
                newEvent = new AssertedTargetModelVM(BuildNewEvent(
                                                    _DocDataVM.DocumentID,
                                                    Constants.RESIDENCE_EVENTTYPE)); // Residence

                // Set the date of the event
                int rearrangeDate;
                string sortableDateString;
                // The fixed date goes through FormatDate so the sort key is built the same way as
                // for other events.
                newEvent.TargetDATE = FormatDate(tempDate, out rearrangeDate,out sortableDateString);
                newEvent.TargetSORTDATE = rearrangeDate;
                newEvent.TargetTitle = "Residence";
                newEvent.TargetTypeName = "Residence";

                // Set the rest of the information about the place
                newEvent.PLACESUMMARY = placeSummary;
                newEvent.PLACEDETAIL = placeDetail;
                newEvent.DESCRIPTION = "";

                // Set the roles

                // The place type stays as an assertion
                // Remember who they are used for
                AssertedTargetModelVM pers = ApplyPersonToEvent(docSubj, newEvent, false);
                // As in the other builders, the person is always the principal with the Resident
                // role code.
                pers.ISPRINCIPAL = true;
                pers.ROLE1CODE = ECensusEventRoles.Resident;
                pers.Role1 = "Resident"; // No period so can do unexpecte things like Resident's wife

                // Set the source line
                pers.REMARKS = GetRemarksDetail(docSubj);
                pers.Page = GetPageDetail(docSubj);
                pers.Line = GetLineDetail(docSubj);
                pers.Column = GetColumnDetail(docSubj);

                pers.ISPRINCIPAL = true; // This wasn't being set in the code above (it does do for census), probably doesn't work well for the opposite person in WWD

                // Show age if we have it
                pers.AGE = GetAge(docSubj);


                AddSourceDetail(docSubj, pers, groupClass);

                // Add extra comments for tool tip
                pers.SOURCEDETAILCOMMENTS = _DocDataVM.DESCRIPTION;


                return true;
            }

            return false;
        }


        
        #endregion

        #region Common helpers

        private void ProcessImage()
        {
        }

        private void ProcessDocument()
        {
        }
        #endregion

        #endregion EventGridFilling
    }

    public class CommonCensusDetails
    {
        public long ID { get; set; }
        public long PersonID { get; set; }
        public string Page { get; set; }
        public string Line { get; set; }
        public string Day { get; set; }
        public string Month { get; set; }
        public string Year { get; set; }
        public string Street { get; set; }
        public string DwellingNo { get; set; }
        public string FamilyNo { get; set; }
        public string Surname { get; set; }
        public string GivenName { get; set; }
        public string ActualSurname { get; set; }
        public string ActualGiven { get; set; }
        public string Age { get; set; }
        public string AgeRound5 { get; set; }
        public string AgeNext { get; set; }
        public string Sex { get; set; }
        public string MaritalStatus { get; set; }
        public string Occupation { get; set; }
        public string City { get; set; }
        public string Remarks { get; set; }
        public string Nationality { get; set; }
        public string Religion { get; set; }
        public string Disability { get; set; }
        public string BirthPlace { get; set; }
        public string Relationship { get; set; } // Referred relationship in census
        public string SourceDetail { get; set; }
        public string Role { get; set; } // Abbreviated form of relatinoshp
        public bool RoleIsRelation {get; set;}
        public string FatherBirthPlace { get; set; }
        public string MotherBirthPlace { get; set; }
        public string AgeAtDeath { get; set; }
        public string CauseOfDeath { get; set; }
        public string DeathMonth { get; set; }
        public List<string> DeathLocList { get; set; }
        public List<string> DeathLocTypes { get; set; }
        public string BirthMonth { get; set; }
        public string BirthYear { get; set; }
        public string BirthDay { get; set; }
        public DateTime ResidenceDate { get; set; }
        public List<string> ResidenceLocList { get; set; }
        public List<string> ResidenceLocTypes { get; set; }
        public string ResidenceStreet { get; set; }
        public DateTime ResidenceDate2 { get; set; }
        public List<string> ResidenceLocList2 { get; set; }
        public List<string> ResidenceLocTypes2 { get; set; }
        public string ResidenceStreet2 { get; set; }
        public string ImmigrationYear { get; set; }
        public string Naturalization { get; set; }
        public string RealEstate { get; set; }
        public string PersonalEstate { get; set; }
        public string MarriedYears { get; set; }
        public string ChildrenBorn { get; set; }
        public string ChildrenLiving { get; set; }
        public string MarriageAge { get; set; }
        public bool Own { get; set; }

        /// <summary>
        /// The constructor clears every field, so no string property starts as null and every list
        /// starts empty.
        /// </summary>
        public CommonCensusDetails()
        {
            ClearCommonDetails();
        }


        /// <summary>
        /// Resets strings to "", numbers to 0, flags to false, lists to new empty lists and
        /// ResidenceDate to DateTime's default.
        /// </summary>
        public void ClearCommonDetails()
        {
            ID = 0;
            PersonID = 0;
            Page = "";
            Line = "";
            Day = "";
            Month = "";
            Year = "";
            Street = "";
            DwellingNo = "";
            FamilyNo = "";
            Surname = "";
            GivenName = "";
            ActualSurname = "";
            ActualGiven = "";
            Age = "";
            AgeRound5 = "";
            AgeNext = "";
            Sex = "";
            MaritalStatus = "";
            Occupation = "";
            City = "";
            Remarks = "";
            Nationality = "";
            Religion = "";
            Disability = "";
            BirthPlace = "";
            Relationship = "";
            SourceDetail = "";
            Role = "";
            RoleIsRelation = false;
            FatherBirthPlace = "";
            MotherBirthPlace = "";
            AgeAtDeath = "";
            CauseOfDeath = "";
            DeathMonth = "";
            DeathLocList = new List<string>();
            DeathLocTypes = new List<string>();
            BirthMonth = "";
            BirthYear = "";
            BirthDay = "";
            // The second residence fields are reset along with the first.
            ResidenceDate = new DateTime();
            ResidenceLocList = new List<string>();
            ResidenceLocTypes = new List<string>();
            ResidenceStreet = "";
            ResidenceDate2 = new DateTime();
            ResidenceLocList2 = new List<string>();
            ResidenceLocTypes2 = new List<string>();
            ResidenceStreet2 = "";
            ImmigrationYear = "";
            Naturalization = "";
            RealEstate = "";
            PersonalEstate = "";
            MarriedYears = "";
            ChildrenBorn = "";
            ChildrenLiving = "";
            MarriageAge = "";
            Own = false;
        }
    }

    /// <summary>
    /// A grid row whose column edits and sequence changes are all handed to the event service.
    /// EventSvc must be set before any setter runs.
    /// </summary>
    public class EventGridModel : TreeGridRecord
    {
        public IEventService EventSvc { get; set; }
        public object SourceObject { get; set; } // Just usd for mrkng when somns is dragggd for display to markup. Give a target/subj parent if exists
        public Guid Guid { get; set; }

        /// <summary>
        /// The number passed to UpdateATMvalue is the column that was edited.
        /// </summary>
        public override void SetColumn1(string value)
        {
            EventSvc.UpdateATMvalue(this, value, 1);
        }

        public override void SetColumn2(string value)
        {
            EventSvc.UpdateATMvalue(this, value, 2);
        }

        public override void SetColumn3(string value)
        {
            EventSvc.UpdateATMvalue(this, value, 3);
        }

        public override void SetColumn4(string value)
        {
            EventSvc.UpdateATMvalue(this, value, 4);
        }

        /// <summary>
        /// Sequence changes go through the service rather than being stored on the row.
        /// </summary>
        public override void SetSequenceNo(long value)
        {
            EventSvc.UpdateATMSequence(this, value);
        }

        public EventGridModel(IEventService eventService, object srcObj, int? parentRowID = null)
        {
            // Each row gets a new Guid, so two rows built from the same source object still
            // differ.
            Guid = Guid.NewGuid();
            EventSvc = eventService;
            SourceObject = srcObj;
            SourceType = Common.ETreeSourceType.Table;
            IsForExport = false;
            Title = "";
            Column1Text = "";
            Column2Text = "";
            Column3Text = "";
            Column4Text = "";
            Column5Text = "";
            Column6Text = "";
            IsChecked = true;
            RowID = 0;
            RecType = Common.ETreeRecordType.Section;
            ExportTypeCode = 0;
            ControlType = Common.EInfoControlType.NA;
            TargetID = 0;
            SubjectID = 0;
            MediaID = 0;
            Level = 0;
            // Only column 2 starts out editable.
            Editable1 = false;
            Editable2 = true;
            Editable3 = false;
            Editable4 = false;
            Selectable = true;
            // NumPrincipals starts at 99.
            NumPrincipals = 99;
            ToolTip = "";
            Children = new List<TreeGridRecord>();
            // A null parentRowID makes this a top-level row.
            ParentRowID = parentRowID;
        }
    }
}
