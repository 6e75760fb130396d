/*
 * Enumerates icon choices, each with an EnumLabel caption and an explicit value from 0 to 65, so
 * moving a line does not change any member's number. Values 1 to 24 are country flags, captioned
 * with the country name and kept in alphabetical order. From 25 on, names and captions often
 * differ, as with court captioned Legal Scales and tank captioned Military. AANone at 0 is the
 * value an unset field of this type holds.
 */
namespace Fenvalix.Common
{
    public enum EFlagImages
    {
        /// <summary>
        /// Only member with an empty caption; as value 0 it is also what an unset field of this
        /// type holds.
        /// </summary>
        [EnumLabel("")]
        AANone = 0,
        [EnumLabel("Australia")]
        flag_Australia = 1,
        [EnumLabel("Austria")]
        flag_Austria = 2,
        [EnumLabel("Belgium")]
        flag_Belgium = 3,
        [EnumLabel("Canada")]
        flag_Canada = 4,
        [EnumLabel("Denmark")]
        flag_Denmark = 5,
        [EnumLabel("Finland")]
        flag_Finland = 6,
        [EnumLabel("France")]
        flag_France = 7,
        [EnumLabel("Germany")]
        flag_Germany = 8,
        [EnumLabel("Hungary")]
        flag_Hungary = 9,
        /// <summary>
        /// International sits between Hungary and Ireland in the numbering, so value 10 is not a
        /// single country.
        /// </summary>
        [EnumLabel("International")]
        flag_International = 10,
        [EnumLabel("Ireland")]
        flag_Ireland = 11,
        [EnumLabel("Israel")]
        flag_Israel = 12,
        [EnumLabel("Italy")]
        flag_Italy = 13,
        [EnumLabel("Mexico")]
        flag_Mexico = 14,
        [EnumLabel("Netherlands")]
        flag_Netherlands = 15,
        [EnumLabel("Norway")]
        flag_Norway = 16,
        [EnumLabel("Poland")]
        flag_Poland = 17,
        [EnumLabel("Portugal")]
        flag_Portugal = 18,
        [EnumLabel("Spain")]
        flag_Spain = 19,
        [EnumLabel("Sweden")]
        flag_Sweden = 20,
        [EnumLabel("Switzerland")]
        flag_Switzerland = 21,
        [EnumLabel("Ukraine")]
        flag_Ukraine = 22,
        [EnumLabel("United Kingdom")]
        flag_United_Kingdom = 23,
        [EnumLabel("United States")]
        flag_United_States = 24,
        /// <summary>
        /// Captions and names part ways from here: user_group_men_list is captioned Censuses, and
        /// its grey variant is 32, not 26.
        /// </summary>
        [EnumLabel("Censuses")]
        user_group_men_list = 25,
        [EnumLabel("Censuses (US States)")]
        flag_united_states_list = 26,
        [EnumLabel("Legal Scales")]
        court = 27,
        [EnumLabel("Business archive")]
        archive_business = 28,
        [EnumLabel("Computer user")]
        computer_user = 29,
        [EnumLabel("Camera")]
        camera = 30,
        [EnumLabel("Mail letter")]
        mail_open_letter = 31,
        /// <summary>
        /// Grey variant of the value-25 entry; both names share the user_group_men prefix but carry
        /// separate captions.
        /// </summary>
        [EnumLabel("User Group list (grey)")]
        user_group_men_greyed_list = 32,
        [EnumLabel("Institution cabinet")]
        school_archive = 33,
        [EnumLabel("Legal document")]
        proforma_bank = 34,
        [EnumLabel("Factory")]
        factory = 35,
        [EnumLabel("Property document")]
        bill_home = 36,
        [EnumLabel("News")]
        news = 37,
        [EnumLabel("Church")]
        church2 = 38,
        [EnumLabel("Banks")]
        banks = 39,
        [EnumLabel("Bookmark")]
        bookmark = 40,
        [EnumLabel("Building")]
        house_4 = 41,
        [EnumLabel("Man Will")]
        people_man4_grey_script = 42,
        /// <summary>
        /// Value 43 is set like the others; the missing space after the equals sign changes
        /// nothing.
        /// </summary>
        [EnumLabel("Check list")]
        delivery_list =43,
        [EnumLabel("People")]
        people_customers = 44,
        [EnumLabel("Book")]
        book = 45,
        [EnumLabel("Military")]
        tank = 46,
        [EnumLabel("Generic document")]
        document_text = 47,
        [EnumLabel("Artifact")]
        artifact = 48,
        [EnumLabel("Ship")]
        vehicle_boat_cargo = 49,
        [EnumLabel("Sailboat")]
        vehicle_boat_sailing = 50,
        [EnumLabel("Report")]
        report = 51,
        [EnumLabel("Company Building")]
        company_building = 52,
        [EnumLabel("Document User")]
        document_user = 53,
        [EnumLabel("Book openned")]
        book_open = 54,
        [EnumLabel("Address book user")]
        address_book_user = 55,
        [EnumLabel("Person Thinking")]
        business_intelligence = 56,
        [EnumLabel("Multiple Documents")]
        documents = 57,
        [EnumLabel("Document Chart")]
        document_chart = 58,
        [EnumLabel("Tools")]
        tools = 59,
        [EnumLabel("World")]
        world = 60,
        [EnumLabel("Settings/Options")]
        settings_options = 61,
        [EnumLabel("Education")]
        education = 62,
        [EnumLabel("Project P")]
        project1 = 63,
        [EnumLabel("Project Person")]
        projectperson = 64,
        /// <summary>
        /// work at 65 is the highest value, so a new member needs 66 or above to avoid sharing a
        /// number with an existing one.
        /// </summary>
        [EnumLabel("Task box")]
        work = 65
    }
}
