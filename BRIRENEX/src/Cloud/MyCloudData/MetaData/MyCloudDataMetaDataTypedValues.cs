/*
 * Holds a field's fixed choices as pairs of a stored value and its display text. The collection
 * adds an Add overload that builds a pair from two strings.
 */
namespace BRIRENEX.Cloud.MyCloudData.MetaData
{
    using System.Collections.ObjectModel;

    /// <summary>
    /// A collection of MyCloudDataMetaDataTypedValue.
    /// </summary>
    public class MyCloudDataMetaDataTypedValueCollection : Collection<MyCloudDataMetaDataTypedValue>
    {

        /// <summary>
        /// Wraps the strings in a new MyCloudDataMetaDataTypedValue and passes it to the base Add.
        /// </summary>
        public void Add(string dataValue, string displayValue)
        {
            this.Add(new MyCloudDataMetaDataTypedValue(dataValue, displayValue));
        }
    }

  public  class MyCloudDataMetaDataTypedValue
    {

      public MyCloudDataMetaDataTypedValue(string dataValue, string displayValue)
      {
          DataValue = dataValue;
          DisplayValue = displayValue;
      }

      public string DataValue { get; set; }
      public string DisplayValue { get; set; }

    }
}
