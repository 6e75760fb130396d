/*
 * Builds the rows of a two-column comparison between an existing assertion target and a new one,
 * for the duplication dialog. BuildATMList picks header and column texts by target type, then
 * fills ATMItems with label and value pairs. It first adds fixed rows for title, date, place,
 * place detail and description, then name rows from each side's SubGroups. Events show only
 * principals when either side has any, and families split parents from children when either side
 * has a parent; otherwise all names are listed together. The shorter name list is padded with
 * empty strings so each row has a value on both sides.
 */
using Fenvalix.Common;
using Fenvalix.DataService.Wrappers;
using DevExpress.Mvvm;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace Fenvalix.DataService
{
    /// <summary>
    /// One row of the comparison grid, holding a label and a value for the existing target and for
    /// the new one.
    /// </summary>
    public class ATMRecord
    {
        public string LabelNew { get; set; }
        public string ValueNew { get; set; }
        public string LabelExisting { get; set; }
        public string ValueExisting { get; set; }
    }
    public class ATMOverrideViewModel : FenvalixPanelViewModel
    {
        public AssertedTargetModelVM NewATM { get; set; }
        public AssertedTargetModelVM ExistingATM { get; set; }
        /// <summary>
        /// Replaced by a new collection on each BuildATMList call rather than cleared.
        /// </summary>
        public ObservableCollection<ATMRecord> ATMItems { get; set; }
        public EAssertionSubjType ATMtype { get; set; }
        /// <summary>
        /// These properties raise no change notification when assigned; BuildATMList raises it
        /// explicitly once all are set.
        /// </summary>
        public String HeaderText { get; set; }
        public String LeftText { get; set; }
        public String RightText { get; set; }

        public ATMOverrideViewModel() : base()
        {
        }

        /// <summary>
        /// NewATM, ExistingATM and ATMtype must be set before this call, since the Event and Family
        /// paths read both targets and their SubGroups. For a type outside the switch the texts
        /// keep their previous values and ATMItems stays empty.
        /// </summary>
        public void BuildATMList()
        {
            this.ATMItems = new ObservableCollection<ATMRecord>();

            switch (this.ATMtype)
            {
                case EAssertionSubjType.Event:
                    this.HeaderText = "A similar event already exists.   Overwrite it?";
                    this.LeftText = "Existing Event";
                    this.RightText = "Updated Event";
                    this.AddEventData();
                    break;
                case EAssertionSubjType.Family:
                    this.HeaderText = "A similar family already exists.   Overwrite it?";
                    this.LeftText = "Existing Family";
                    this.RightText = "Updated Family";
                    this.AddFamilyData();
                    break;
                case EAssertionSubjType.Group:
                    this.HeaderText = "A similar group already exists.   Overwrite it?";
                    this.LeftText = "Existing Group";
                    this.RightText = "Updated Group";
                    this.AddGroupData();
                    break;
            }
            // Notifications come after the switch, so bindings refresh once, with the finished
            // list and texts.
            this.RaisePropertyChanged("HeaderText");
            this.RaisePropertyChanged("LeftText");
            this.RaisePropertyChanged("RightText");
            this.RaisePropertyChanged("ATMItems");
        }
        private void AddEventData()
        {
            // Each fixed row uses the same label on both sides, pairing the existing target's
            // value with the new target's value.
            ATMRecord rec1 = new ATMRecord { LabelExisting = "Event Type:", ValueExisting = this.ExistingATM.TargetTitle, LabelNew = "Event Type:", ValueNew = this.NewATM.TargetTitle };
            this.ATMItems.Add(rec1);
            ATMRecord rec2 = new ATMRecord { LabelExisting = "Date:", ValueExisting = this.ExistingATM.TargetDATE, LabelNew = "Date:", ValueNew = this.NewATM.TargetDATE };
            this.ATMItems.Add(rec2);
            ATMRecord rec3 = new ATMRecord { LabelExisting = "Place:", ValueExisting = this.ExistingATM.PLACESUMMARY, LabelNew = "Place:", ValueNew = this.NewATM.PLACESUMMARY };
            this.ATMItems.Add(rec3);
            ATMRecord rec4 = new ATMRecord { LabelExisting = "Place Detail/Note:", ValueExisting = this.ExistingATM.PLACEDETAIL, LabelNew = "Place Detail/Note:", ValueNew = this.NewATM.PLACEDETAIL };
            this.ATMItems.Add(rec4);
            ATMRecord rec5 = new ATMRecord { LabelExisting = "Description:", ValueExisting = this.ExistingATM.DESCRIPTION, LabelNew = "Description:", ValueNew = this.NewATM.DESCRIPTION };
            this.ATMItems.Add(rec5);
            int Ncnt = this.NewATM.SubGroups.Count;
            int Ecnt = this.ExistingATM.SubGroups.Count;
            int pCountNew = 0;
            int pCountExist = 0;
            int maxCount = 0;
            List<String> newNames = new List<string>();
            List<String> existNames = new List<string>();
            // This first pass counts principals on each side while also collecting every name,
            // which is what gets shown if neither side has a principal.
            foreach (AssertedTargetModelVM group in this.ExistingATM.SubGroups)
            {
                if (group.ISPRINCIPAL)
                {
                    pCountExist++;
                }
                existNames.Add(group.SubjectName);
            }
            foreach (AssertedTargetModelVM group in this.NewATM.SubGroups)
            {
                if (group.ISPRINCIPAL)
                {
                    pCountNew++;
                }
                newNames.Add(group.SubjectName);
            }
            // If either side has a principal, both lists are rebuilt with principals only, so a
            // side with none shows blank cells. For example, existing principals Ann and Bob
            // against new principal Cy give two rows: Ann beside Cy under "Name (Principal):",
            // then Bob beside an empty cell.
            if (pCountNew > 0 || pCountExist > 0)
            {
                existNames.Clear();
                newNames.Clear();
                foreach (AssertedTargetModelVM group in this.ExistingATM.SubGroups)
                {
                    if (group.ISPRINCIPAL)
                    {
                        existNames.Add(group.SubjectName);
                    }
                }
                foreach (AssertedTargetModelVM group in this.NewATM.SubGroups)
                {
                    if (group.ISPRINCIPAL)
                    {
                        newNames.Add(group.SubjectName);
                    }
                }
                // Here the principal counts equal the lengths of the rebuilt lists, so maxCount is
                // the longer list's length.
                maxCount = Math.Max(pCountNew, pCountExist);
                for (int i = 0; i < maxCount; i++)
                {
                    // A list whose count equals i is one short, and appending "" makes index i
                    // valid; since each step adds at most one entry, both lists stay exactly i+1
                    // long.
                    if (existNames.Count == i)
                        existNames.Add("");
                    if (newNames.Count == i)
                        newNames.Add("");

                    ATMRecord rec6 = new ATMRecord
                    {
                        LabelExisting = (i == 0) ? "Name (Principal):" : "",
                        ValueExisting = existNames[i],
                        LabelNew = (i == 0) ? "Name (Principal):" : "",
                        ValueNew = newNames[i]
                    };
                    this.ATMItems.Add(rec6);
                }
            }
            else
            {
                // With no principals on either side, every subgroup name is compared, with the
                // "Name:" label on the first row only.
                maxCount = Math.Max(newNames.Count, existNames.Count);
                for (int i = 0; i < maxCount; i++)
                {
                    if (existNames.Count == i)
                        existNames.Add("");
                    if (newNames.Count == i)
                        newNames.Add("");

                    ATMRecord rec7 = new ATMRecord
                    {
                        LabelExisting = (i == 0) ? "Name:" : "",
                        ValueExisting = existNames[i],
                        LabelNew = (i == 0) ? "Name:" : "",
                        ValueNew = newNames[i]
                    };
                    this.ATMItems.Add(rec7);
                }
            }
        }
        /// <summary>
        /// Same layout as the event rows, with the family title first and names grouped by parent
        /// or child role instead of the principal flag.
        /// </summary>
        private void AddFamilyData()
        {
            ATMRecord rec1 = new ATMRecord { LabelExisting = "Family:", ValueExisting = this.ExistingATM.TargetTitle, LabelNew = "Family:", ValueNew = this.NewATM.TargetTitle };
            this.ATMItems.Add(rec1);
            ATMRecord rec2 = new ATMRecord { LabelExisting = "Date:", ValueExisting = this.ExistingATM.TargetDATE, LabelNew = "Date:", ValueNew = this.NewATM.TargetDATE };
            this.ATMItems.Add(rec2);
            ATMRecord rec3 = new ATMRecord { LabelExisting = "Place:", ValueExisting = this.ExistingATM.PLACESUMMARY, LabelNew = "Place:", ValueNew = this.NewATM.PLACESUMMARY };
            this.ATMItems.Add(rec3);
            ATMRecord rec4 = new ATMRecord { LabelExisting = "Place Detail/Note:", ValueExisting = this.ExistingATM.PLACEDETAIL, LabelNew = "Place Detail/Note:", ValueNew = this.NewATM.PLACEDETAIL };
            this.ATMItems.Add(rec4);
            ATMRecord rec5 = new ATMRecord { LabelExisting = "Description:", ValueExisting = this.ExistingATM.DESCRIPTION, LabelNew = "Description:", ValueNew = this.NewATM.DESCRIPTION };
            this.ATMItems.Add(rec5);
            int Ncnt = this.NewATM.SubGroups.Count;
            int Ecnt = this.ExistingATM.SubGroups.Count;
            int pCountNew = 0;
            int pCountExist = 0;
            int maxCount = 0;
            List<String> newNames = new List<string>();
            List<String> existNames = new List<string>();
            List<String> newChildNames = new List<string>();
            List<String> existChildNames = new List<string>();
            // This first pass counts parents on each side while also collecting every name for the
            // case where neither side has a parent.
            foreach (AssertedTargetModelVM group in this.ExistingATM.SubGroups)
            {
                if (group.PARENTCHILD == EParentChild.Parent)
                {
                    pCountExist++;
                }
                existNames.Add(group.SubjectName);
            }
            foreach (AssertedTargetModelVM group in this.NewATM.SubGroups)
            {
                if (group.PARENTCHILD == EParentChild.Parent)
                {
                    pCountNew++;
                }
                newNames.Add(group.SubjectName);
            }
            // With a parent on either side, names are split into parents and all non-parents, each
            // block labelled on its first row only. For example, existing parents A and B with
            // child C, against new parent D with children E and F, give rows A|D and B|"", then
            // C|E and ""|F.
            if (pCountNew > 0 || pCountExist > 0)
            {
                existNames.Clear();
                newNames.Clear();
                existChildNames.Clear();
                newChildNames.Clear();
                foreach (AssertedTargetModelVM group in this.ExistingATM.SubGroups)
                {
                    if (group.PARENTCHILD == EParentChild.Parent)
                    {
                        existNames.Add(group.SubjectName);
                    }
                    else
                    {
                        existChildNames.Add(group.SubjectName);
                    }
                }
                foreach (AssertedTargetModelVM group in this.NewATM.SubGroups)
                {
                    if (group.PARENTCHILD == EParentChild.Parent)
                    {
                        newNames.Add(group.SubjectName);
                    }
                    else
                    {
                        newChildNames.Add(group.SubjectName);
                    }
                }
                maxCount = Math.Max(existNames.Count, newNames.Count);
                for (int i = 0; i < maxCount; i++)
                {
                    if (existNames.Count == i)
                        existNames.Add("");
                    if (newNames.Count == i)
                        newNames.Add("");

                    ATMRecord rec6 = new ATMRecord
                    {
                        LabelExisting = (i == 0) ? "Name (Parent):" : "",
                        ValueExisting = existNames[i],
                        LabelNew = (i == 0) ? "Name (Parent):" : "",
                        ValueNew = newNames[i]
                    };
                    this.ATMItems.Add(rec6);
                }
                // The child block is built after the parent block, so it always follows it, and it
                // adds no rows when neither side has children.
                maxCount = Math.Max(existChildNames.Count, newChildNames.Count);
                for (int i = 0; i < maxCount; i++)
                {
                    if (existChildNames.Count == i)
                        existChildNames.Add("");
                    if (newChildNames.Count == i)
                        newChildNames.Add("");

                    ATMRecord rec7 = new ATMRecord
                    {
                        LabelExisting = (i == 0) ? "Name (Children):" : "",
                        ValueExisting = existChildNames[i],
                        LabelNew = (i == 0) ? "Name (Children):" : "",
                        ValueNew = newChildNames[i]
                    };
                    this.ATMItems.Add(rec7);
                }
            }
            else
            {
                // With no parent on either side, all names go into one block under "Name:".
                maxCount = Math.Max(newNames.Count, existNames.Count);
                for (int i = 0; i < maxCount; i++)
                {
                    if (existNames.Count == i)
                        existNames.Add("");
                    if (newNames.Count == i)
                        newNames.Add("");

                    ATMRecord rec8 = new ATMRecord
                    {
                        LabelExisting = (i == 0) ? "Name:" : "",
                        ValueExisting = existNames[i],
                        LabelNew = (i == 0) ? "Name:" : "",
                        ValueNew = newNames[i]
                    };
                    this.ATMItems.Add(rec8);
                }
            }
        }
        private void AddGroupData()
        {
        }
    }
}
