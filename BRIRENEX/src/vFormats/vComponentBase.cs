#region

using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml.Serialization;

#endregion

namespace BRIRENEX.vFormats
{
    /// <summary>
    /// Type to use for sub components e.g. sub components from VCalendar as VEvent
    /// </summary>
    public abstract class vComponentBase : IvType, IvStreamWriter, IvProeprtyHolder
    {
        /// <summary>
        /// Use as c'tor in sub classes for initializationg properties. 
        /// </summary>
        public abstract void InitProperties();

        private vSerializer _vProperties = new vSerializer();

        public vxProp[] xProperties
        {
            get { return vProperties.xProperties; }
        }

        /// <summary>
        /// C'tor for vComponentBase.
        /// </summary>
        public vComponentBase()
        {
            // Runs InitProperties from the base constructor, before any subclass constructor body,
            // so overrides must not depend on state set there.
            InitProperties();
        }

        /// <summary>
        /// List of contained values for this object type.
        /// </summary>
        public vSerializer vProperties
        {
            get { return _vProperties; }
            set { _vProperties = value; }
        }

        #region IvType

        bool IvType.Required { get; set; }
        bool IvType.FillIfEmpty { get; set; }
        int IvType.Order { get; set; }

        bool IvType.IsIterative
        {
            get { return false; }
        }

        String IvType.Text { get; set; }

        bool IvType.IsMultiLine { get; set; }
          
        String IvType.PropertyName { get; set; }

        #endregion

        public void AppendToStringBuilder(StringBuilder sb, vFormatType formatType, int formatVersion)
        {
            vProperties.AppendToStringBuilder(sb, formatType, formatVersion);
        }

        public virtual bool IsComponent()
        {
            return true;
        }
    }
}
