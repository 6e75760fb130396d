/*
 * Languages with captions; Undetermined at 0 is what an unset field holds and carries an empty
 * caption. The ten named languages follow, numbered 1 to 10, each captioned with its English name.
 */
namespace Fenvalix.Common
{
    public enum ELangType
    {
        [EnumLabel("")]
        Undetermined,
        [EnumLabel("English")]
        English,
        [EnumLabel("Spanish")]
        Spanish,
        [EnumLabel("French")]
        French,
        [EnumLabel("German")]
        German,
        [EnumLabel("Italian")]
        Italian,
        [EnumLabel("Norwegian")]
        Norwegian,
        [EnumLabel("Swedish")]
        Swedish,
        [EnumLabel("Dutch")]
        Dutch,
        [EnumLabel("Danish")]
        Danish,
        [EnumLabel("Finnish")]
        Finnish
    }
}
