/*
 * Wraps a PROJECT record for editing. Each model field is exposed as a read-write property plus
 * OriginalValue and IsChanged companions, all routed through the ModelWrapper base by a key string
 * equal to the property name. The model's ResearchObjectives list is mirrored as a
 * ChangeTrackingCollection of RESEARCHOBJECTIVEVM wrappers, which InitializeCollectionProperties
 * builds and then registers with the base against the model's own list. A few plain
 * auto-properties carry extra data beside the model and bypass the base entirely. Clear tears down
 * the objective wrappers and then empties the collection.
 */
using System;
using System.Linq;
using Fenvalix.Models;

namespace Fenvalix.DataService.Wrappers
{
    public class PROJECTVM : ModelWrapper<PROJECT>
    {
        /// <summary>
        /// Unlike the keyed properties below, these five auto-properties live only on the wrapper.
        /// They have no OriginalValue or IsChanged companion, and setting them does not go through
        /// SetValue.
        /// </summary>
        public DynDataSet ProjectContent { get; set; }

        public string DefaultColumns { get; set; }

        public bool IsNew { get; set; }

        /// <summary>
        /// Nothing in this class sets or reads HadObjectiveChanges. It keeps whatever a caller last
        /// assigned and does not follow edits made to ResearchObjectives.
        /// </summary>
        public bool HadObjectiveChanges { get; set; }

        public bool ForReportUse { get; set; }

        /// <summary>
        /// Each objective wrapper gets its own Clear call first, and only then is the collection
        /// emptied; in the reverse order the loop would have nothing left to visit. A null
        /// ResearchObjectives, which the public setter allows, makes this method a no-op.
        /// </summary>
        public void Clear()
        {
            if (ResearchObjectives != null)
            {
                foreach (RESEARCHOBJECTIVEVM ro in ResearchObjectives)
                {
                    ro.Clear();
                }
                ResearchObjectives.Clear();
            }
        }

        /// <summary>
        /// The model goes to the base constructor. ResearchObjectives is filled by
        /// InitializeCollectionProperties, not here.
        /// </summary>
        public PROJECTVM(PROJECT model) : base(model)
        {
        }



        /// <summary>
        /// PROJECTID, like every keyed property, uses the same string in its getter, setter,
        /// OriginalValue and IsChanged members. Renaming one of these strings without the others
        /// makes them address different keys.
        /// </summary>
        public long PROJECTID
        {
            get { return GetValue<long>("PROJECTID"); }
            set { SetValue(value, "PROJECTID"); }
        }

        public long PROJECTIDOriginalValue
        {
            get { return GetOriginalValue<long>("PROJECTID"); }
        }

        public bool PROJECTIDIsChanged
        {
            get { return GetIsChanged("PROJECTID"); }
        }

        public string TITLE
        {
            get { return GetValue<string>("TITLE"); }
            set { SetValue(value, "TITLE"); }
        }

        public string TITLEOriginalValue
        {
            get { return GetOriginalValue<string>("TITLE"); }
        }

        public bool TITLEIsChanged
        {
            get { return GetIsChanged("TITLE"); }
        }

        public string ALTERNATEID
        {
            get { return GetValue<string>("ALTERNATEID"); }
            set { SetValue(value, "ALTERNATEID"); }
        }

        public string ALTERNATEIDOriginalValue
        {
            get { return GetOriginalValue<string>("ALTERNATEID"); }
        }

        public bool ALTERNATEIDIsChanged
        {
            get { return GetIsChanged("ALTERNATEID"); }
        }

        public string PURPOSE
        {
            get { return GetValue<string>("PURPOSE"); }
            set { SetValue(value, "PURPOSE"); }
        }

        public string PURPOSEOriginalValue
        {
            get { return GetOriginalValue<string>("PURPOSE"); }
        }

        public bool PURPOSEIsChanged
        {
            get { return GetIsChanged("PURPOSE"); }
        }

        public string STATUSNOTE
        {
            get { return GetValue<string>("STATUSNOTE"); }
            set { SetValue(value, "STATUSNOTE"); }
        }

        public string STATUSNOTEOriginalValue
        {
            get { return GetOriginalValue<string>("STATUSNOTE"); }
        }

        public bool STATUSNOTEIsChanged
        {
            get { return GetIsChanged("STATUSNOTE"); }
        }

