namespace Fenvalix.Common
{
    public enum EValueLookupTable
    {
        /// <summary>
        /// None is 0; the other names match lookup table names.
        /// </summary>
        None,
        LIST_VALUE_LOOKUP,
        PLACE_PART,
        ROLE_LOOKUP,
        MONTH_LOOKUP,
        EVENT_TYPE_LOOKUP,
        FAMILY_RELATIONSHIP_LOOKUP,
        RESEARCHER,
        TASK_TYPES,
        NAME_LOOKUP_1,
        NAME_LOOKUP_2,
        NAME_LOOKUP_3,
        NAME_LOOKUP_4
    }
}
