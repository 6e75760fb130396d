' Copies every field of a CANCensusDetails record onto the parameter collection of the shared
' command held by MCommon.gclsDAFenvalix, so that the command can write the record when it is
' executed later. Each value passes through IIf, which picks one of three substitutions. A key ID
' or month ID that equals Nothing is sent as 0. Any other value that equals Nothing becomes
' DBNull.Value, and a flag that is Nothing or False is sent as 0. The audit fields and the record
' ID come last and are not converted. The method only appends, so the command text and any
' parameters already in the collection decide how these values bind.
Imports System.Data.OleDb
Imports Fenvalix.Common.Classes

Partial Public Class CBLCensus

    ''' <summary>
    ''' Appends 104 parameters in a fixed order. With OleDb, parameters bind by position to the ?
    ''' markers in the command text, not by name. This order must therefore match the statement the
    ''' command runs, and adding, removing or moving a line shifts every value after it.
    ''' </summary>
    Public Sub CANCensusDetailParametersFill_2(ByVal Actiontype As MCommon.enmActionTypes, ByVal CANCensus As CANCensusDetails)
        ' The collection belongs to a command shared through MCommon, and nothing here clears it.
        ' If a caller reuses the command without clearing it, earlier parameters stay ahead of
        ' these and push every position along.
        With MCommon.gclsDAFenvalix.mcomCommand.Parameters
            ' The key rule sends 0, not DBNull, when the value equals Nothing. For an Integer
            ' property, 0 already equals Nothing, so PersonID 0 is sent as 0 and PersonID 57 as
            ' 57. IIf evaluates both branches and returns Object, so AddWithValue infers the
            ' parameter type from the boxed value that wins.
            .AddWithValue("@PersonID", IIf(CANCensus.PersonID = Nothing, 0, CANCensus.PersonID))
            .AddWithValue("@DocumentID", IIf(CANCensus.DocumentID = Nothing, 0, CANCensus.DocumentID))
            .AddWithValue("@DocumentTypeID", IIf(CANCensus.DocumentTypeID = Nothing, 0, CANCensus.DocumentTypeID))
            ' VB compares a value with Nothing against its type's default. A numeric 0 tests true,
            ' and so do a null or empty string. Page "" is therefore sent as DBNull, while Page
            ' "12" is sent as "12".
            .AddWithValue("@Page", IIf(CANCensus.Page = Nothing, DBNull.Value, CANCensus.Page))
            .AddWithValue("@Day", IIf(CANCensus.Day = Nothing, DBNull.Value, CANCensus.Day))
            ' MonthID follows the key rule, so an unset month is sent as 0 rather than NULL,
            ' unlike Day and Year around it.
            .AddWithValue("@MonthID", IIf(CANCensus.MonthID = Nothing, 0, CANCensus.MonthID))
            .AddWithValue("@Year", IIf(CANCensus.Year = Nothing, DBNull.Value, CANCensus.Year))
            .AddWithValue("@LineNo", IIf(CANCensus.LineNo = Nothing, DBNull.Value, CANCensus.LineNo))
            .AddWithValue("@SurnameID", IIf(CANCensus.SurnameID = Nothing, 0, CANCensus.SurnameID))
            .AddWithValue("@GivenID", IIf(CANCensus.GivenID = Nothing, 0, CANCensus.GivenID))
            .AddWithValue("@OccupationID", IIf(CANCensus.OccupationID = Nothing, 0, CANCensus.OccupationID))
            .AddWithValue("@DwellingNo", IIf(CANCensus.DwellingNo = Nothing, DBNull.Value, CANCensus.DwellingNo))
            ' If these counts are numeric, a recorded zero also equals Nothing. Horses 3 is sent
            ' as 3, but Horses 0 becomes DBNull, the same as a blank entry.
            .AddWithValue("@Potato", IIf(CANCensus.Potato = Nothing, DBNull.Value, CANCensus.Potato))
            .AddWithValue("@Hay", IIf(CANCensus.Hay = Nothing, DBNull.Value, CANCensus.Hay))
            .AddWithValue("@Horses", IIf(CANCensus.Horses = Nothing, DBNull.Value, CANCensus.Horses))
            .AddWithValue("@Cattle", IIf(CANCensus.Cattle = Nothing, DBNull.Value, CANCensus.Cattle))
            .AddWithValue("@Hogs", IIf(CANCensus.Hogs = Nothing, DBNull.Value, CANCensus.Hogs))
            .AddWithValue("@Sheep", IIf(CANCensus.Sheep = Nothing, DBNull.Value, CANCensus.Sheep))
            .AddWithValue("@Cows", IIf(CANCensus.Cows = Nothing, DBNull.Value, CANCensus.Cows))
            .AddWithValue("@Pigs", IIf(CANCensus.Pigs = Nothing, DBNull.Value, CANCensus.Pigs))
            ' ValueCattle follows the same rule, so a value of zero is sent as NULL rather than 0.
            .AddWithValue("@ValueCattle", IIf(CANCensus.ValueCattle = Nothing, DBNull.Value, CANCensus.ValueCattle))
            .AddWithValue("@ReligionProtestant", IIf(CANCensus.ReligionProtestant = Nothing, DBNull.Value, CANCensus.ReligionProtestant))
            .AddWithValue("@ReligionRC", IIf(CANCensus.ReligionRC = Nothing, DBNull.Value, CANCensus.ReligionRC))
            ' Free text such as Remarks becomes DBNull when it is empty, so no empty strings reach
            ' the database through this path.
            .AddWithValue("@Remarks", IIf(CANCensus.Remarks = Nothing, DBNull.Value, CANCensus.Remarks))
            .AddWithValue("@ReligionID", IIf(CANCensus.ReligionID = Nothing, 0, CANCensus.ReligionID))
            .AddWithValue("@BirthPlace", IIf(CANCensus.BirthPlace = Nothing, DBNull.Value, CANCensus.BirthPlace))
            .AddWithValue("@Residence", IIf(CANCensus.Residence = Nothing, DBNull.Value, CANCensus.Residence))
            .AddWithValue("@Age", IIf(CANCensus.Age = Nothing, DBNull.Value, CANCensus.Age))
            .AddWithValue("@Sex", IIf(CANCensus.Sex = Nothing, DBNull.Value, CANCensus.Sex))
            ' M_S and MaritalStatus are added as separate parameters, each with the DBNull rule,
            ' and each keeps its own position in the list.
            .AddWithValue("@M_S", IIf(CANCensus.M_S = Nothing, DBNull.Value, CANCensus.M_S))
            .AddWithValue("@Families", IIf(CANCensus.Families = Nothing, DBNull.Value, CANCensus.Families))
            .AddWithValue("@MaritalStatus", IIf(CANCensus.MaritalStatus = Nothing, DBNull.Value, CANCensus.MaritalStatus))
            ' For a Boolean, Nothing is False, so both tests give the same answer, and Or
            ' evaluates both of them. A False flag is sent as Integer 0, while a True flag is sent
            ' as the Boolean True itself. AddWithValue therefore infers a different parameter type
            ' in the two cases.
            .AddWithValue("@UnableRead", IIf(CANCensus.UnableRead = Nothing Or CANCensus.UnableRead = False, 0, CANCensus.UnableRead))
            .AddWithValue("@UnableWrite", IIf(CANCensus.UnableWrite = Nothing Or CANCensus.UnableWrite = False, 0, CANCensus.UnableWrite))
            .AddWithValue("@DeafChk", IIf(CANCensus.DeafChk = Nothing Or CANCensus.DeafChk = False, 0, CANCensus.DeafChk))
            .AddWithValue("@BlindChk", IIf(CANCensus.BlindChk = Nothing Or CANCensus.BlindChk = False, 0, CANCensus.BlindChk))
            .AddWithValue("@Unsound", IIf(CANCensus.Unsound = Nothing Or CANCensus.Unsound = False, 0, CANCensus.Unsound))
            ' Relation is text with the DBNull rule, while RelationID on the next line follows the
            ' key rule. An empty relationship is sent as NULL plus 0.
            .AddWithValue("@Relation", IIf(CANCensus.Relation = Nothing, DBNull.Value, CANCensus.Relation))
            .AddWithValue("@RelationID", IIf(CANCensus.RelationID = Nothing, 0, CANCensus.RelationID))
            .AddWithValue("@French", IIf(CANCensus.French = Nothing Or CANCensus.French = False, 0, CANCensus.French))
            .AddWithValue("@FatherBirthPlace", IIf(CANCensus.FatherBirthPlace = Nothing, DBNull.Value, CANCensus.FatherBirthPlace))
            .AddWithValue("@MotherBirthPlace", IIf(CANCensus.MotherBirthPlace = Nothing, DBNull.Value, CANCensus.MotherBirthPlace))
            ' Employer, WageChk and Unemployed are flags under the same False-to-0 rule, not text
            ' fields.
            .AddWithValue("@Employer", IIf(CANCensus.Employer = Nothing Or CANCensus.Employer = False, 0, CANCensus.Employer))
            .AddWithValue("@WageChk", IIf(CANCensus.WageChk = Nothing Or CANCensus.WageChk = False, 0, CANCensus.WageChk))
            .AddWithValue("@Unemployed", IIf(CANCensus.Unemployed = Nothing Or CANCensus.Unemployed = False, 0, CANCensus.Unemployed))
            .AddWithValue("@Read", IIf(CANCensus.Read = Nothing Or CANCensus.Read = False, 0, CANCensus.Read))
            .AddWithValue("@Write", IIf(CANCensus.Write = Nothing Or CANCensus.Write = False, 0, CANCensus.Write))
            .AddWithValue("@YearImmi", IIf(CANCensus.YearImmi = Nothing, DBNull.Value, CANCensus.YearImmi))
            .AddWithValue("@YearNat", IIf(CANCensus.YearNat = Nothing, DBNull.Value, CANCensus.YearNat))
            .AddWithValue("@Origin", IIf(CANCensus.Origin = Nothing, DBNull.Value, CANCensus.Origin))
            ' NationalityID follows the key rule, while the Nationality text further down follows
            ' the DBNull rule. Both travel with the record.
            .AddWithValue("@NationalityID", IIf(CANCensus.NationalityID = Nothing, 0, CANCensus.NationalityID))
            .AddWithValue("@OwnMeans", IIf(CANCensus.OwnMeans = Nothing Or CANCensus.OwnMeans = False, 0, CANCensus.OwnMeans))
            .AddWithValue("@EmployeeChk", IIf(CANCensus.EmployeeChk = Nothing Or CANCensus.EmployeeChk = False, 0, CANCensus.EmployeeChk))
            .AddWithValue("@OwnAcc", IIf(CANCensus.OwnAcc = Nothing Or CANCensus.OwnAcc = False, 0, CANCensus.OwnAcc))
            .AddWithValue("@WorkingAtTrade", IIf(CANCensus.WorkingAtTrade = Nothing, DBNull.Value, CANCensus.WorkingAtTrade))
            .AddWithValue("@MonthsFactory", IIf(CANCensus.MonthsFactory = Nothing, DBNull.Value, CANCensus.MonthsFactory))
            .AddWithValue("@MonthsHome", IIf(CANCensus.MonthsHome = Nothing, DBNull.Value, CANCensus.MonthsHome))
            .AddWithValue("@MonthsOther", IIf(CANCensus.MonthsOther = Nothing, DBNull.Value, CANCensus.MonthsOther))
            ' The parameter name keeps the property's spelling. Under positional binding only its
            ' place in the list matters.
            .AddWithValue("@Earnigs", IIf(CANCensus.Earnigs = Nothing, DBNull.Value, CANCensus.Earnigs))
            .AddWithValue("@Extra", IIf(CANCensus.Extra = Nothing, DBNull.Value, CANCensus.Extra))
            .AddWithValue("@MosAtSchool", IIf(CANCensus.MosAtSchool = Nothing, DBNull.Value, CANCensus.MosAtSchool))
            .AddWithValue("@English", IIf(CANCensus.English = Nothing Or CANCensus.English = False, 0, CANCensus.English))
            .AddWithValue("@MotherTongue", IIf(CANCensus.MotherTongue = Nothing, DBNull.Value, CANCensus.MotherTongue))
            .AddWithValue("@Infirmities", IIf(CANCensus.Infirmities = Nothing, DBNull.Value, CANCensus.Infirmities))
            .AddWithValue("@PostAddress", IIf(CANCensus.PostAddress = Nothing, DBNull.Value, CANCensus.PostAddress))
            ' Section, Township, Range and Meridian each become DBNull independently when they
            ' equal Nothing. A partly filled land description is sent with NULLs only in the blank
            ' parts.
            .AddWithValue("@Section", IIf(CANCensus.Section = Nothing, DBNull.Value, CANCensus.Section))
            .AddWithValue("@Township", IIf(CANCensus.Township = Nothing, DBNull.Value, CANCensus.Township))
            .AddWithValue("@Range", IIf(CANCensus.Range = Nothing, DBNull.Value, CANCensus.Range))
            .AddWithValue("@Meridian", IIf(CANCensus.Meridian = Nothing, DBNull.Value, CANCensus.Meridian))
            .AddWithValue("@Nationality", IIf(CANCensus.Nationality = Nothing, DBNull.Value, CANCensus.Nationality))
            .AddWithValue("@Micinac", IIf(CANCensus.Micinac = Nothing Or CANCensus.Micinac = False, 0, CANCensus.Micinac))
            .AddWithValue("@Industry", IIf(CANCensus.Industry = Nothing, DBNull.Value, CANCensus.Industry))
            .AddWithValue("@OtherWork", IIf(CANCensus.OtherWork = Nothing, DBNull.Value, CANCensus.OtherWork))
            .AddWithValue("@StreetID", IIf(CANCensus.StreetID = Nothing, 0, CANCensus.StreetID))
            .AddWithValue("@HouseNo", IIf(CANCensus.HouseNo = Nothing, DBNull.Value, CANCensus.HouseNo))
            .AddWithValue("@O_R", IIf(CANCensus.O_R = Nothing, DBNull.Value, CANCensus.O_R))
            .AddWithValue("@Amount", IIf(CANCensus.Amount = Nothing, DBNull.Value, CANCensus.Amount))
            .AddWithValue("@Rooms", IIf(CANCensus.Rooms = Nothing, DBNull.Value, CANCensus.Rooms))
            ' Radio is a flag, so an unticked box is sent as 0, never as NULL.
            .AddWithValue("@Radio", IIf(CANCensus.Radio = Nothing Or CANCensus.Radio = False, 0, CANCensus.Radio))
            .AddWithValue("@Read_Write", IIf(CANCensus.Read_Write = Nothing, DBNull.Value, CANCensus.Read_Write))
            .AddWithValue("@MonthsSchool", IIf(CANCensus.MonthsSchool = Nothing, DBNull.Value, CANCensus.MonthsSchool))
            .AddWithValue("@ClassWorker", IIf(CANCensus.ClassWorker = Nothing, DBNull.Value, CANCensus.ClassWorker))
            .AddWithValue("@TotalEarnings", IIf(CANCensus.TotalEarnings = Nothing, DBNull.Value, CANCensus.TotalEarnings))
            .AddWithValue("@Kind", IIf(CANCensus.Kind = Nothing, DBNull.Value, CANCensus.Kind))
            ' Residence1935 is a separate column from Residence above, and each applies the DBNull
            ' rule on its own.
            .AddWithValue("@Residence1935", IIf(CANCensus.Residence1935 = Nothing, DBNull.Value, CANCensus.Residence1935))
            .AddWithValue("@Race", IIf(CANCensus.Race = Nothing, DBNull.Value, CANCensus.Race))
            .AddWithValue("@YearsResident", IIf(CANCensus.YearsResident = Nothing, DBNull.Value, CANCensus.YearsResident))
            .AddWithValue("@YearsSchool", IIf(CANCensus.YearsSchool = Nothing, DBNull.Value, CANCensus.YearsSchool))
            .AddWithValue("@AgeSchool", IIf(CANCensus.AgeSchool = Nothing, DBNull.Value, CANCensus.AgeSchool))
            ' SchoolChk, TB5Years, TBNow and ChestXray all follow the flag rule, so False is sent
            ' as 0 and True as True.
            .AddWithValue("@SchoolChk", IIf(CANCensus.SchoolChk = Nothing Or CANCensus.SchoolChk = False, 0, CANCensus.SchoolChk))
            .AddWithValue("@TB5Years", IIf(CANCensus.TB5Years = Nothing Or CANCensus.TB5Years = False, 0, CANCensus.TB5Years))
            .AddWithValue("@TBNow", IIf(CANCensus.TBNow = Nothing Or CANCensus.TBNow = False, 0, CANCensus.TBNow))
            .AddWithValue("@ChestXray", IIf(CANCensus.ChestXray = Nothing Or CANCensus.ChestXray = False, 0, CANCensus.ChestXray))
            ' Occupation1935ID uses the key rule like OccupationID, so an unset occupation for
            ' either field is sent as 0.
            .AddWithValue("@Occupation1935ID", IIf(CANCensus.Occupation1935ID = Nothing, 0, CANCensus.Occupation1935ID))
            .AddWithValue("@WeeksUnemployed", IIf(CANCensus.WeeksUnemployed = Nothing, DBNull.Value, CANCensus.WeeksUnemployed))
            .AddWithValue("@Wage", IIf(CANCensus.Wage = Nothing, DBNull.Value, CANCensus.Wage))
            .AddWithValue("@Per", IIf(CANCensus.Per = Nothing, DBNull.Value, CANCensus.Per))
            ' DeathMonthID and Married12MonthID follow the same month-key rule as MonthID and are
            ' sent as 0 when unset.
            .AddWithValue("@DeathMonthID", IIf(CANCensus.DeathMonthID = Nothing, 0, CANCensus.DeathMonthID))
            .AddWithValue("@Married12MonthID", IIf(CANCensus.Married12MonthID = Nothing, 0, CANCensus.Married12MonthID))
            .AddWithValue("@MilSvc", IIf(CANCensus.MilSvc = Nothing, DBNull.Value, CANCensus.MilSvc))
            .AddWithValue("@WhereEmployed", IIf(CANCensus.WhereEmployed = Nothing, DBNull.Value, CANCensus.WhereEmployed))
            ' UpdateDate and UpdatedBy bypass IIf, so whatever the caller placed in them reaches
            ' AddWithValue unchanged, including an unset value. Setting them is the caller's job.
            .AddWithValue("@UpdateDate", CANCensus.UpdateDate)
            .AddWithValue("@UpdatedBy", CANCensus.UpdatedBy)
            ' The record ID is added last, so it binds to the final ? marker in the command text.
            ' Its name comes from MCommon.FieldNameToParamName rather than a literal, and the ID
            ' is passed without any substitution.
            .AddWithValue(MCommon.FieldNameToParamName("ID"), CANCensus.ID)
        End With
    End Sub

End Class