        public string DESCRIPTION
        {
            get { return GetValue<string>("DESCRIPTION"); }
            set { SetValue(value, "DESCRIPTION"); }
        }

        public string DESCRIPTIONOriginalValue
        {
            get { return GetOriginalValue<string>("DESCRIPTION"); }
        }

        public bool DESCRIPTIONIsChanged
        {
            get { return GetIsChanged("DESCRIPTION"); }
        }

        public string COMMENTS
        {
            get { return GetValue<string>("COMMENTS"); }
            set { SetValue(value, "COMMENTS"); }
        }

        public string COMMENTSOriginalValue
        {
            get { return GetOriginalValue<string>("COMMENTS"); }
        }

        public bool COMMENTSIsChanged
        {
            get { return GetIsChanged("COMMENTS"); }
        }

        /// <summary>
        /// PRIORITYRATING is a plain long while USERRATING is long?, so only the user rating can be
        /// null.
        /// </summary>
        public long PRIORITYRATING
        {
            get { return GetValue<long>("PRIORITYRATING"); }
            set { SetValue(value, "PRIORITYRATING"); }
        }

        public long PRIORITYRATINGOriginalValue
        {
            get { return GetOriginalValue<long>("PRIORITYRATING"); }
        }

        public bool PRIORITYRATINGIsChanged
        {
            get { return GetIsChanged("PRIORITYRATING"); }
        }

        public long? USERRATING
        {
            get { return GetValue<long?>("USERRATING"); }
            set { SetValue(value, "USERRATING"); }
        }

        public long? USERRATINGOriginalValue
        {
            get { return GetOriginalValue<long?>("USERRATING"); }
        }

        public bool USERRATINGIsChanged
        {
            get { return GetIsChanged("USERRATING"); }
        }

        /// <summary>
        /// COMPLETED and HIDDEN are tracked flags only. No member of this class filters on them or
        /// acts on them.
        /// </summary>
        public bool COMPLETED
        {
            get { return GetValue<bool>("COMPLETED"); }
            set { SetValue(value, "COMPLETED"); }
        }

        public bool COMPLETEDOriginalValue
        {
            get { return GetOriginalValue<bool>("COMPLETED"); }
        }

        public bool COMPLETEDIsChanged
        {
            get { return GetIsChanged("COMPLETED"); }
        }

        public bool HIDDEN
        {
            get { return GetValue<bool>("HIDDEN"); }
            set { SetValue(value, "HIDDEN"); }
        }

        public bool HIDDENOriginalValue
        {
            get { return GetOriginalValue<bool>("HIDDEN"); }
        }

        public bool HIDDENIsChanged
        {
            get { return GetIsChanged("HIDDEN"); }
        }

        public string URL
        {
            get { return GetValue<string>("URL"); }
            set { SetValue(value, "URL"); }
        }

        public string URLOriginalValue
        {
            get { return GetOriginalValue<string>("URL"); }
        }

        public bool URLIsChanged
        {
            get { return GetIsChanged("URL"); }
        }

        /// <summary>
        /// The audit data comes in two forms: numeric IDs and DateTime? values here, and the
        /// strings CreatedBy, CreatedDateStr, UpdatedBy and UpdatedDateStr further down. Each has
        /// its own key, so setting CREATEDDATE does not change CreatedDateStr, or the reverse, and
        /// callers must keep the pairs in step.
        /// </summary>
        public long? CREATEDBYID
        {
            get { return GetValue<long?>("CREATEDBYID"); }
            set { SetValue(value, "CREATEDBYID"); }
        }

        public long? CREATEDBYIDOriginalValue
        {
            get { return GetOriginalValue<long?>("CREATEDBYID"); }
        }

        public bool CREATEDBYIDIsChanged
        {
            get { return GetIsChanged("CREATEDBYID"); }
        }

        public DateTime? CREATEDDATE
        {
            get { return GetValue<DateTime?>("CREATEDDATE"); }
            set { SetValue(value, "CREATEDDATE"); }
        }

        public DateTime? CREATEDDATEOriginalValue
        {
            get { return GetOriginalValue<DateTime?>("CREATEDDATE"); }
        }

        public bool CREATEDDATEIsChanged
        {
            get { return GetIsChanged("CREATEDDATE"); }
        }

        public long? UPDATEDBYID
        {
            get { return GetValue<long?>("UPDATEDBYID"); }
            set { SetValue(value, "UPDATEDBYID"); }
        }

