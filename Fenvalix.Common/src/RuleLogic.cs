/*
 * Models a tree of selection rules plus the settings that go with it. RecordRule nodes notify the
 * UI through BindableBase. Setting IsChecked to true spreads upward to every ancestor, and setting
 * it to false spreads down to every descendant. TransferRules holds the root rules and the
 * inclusion flags for a session, and Conflict pairs one field's source and target values.
 */
using DevExpress.Mvvm;
using Newtonsoft.Json;
using System.Collections.ObjectModel;

namespace Fenvalix.Common
{
    // This represents a displayed rule in the rule set
    public class RecordRule : BindableBase
    {
        /// <summary>
        /// Starts as an empty collection, so IsChecked can read Count without a null check unless
        /// the SubRules setter is given null.
        /// </summary>
        private ObservableCollection<RecordRule> _subRules = new ObservableCollection<RecordRule>();
        private bool _isChecked;
        private string _text;
        private string _tooltip;
        private ESyncType _inclusionRecordType;
        /// <summary>
        /// ParentRule is a plain property with no change notification, and adding a rule to
        /// SubRules does not set it. Callers must link both directions themselves for Level and
        /// check propagation to work.
        /// </summary>
        public RecordRule ParentRule { get; set;}
        /// <summary>
        /// Computed on every read by walking the ParentRule chain. A root is 1, its child 2, and
        /// that child's child 3.
        /// </summary>
        public int Level
        {
            get { return GetLevel();  }
        }
        public ObservableCollection<RecordRule> SubRules
        {
            get { return _subRules; }
            set { SetValue(ref _subRules, value); }
        }

        public string Text
        {
            get { return _text; }
            set { SetValue(ref _text, value); }
        }
        public bool IsChecked
        {
            get { return _isChecked; }
            // Checking a node checks each ancestor in turn up to the root, but not its own
            // children. Unchecking a node unchecks all its descendants, depth first, before its
            // own value is stored. Example: unchecking a root clears its grandchildren too.
            set
            {
                if (value)
                {
                    if (this.ParentRule != null)
                        this.ParentRule.IsChecked = true;
                }
                else
                {
                    if (_subRules.Count > 0)
                    {
                        foreach (RecordRule rule in _subRules)
                            rule.IsChecked = false;
                      }
                }

                // The value is stored after propagation, so ancestors or descendants raise their
                // change notifications before this node does.
                SetValue(ref _isChecked, value);
            }
        }
        public string ToolTip
        {
            get { return _tooltip; }
            set { SetValue(ref _tooltip, value); }
        }
        public ESyncType InclusionRecordType
        {
            get { return _inclusionRecordType; }
            set { SetValue(ref _inclusionRecordType, value); }
        }
        private int GetLevel()
        {
            int lvl = 1;
            var par = this;
            while (par.ParentRule != null)
            {
                par = par.ParentRule;
                lvl++;
            }
            return lvl;
        }
    }

    // This represents the rules for a sync session or selection - alway apply to source subjects
    public class TransferRules
    {
        public ESyncType SelectingType { get; set; } // indicates the top level search type (subjs or info recs)

        public ObservableCollection<RecordRule> RuleSet { get; set; } // set for rule roots

        /// <summary>
        /// Like the other flags here, this is a plain auto-property with no change notification.
        /// </summary>
        public bool ExtendSubjectsAndInfoRecs { get; set; }

        public bool AlwaysIncludeReposForSources { get; set; }

        public bool AlwaysIncludeSourcesForInfoRecs { get; set; }

        public bool AlwaysIncludeMedia { get; set; }
    
    }
    
    // This represents a logical conflit with two compare values
    public class Conflict
    {
        /// <summary>
        /// FieldName identifies which field the SourceValue and TargetValue strings were read from.
        /// </summary>
        public string FieldName { get; set; }

        public string SourceValue { get; set; }

        public string TargetValue { get; set; }
    }



}
