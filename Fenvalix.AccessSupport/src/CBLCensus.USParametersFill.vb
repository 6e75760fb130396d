' Copies the fields of a USCensusDetails record into the parameter collection of the shared
' command held by gclsDAFenvalix, so that command can insert or update one census row. OLE DB
' binds parameters by position rather than by name, so the order of the AddWithValue calls must
' match the order of the placeholders in the command's SQL. The ID is placed first for an add and
' last for an update. Most fields pass through an IIf that swaps a default value for DBNull, a few
' swap it for 0 or False instead, and a few pass unchanged. This code only appends parameters, so
' it runs after the command text is set and before the command is executed.
Imports System.Data.OleDb

Partial Public Class CBLCensus

    ''' <summary>
    ''' Actiontype only decides where the ID parameter goes: atAdd puts it first, atUpdate puts it
    ''' last, and any other action type leaves it out, so the command then needs no ID placeholder.
    ''' USCensus is read directly without a check, so a Nothing record fails at the first property
    ''' access.
    ''' </summary>
    Public Sub USCensusDetailParametersFill(ByVal Actiontype As MCommon.enmActionTypes, ByVal USCensus As USCensusDetails)
        ' The collection belongs to the shared mcomCommand, so the parameters added here stay on
        ' that command after the method returns. The collection is never cleared here, so
        ' parameters left from an earlier call would stay ahead of these and shift every position.
        Dim oParams As OleDbParameterCollection = gclsDAFenvalix.mcomCommand.Parameters

        ' On an add the ID is the first value, so the add command's first placeholder must be the
        ' ID's.
        If Actiontype = MCommon.enmActionTypes.atAdd Then oParams.AddWithValue(FieldNameToParamName("ID"), USCensus.ID)
        ' PersonID and DocumentID are sent unchanged, without the default-to-DBNull swap used
        ' below, so a default value is written as it is.
        oParams.AddWithValue(FieldNameToParamName("PersonID"), USCensus.PersonID)
        oParams.AddWithValue(FieldNameToParamName("DocumentID"), USCensus.DocumentID)
        ' Comparing with Nothing in VB tests for the default of the field's type, so a numeric
        ' DocumentTypeID of 0 is sent as DBNull while 7 is sent as 7. IIf evaluates both branches,
        ' so the property is read twice.
        oParams.AddWithValue(FieldNameToParamName("DocumentTypeID"), IIf(USCensus.DocumentTypeID = Nothing, DBNull.Value, USCensus.DocumentTypeID))
        oParams.AddWithValue(FieldNameToParamName("Page"), IIf(USCensus.Page = Nothing, DBNull.Value, USCensus.Page))
        oParams.AddWithValue(FieldNameToParamName("Line"), IIf(USCensus.Line = Nothing, DBNull.Value, USCensus.Line))
        oParams.AddWithValue(FieldNameToParamName("Day"), IIf(USCensus.Day = Nothing, DBNull.Value, USCensus.Day))
        ' Unlike Day and Year, an unset Month becomes 0 rather than DBNull, so this column never
        ' gets DBNull from here. Example: Day 0, Month 0, Year 1850 is sent as DBNull, 0, 1850.
        oParams.AddWithValue(FieldNameToParamName("Month"), IIf(USCensus.Month = Nothing, 0, USCensus.Month))
        oParams.AddWithValue(FieldNameToParamName("Year"), IIf(USCensus.Year = Nothing, DBNull.Value, USCensus.Year))
        ' StreetID follows the same 0 rule as Month, and so do SurnameID, OccupationID, CityID and
        ' ReligionID below, so these columns get 0 rather than DBNull when the record leaves them
        ' at the default.
        oParams.AddWithValue(FieldNameToParamName("StreetID"), IIf(USCensus.StreetID = Nothing, 0, USCensus.StreetID))
        oParams.AddWithValue(FieldNameToParamName("DwellingNo"), IIf(USCensus.DwellingNo = Nothing, DBNull.Value, USCensus.DwellingNo))
        oParams.AddWithValue(FieldNameToParamName("FamilyNo"), IIf(USCensus.FamilyNo = Nothing, DBNull.Value, USCensus.FamilyNo))
        oParams.AddWithValue(FieldNameToParamName("SurnameID"), IIf(USCensus.SurnameID = Nothing, 0, USCensus.SurnameID))
        oParams.AddWithValue(FieldNameToParamName("GivenID"), IIf(USCensus.GivenID = Nothing, DBNull.Value, USCensus.GivenID))
        oParams.AddWithValue(FieldNameToParamName("Age"), IIf(USCensus.Age = Nothing, DBNull.Value, USCensus.Age))
        oParams.AddWithValue(FieldNameToParamName("MartialStatus"), IIf(USCensus.MartialStatus = Nothing, DBNull.Value, USCensus.MartialStatus))
        oParams.AddWithValue(FieldNameToParamName("OccupationID"), IIf(USCensus.OccupationID = Nothing, 0, USCensus.OccupationID))
        oParams.AddWithValue(FieldNameToParamName("CityID"), IIf(USCensus.CityID = Nothing, 0, USCensus.CityID))
        oParams.AddWithValue(FieldNameToParamName("Remarks"), IIf(USCensus.Remarks = Nothing, DBNull.Value, USCensus.Remarks))
        oParams.AddWithValue(FieldNameToParamName("Nationality"), IIf(USCensus.Nationality = Nothing, DBNull.Value, USCensus.Nationality))
        oParams.AddWithValue(FieldNameToParamName("ReligionID"), IIf(USCensus.ReligionID = Nothing, 0, USCensus.ReligionID))
        oParams.AddWithValue(FieldNameToParamName("Disability"), IIf(USCensus.Disability = Nothing, DBNull.Value, USCensus.Disability))
        oParams.AddWithValue(FieldNameToParamName("BirthPlace"), IIf(USCensus.BirthPlace = Nothing, DBNull.Value, USCensus.BirthPlace))
        oParams.AddWithValue(FieldNameToParamName("Relationship"), IIf(USCensus.Relationship = Nothing, DBNull.Value, USCensus.Relationship))
        oParams.AddWithValue(FieldNameToParamName("EmplType"), IIf(USCensus.EmplType = Nothing, DBNull.Value, USCensus.EmplType))
        ' The audit values go through untouched, so whatever UpdateDate and UpdatedBy hold is
        ' sent, including a default.
        oParams.AddWithValue(FieldNameToParamName("UpdateDate"), USCensus.UpdateDate)
        oParams.AddWithValue(FieldNameToParamName("UpdatedBy"), USCensus.UpdatedBy)

        ' From here most parameter names come from PFL_US_CENSUS_ constants rather than literals,
        ' but binding still depends only on position. Each tally keeps the default-to-DBNull swap,
        ' so a count of 0 is stored as DBNull, the same as an unset count.
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MALES16ANDOVER), IIf(USCensus.Males16andOver = Nothing, DBNull.Value, USCensus.Males16andOver))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MALESUNDER16), IIf(USCensus.MalesUnder16 = Nothing, DBNull.Value, USCensus.MalesUnder16))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FEMALES), IIf(USCensus.Females = Nothing, DBNull.Value, USCensus.Females))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_ALLOTHER), IIf(USCensus.AllOther = Nothing, DBNull.Value, USCensus.AllOther))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_SLAVES), IIf(USCensus.Slaves = Nothing, DBNull.Value, USCensus.Slaves))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MALESUNDER10), IIf(USCensus.Males_Under10 = Nothing, DBNull.Value, USCensus.Males_Under10))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MALES1016), IIf(USCensus.Males_Under1016 = Nothing, DBNull.Value, USCensus.Males_Under1016))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MALES1626), IIf(USCensus.Males_Under1626 = Nothing, DBNull.Value, USCensus.Males_Under1626))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MALES2645), IIf(USCensus.Males_Under2645 = Nothing, DBNull.Value, USCensus.Males_Under2645))
        ' Unlike the tallies around it, Males_Over45 is passed without the IIf swap, so its
        ' default value is sent as it is instead of DBNull.
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MALESOVER45), USCensus.Males_Over45)
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MALESLAVES_UNDER14), IIf(USCensus.MaleSlaves_Under14 = Nothing, DBNull.Value, USCensus.MaleSlaves_Under14))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MALESLAVES_1426), IIf(USCensus.MaleSlaves_1426 = Nothing, DBNull.Value, USCensus.MaleSlaves_1426))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MALESLAVES_2645), IIf(USCensus.MaleSlaves_2645 = Nothing, DBNull.Value, USCensus.MaleSlaves_2645))

        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MALESLAVES_OVER45), IIf(USCensus.MaleSlaves_Over45 = Nothing, DBNull.Value, USCensus.MaleSlaves_Over45))

        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FEMALESUNDER10), IIf(USCensus.Females_Under10 = Nothing, DBNull.Value, USCensus.Females_Under10))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FEMALES1016), IIf(USCensus.Females_Under1016 = Nothing, DBNull.Value, USCensus.Females_Under1016))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FEMALES1626), IIf(USCensus.Females_Under1626 = Nothing, DBNull.Value, USCensus.Females_Under1626))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FEMALES2645), IIf(USCensus.Females_Under2645 = Nothing, DBNull.Value, USCensus.Females_Under2645))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FEMALESOVER45), IIf(USCensus.Females_Over45 = Nothing, DBNull.Value, USCensus.Females_Over45))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FEMALESLAVES_UNDER14), IIf(USCensus.FemaleSlaves_Under14 = Nothing, DBNull.Value, USCensus.FemaleSlaves_Under14))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FEMALESLAVES_1426), IIf(USCensus.FemaleSlaves_1426 = Nothing, DBNull.Value, USCensus.FemaleSlaves_1426))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FEMALESLAVES_2645), IIf(USCensus.FemaleSlaves_2645 = Nothing, DBNull.Value, USCensus.FemaleSlaves_2645))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FEMALESLAVES_OVER45), IIf(USCensus.FemaleSlaves_Over45 = Nothing, DBNull.Value, USCensus.FemaleSlaves_Over45))

        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREECOLOREDMALES_UNDER14), IIf(USCensus.FreeColoredMales_Under14 = Nothing, DBNull.Value, USCensus.FreeColoredMales_Under14))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREECOLOREDMALES_1426), IIf(USCensus.FreeColoredMales_1426 = Nothing, DBNull.Value, USCensus.FreeColoredMales_1426))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREECOLOREDMALES_2645), IIf(USCensus.FreeColoredMales_2645 = Nothing, DBNull.Value, USCensus.FreeColoredMales_2645))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREECOLOREDMALES_OVER45), IIf(USCensus.FreeColoredMales_Over45 = Nothing, DBNull.Value, USCensus.FreeColoredMales_Over45))

        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREECOLOREDFEMALES_UNDER14), IIf(USCensus.FreeColoredFemales_Under14 = Nothing, DBNull.Value, USCensus.FreeColoredFemales_Under14))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREECOLOREDFEMALES_1426), IIf(USCensus.FreeColoredFemales_1426 = Nothing, DBNull.Value, USCensus.FreeColoredFemales_1426))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREECOLOREDFEMALES_2645), IIf(USCensus.FreeColoredFemales_2645 = Nothing, DBNull.Value, USCensus.FreeColoredFemales_2645))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREECOLOREDFEMALES_OVER45), IIf(USCensus.FreeColoredFemales_Over45 = Nothing, DBNull.Value, USCensus.FreeColoredFemales_Over45))

        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEMALES_UNDER10), IIf(USCensus.FreeWhiteMales_Under10 = Nothing, DBNull.Value, USCensus.FreeWhiteMales_Under10))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEMALES_1016), IIf(USCensus.FreeWhiteMales_1016 = Nothing, DBNull.Value, USCensus.FreeWhiteMales_1016))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEMALES_1618), IIf(USCensus.FreeWhiteMales_1618 = Nothing, DBNull.Value, USCensus.FreeWhiteMales_1618))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEMALES_1626), IIf(USCensus.FreeWhiteMales_1626 = Nothing, DBNull.Value, USCensus.FreeWhiteMales_1626))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEMALES_2645), IIf(USCensus.FreeWhiteMales_2645 = Nothing, DBNull.Value, USCensus.FreeWhiteMales_2645))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEMALES_OVER45), IIf(USCensus.FreeWhiteMales_Over45 = Nothing, DBNull.Value, USCensus.FreeWhiteMales_Over45))

        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEFEMALES_UNDER10), IIf(USCensus.FreeWhiteFemales_Under10 = Nothing, DBNull.Value, USCensus.FreeWhiteFemales_Under10))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEFEMALES_1016), IIf(USCensus.FreeWhiteFemales_1016 = Nothing, DBNull.Value, USCensus.FreeWhiteFemales_1016))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEFEMALES_1626), IIf(USCensus.FreeWhiteFemales_1626 = Nothing, DBNull.Value, USCensus.FreeWhiteFemales_1626))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEFEMALES_2645), IIf(USCensus.FreeWhiteFemales_2645 = Nothing, DBNull.Value, USCensus.FreeWhiteFemales_2645))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEFEMALES_OVER45), IIf(USCensus.FreeWhiteFemales_Over45 = Nothing, DBNull.Value, USCensus.FreeWhiteFemales_Over45))

        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FOREIGNERSNOTNATURALIZED), IIf(USCensus.ForeignersNotNaturalized = Nothing, DBNull.Value, USCensus.ForeignersNotNaturalized))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_AGRICULTURAL), IIf(USCensus.Agriculture = Nothing, DBNull.Value, USCensus.Agriculture))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_COMMERCE), IIf(USCensus.Commerce = Nothing, DBNull.Value, USCensus.Commerce))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MANUFACTURES), IIf(USCensus.Manufactures = Nothing, DBNull.Value, USCensus.Manufactures))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_DW), IIf(USCensus.Dw = Nothing, DBNull.Value, USCensus.Dw))
        ' Literal names and constants are mixed again here; what must line up with the command
        ' text is the order of these calls, not the style of name.
        oParams.AddWithValue(FieldNameToParamName("Fam"), IIf(USCensus.Fam = Nothing, DBNull.Value, USCensus.Fam))
        oParams.AddWithValue(FieldNameToParamName("RealEstate"), IIf(USCensus.RealEstate = Nothing, DBNull.Value, USCensus.RealEstate))
        ' For a Boolean both branches of this IIf return School's own value, so School, ReadWrite
        ' and Married are always sent as True or False and never as DBNull.
        oParams.AddWithValue(FieldNameToParamName("School"), IIf(USCensus.School = False, False, USCensus.School))
        oParams.AddWithValue(FieldNameToParamName("ReadWrite"), IIf(USCensus.ReadWrite = False, False, USCensus.ReadWrite))
        oParams.AddWithValue(FieldNameToParamName("Status"), IIf(USCensus.Status = Nothing, DBNull.Value, USCensus.Status))
        oParams.AddWithValue(FieldNameToParamName("Married"), IIf(USCensus.Married = False, False, USCensus.Married))
        oParams.AddWithValue(FieldNameToParamName("Sex"), IIf(USCensus.Sex = Nothing, DBNull.Value, USCensus.Sex))
        oParams.AddWithValue(FieldNameToParamName("Color"), IIf(USCensus.Color = Nothing, DBNull.Value, USCensus.Color))
        oParams.AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PERSONALESTATE), IIf(USCensus.PersonalEstate = Nothing, DBNull.Value, USCensus.PersonalEstate))

        ' On an update the ID comes after every data column, so the update command's final
        ' placeholder must be the ID's. Example: for atUpdate the first parameter is PersonID and
        ' the last is ID; for atAdd the first is ID and the last is the PersonalEstate one.
        If Actiontype = MCommon.enmActionTypes.atUpdate Then oParams.AddWithValue(FieldNameToParamName("ID"), USCensus.ID)

        ' Setting the local to Nothing only drops this method's reference; the parameters stay on
        ' mcomCommand for the caller to execute.
        oParams = Nothing
    End Sub

End Class
