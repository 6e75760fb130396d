/*
 * Three typed field kinds, with Radiobutton at zero as the default.
 */
namespace BRIRENEX.Cloud.MyCloudData.MetaData {
    public enum TypedFieldTypes {
        Radiobutton,
        CheckBox,
        ComboBox
    }
}
