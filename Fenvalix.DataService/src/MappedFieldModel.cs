/*
 * Pairs a FieldModel with source and target texts and mapping state for one field. Only SrcText
 * raises PropertyChanged, so bound views refresh automatically for that property alone.
 */
using Fenvalix.Common;
using Fenvalix.Models;
using System;
using System.ComponentModel;

namespace Fenvalix.DataService
{
    public class MappedFieldModel : INotifyPropertyChanged
    {
        public FieldModel FieldModel { get; set; }
        public string TargetText { get; set; }
        public MappedFieldModel SrcMappingModel { get; set; }
        public bool IsMapped { get; set; }
        private string _SrcText;
        public string SrcText
        {
            get { return _SrcText; }
            set
            {
                _SrcText = value;
                OnPropertyChanged("SrcText");
            }
        }

        public Int64 INFOTYPECODE { get; set; }
        public Int64 SUBJECTTYPE { get; set; }
        public Int64? ROLECODE { get; set; }
        public event PropertyChangedEventHandler PropertyChanged;

        public void OnPropertyChanged(string propertyName)
        {
            // Copying the delegate to a local first means a handler removed on another thread
            // between the null check and the call cannot cause a null invocation.
            PropertyChangedEventHandler handler = this.PropertyChanged;
            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(propertyName));
            }
        }

    }

}
