' Copies every field of a US census detail record into the parameter collection of the shared
' data-access command, turning each unset value into DBNull, 0 or False before it is bound. The
' single method appends parameters in a fixed sequence, naming each by passing a literal column
' name or a PFL_ constant through FieldNameToParamName. The action type decides only where the ID
' parameter goes: first for an add, last for an update, and not at all for any other action.
' Nothing here runs the command; it only prepares parameters, so the SQL set on the command must
' have placeholders in the same sequence when parameters bind by position.
Option Explicit On

Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports MCommon
Imports MCommon.AsyncRelayCommand
Imports DevExpress.Mvvm.Native

Partial Public Class CBLCensus
#Region "Census"
    ''' <summary>
    ''' Actiontype is compared only with atAdd and atUpdate; any other value leaves the ID parameter
    ''' out, so the list then has one entry fewer than for an add or an update. USCensus is only
    ''' read, never changed.
    ''' </summary>
    Public Sub USCensusDetailParametersFill_C(Actiontype As enmActionTypes, USCensus As CBLCensus.USCensusDetails)
        ' Parameters are appended to the collection of gclsDAFenvalix.mcomCommand, which lives
        ' outside this method; nothing is cleared first, so any parameters already there stay in
        ' front of these and the caller decides the collection's starting state.
        With gclsDAFenvalix.mcomCommand.Parameters()
            ' For an add the ID is bound first, ahead of every data column. Where a command binds
            ' parameters by position rather than by name, as OleDb does, this matches SQL whose
            ' first placeholder is the ID; moving this block changes which value lands in which
            ' placeholder.
            If Actiontype = enmActionTypes.atAdd Then
                .AddWithValue(FieldNameToParamName("ID"), USCensus.ID)
            End If
            ' PersonID and DocumentID are bound as-is with no substitution, so a default value of
            ' these properties reaches the command unchanged rather than becoming DBNull.
            .AddWithValue(FieldNameToParamName("PersonID"), USCensus.PersonID)
            .AddWithValue(FieldNameToParamName("DocumentID"), USCensus.DocumentID)
            ' Each IIf here tests the property against Nothing, which in VB means the type's
            ' default value: 0 for a number, False for a Boolean, and for a String both Nothing
            ' and a zero-length string. A matching value is swapped for DBNull so the column is
            ' stored as null; for example DocumentTypeID 0 is sent as DBNull while 7 is sent as 7.
            ' IIf evaluates both branches and returns Object, so the bound value's type comes from
            ' whichever branch is picked.
            .AddWithValue(FieldNameToParamName("DocumentTypeID"), IIf(USCensus.DocumentTypeID = Nothing, DBNull.Value, USCensus.DocumentTypeID))
            .AddWithValue(FieldNameToParamName("Page"), IIf(USCensus.Page = Nothing, DBNull.Value, USCensus.Page))
            .AddWithValue(FieldNameToParamName("Line"), IIf(USCensus.Line = Nothing, DBNull.Value, USCensus.Line))
            .AddWithValue(FieldNameToParamName("Day"), IIf(USCensus.Day = Nothing, DBNull.Value, USCensus.Day))
            ' Unlike Day and Year, Month falls back to 0 instead of DBNull. If Month is numeric
            ' the fallback equals the value it replaces, so 0 goes in as 0 and 3 as 3, and the
            ' column never receives null from this line.
            .AddWithValue(FieldNameToParamName("Month"), IIf(USCensus.Month = Nothing, 0, USCensus.Month))
            .AddWithValue(FieldNameToParamName("Year"), IIf(USCensus.Year = Nothing, DBNull.Value, USCensus.Year))
            ' StreetID, SurnameID, OccupationID, CityID, ReligionID and RelationID use the same 0
            ' fallback, so these ID columns get 0 rather than null when the property holds its
            ' default.
            .AddWithValue(FieldNameToParamName("StreetID"), IIf(USCensus.StreetID = Nothing, 0, USCensus.StreetID))
            .AddWithValue(FieldNameToParamName("DwellingNo"), IIf(USCensus.DwellingNo = Nothing, DBNull.Value, USCensus.DwellingNo))
            .AddWithValue(FieldNameToParamName("FamilyNo"), IIf(USCensus.FamilyNo = Nothing, DBNull.Value, USCensus.FamilyNo))
            .AddWithValue(FieldNameToParamName("SurnameID"), IIf(USCensus.SurnameID = Nothing, 0, USCensus.SurnameID))
            .AddWithValue(FieldNameToParamName("GivenID"), IIf(USCensus.GivenID = Nothing, DBNull.Value, USCensus.GivenID))
            .AddWithValue(FieldNameToParamName("Age"), IIf(USCensus.Age = Nothing, DBNull.Value, USCensus.Age))
            .AddWithValue(FieldNameToParamName("MartialStatus"), IIf(USCensus.MartialStatus = Nothing, DBNull.Value, USCensus.MartialStatus))
            .AddWithValue(FieldNameToParamName("OccupationID"), IIf(USCensus.OccupationID = Nothing, 0, USCensus.OccupationID))
            .AddWithValue(FieldNameToParamName("CityID"), IIf(USCensus.CityID = Nothing, 0, USCensus.CityID))
            .AddWithValue(FieldNameToParamName("Remarks"), IIf(USCensus.Remarks = Nothing, DBNull.Value, USCensus.Remarks))
            .AddWithValue(FieldNameToParamName("Nationality"), IIf(USCensus.Nationality = Nothing, DBNull.Value, USCensus.Nationality))
            .AddWithValue(FieldNameToParamName("ReligionID"), IIf(USCensus.ReligionID = Nothing, 0, USCensus.ReligionID))
            .AddWithValue(FieldNameToParamName("Disability"), IIf(USCensus.Disability = Nothing, DBNull.Value, USCensus.Disability))
            .AddWithValue(FieldNameToParamName("BirthPlace"), IIf(USCensus.BirthPlace = Nothing, DBNull.Value, USCensus.BirthPlace))
            .AddWithValue(FieldNameToParamName("Relationship"), IIf(USCensus.Relationship = Nothing, DBNull.Value, USCensus.Relationship))
            .AddWithValue(FieldNameToParamName("RelationID"), IIf(USCensus.RelationID = Nothing, 0, USCensus.RelationID))
            .AddWithValue(FieldNameToParamName("EmplType"), IIf(USCensus.EmplType = Nothing, DBNull.Value, USCensus.EmplType))
            ' UpdateDate and UpdatedBy skip the default check and are bound directly, so whatever
            ' the record carries, including a default value, is sent unchanged.
            .AddWithValue(FieldNameToParamName("UpdateDate"), USCensus.UpdateDate)
            .AddWithValue(FieldNameToParamName("UpdatedBy"), USCensus.UpdatedBy)
            '2009-06-16 New CorTemplate fields
            .AddWithValue(FieldNameToParamName("Fam"), IIf(USCensus.Fam = Nothing, DBNull.Value, USCensus.Fam))
            ' From here several parameter names come from PFL_ constants instead of literals; the
            ' column bound is whatever the constant holds, so changing such a column name means
            ' changing the constant, not this line.
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_DW), IIf(USCensus.Dw = Nothing, DBNull.Value, USCensus.Dw))
            .AddWithValue(FieldNameToParamName("House"), IIf(USCensus.House = Nothing, DBNull.Value, USCensus.House))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_WIDOW), IIf(USCensus.Widow = Nothing, DBNull.Value, USCensus.Widow))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_RANK), IIf(USCensus.Rank = Nothing, DBNull.Value, USCensus.Rank))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_COMPANYT), IIf(USCensus.CompanyT = Nothing, DBNull.Value, USCensus.CompanyT))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_REGIMENT), IIf(USCensus.Regiment = Nothing, DBNull.Value, USCensus.Regiment))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_ENLISMENT), IIf(USCensus.Enlisment = Nothing, DBNull.Value, USCensus.Enlisment))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_DISCHARGE), IIf(USCensus.Discharge = Nothing, DBNull.Value, USCensus.Discharge))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_LENGTH), IIf(USCensus.Length = Nothing, DBNull.Value, USCensus.Length))
            ' This parameter, named by PFL_US_RELATINSHIP and filled from the Relatinship
            ' property, is separate from the Relationship parameter bound earlier; each carries
            ' its own property.
            .AddWithValue(FieldNameToParamName(PFL_US_RELATINSHIP), IIf(USCensus.Relatinship = Nothing, DBNull.Value, USCensus.Relatinship))
            .AddWithValue(FieldNameToParamName("Color"), IIf(USCensus.Color = Nothing, DBNull.Value, USCensus.Color))
            .AddWithValue(FieldNameToParamName("Sex"), IIf(USCensus.Sex = Nothing, DBNull.Value, USCensus.Sex))
            .AddWithValue(FieldNameToParamName("BirthMonth"), IIf(USCensus.BirthMonth = Nothing, 0, USCensus.BirthMonth))
            .AddWithValue(FieldNameToParamName(PFL_US_YEARS), IIf(USCensus.Years = Nothing, DBNull.Value, USCensus.Years))
            .AddWithValue(FieldNameToParamName("Ages"), IIf(USCensus.Ages = Nothing, DBNull.Value, USCensus.Ages))
            .AddWithValue(FieldNameToParamName(PFL_US_WD), IIf(USCensus.Wd = Nothing, DBNull.Value, USCensus.Wd))
            .AddWithValue(FieldNameToParamName("YearsMarried"), IIf(USCensus.YearsMarried = Nothing, DBNull.Value, USCensus.YearsMarried))
            .AddWithValue(FieldNameToParamName("ChildrenBorn"), IIf(USCensus.ChildrenBorn = Nothing, DBNull.Value, USCensus.ChildrenBorn))
            .AddWithValue(FieldNameToParamName(PFL_US_FATHERPLACE), IIf(USCensus.FatherPlace = Nothing, DBNull.Value, USCensus.FatherPlace))
            .AddWithValue(FieldNameToParamName(PFL_US_MOTHERPLACE), IIf(USCensus.MotherPlace = Nothing, DBNull.Value, USCensus.MotherPlace))
            .AddWithValue(FieldNameToParamName("YearImmigranted"), IIf(USCensus.YearImmigranted = Nothing, DBNull.Value, USCensus.YearImmigranted))
            .AddWithValue(FieldNameToParamName(PFL_US_YEARUS), IIf(USCensus.YearUS = Nothing, DBNull.Value, USCensus.YearUS))
            .AddWithValue(FieldNameToParamName(PFL_US_NATURALIZATION), IIf(USCensus.Naturalization = Nothing, DBNull.Value, USCensus.Naturalization))
            .AddWithValue(FieldNameToParamName(PFL_US_NUMMONTHS), IIf(USCensus.NumMonths = Nothing, DBNull.Value, USCensus.NumMonths))
            .AddWithValue(FieldNameToParamName(PFL_US_SCHOOLS), IIf(USCensus.Schools = Nothing, DBNull.Value, USCensus.Schools))
            ' Read, Write and English fall back to False rather than DBNull. When the property is
            ' a plain Boolean, False already equals Nothing, so the IIf returns the property's own
            ' value either way and these columns never receive null from here.
            .AddWithValue(FieldNameToParamName("Read"), IIf(USCensus.Read = Nothing, False, USCensus.Read))
            .AddWithValue(FieldNameToParamName("Write"), IIf(USCensus.Write = Nothing, False, USCensus.Write))
            .AddWithValue(FieldNameToParamName("English"), IIf(USCensus.English = Nothing, False, USCensus.English))
            .AddWithValue(FieldNameToParamName(PFL_US_ORS), IIf(USCensus.ORS = Nothing, DBNull.Value, USCensus.ORS))
            .AddWithValue(FieldNameToParamName(PFL_US_MF), IIf(USCensus.MF = Nothing, DBNull.Value, USCensus.MF))
            .AddWithValue(FieldNameToParamName(PFL_US_FH), IIf(USCensus.FH = Nothing, DBNull.Value, USCensus.FH))
            .AddWithValue(FieldNameToParamName(PFL_US_HOUSES), IIf(USCensus.Houses = Nothing, DBNull.Value, USCensus.Houses))
            .AddWithValue(FieldNameToParamName(PFL_US_MONTHES), IIf(USCensus.Monthes = Nothing, DBNull.Value, USCensus.Monthes))
            .AddWithValue(FieldNameToParamName("Children"), IIf(USCensus.Children = Nothing, DBNull.Value, USCensus.Children))
            .AddWithValue(FieldNameToParamName(PFL_US_NAT), IIf(USCensus.Nat = Nothing, DBNull.Value, USCensus.Nat))
            .AddWithValue(FieldNameToParamName("Language"), IIf(USCensus.Language = Nothing, DBNull.Value, USCensus.Language))
            .AddWithValue(FieldNameToParamName(PFL_US_OUTWORK), IIf(USCensus.OutWork = Nothing, False, USCensus.OutWork))
            .AddWithValue(FieldNameToParamName(PFL_US_WEEKS), IIf(USCensus.Weeks = Nothing, DBNull.Value, USCensus.Weeks))
            .AddWithValue(FieldNameToParamName(PFL_US_VETERAN), IIf(USCensus.Veteran = Nothing, DBNull.Value, USCensus.Veteran))
            .AddWithValue(FieldNameToParamName("Blind"), IIf(USCensus.Blind = Nothing, False, USCensus.Blind))
            .AddWithValue(FieldNameToParamName("Deaf"), IIf(USCensus.Deaf = Nothing, False, USCensus.Deaf))
            .AddWithValue(FieldNameToParamName("Industry"), IIf(USCensus.Industry = Nothing, DBNull.Value, USCensus.Industry))
            .AddWithValue(FieldNameToParamName("School"), IIf(USCensus.School = Nothing, False, USCensus.School))
            .AddWithValue(FieldNameToParamName(PFL_US_OA), IIf(USCensus.OA = Nothing, DBNull.Value, USCensus.OA))
            .AddWithValue(FieldNameToParamName("Farm"), IIf(USCensus.Farm = Nothing, DBNull.Value, USCensus.Farm))
            .AddWithValue(FieldNameToParamName(PFL_US_FM), IIf(USCensus.FM = Nothing, DBNull.Value, USCensus.FM))
            .AddWithValue(FieldNameToParamName("MotherTongue"), IIf(USCensus.MotherTongue = Nothing, DBNull.Value, USCensus.MotherTongue))
            .AddWithValue(FieldNameToParamName(PFL_US_FATHERTONGUE), IIf(USCensus.FatherTongue = Nothing, DBNull.Value, USCensus.FatherTongue))
            .AddWithValue(FieldNameToParamName(PFL_US_VALUE1), IIf(USCensus.Value1 = Nothing, DBNull.Value, USCensus.Value1))
            .AddWithValue(FieldNameToParamName("Radio"), IIf(USCensus.Radio = Nothing, DBNull.Value, USCensus.Radio))
            .AddWithValue(FieldNameToParamName(PFL_US_FARMB), IIf(USCensus.FarmB = Nothing, False, USCensus.FarmB))
            .AddWithValue(FieldNameToParamName(PFL_US_WAR), IIf(USCensus.War = Nothing, DBNull.Value, USCensus.War))
            .AddWithValue(FieldNameToParamName(PFL_US_WORK), IIf(USCensus.Work = Nothing, False, USCensus.Work))
            .AddWithValue(FieldNameToParamName(PFL_US_SHEDULE), IIf(USCensus.Shedule = Nothing, DBNull.Value, USCensus.Shedule))
            .AddWithValue(FieldNameToParamName(PFL_US_VETERANB), IIf(USCensus.VeteranB = Nothing, False, USCensus.VeteranB))
            ' Parameter name and property name differ here: Disabled is filled from DisailityChk,
            ' and a few lines down Idiotik from Idiots_Epileptic. The pairing is fixed only by
            ' these lines, so renaming either side needs this mapping kept in step.
            .AddWithValue(FieldNameToParamName("Disabled"), IIf(USCensus.DisailityChk = Nothing, False, USCensus.DisailityChk))
            .AddWithValue(FieldNameToParamName("Sick"), IIf(USCensus.Sick = Nothing, DBNull.Value, USCensus.Sick))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_INSANE), IIf(USCensus.Insane = Nothing, False, USCensus.Insane))
            .AddWithValue(FieldNameToParamName("Idiotik"), IIf(USCensus.Idiots_Epileptic = Nothing, False, USCensus.Idiots_Epileptic))
            .AddWithValue(FieldNameToParamName("Cause"), IIf(USCensus.Cause = Nothing, DBNull.Value, USCensus.Cause))
            .AddWithValue(FieldNameToParamName("Resident"), IIf(USCensus.Resident = Nothing, DBNull.Value, USCensus.Resident))
            ' PhysicianID uses the DBNull fallback, while PlaceID and the Town, County and State
            ' ID pairs that follow use 0, so an unset physician is stored as null but an unset
            ' place as 0.
            .AddWithValue(FieldNameToParamName("PhysicianID"), IIf(USCensus.PhysicianID = Nothing, DBNull.Value, USCensus.PhysicianID))
            .AddWithValue(FieldNameToParamName("PlaceID"), IIf(USCensus.PlaceID = Nothing, 0, USCensus.PlaceID))
            .AddWithValue(FieldNameToParamName("Town1ID"), IIf(USCensus.Town1ID = Nothing, 0, USCensus.Town1ID))
            .AddWithValue(FieldNameToParamName("Town2ID"), IIf(USCensus.Town2ID = Nothing, 0, USCensus.Town2ID))
            .AddWithValue(FieldNameToParamName("County1ID"), IIf(USCensus.County1ID = Nothing, 0, USCensus.County1ID))
            .AddWithValue(FieldNameToParamName("County2ID"), IIf(USCensus.County2ID = Nothing, 0, USCensus.County2ID))
            .AddWithValue(FieldNameToParamName("State1ID"), IIf(USCensus.State1ID = Nothing, 0, USCensus.State1ID))
            .AddWithValue(FieldNameToParamName("State2ID"), IIf(USCensus.State2ID = Nothing, 0, USCensus.State2ID))
            .AddWithValue(FieldNameToParamName("FarmB2"), IIf(USCensus.FarmB2 = Nothing, False, USCensus.FarmB2))
            ' WPA, Job and the later flags ChildVetB, SSB, DeductIns and MultipleMarriage use the
            ' same False fallback as Read.
            .AddWithValue(FieldNameToParamName(PFL_US_WPA), IIf(USCensus.WPA = Nothing, False, USCensus.WPA))
            .AddWithValue(FieldNameToParamName(PFL_US_JOB), IIf(USCensus.Job = Nothing, False, USCensus.Job))
            .AddWithValue(FieldNameToParamName(PFL_US_EMPLSTATUS), IIf(USCensus.EmplStatus = Nothing, DBNull.Value, USCensus.EmplStatus))
            .AddWithValue(FieldNameToParamName(PFL_US_HOURS), IIf(USCensus.Hours = Nothing, DBNull.Value, USCensus.Hours))
            .AddWithValue(FieldNameToParamName(PFL_US_WEEKSWORKED), IIf(USCensus.WeeksWorked = Nothing, DBNull.Value, USCensus.WeeksWorked))
            .AddWithValue(FieldNameToParamName("Wages"), IIf(USCensus.Wages = Nothing, DBNull.Value, USCensus.Wages))
            .AddWithValue(FieldNameToParamName(PFL_US_UNEARNEDINCOME), IIf(USCensus.UnearnedIncome = Nothing, DBNull.Value, USCensus.UnearnedIncome))
            .AddWithValue(FieldNameToParamName(PFL_US_CHILDVETB), IIf(USCensus.ChildVetB = Nothing, False, USCensus.ChildVetB))
            .AddWithValue(FieldNameToParamName(PFL_US_SSB), IIf(USCensus.SSB = Nothing, False, USCensus.SSB))
            .AddWithValue(FieldNameToParamName(PFL_US_DEDUCTINS), IIf(USCensus.DeductIns = Nothing, False, USCensus.DeductIns))
            .AddWithValue(FieldNameToParamName(PFL_US_TYPEDEDUCT), IIf(USCensus.TypeDeduct = Nothing, DBNull.Value, USCensus.TypeDeduct))
            ' UsualOccID keeps the 0 fallback of the other ID columns, while UsualIndustry and
            ' UsualOA beside it go to DBNull.
            .AddWithValue(FieldNameToParamName(PFL_US_USUALOCCID), IIf(USCensus.UsualOccID = Nothing, 0, USCensus.UsualOccID))
            .AddWithValue(FieldNameToParamName(PFL_US_USUALINDUSTRY), IIf(USCensus.UsualIndustry = Nothing, DBNull.Value, USCensus.UsualIndustry))
            .AddWithValue(FieldNameToParamName(PFL_US_USUALOA), IIf(USCensus.UsualOA = Nothing, DBNull.Value, USCensus.UsualOA))
            .AddWithValue(FieldNameToParamName(PFL_US_MULTIPLEMARRIAGE), IIf(USCensus.MultipleMarriage = Nothing, False, USCensus.MultipleMarriage))
            ' SheetNo is the last data parameter; anything added after this line but before the
            ' update block shifts the ID's position for an update.
            .AddWithValue(FieldNameToParamName("SheetNo"), IIf(USCensus.SheetNo = Nothing, DBNull.Value, USCensus.SheetNo))
            ' For an update the ID goes after every data column, which suits SQL whose final
            ' placeholder is the ID in a WHERE clause when parameters bind by position. An add and
            ' an update thus produce the same data parameters in the same order and differ only in
            ' where ID sits: with N data parameters, ID is position 1 for an add and position N +
            ' 1 for an update.
            If Actiontype = enmActionTypes.atUpdate Then
                .AddWithValue(FieldNameToParamName("ID"), USCensus.ID)
            End If
        End With
    End Sub

#End Region '==============================  Census

End Class
