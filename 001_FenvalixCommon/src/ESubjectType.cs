namespace Fenvalix.Common
{
    //	[This enum(where used as a mask) it also connected to the Show menu and the Show icons]
    public enum ESubjectType
    {
        /// <summary>
        /// Values are bit flags so they can be combined as a mask. ALL is 0 and means no filter.
        /// The next flag is 32.
        /// </summary>
        [EnumLabel("")]
        ALL = 0,
        [EnumLabel("Person")]
        Person = 1,
        [EnumLabel("Business")]
        Business = 2,
        [EnumLabel("Real Estate")]
        Building = 4,
        [EnumLabel("Ship/Vessel")]
        Ship = 8,
        [EnumLabel("Artifact")]
        Artifact = 16
    }
}
