namespace Fenvalix.Common
{
    //	Enum is arranged to be compatible with the Combobox on Subject search for legage idential functionaliity
    //		 It is also in agreement with the old SUBJECTSEARCH enum for values.
    //			0  'Subject , Given Name',
    //			1, 'Subject , Other Name',
    //			2  'Subject ID'
    public enum ESubjectSearchDefault
    {
        /// <summary>
        /// Values match the old combobox positions 0 to 2; add new members only after them.
        /// </summary>
        Surname_GivenName,
        OtherSurname_GivenName,
        SubjectID,
        AlternateID     
    }
}
