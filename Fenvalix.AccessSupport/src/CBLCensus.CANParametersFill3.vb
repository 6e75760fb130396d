' Copies the fields of a CANCensusDetails record into the parameter collection of the shared
' command held by gclsDAFenvalix, one parameter per column. Each value passes through a rule that
' turns a blank into a default: ID-style fields become 0, free-text and numeric-text fields become
' DBNull, and Boolean flags become 0 when false. The method only appends parameters. It neither
' clears the collection nor sets command text nor executes, so the caller must prepare and run the
' command around this call.
Imports System.Data.OleDb
Imports Fenvalix.Common
Partial Public Class CBLCensus

    ''' <summary>
    ''' Fills parameters for a single census detail row; the same command object is shared, so
    ''' calling this twice without clearing the collection in between would leave duplicate
    ''' parameter names in it.
    ''' </summary>
    Public Sub CANCensusDetailParametersFill_3(ByVal Actiontype As enmActionTypes, ByVal CANCensus As CANCensusDetails)
        ' Parameters are appended in a fixed order; if the command uses OleDb positional
        ' placeholders, this order must match the column order in the command text, because names
        ' alone do not bind them.
        With gclsDAFenvalix.mcomCommand.Parameters
            ' In Visual Basic, comparing a String to vbNullString is true for both Nothing and "",
            ' so a PersonID of "" or Nothing is sent as 0, while "57" is sent as the string "57".
            .AddWithValue("@PersonID", IIf(CANCensus.PersonID = vbNullString, 0, CANCensus.PersonID))
            .AddWithValue("@DocumentID", IIf(CANCensus.DocumentID = vbNullString, 0, CANCensus.DocumentID))
            .AddWithValue("@DocumentTypeID", IIf(CANCensus.DocumentTypeID = vbNullString, 0, CANCensus.DocumentTypeID))
            ' Non-key text fields map a blank to DBNull.Value instead of 0, so Page "" is stored
            ' as a database NULL, while Page "3" is sent as "3".
            .AddWithValue("@Page", IIf(CANCensus.Page = vbNullString, DBNull.Value, CANCensus.Page))
            .AddWithValue("@Day", IIf(CANCensus.Day = vbNullString, DBNull.Value, CANCensus.Day))
            ' MonthID, like the other fields ending in ID, gets 0 rather than NULL when blank,
            ' keeping a numeric value in the lookup column.
            .AddWithValue("@MonthID", IIf(CANCensus.MonthID = vbNullString, 0, CANCensus.MonthID))
            .AddWithValue("@Year", IIf(CANCensus.Year = vbNullString, DBNull.Value, CANCensus.Year))
            .AddWithValue("@LineNo", IIf(CANCensus.LineNo = vbNullString, DBNull.Value, CANCensus.LineNo))
            .AddWithValue("@SurnameID", IIf(CANCensus.SurnameID = vbNullString, 0, CANCensus.SurnameID))
            .AddWithValue("@GivenID", IIf(CANCensus.GivenID = vbNullString, 0, CANCensus.GivenID))
            .AddWithValue("@OccupationID", IIf(CANCensus.OccupationID = vbNullString, 0, CANCensus.OccupationID))
            .AddWithValue("@DwellingNo", IIf(CANCensus.DwellingNo = vbNullString, DBNull.Value, CANCensus.DwellingNo))
            .AddWithValue("@Remarks", IIf(CANCensus.Remarks = vbNullString, DBNull.Value, CANCensus.Remarks))
            .AddWithValue("@ReligionID", IIf(CANCensus.ReligionID = vbNullString, 0, CANCensus.ReligionID))
            .AddWithValue("@BirthPlace", IIf(CANCensus.BirthPlace = vbNullString, DBNull.Value, CANCensus.BirthPlace))
            .AddWithValue("@Residence", IIf(CANCensus.Residence = vbNullString, DBNull.Value, CANCensus.Residence))
            .AddWithValue("@Age", IIf(CANCensus.Age = vbNullString, DBNull.Value, CANCensus.Age))
            .AddWithValue("@Sex", IIf(CANCensus.Sex = vbNullString, DBNull.Value, CANCensus.Sex))
            .AddWithValue("@Families", IIf(CANCensus.Families = vbNullString, DBNull.Value, CANCensus.Families))
            .AddWithValue("@MaritalStatus", IIf(CANCensus.MaritalStatus = vbNullString, DBNull.Value, CANCensus.MaritalStatus))
            .AddWithValue("@Relation", IIf(CANCensus.Relation = vbNullString, DBNull.Value, CANCensus.Relation))
            ' RelationID is numeric, so it is compared with 0 rather than with an empty string;
            ' both branches yield the same number, for example 0 gives 0 and 4 gives 4.
            .AddWithValue("@RelationID", IIf(CANCensus.RelationID = 0, 0, CANCensus.RelationID))
            ' Boolean flags send the integer 0 when false and the Boolean True itself when true,
            ' so the type that AddWithValue infers differs between the two cases.
            .AddWithValue("@French", IIf(CANCensus.French = False, 0, CANCensus.French))
            .AddWithValue("@FatherBirthPlace", IIf(CANCensus.FatherBirthPlace = vbNullString, DBNull.Value, CANCensus.FatherBirthPlace))
            .AddWithValue("@MotherBirthPlace", IIf(CANCensus.MotherBirthPlace = vbNullString, DBNull.Value, CANCensus.MotherBirthPlace))
            .AddWithValue("@Employer", IIf(CANCensus.Employer = False, 0, CANCensus.Employer))
            .AddWithValue("@Unemployed", IIf(CANCensus.Unemployed = False, 0, CANCensus.Unemployed))
            .AddWithValue("@Read", IIf(CANCensus.Read = False, 0, CANCensus.Read))
            .AddWithValue("@Write", IIf(CANCensus.Write = False, 0, CANCensus.Write))
            .AddWithValue("@YearImmi", IIf(CANCensus.YearImmi = vbNullString, DBNull.Value, CANCensus.YearImmi))
            .AddWithValue("@YearNat", IIf(CANCensus.YearNat = vbNullString, DBNull.Value, CANCensus.YearNat))
            .AddWithValue("@Origin", IIf(CANCensus.Origin = vbNullString, DBNull.Value, CANCensus.Origin))
            .AddWithValue("@NationalityID", IIf(CANCensus.NationalityID = vbNullString, 0, CANCensus.NationalityID))
            .AddWithValue("@EmployeeChk", IIf(CANCensus.EmployeeChk = False, 0, CANCensus.EmployeeChk))
            .AddWithValue("@OwnAcc", IIf(CANCensus.OwnAcc = False, 0, CANCensus.OwnAcc))
            ' The parameter and property are spelled Earnigs here; any command text that refers to
            ' this parameter by name must use the same spelling.
            .AddWithValue("@Earnigs", IIf(CANCensus.Earnigs = vbNullString, DBNull.Value, CANCensus.Earnigs))
            .AddWithValue("@Extra", IIf(CANCensus.Extra = vbNullString, DBNull.Value, CANCensus.Extra))
            .AddWithValue("@MosAtSchool", IIf(CANCensus.MosAtSchool = vbNullString, DBNull.Value, CANCensus.MosAtSchool))
            .AddWithValue("@English", IIf(CANCensus.English = False, 0, CANCensus.English))
            .AddWithValue("@MotherTongue", IIf(CANCensus.MotherTongue = vbNullString, DBNull.Value, CANCensus.MotherTongue))
            .AddWithValue("@Infirmities", IIf(CANCensus.Infirmities = vbNullString, DBNull.Value, CANCensus.Infirmities))
            .AddWithValue("@PostAddress", IIf(CANCensus.PostAddress = vbNullString, DBNull.Value, CANCensus.PostAddress))
            .AddWithValue("@Section", IIf(CANCensus.Section = vbNullString, DBNull.Value, CANCensus.Section))
            .AddWithValue("@Township", IIf(CANCensus.Township = vbNullString, DBNull.Value, CANCensus.Township))
            .AddWithValue("@Range", IIf(CANCensus.Range = vbNullString, DBNull.Value, CANCensus.Range))
            .AddWithValue("@Meridian", IIf(CANCensus.Meridian = vbNullString, DBNull.Value, CANCensus.Meridian))
            .AddWithValue("@Nationality", IIf(CANCensus.Nationality = vbNullString, DBNull.Value, CANCensus.Nationality))
            .AddWithValue("@Micinac", IIf(CANCensus.Micinac = False, 0, CANCensus.Micinac))
            .AddWithValue("@Industry", IIf(CANCensus.Industry = vbNullString, DBNull.Value, CANCensus.Industry))
            .AddWithValue("@OtherWork", IIf(CANCensus.OtherWork = vbNullString, DBNull.Value, CANCensus.OtherWork))
            ' StreetID follows the key rule, so a blank street becomes 0 rather than NULL.
            .AddWithValue("@StreetID", IIf(CANCensus.StreetID = vbNullString, 0, CANCensus.StreetID))
            .AddWithValue("@HouseNo", IIf(CANCensus.HouseNo = vbNullString, DBNull.Value, CANCensus.HouseNo))
            .AddWithValue("@O_R", IIf(CANCensus.O_R = vbNullString, DBNull.Value, CANCensus.O_R))
            .AddWithValue("@Amount", IIf(CANCensus.Amount = vbNullString, DBNull.Value, CANCensus.Amount))
            .AddWithValue("@Rooms", IIf(CANCensus.Rooms = vbNullString, DBNull.Value, CANCensus.Rooms))
            .AddWithValue("@WeeksUnemployed", IIf(CANCensus.WeeksUnemployed = vbNullString, DBNull.Value, CANCensus.WeeksUnemployed))
            .AddWithValue("@WhereEmployed", IIf(CANCensus.WhereEmployed = vbNullString, DBNull.Value, CANCensus.WhereEmployed))
            ' UpdateDate and UpdatedBy are passed without any blank check, so whatever the record
            ' holds, including Nothing, goes straight to AddWithValue.
            .AddWithValue("@UpdateDate", CANCensus.UpdateDate)
            .AddWithValue("@UpdatedBy", CANCensus.UpdatedBy)
            .AddWithValue("@KindOfResidence", IIf(CANCensus.KindOfResidence = vbNullString, DBNull.Value, CANCensus.KindOfResidence))
            .AddWithValue("@Constraction", IIf(CANCensus.Constraction = vbNullString, DBNull.Value, CANCensus.Constraction))
            .AddWithValue("@ResMember", IIf(CANCensus.ResMember = vbNullString, DBNull.Value, CANCensus.ResMember))
            .AddWithValue("@OriginID", IIf(CANCensus.OriginID = vbNullString, 0, CANCensus.OriginID))
            ' The ID parameter is appended last. Its name comes from FieldNameToParamName rather
            ' than a literal, so it follows that helper's naming for the key used in the command's
            ' condition.
            .AddWithValue(FieldNameToParamName("ID"), CANCensus.ID)
        End With
    End Sub
End Class