        public long? UPDATEDBYIDOriginalValue
        {
            get { return GetOriginalValue<long?>("UPDATEDBYID"); }
        }

        public bool UPDATEDBYIDIsChanged
        {
            get { return GetIsChanged("UPDATEDBYID"); }
        }

        public DateTime? UPDATEDDATE
        {
            get { return GetValue<DateTime?>("UPDATEDDATE"); }
            set { SetValue(value, "UPDATEDDATE"); }
        }

        public DateTime? UPDATEDDATEOriginalValue
        {
            get { return GetOriginalValue<DateTime?>("UPDATEDDATE"); }
        }

        public bool UPDATEDDATEIsChanged
        {
            get { return GetIsChanged("UPDATEDDATE"); }
        }

        /// <summary>
        /// These string forms are tracked in their own right. Their IsChanged members reflect only
        /// their own keys, not the matching ID or DateTime field.
        /// </summary>
        public string CreatedBy
        {
            get { return GetValue<string>("CreatedBy"); }
            set { SetValue(value, "CreatedBy"); }
        }

        public string CreatedByOriginalValue
        {
            get { return GetOriginalValue<string>("CreatedBy"); }
        }

        public bool CreatedByIsChanged
        {
            get { return GetIsChanged("CreatedBy"); }
        }

        public string CreatedDateStr
        {
            get { return GetValue<string>("CreatedDateStr"); }
            set { SetValue(value, "CreatedDateStr"); }
        }

        public string CreatedDateStrOriginalValue
        {
            get { return GetOriginalValue<string>("CreatedDateStr"); }
        }

        public bool CreatedDateStrIsChanged
        {
            get { return GetIsChanged("CreatedDateStr"); }
        }

        public string UpdatedBy
        {
            get { return GetValue<string>("UpdatedBy"); }
            set { SetValue(value, "UpdatedBy"); }
        }

        public string UpdatedByOriginalValue
        {
            get { return GetOriginalValue<string>("UpdatedBy"); }
        }

        public bool UpdatedByIsChanged
        {
            get { return GetIsChanged("UpdatedBy"); }
        }

        public string UpdatedDateStr
        {
            get { return GetValue<string>("UpdatedDateStr"); }
            set { SetValue(value, "UpdatedDateStr"); }
        }

        public string UpdatedDateStrOriginalValue
        {
            get { return GetOriginalValue<string>("UpdatedDateStr"); }
        }

        public bool UpdatedDateStrIsChanged
        {
            get { return GetIsChanged("UpdatedDateStr"); }
        }

        /// <summary>
        /// CustomObjectiveColumns is a tracked model string, separate from the untracked
        /// DefaultColumns auto-property near the top. Assigning one leaves the other unchanged.
        /// </summary>
        public string CustomObjectiveColumns
        {
            get { return GetValue<string>("CustomObjectiveColumns"); }
            set { SetValue(value, "CustomObjectiveColumns"); }
        }

        public string CustomObjectiveColumnsOriginalValue
        {
            get { return GetOriginalValue<string>("CustomObjectiveColumns"); }
        }

        public bool CustomObjectiveColumnsIsChanged
        {
            get { return GetIsChanged("CustomObjectiveColumns"); }
        }

        /// <summary>
        /// The setter is public, but replacing this collection does not call RegisterCollection
        /// again. Only the instance built in InitializeCollectionProperties was ever passed to the
        /// base.
        /// </summary>
        public ChangeTrackingCollection<RESEARCHOBJECTIVEVM> ResearchObjectives { get; set; }

        protected override void InitializeCollectionProperties(PROJECT model)
        {
            // A null list is rejected with an ArgumentException, but an empty list is accepted and
            // yields an empty collection.
            if (model.ResearchObjectives == null)
                throw new ArgumentException("ResearchObjectives cannot be null");

            // Each model objective gets its own RESEARCHOBJECTIVEVM wrapper, and Select keeps the
            // model list's order.
            ResearchObjectives = new ChangeTrackingCollection<RESEARCHOBJECTIVEVM>(model.ResearchObjectives.Select(e => new RESEARCHOBJECTIVEVM(e)));
            // Registration comes after the wrapper collection exists, so the base receives the
            // wrapper collection together with the model list it was built from.
            RegisterCollection(ResearchObjectives, model.ResearchObjectives);
        }
    }
}
