/*
 * Navigation classes for the main screens, numbered from ncHome at 0 in declared order, with a
 * caption on each browsable member. Members from SpecialColumns on are Browsable(false). The last
 * two, Source and SourceReposSelection, add no new numbers and reuse ncSource's value 4.
 */
using System.ComponentModel;
namespace Fenvalix.Common
{
    public enum ENavigation_Class
    {
        [EnumLabel("Home")]
        ncHome,
        [EnumLabel("Research")]
        ncResearch,
        [EnumLabel("Documents and Images")]
        ncDocument,
        [EnumLabel("Subjects")]
        ncSubject,          // Persons, Buildings, Families, or describes Events or Relationships
        [EnumLabel("Sources")]
        ncSource,
        [EnumLabel("Repositories")]
        ncRepository,
        [EnumLabel("Analysis and Conclusions")]
        ncAnalysis,
        [EnumLabel("Reports")]
        ncReport,
        [EnumLabel("External Files")]
        ncExtFile,
        [EnumLabel("Subject Links")]
        ncSubjLink,
        [EnumLabel("Document Links")]
        ncDocLink,
        [EnumLabel("Planning Lists/Links")]
        ncPlanningLink,
        [EnumLabel("Data Transfer Mgr Fenvalix Grid")]
        ncDTMClzGrid,
        [EnumLabel("Media Explorer Grid")]
        ncMediaExplrGrid,
        [Browsable(false)] SpecialColumns,
        [Browsable(false)] ViewNavigation,
        [Browsable(false)] Census,
        [Browsable(false)] ClassExternal,
        [Browsable(false)] Template_Group,
        [Browsable(false)] eNavSourceTemplate,
        [Browsable(false)] eNavUser,
        // Names other parts give the members above.
        [Browsable(false)] Source = ncSource,
        /// <summary>
        /// Because both of these names equal ncSource, a comparison with either one matches a value
        /// that was set as ncSource.
        /// </summary>
        [Browsable(false)] SourceReposSelection = ncSource
    }
}
