/*
 * Event types stored as 64-bit codes. Most members carry fixed large values, and only Undeclared
 * and UserDefined use small ones. The block from Common to Wedding takes consecutive values
 * counting up from Banns.
 */
namespace Fenvalix.Common
{
    /// <summary>
    /// Enum representing the various event types definied in the USPAF standard.
    /// Appropraite for fenvalix
    /// </summary>
    public enum EFenvalixEventType : long
    {
        /// <summary>
        /// Undeclared is zero and so is the default for an unset field of this type.
        /// </summary>
        Undeclared = 0,
        UserDefined = 1,
        /// <summary>
        /// These codes exceed the int range, so casting one to int truncates it; compare and
        /// persist them as long.
        /// </summary>
        Birth = 50921392429831852,
        Adoption = 117627388527407384,
        Marriage = 50921392431732041,
        Engagement = 115729294971576693,
        MarriageBanns = 117686967170068045,
        MarriageContract = 117686970429055638,
        DivorceFiled = 117626029043241483,
        Divorce = 115729112784287400,
        Annulment = 115729234958448152,
        Separation = 115729455317432565,

        Death = 50921392431870872,
        Funeral = 50921392431470987,
        Burial = 50921392431819928,

        // residence types
        Residence = 50921392431580834,
        Immigration = 50921392431492977,
        Emigration = 115729253151174818,
        Naturalization = 50921392431665739,
        Citizenship = 117685280548710729,

        Census = 50921392431450691,
        Travel = 50921392431433241,
        Deed = 50921392431450268,
        Land = 50921392431924792,
        Occupation = 50921392431653100,
        Employment = 117626036423745432,
        MilitarySvc = 117626916012031277,

        // religious
        Religion = 50921392431698928,
        Bapt = 81658910404653512,
        Chr = 115729097255000166,
        Confirmation = 91977176404258984,
        BarMitzvah = 91977182521265146,
        BatMitzvah = 117626109396214176,

        Education = 50921392431872523,
        Graduation = 115729328586320163,
        /// <summary>
        /// PhysicalDescription is exactly one above Graduation, so the two codes are adjacent.
        /// </summary>
        PhysicalDescription = 115729328586320164,

        SocSecNo = 50921392431777052,
        VoterRegistration = 50921392431541729,
        Taxes = 50921392431885840,
        Membership = 117627203879010089,

        CourtCivil = 117686817441450213,
        CourtCriminal = 50921392431952692,

        Will = 115729388025810582,
        ProbateSettlement = 115729339238234716,

        Correspondence = 50921392431646032,
        Interview = 91937971830975726,

        None = 50921392431600557,
        Unknown = 50921392431738966,

        // house or building
        BuildingBuilt = 84550605452925861,
        BuildingDestroyed = 84550614959679256,
        BuildingHistory = 92010092700004715,
        /// <summary>
        /// Banns is one above MarriageContract. Each unassigned member below counts on from it, so
        /// Common is 117686970429055640 and Wedding, twenty-three steps later, is
        /// 117686970429055662.
        /// </summary>
        Banns = 117686970429055639,
        /// <summary>
        /// Adding, removing or reordering any member in this implicit run changes the stored code
        /// of every member after it.
        /// </summary>
        Common,
        Consanguinity,
        Coroners,
        Cremation,
        Dictionary,
        DoT,
        FetalDeath,
        IllegitimateBirth,
        Inquest,
        LegalBirthEvent,
        Licence,
        LiveBirth,
        MarriageIntention,
        MarriageSettlement,
        MedicalEvent,
        Miscarriage,
        MultipleBirth,
        Probate,
        StillBirth,
        Trothal,
        Unclassified,
        Unspecified,
        Wedding
    }
}
