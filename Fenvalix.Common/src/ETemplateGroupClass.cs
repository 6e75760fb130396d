/*
 * Template group classes: values 0 to 7 stay browsable, and Browsable(false) marks the classes
 * that follow.
 */
using System.ComponentModel;
namespace Fenvalix.Common
{
    public enum ETemplateGroupClass
    {
        /// <summary>
        /// Undetermined is 0, so an unset value reads as undetermined. Labels give display names.
        /// </summary>
        Undetermined,
        /// <summary>
        /// Census carries no EnumLabel, unlike the visible classes from NonCensusDoc to
        /// FamilyAnlys.
        /// </summary>
        Census,
        [EnumLabel("Non-Census Documents")]
        NonCensusDoc,
        [EnumLabel("Images and Maps")]
        ImageMap,
        [EnumLabel("Source Analysis")]
        SourceAnlys,
        [EnumLabel("Subject Analysis")]
        SubjAnlys,
        [EnumLabel("Event Analysis")]
        EventAnlys,
        [EnumLabel("Family Analysis")]
        FamilyAnlys,
        /// <summary>
        /// The hidden classes keep implicit values 8 to 18, so adding a visible class above them
        /// renumbers every one.
        /// </summary>
        [Browsable(false)] ClassLib,
        [Browsable(false)] Directory,
        [Browsable(false)] Document,
        [Browsable(false)] Group,
        [Browsable(false)] Insurance,
        [Browsable(false)] LEO,
        [Browsable(false)] Military,
        [Browsable(false)] Org,
        [Browsable(false)] Register,
        [Browsable(false)] SSArchive,
        [Browsable(false)] Vital
    }
}
