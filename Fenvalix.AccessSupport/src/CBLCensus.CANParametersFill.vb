' Copies every field of one CANCensusDetails record into the parameter list of a command held by
' the shared data-access object in MCommon, one named parameter per field. Nearly every value goes
' through the same IIf test: a property equal to its type's default (Nothing) is sent as DBNull or
' as 0, and any other value is sent unchanged. Key and lookup columns fall back to 0, while
' descriptive and count columns fall back to DBNull. The audit fields and ID go through with no
' test at all. The caller supplies the command text and runs the command; this routine only
' appends parameters, so the command must be set up before the call and executed after it.
Imports System.Data.OleDb

Partial Public Class CBLCensus
    ' / Canadian Census:

    Sub CANCensusDetailParametersFill(Actiontype As MCommon.enmActionTypes, CANCensus As CANCensusDetails)

        ' All parameters land on the one command object shared through MCommon.gclsDAFenvalix, so
        ' filling and executing have to happen back to back on that command. Nothing here clears
        ' the collection, so any parameters already present stay ahead of these. OLE DB binds
        ' parameters by position rather than by name, so the order of these AddWithValue calls has
        ' to match the order of the placeholders in the command text.
        With MCommon.gclsDAFenvalix.mcomCommand.Parameters

            ' In VB, comparing a numeric value with Nothing compares it with 0, so a PersonID of 0
            ' and one never set look the same, and both send 0, keeping the key columns non-null.
            ' IIf evaluates both branches before choosing, so each property getter is read twice.
            .AddWithValue("@PersonID", IIf(CANCensus.PersonID = Nothing, 0, CANCensus.PersonID))
            .AddWithValue("@DocumentID", IIf(CANCensus.DocumentID = Nothing, 0, CANCensus.DocumentID))
            .AddWithValue("@DocumentTypeID", IIf(CANCensus.DocumentTypeID = Nothing, 0, CANCensus.DocumentTypeID))

            ' Count and text fields send DBNull instead of 0 when they hold the default value, so
            ' an unfilled Page is stored as null rather than as a page number of zero.
            .AddWithValue("@Page", IIf(CANCensus.Page = Nothing, System.DBNull.Value, CANCensus.Page))
            .AddWithValue("@Day", IIf(CANCensus.Day = Nothing, System.DBNull.Value, CANCensus.Day))
            ' MonthID follows the ID rule: an unset month goes in as 0 rather than null, unlike
            ' Day and Year on either side of it. For example, Day 0, MonthID 0 and Year 0 produce
            ' DBNull, 0 and DBNull.
            .AddWithValue("@MonthID", IIf(CANCensus.MonthID = Nothing, 0, CANCensus.MonthID))
            .AddWithValue("@Year", IIf(CANCensus.Year = Nothing, System.DBNull.Value, CANCensus.Year))
            .AddWithValue("@LineNo", IIf(CANCensus.LineNo = Nothing, System.DBNull.Value, CANCensus.LineNo))

            ' SurnameID, GivenID and OccupationID follow the key rule, so an unset name or
            ' occupation still writes 0.
            .AddWithValue("@SurnameID", IIf(CANCensus.SurnameID = Nothing, 0, CANCensus.SurnameID))
            .AddWithValue("@GivenID", IIf(CANCensus.GivenID = Nothing, 0, CANCensus.GivenID))
            .AddWithValue("@OccupationID", IIf(CANCensus.OccupationID = Nothing, 0, CANCensus.OccupationID))

            ' Because the test is against the default, a real count of zero looks the same as a
            ' blank. DwellingNo or MalesUnder14 set to 0 both reach the database as DBNull.
            .AddWithValue("@DwellingNo", IIf(CANCensus.DwellingNo = Nothing, System.DBNull.Value, CANCensus.DwellingNo))
            .AddWithValue("@MalesUnder14", IIf(CANCensus.MalesUnder14 = Nothing, System.DBNull.Value, CANCensus.MalesUnder14))
            .AddWithValue("@Males14_60", IIf(CANCensus.Males14_60 = Nothing, System.DBNull.Value, CANCensus.Males14_60))
            .AddWithValue("@Males_Over60", IIf(CANCensus.Males_Over60 = Nothing, System.DBNull.Value, CANCensus.Males_Over60))
            .AddWithValue("@FemalesUnder14", IIf(CANCensus.FemalesUnder14 = Nothing, System.DBNull.Value, CANCensus.FemalesUnder14))
            .AddWithValue("@Females14_60", IIf(CANCensus.Females14_60 = Nothing, System.DBNull.Value, CANCensus.Females14_60))
            .AddWithValue("@Females_Over60", IIf(CANCensus.Females_Over60 = Nothing, System.DBNull.Value, CANCensus.Females_Over60))

            ' The household and farm columns use the same null rule; for example, Servants = 3
            ' sends 3 and Servants = 0 sends DBNull.
            .AddWithValue("@Servants", IIf(CANCensus.Servants = Nothing, System.DBNull.Value, CANCensus.Servants))
            .AddWithValue("@FishBoatsUnder15", IIf(CANCensus.FishBoatsUnder15 = Nothing, System.DBNull.Value, CANCensus.FishBoatsUnder15))
            .AddWithValue("@FishBoats15_30", IIf(CANCensus.FishBoats15_30 = Nothing, System.DBNull.Value, CANCensus.FishBoats15_30))
            .AddWithValue("@FishBoatsOver30", IIf(CANCensus.FishBoatsOver30 = Nothing, System.DBNull.Value, CANCensus.FishBoatsOver30))
            .AddWithValue("@AcresUnderPoss", IIf(CANCensus.AcresUnderPoss = Nothing, System.DBNull.Value, CANCensus.AcresUnderPoss))
            .AddWithValue("@AcresUnderCult", IIf(CANCensus.AcresUnderCult = Nothing, System.DBNull.Value, CANCensus.AcresUnderCult))
            .AddWithValue("@Potato", IIf(CANCensus.Potato = Nothing, System.DBNull.Value, CANCensus.Potato))

            ' Livestock counts follow it too, so Horses = 0 and Horses left unset both store null.
            .AddWithValue("@Hay", IIf(CANCensus.Hay = Nothing, System.DBNull.Value, CANCensus.Hay))
            .AddWithValue("@Horses", IIf(CANCensus.Horses = Nothing, System.DBNull.Value, CANCensus.Horses))
            .AddWithValue("@Cattle", IIf(CANCensus.Cattle = Nothing, System.DBNull.Value, CANCensus.Cattle))
            .AddWithValue("@Hogs", IIf(CANCensus.Hogs = Nothing, System.DBNull.Value, CANCensus.Hogs))
            .AddWithValue("@Sheep", IIf(CANCensus.Sheep = Nothing, System.DBNull.Value, CANCensus.Sheep))
            .AddWithValue("@Cows", IIf(CANCensus.Cows = Nothing, System.DBNull.Value, CANCensus.Cows))
            .AddWithValue("@Pigs", IIf(CANCensus.Pigs = Nothing, System.DBNull.Value, CANCensus.Pigs))

            ' ValueCattle and the religion counts send DBNull on their default, while ReligionID,
            ' a lookup, sends 0 instead.
            .AddWithValue("@ValueCattle", IIf(CANCensus.ValueCattle = Nothing, System.DBNull.Value, CANCensus.ValueCattle))
            .AddWithValue("@ReligionProtestant", IIf(CANCensus.ReligionProtestant = Nothing, System.DBNull.Value, CANCensus.ReligionProtestant))
            .AddWithValue("@ReligionRC", IIf(CANCensus.ReligionRC = Nothing, System.DBNull.Value, CANCensus.ReligionRC))
            .AddWithValue("@Remarks", IIf(CANCensus.Remarks = Nothing, System.DBNull.Value, CANCensus.Remarks))
            .AddWithValue("@ReligionID", IIf(CANCensus.ReligionID = Nothing, 0, CANCensus.ReligionID))

            ' These personal fields use the null rule, and the property's own type decides what
            ' counts as default: 0 for a number, False for a Boolean, and so on.
            .AddWithValue("@BirthPlace", IIf(CANCensus.BirthPlace = Nothing, System.DBNull.Value, CANCensus.BirthPlace))
            .AddWithValue("@Residence", IIf(CANCensus.Residence = Nothing, System.DBNull.Value, CANCensus.Residence))
            .AddWithValue("@Age", IIf(CANCensus.Age = Nothing, System.DBNull.Value, CANCensus.Age))
            .AddWithValue("@Sex", IIf(CANCensus.Sex = Nothing, System.DBNull.Value, CANCensus.Sex))
            .AddWithValue("@M_S", IIf(CANCensus.M_S = Nothing, System.DBNull.Value, CANCensus.M_S))
            .AddWithValue("@Colored", IIf(CANCensus.Colored = Nothing, System.DBNull.Value, CANCensus.Colored))
            .AddWithValue("@Indians", IIf(CANCensus.Indians = Nothing, System.DBNull.Value, CANCensus.Indians))
            .AddWithValue("@ResMember", IIf(CANCensus.ResMember = Nothing, System.DBNull.Value, CANCensus.ResMember))
            .AddWithValue("@ResNotMember", IIf(CANCensus.ResNotMember = Nothing, System.DBNull.Value, CANCensus.ResNotMember))
            .AddWithValue("@MemberAbsent", IIf(CANCensus.MemberAbsent = Nothing, System.DBNull.Value, CANCensus.MemberAbsent))
            .AddWithValue("@Deaf", IIf(CANCensus.Deaf = Nothing, System.DBNull.Value, CANCensus.Deaf))
            .AddWithValue("@Blind", IIf(CANCensus.Blind = Nothing, System.DBNull.Value, CANCensus.Blind))
            .AddWithValue("@Lunatics", IIf(CANCensus.Lunatics = Nothing, System.DBNull.Value, CANCensus.Lunatics))
            .AddWithValue("@School", IIf(CANCensus.School = Nothing, System.DBNull.Value, CANCensus.School))
            ' Birth1851 follows the null rule, but BirthMonth on the next line sends 0 when unset,
            ' matching MonthID.
            .AddWithValue("@Birth1851", IIf(CANCensus.Birth1851 = Nothing, System.DBNull.Value, CANCensus.Birth1851))
            .AddWithValue("@BirthMonth", IIf(CANCensus.BirthMonth = Nothing, 0, CANCensus.BirthMonth))
            .AddWithValue("@AgeAtDeath", IIf(CANCensus.AgeAtDeath = Nothing, System.DBNull.Value, CANCensus.AgeAtDeath))
            .AddWithValue("@CauseOfDeath", IIf(CANCensus.CauseOfDeath = Nothing, System.DBNull.Value, CANCensus.CauseOfDeath))
            .AddWithValue("@KindOfResidence", IIf(CANCensus.KindOfResidence = Nothing, System.DBNull.Value, CANCensus.KindOfResidence))
            .AddWithValue("@Stories", IIf(CANCensus.Stories = Nothing, System.DBNull.Value, CANCensus.Stories))
            .AddWithValue("@Families", IIf(CANCensus.Families = Nothing, System.DBNull.Value, CANCensus.Families))
            .AddWithValue("@Vacant", IIf(CANCensus.Vacant = Nothing, System.DBNull.Value, CANCensus.Vacant))
            .AddWithValue("@Building", IIf(CANCensus.Building = Nothing, System.DBNull.Value, CANCensus.Building))
            .AddWithValue("@Shops", IIf(CANCensus.Shops = Nothing, System.DBNull.Value, CANCensus.Shops))
            .AddWithValue("@PublicBuilding", IIf(CANCensus.PublicBuilding = Nothing, System.DBNull.Value, CANCensus.PublicBuilding))
            .AddWithValue("@PlacesWorship", IIf(CANCensus.PlacesWorship = Nothing, System.DBNull.Value, CANCensus.PlacesWorship))
            .AddWithValue("@Mills", IIf(CANCensus.Mills = Nothing, System.DBNull.Value, CANCensus.Mills))
            .AddWithValue("@Employees", IIf(CANCensus.Employees = Nothing, System.DBNull.Value, CANCensus.Employees))
            ' MarriedInYear is compared with 0 rather than Nothing. Either way the value sent is
            ' the property's own value or the Integer 0, so it is never DBNull.
            .AddWithValue("@MarriedInYear", IIf(CANCensus.MarriedInYear = 0, 0, CANCensus.MarriedInYear))

            ' From here the fields go back to the null rule; for example, CarriageHireValue = 0
            ' sends DBNull.
            .AddWithValue("@CannotRead", IIf(CANCensus.CannotRead = Nothing, System.DBNull.Value, CANCensus.CannotRead))
            .AddWithValue("@BornIn1860", IIf(CANCensus.BornIn1860 = Nothing, System.DBNull.Value, CANCensus.BornIn1860))
            .AddWithValue("@CarriagePleasure", IIf(CANCensus.CarriagePleasure = Nothing, System.DBNull.Value, CANCensus.CarriagePleasure))
            .AddWithValue("@CarriagePleasureValue", IIf(CANCensus.CarriagePleasureValue = Nothing, System.DBNull.Value, CANCensus.CarriagePleasureValue))
            .AddWithValue("@CarriageHire", IIf(CANCensus.CarriageHire = Nothing, System.DBNull.Value, CANCensus.CarriageHire))
            .AddWithValue("@CarriageHireValue", IIf(CANCensus.CarriageHireValue = Nothing, System.DBNull.Value, CANCensus.CarriageHireValue))
            .AddWithValue("@QuantityLand", IIf(CANCensus.QuantityLand = Nothing, System.DBNull.Value, CANCensus.QuantityLand))
            .AddWithValue("@BusinessName", IIf(CANCensus.BusinessName = Nothing, System.DBNull.Value, CANCensus.BusinessName))
            .AddWithValue("@Capital", IIf(CANCensus.Capital = Nothing, System.DBNull.Value, CANCensus.Capital))
            .AddWithValue("@RawQty", IIf(CANCensus.RawQty = Nothing, System.DBNull.Value, CANCensus.RawQty))
            .AddWithValue("@RawKinds", IIf(CANCensus.RawKinds = Nothing, System.DBNull.Value, CANCensus.RawKinds))
            .AddWithValue("@RawValue", IIf(CANCensus.RawValue = Nothing, System.DBNull.Value, CANCensus.RawValue))
            .AddWithValue("@RawMotive", IIf(CANCensus.RawMotive = Nothing, System.DBNull.Value, CANCensus.RawMotive))

            ' Employee counts, costs and annual product fields also send DBNull when they hold
            ' their default.
            .AddWithValue("@EmpM", IIf(CANCensus.EmpM = Nothing, System.DBNull.Value, CANCensus.EmpM))
            .AddWithValue("@EmpF", IIf(CANCensus.EmpF = Nothing, System.DBNull.Value, CANCensus.EmpF))
            .AddWithValue("@CostMale", IIf(CANCensus.CostMale = Nothing, System.DBNull.Value, CANCensus.CostMale))
            .AddWithValue("@CostFemale", IIf(CANCensus.CostFemale = Nothing, System.DBNull.Value, CANCensus.CostFemale))
            .AddWithValue("@AnnProductQty", IIf(CANCensus.AnnProductQty = Nothing, System.DBNull.Value, CANCensus.AnnProductQty))
            .AddWithValue("@AnnProductKinds", IIf(CANCensus.AnnProductKinds = Nothing, System.DBNull.Value, CANCensus.AnnProductKinds))
            .AddWithValue("@AnnProductValue", IIf(CANCensus.AnnProductValue = Nothing, System.DBNull.Value, CANCensus.AnnProductValue))

            .AddWithValue("@Vessels", IIf(CANCensus.Vessels = Nothing, System.DBNull.Value, CANCensus.Vessels))
            .AddWithValue("@Shanties", IIf(CANCensus.Shanties = Nothing, System.DBNull.Value, CANCensus.Shanties))
            .AddWithValue("@Constraction", IIf(CANCensus.Constraction = Nothing, System.DBNull.Value, CANCensus.Constraction))
            .AddWithValue("@Uninhabited", IIf(CANCensus.Uninhabited = Nothing, System.DBNull.Value, CANCensus.Uninhabited))
            .AddWithValue("@Inhabited", IIf(CANCensus.Inhabited = Nothing, System.DBNull.Value, CANCensus.Inhabited))

            ' BirthID and OriginID are lookups and send 0 when unset, while MaritalStatus beside
            ' them sends DBNull.
            .AddWithValue("@BirthID", IIf(CANCensus.BirthID = Nothing, 0, CANCensus.BirthID))
            .AddWithValue("@OriginID", IIf(CANCensus.OriginID = Nothing, 0, CANCensus.OriginID))
            .AddWithValue("@MaritalStatus", IIf(CANCensus.MaritalStatus = Nothing, System.DBNull.Value, CANCensus.MaritalStatus))

            ' These flag-style fields test against 0 and return 0 in that case, so the value
            ' passed always equals the property's value. The only effect is that a zero is boxed
            ' as an Integer, which is the type AddWithValue then infers for the parameter.
            .AddWithValue("@UnableRead", IIf(CANCensus.UnableRead = 0, 0, CANCensus.UnableRead))
            .AddWithValue("@UnableWrite", IIf(CANCensus.UnableWrite = 0, 0, CANCensus.UnableWrite))
            .AddWithValue("@DeafChk", IIf(CANCensus.DeafChk = 0, 0, CANCensus.DeafChk))
            .AddWithValue("@BlindChk", IIf(CANCensus.BlindChk = 0, 0, CANCensus.BlindChk))
            .AddWithValue("@Unsound", IIf(CANCensus.Unsound = 0, 0, CANCensus.Unsound))
            ' Relation sends DBNull on its default, while RelationID on the next line always sends
            ' a number.
            .AddWithValue("@Relation", IIf(CANCensus.Relation = Nothing, System.DBNull.Value, CANCensus.Relation))
            .AddWithValue("@RelationID", IIf(CANCensus.RelationID = 0, 0, CANCensus.RelationID))
            .AddWithValue("@French", IIf(CANCensus.French = 0, 0, CANCensus.French))
            .AddWithValue("@FatherBirthPlace", IIf(CANCensus.FatherBirthPlace = Nothing, System.DBNull.Value, CANCensus.FatherBirthPlace))
            .AddWithValue("@MotherBirthPlace", IIf(CANCensus.MotherBirthPlace = Nothing, System.DBNull.Value, CANCensus.MotherBirthPlace))
            .AddWithValue("@Employer", IIf(CANCensus.Employer = 0, 0, CANCensus.Employer))
            .AddWithValue("@WageChk", IIf(CANCensus.WageChk = 0, 0, CANCensus.WageChk))
            .AddWithValue("@Unemployed", IIf(CANCensus.Unemployed = 0, 0, CANCensus.Unemployed))
            .AddWithValue("@Read", IIf(CANCensus.Read = 0, 0, CANCensus.Read))
            .AddWithValue("@Write", IIf(CANCensus.Write = 0, 0, CANCensus.Write))
            ' YearImmi and YearNat send DBNull on their default, so a year of 0 is never stored as
            ' 0.
            .AddWithValue("@YearImmi", IIf(CANCensus.YearImmi = Nothing, System.DBNull.Value, CANCensus.YearImmi))
            .AddWithValue("@YearNat", IIf(CANCensus.YearNat = Nothing, System.DBNull.Value, CANCensus.YearNat))
            .AddWithValue("@Origin", IIf(CANCensus.Origin = Nothing, System.DBNull.Value, CANCensus.Origin))
            ' NationalityID falls back to 0 like the other ID fields.
            .AddWithValue("@NationalityID", IIf(CANCensus.NationalityID = Nothing, 0, CANCensus.NationalityID))

            .AddWithValue("@OwnMeans", IIf(CANCensus.OwnMeans = 0, 0, CANCensus.OwnMeans))
            .AddWithValue("@EmployeeChk", IIf(CANCensus.EmployeeChk = 0, 0, CANCensus.EmployeeChk))
            .AddWithValue("@OwnAcc", IIf(CANCensus.OwnAcc = 0, 0, CANCensus.OwnAcc))
            ' WorkingAtTrade, the month counts and the earnings fields send DBNull on their
            ' default.
            .AddWithValue("@WorkingAtTrade", IIf(CANCensus.WorkingAtTrade = Nothing, System.DBNull.Value, CANCensus.WorkingAtTrade))
            .AddWithValue("@MonthsFactory", IIf(CANCensus.MonthsFactory = Nothing, System.DBNull.Value, CANCensus.MonthsFactory))
            .AddWithValue("@MonthsHome", IIf(CANCensus.MonthsHome = Nothing, System.DBNull.Value, CANCensus.MonthsHome))
            .AddWithValue("@MonthsOther", IIf(CANCensus.MonthsOther = Nothing, System.DBNull.Value, CANCensus.MonthsOther))
            .AddWithValue("@Earnigs", IIf(CANCensus.Earnigs = Nothing, System.DBNull.Value, CANCensus.Earnigs))
            .AddWithValue("@Extra", IIf(CANCensus.Extra = Nothing, System.DBNull.Value, CANCensus.Extra))
            ' MosAtSchool is the one month count that sends 0 when unset, unlike MonthsFactory,
            ' MonthsHome and MonthsOther above.
            .AddWithValue("@MosAtSchool", IIf(CANCensus.MosAtSchool = Nothing, 0, CANCensus.MosAtSchool))
            ' Like the other check fields, English sends 0 when it is 0, so an unticked
            ' English box is stored as 0, not null.
            .AddWithValue("@English", IIf(CANCensus.English = 0, 0, CANCensus.English))
            ' MotherTongue follows the null rule.
            .AddWithValue("@MotherTongue", IIf(CANCensus.MotherTongue = Nothing, System.DBNull.Value, CANCensus.MotherTongue))
            ' UpdateDate and UpdatedBy are passed as they are, with no default test, so whatever
            ' the caller set is written, a default value included.
            .AddWithValue("@UpdateDate", CANCensus.UpdateDate)
            .AddWithValue("@UpdatedBy", CANCensus.UpdatedBy)
            ' ID is added last with no test. Under positional binding its placeholder must also
            ' come last in the command text, and a default ID of 0 is passed as 0.
            .AddWithValue("@ID", CANCensus.ID)
        End With
    End Sub
End Class
