' Loads one Canadian census record by its ID and returns it as a details object. The class of that
' object depends on CensusType. The function picks a query constant and a target class from the
' numeric value of CensusType, clears the parameters on daFenvalix's shared command, and passes a
' single ID parameter to SPExecute. It then copies the first row of the first returned table into
' the object, one column at a time. Database nulls become 0 for ID, month and check columns, an
' empty string for text and count columns, and MCommon.GetDefDate for the update date. Types
' outside both listed sets return Nothing without querying, and failures are rethrown to the
' caller.
Option Explicit On

Partial Public Class CBLCensus

#Region "Canadian Census"
  ' Version 5.2
  Public Function CANCensusGet(ByVal CensusType As Common.v3DocTypeEnum, ByVal ID As Integer, ByVal daFenvalix As COLEDBDataAccess) As Object
    ' Set only in the first branch; the second branch declares its own sSQL inside its Try block,
    ' so the two query names never share a variable.
    Dim sSQLStr As String
    ' CensusType is matched by its underlying numeric value against plain integer ranges, so the
    ' member's number, not its name, decides the branch. For example, 58 falls in 51 To 60 and is
    ' read with the CANCensusDetails layout, 63 is read with CANCensusDetails_A, and 69 reaches
    ' Case Else and yields Nothing.
    Select Case CensusType
      ' Fifteen values select this layout: the ten from 51 through 60 inclusive plus the five
      ' listed singly. Select Case takes only the first matching Case, so a value added to both
      ' lists would always land here and never reach the second branch.
      Case 51 To 60, 65, 68, 126, 138, 141
        ' The two branches differ only in this query constant and in the class the row is copied
        ' into; the parameter handling is the same in both.
        sSQLStr = PFL_CAN_CENSUS_GET_BY_ID

        ' Any failure inside, whether from the query or from reading a column, goes to the Catch
        ' below, which rethrows it, so no partly filled object is ever returned.
        Try
          Dim objParamParentList As System.Collections.ArrayList
          Dim objParam As System.Data.OleDb.OleDbParameter
          ' The command belongs to daFenvalix and outlives this call. Parameters left on it by an
          ' earlier call are cleared before this call's list is built.
          daFenvalix.mcomCommand.Parameters.Clear()
          ' A new list is built on every call and holds exactly one parameter, so the query
          ' receives nothing but the record ID.
          objParamParentList = New System.Collections.ArrayList
          ' The OleDbParameter(name, value) constructor infers the parameter type from the value,
          ' so the Integer ID is sent as an integer parameter. The name comes from
          ' MCommon.FieldNameToParamName applied to the field name ID.
          objParam = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("ID"), ID)
          objParamParentList.Add(objParam)
          Dim rsCensus As New DataSet
          ' SPExecute runs the query with the parameter list and returns a DataSet. Only
          ' Tables(0).Rows(0) is read afterwards, so any extra tables or rows in the result are
          ' ignored.
          rsCensus = daFenvalix.SPExecute(sSQLStr, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, objParamParentList)

          Dim CensusDetails As New CANCensusDetails
          ' Rows(0) needs at least one row. If no record has this ID, reading row 0 throws an
          ' IndexOutOfRangeException, which the Catch rethrows rather than turning into Nothing.
          ' .Item(name) also throws an ArgumentException when the result has no column of that
          ' name, so every column named below must be present in the query's result.
          With rsCensus.Tables(0).Rows(0)
            ' Each line follows one rule: IsDBNull picks a fallback, otherwise the raw column
            ' value is used. IIf evaluates both branches and returns Object, so .Item is read even
            ' for a null column, and the assignment converts that Object to the property's type.
            ' Key columns such as ID, PersonID and DocumentID fall back to 0, so a null PersonID
            ' reads as 0.
            CensusDetails.ID = IIf(IsDBNull(.Item("ID")), 0, .Item("ID"))
            CensusDetails.PersonID = IIf(IsDBNull(.Item("PersonID")), 0, .Item("PersonID"))
            CensusDetails.DocumentID = IIf(IsDBNull(.Item("DocumentID")), 0, .Item("DocumentID"))
            CensusDetails.DocumentTypeID = IIf(IsDBNull(.Item("DocumentTypeID")), 0, .Item("DocumentTypeID"))
            ' Page, Day and Year fall back to an empty string, while MonthID falls back to 0. A
            ' row with only Year filled therefore gives Day = "", MonthID = 0 and the stored Year.
            CensusDetails.Page = IIf(IsDBNull(.Item("Page")), "", .Item("Page"))
            CensusDetails.Day = IIf(IsDBNull(.Item("Day")), "", .Item("Day"))
            CensusDetails.MonthID = IIf(IsDBNull(.Item("MonthID")), 0, .Item("MonthID"))
            CensusDetails.Year = IIf(IsDBNull(.Item("Year")), "", .Item("Year"))
            CensusDetails.LineNo = IIf(IsDBNull(.Item("LineNo")), "", .Item("LineNo"))
            ' SurnameID, GivenID and OccupationID use 0 as their unset value, the same as the
            ' other ID columns.
            CensusDetails.SurnameID = IIf(IsDBNull(.Item("SurnameID")), 0, .Item("SurnameID"))
            CensusDetails.GivenID = IIf(IsDBNull(.Item("GivenID")), 0, .Item("GivenID"))
            CensusDetails.OccupationID = IIf(IsDBNull(.Item("OccupationID")), 0, .Item("OccupationID"))
            CensusDetails.DwellingNo = IIf(IsDBNull(.Item("DwellingNo")), "", .Item("DwellingNo"))
            ' The population counts that follow fall back to "" rather than 0, so an empty count
            ' stays distinct from a stored zero. A null MalesUnder14 gives "", while a stored 0 is
            ' passed through as stored.
            CensusDetails.MalesUnder14 = IIf(IsDBNull(.Item("MalesUnder14")), "", .Item("MalesUnder14"))
            CensusDetails.Males14_60 = IIf(IsDBNull(.Item("Males14_60")), "", .Item("Males14_60"))
            CensusDetails.Males_Over60 = IIf(IsDBNull(.Item("Males_Over60")), "", .Item("Males_Over60"))
            CensusDetails.FemalesUnder14 = IIf(IsDBNull(.Item("FemalesUnder14")), "", .Item("FemalesUnder14"))
            CensusDetails.Females14_60 = IIf(IsDBNull(.Item("Females14_60")), "", .Item("Females14_60"))
            CensusDetails.Females_Over60 = IIf(IsDBNull(.Item("Females_Over60")), "", .Item("Females_Over60"))
            CensusDetails.Servants = IIf(IsDBNull(.Item("Servants")), "", .Item("Servants"))
            ' Fishing boat, acreage and livestock columns keep the same rule: "" on null, the
            ' stored value otherwise, with no range or type check.
            CensusDetails.FishBoatsUnder15 = IIf(IsDBNull(.Item("FishBoatsUnder15")), "", .Item("FishBoatsUnder15"))
            CensusDetails.FishBoats15_30 = IIf(IsDBNull(.Item("FishBoats15_30")), "", .Item("FishBoats15_30"))
            CensusDetails.FishBoatsOver30 = IIf(IsDBNull(.Item("FishBoatsOver30")), "", .Item("FishBoatsOver30"))
            CensusDetails.AcresUnderPoss = IIf(IsDBNull(.Item("AcresUnderPoss")), "", .Item("AcresUnderPoss"))
            CensusDetails.AcresUnderCult = IIf(IsDBNull(.Item("AcresUnderCult")), "", .Item("AcresUnderCult"))
            CensusDetails.Potato = IIf(IsDBNull(.Item("Potato")), "", .Item("Potato"))
            CensusDetails.Hay = IIf(IsDBNull(.Item("Hay")), "", .Item("Hay"))
            CensusDetails.Horses = IIf(IsDBNull(.Item("Horses")), "", .Item("Horses"))
            CensusDetails.Cattle = IIf(IsDBNull(.Item("Cattle")), "", .Item("Cattle"))
            CensusDetails.Hogs = IIf(IsDBNull(.Item("Hogs")), "", .Item("Hogs"))
            CensusDetails.Sheep = IIf(IsDBNull(.Item("Sheep")), "", .Item("Sheep"))
            CensusDetails.Cows = IIf(IsDBNull(.Item("Cows")), "", .Item("Cows"))
            CensusDetails.Pigs = IIf(IsDBNull(.Item("Pigs")), "", .Item("Pigs"))
            CensusDetails.ValueCattle = IIf(IsDBNull(.Item("ValueCattle")), "", .Item("ValueCattle"))
            ' ReligionProtestant and ReligionRC are read as separate text columns with "" on null;
            ' neither is derived from ReligionID, which is read just after them.
            CensusDetails.ReligionProtestant = IIf(IsDBNull(.Item("ReligionProtestant")), "", .Item("ReligionProtestant"))
            CensusDetails.ReligionRC = IIf(IsDBNull(.Item("ReligionRC")), "", .Item("ReligionRC"))
            CensusDetails.Remarks = IIf(IsDBNull(.Item("Remarks")), "", .Item("Remarks"))
            ' ReligionID falls back to 0, unlike the text columns around it. Each assignment reads
            ' only its own column, so the order of these lines has no effect on the result.
            CensusDetails.ReligionID = IIf(IsDBNull(.Item("ReligionID")), 0, .Item("ReligionID"))

            CensusDetails.BirthPlace = IIf(IsDBNull(.Item("BirthPlace")), "", .Item("BirthPlace"))
            ' The column name for Residence comes from the constant PFL_FOR_CENSUS_RESIDENCE
            ' rather than a literal, so changing that constant changes which column is read here.
            CensusDetails.Residence = IIf(IsDBNull(.Item(PFL_FOR_CENSUS_RESIDENCE)), "", .Item(PFL_FOR_CENSUS_RESIDENCE))
            CensusDetails.Age = IIf(IsDBNull(.Item("Age")), "", .Item("Age"))
            CensusDetails.Sex = IIf(IsDBNull(.Item("Sex")), "", .Item("Sex"))
            CensusDetails.M_S = IIf(IsDBNull(.Item("M_S")), "", .Item("M_S"))
            CensusDetails.Colored = IIf(IsDBNull(.Item("Colored")), "", .Item("Colored"))
            CensusDetails.Indians = IIf(IsDBNull(.Item("Indians")), "", .Item("Indians"))
            CensusDetails.ResMember = IIf(IsDBNull(.Item("ResMember")), "", .Item("ResMember"))
            CensusDetails.ResNotMember = IIf(IsDBNull(.Item("ResNotMember")), "", .Item("ResNotMember"))
            CensusDetails.MemberAbsent = IIf(IsDBNull(.Item("MemberAbsent")), "", .Item("MemberAbsent"))
            CensusDetails.Deaf = IIf(IsDBNull(.Item("Deaf")), "", .Item("Deaf"))
            CensusDetails.Blind = IIf(IsDBNull(.Item("Blind")), "", .Item("Blind"))
            CensusDetails.Lunatics = IIf(IsDBNull(.Item("Lunatics")), "", .Item("Lunatics"))
            CensusDetails.School = IIf(IsDBNull(.Item("School")), "", .Item("School"))
            ' Birth1851 takes "" for null, while BirthMonth next takes 0. This is the same split
            ' as Day and MonthID: text and count columns get "", month and ID columns get 0.
            CensusDetails.Birth1851 = IIf(IsDBNull(.Item("Birth1851")), "", .Item("Birth1851"))
            CensusDetails.BirthMonth = IIf(IsDBNull(.Item("BirthMonth")), 0, .Item("BirthMonth"))
            CensusDetails.AgeAtDeath = IIf(IsDBNull(.Item("AgeAtDeath")), "", .Item("AgeAtDeath"))
            CensusDetails.CauseOfDeath = IIf(IsDBNull(.Item("CauseOfDeath")), "", .Item("CauseOfDeath"))
            ' The dwelling and building columns from KindOfResidence through Employees are copied
            ' as text with "" on null; none of them is checked against the others.
            CensusDetails.KindOfResidence = IIf(IsDBNull(.Item("KindOfResidence")), "", .Item("KindOfResidence"))
            CensusDetails.Stories = IIf(IsDBNull(.Item("Stories")), "", .Item("Stories"))
            CensusDetails.Families = IIf(IsDBNull(.Item("Families")), "", .Item("Families"))
            CensusDetails.Vacant = IIf(IsDBNull(.Item("Vacant")), "", .Item("Vacant"))
            CensusDetails.Building = IIf(IsDBNull(.Item("Building")), "", .Item("Building"))
            CensusDetails.Shops = IIf(IsDBNull(.Item("Shops")), "", .Item("Shops"))
            CensusDetails.PublicBuilding = IIf(IsDBNull(.Item("PublicBuilding")), "", .Item("PublicBuilding"))
            CensusDetails.PlacesWorship = IIf(IsDBNull(.Item("PlacesWorship")), "", .Item("PlacesWorship"))
            CensusDetails.Mills = IIf(IsDBNull(.Item("Mills")), "", .Item("Mills"))
            CensusDetails.Employees = IIf(IsDBNull(.Item("Employees")), "", .Item("Employees"))
            ' MarriedInYear falls back to 0, not "", so an unset value compares equal to 0 even
            ' though the building and literacy columns around it use "".
            CensusDetails.MarriedInYear = IIf(IsDBNull(.Item("MarriedInYear")), 0, .Item("MarriedInYear"))
            CensusDetails.CannotRead = IIf(IsDBNull(.Item("CannotRead")), "", .Item("CannotRead"))
            CensusDetails.BornIn1860 = IIf(IsDBNull(.Item("BornIn1860")), "", .Item("BornIn1860"))
            CensusDetails.CarriagePleasure = IIf(IsDBNull(.Item("CarriagePleasure")), "", .Item("CarriagePleasure"))
            CensusDetails.CarriagePleasureValue = IIf(IsDBNull(.Item("CarriagePleasureValue")), "", .Item("CarriagePleasureValue"))
            CensusDetails.CarriageHire = IIf(IsDBNull(.Item("CarriageHire")), "", .Item("CarriageHire"))
            CensusDetails.CarriageHireValue = IIf(IsDBNull(.Item("CarriageHireValue")), "", .Item("CarriageHireValue"))
            CensusDetails.QuantityLand = IIf(IsDBNull(.Item("QuantityLand")), "", .Item("QuantityLand"))
            CensusDetails.BusinessName = IIf(IsDBNull(.Item("BusinessName")), "", .Item("BusinessName"))

            ' Capital reads the column named by PFL_US_CENSUS_CAPITAL. That constant must name a
            ' column present in this query's result, or .Item throws an ArgumentException and the
            ' whole call fails.
            CensusDetails.Capital = IIf(IsDBNull(.Item(PFL_US_CENSUS_CAPITAL)), "", .Item(PFL_US_CENSUS_CAPITAL))
            CensusDetails.RawQty = IIf(IsDBNull(.Item("RawQty")), "", .Item("RawQty"))
            CensusDetails.RawKinds = IIf(IsDBNull(.Item("RawKinds")), "", .Item("RawKinds"))
            CensusDetails.RawValue = IIf(IsDBNull(.Item("RawValue")), "", .Item("RawValue"))
            CensusDetails.RawMotive = IIf(IsDBNull(.Item("RawMotive")), "", .Item("RawMotive"))
            CensusDetails.EmpM = IIf(IsDBNull(.Item("EmpM")), "", .Item("EmpM"))
            CensusDetails.EmpF = IIf(IsDBNull(.Item("EmpF")), "", .Item("EmpF"))
            CensusDetails.CostMale = IIf(IsDBNull(.Item("CostMale")), "", .Item("CostMale"))
            CensusDetails.CostFemale = IIf(IsDBNull(.Item("CostFemale")), "", .Item("CostFemale"))
            CensusDetails.AnnProductQty = IIf(IsDBNull(.Item("AnnProductQty")), "", .Item("AnnProductQty"))
            CensusDetails.AnnProductKinds = IIf(IsDBNull(.Item("AnnProductKinds")), "", .Item("AnnProductKinds"))
            CensusDetails.AnnProductValue = IIf(IsDBNull(.Item("AnnProductValue")), "", .Item("AnnProductValue"))

            ' Vessels, Shanties, Constraction, Uninhabited and Inhabited are read by these exact
            ' literal names, spelling included. Each literal must match the result column, or
            ' .Item throws.
            CensusDetails.Vessels = IIf(IsDBNull(.Item("Vessels")), "", .Item("Vessels"))
            CensusDetails.Shanties = IIf(IsDBNull(.Item("Shanties")), "", .Item("Shanties"))
            CensusDetails.Constraction = IIf(IsDBNull(.Item("Constraction")), "", .Item("Constraction"))
            CensusDetails.Uninhabited = IIf(IsDBNull(.Item("Uninhabited")), "", .Item("Uninhabited"))
            CensusDetails.Inhabited = IIf(IsDBNull(.Item("Inhabited")), "", .Item("Inhabited"))

            ' From here on, columns such as UnableRead, UnableWrite, DeafChk, BlindChk and Unsound
            ' fall back to 0, while MaritalStatus and Relation fall back to "". An unset check
            ' column therefore compares equal to 0, not to "".
            CensusDetails.BirthID = IIf(IsDBNull(.Item("BirthID")), 0, .Item("BirthID"))
            CensusDetails.OriginID = IIf(IsDBNull(.Item("OriginID")), 0, .Item("OriginID"))
            CensusDetails.MaritalStatus = IIf(IsDBNull(.Item("MaritalStatus")), "", .Item("MaritalStatus"))
            CensusDetails.UnableRead = IIf(IsDBNull(.Item("UnableRead")), 0, .Item("UnableRead"))
            CensusDetails.UnableWrite = IIf(IsDBNull(.Item("UnableWrite")), 0, .Item("UnableWrite"))
            CensusDetails.DeafChk = IIf(IsDBNull(.Item("DeafChk")), 0, .Item("DeafChk"))
            CensusDetails.BlindChk = IIf(IsDBNull(.Item("BlindChk")), 0, .Item("BlindChk"))
            CensusDetails.Unsound = IIf(IsDBNull(.Item("Unsound")), 0, .Item("Unsound"))
            CensusDetails.Relation = IIf(IsDBNull(.Item("Relation")), "", .Item("Relation"))

            ' RelationID (0 on null) is read independently of Relation ("" on null) just above, so
            ' a record can have one set and the other unset.
            CensusDetails.RelationID = IIf(IsDBNull(.Item("RelationID")), 0, .Item("RelationID"))
            CensusDetails.French = IIf(IsDBNull(.Item("French")), 0, .Item("French"))
            CensusDetails.FatherBirthPlace = IIf(IsDBNull(.Item("FatherBirthPlace")), "", .Item("FatherBirthPlace"))
            CensusDetails.MotherBirthPlace = IIf(IsDBNull(.Item("MotherBirthPlace")), "", .Item("MotherBirthPlace"))
            ' Employer takes its column name from the constant PFL_UK_CENSUS_EMPLOYER. Unlike most
            ' text-like fields in this block, it defaults to 0 on null.
            CensusDetails.Employer = IIf(IsDBNull(.Item(PFL_UK_CENSUS_EMPLOYER)), 0, .Item(PFL_UK_CENSUS_EMPLOYER))
            CensusDetails.WageChk = IIf(IsDBNull(.Item("WageChk")), 0, .Item("WageChk"))
            CensusDetails.Unemployed = IIf(IsDBNull(.Item("Unemployed")), 0, .Item("Unemployed"))
            CensusDetails.Read = IIf(IsDBNull(.Item("Read")), 0, .Item("Read"))
            CensusDetails.Write = IIf(IsDBNull(.Item("Write")), 0, .Item("Write"))
            ' YearImmi and YearNat are kept as strings with "" on null. No year arithmetic happens
            ' here, and a blank year is not turned into 0.
            CensusDetails.YearImmi = IIf(IsDBNull(.Item("YearImmi")), "", .Item("YearImmi"))
            CensusDetails.YearNat = IIf(IsDBNull(.Item("YearNat")), "", .Item("YearNat"))
            CensusDetails.Origin = IIf(IsDBNull(.Item("Origin")), "", .Item("Origin"))
            CensusDetails.NationalityID = IIf(IsDBNull(.Item("NationalityID")), 0, .Item("NationalityID"))
            CensusDetails.OwnMeans = IIf(IsDBNull(.Item("OwnMeans")), 0, .Item("OwnMeans"))
            CensusDetails.EmployeeChk = IIf(IsDBNull(.Item("EmployeeChk")), 0, .Item("EmployeeChk"))
            CensusDetails.OwnAcc = IIf(IsDBNull(.Item("OwnAcc")), 0, .Item("OwnAcc"))
            CensusDetails.WorkingAtTrade = IIf(IsDBNull(.Item("WorkingAtTrade")), "", .Item("WorkingAtTrade"))
            CensusDetails.MonthsFactory = IIf(IsDBNull(.Item("MonthsFactory")), "", .Item("MonthsFactory"))
            CensusDetails.MonthsHome = IIf(IsDBNull(.Item("MonthsHome")), "", .Item("MonthsHome"))
            CensusDetails.MonthsOther = IIf(IsDBNull(.Item("MonthsOther")), "", .Item("MonthsOther"))
            ' Earnigs is the literal column name read here; it must match the column's spelling in
            ' the result exactly, or .Item throws an ArgumentException.
            CensusDetails.Earnigs = IIf(IsDBNull(.Item("Earnigs")), "", .Item("Earnigs"))
            CensusDetails.Extra = IIf(IsDBNull(.Item("Extra")), "", .Item("Extra"))
            CensusDetails.MosAtSchool = IIf(IsDBNull(.Item("MosAtSchool")), "", .Item("MosAtSchool"))
            ' English falls back to 0 while MotherTongue falls back to "", so these two columns
            ' have different unset values.
            CensusDetails.English = IIf(IsDBNull(.Item("English")), 0, .Item("English"))
            CensusDetails.MotherTongue = IIf(IsDBNull(.Item("MotherTongue")), "", .Item("MotherTongue"))
            CensusDetails.Infirmities = IIf(IsDBNull(.Item("Infirmities")), "", .Item("Infirmities"))
            CensusDetails.PostAddress = IIf(IsDBNull(.Item("PostAddress")), "", .Item("PostAddress"))
            CensusDetails.Section = IIf(IsDBNull(.Item("Section")), "", .Item("Section"))
            CensusDetails.Township = IIf(IsDBNull(.Item("Township")), "", .Item("Township"))
            CensusDetails.Range = IIf(IsDBNull(.Item("Range")), "", .Item("Range"))
            CensusDetails.Meridian = IIf(IsDBNull(.Item("Meridian")), "", .Item("Meridian"))
            CensusDetails.Nationality = IIf(IsDBNull(.Item("Nationality")), "", .Item("Nationality"))
            CensusDetails.Micinac = IIf(IsDBNull(.Item("Micinac")), 0, .Item("Micinac"))
            CensusDetails.Industry = IIf(IsDBNull(.Item("Industry")), "", .Item("Industry"))
            CensusDetails.OtherWork = IIf(IsDBNull(.Item("OtherWork")), "", .Item("OtherWork"))
            ' StreetID uses 0 and HouseNo uses "". An address with a street but no house number
            ' therefore reads as a nonzero StreetID with HouseNo = "".
            CensusDetails.StreetID = IIf(IsDBNull(.Item("StreetID")), 0, .Item("StreetID"))
            CensusDetails.HouseNo = IIf(IsDBNull(.Item("HouseNo")), "", .Item("HouseNo"))
            CensusDetails.O_R = IIf(IsDBNull(.Item("O_R")), "", .Item("O_R"))
            CensusDetails.Amount = IIf(IsDBNull(.Item("Amount")), "", .Item("Amount"))
            CensusDetails.Rooms = IIf(IsDBNull(.Item("Rooms")), "", .Item("Rooms"))
            ' Radio defaults to 0 like the other check columns, while Read_Write below is text and
            ' defaults to "".
            CensusDetails.Radio = IIf(IsDBNull(.Item("Radio")), 0, .Item("Radio"))
            CensusDetails.Read_Write = IIf(IsDBNull(.Item("Read_Write")), "", .Item("Read_Write"))
            CensusDetails.MonthsSchool = IIf(IsDBNull(.Item("MonthsSchool")), "", .Item("MonthsSchool"))
            CensusDetails.ClassWorker = IIf(IsDBNull(.Item("ClassWorker")), "", .Item("ClassWorker"))
            CensusDetails.TotalEarnings = IIf(IsDBNull(.Item("TotalEarnings")), "", .Item("TotalEarnings"))
            CensusDetails.Kind = IIf(IsDBNull(.Item("Kind")), "", .Item("Kind"))
            CensusDetails.Residence1935 = IIf(IsDBNull(.Item("Residence1935")), "", .Item("Residence1935"))
            CensusDetails.Race = IIf(IsDBNull(.Item("Race")), "", .Item("Race"))
            CensusDetails.YearsResident = IIf(IsDBNull(.Item("YearsResident")), "", .Item("YearsResident"))
            CensusDetails.YearsSchool = IIf(IsDBNull(.Item("YearsSchool")), "", .Item("YearsSchool"))
            CensusDetails.AgeSchool = IIf(IsDBNull(.Item("AgeSchool")), "", .Item("AgeSchool"))
            ' SchoolChk, TB5Years, TBNow and ChestXray all fall back to 0, while YearsSchool and
            ' AgeSchool just above fall back to "".
            CensusDetails.SchoolChk = IIf(IsDBNull(.Item("SchoolChk")), 0, .Item("SchoolChk"))
            CensusDetails.TB5Years = IIf(IsDBNull(.Item("TB5Years")), 0, .Item("TB5Years"))
            CensusDetails.TBNow = IIf(IsDBNull(.Item("TBNow")), 0, .Item("TBNow"))
            CensusDetails.ChestXray = IIf(IsDBNull(.Item("ChestXray")), 0, .Item("ChestXray"))
            ' Occupation1935ID uses 0 for null and is read independently of OccupationID, so a
            ' record can carry both.
            CensusDetails.Occupation1935ID = IIf(IsDBNull(.Item("Occupation1935ID")), 0, .Item("Occupation1935ID"))
            CensusDetails.WeeksUnemployed = IIf(IsDBNull(.Item("WeeksUnemployed")), "", .Item("WeeksUnemployed"))
            CensusDetails.Wage = IIf(IsDBNull(.Item("Wage")), "", .Item("Wage"))
            CensusDetails.Per = IIf(IsDBNull(.Item("Per")), "", .Item("Per"))
            ' DeathMonthID and Married12MonthID follow the month rule: 0 when null, the stored
            ' number otherwise.
            CensusDetails.DeathMonthID = IIf(IsDBNull(.Item("DeathMonthID")), 0, .Item("DeathMonthID"))
            CensusDetails.Married12MonthID = IIf(IsDBNull(.Item("Married12MonthID")), 0, .Item("Married12MonthID"))

            ' IIf evaluates both of its value arguments before choosing one, so MCommon.GetDefDate
            ' runs on every call, even when UpdateDate has a value. A null update date becomes
            ' whatever GetDefDate returns, not Nothing. To tell an unset date apart, compare it
            ' with MCommon.GetDefDate.
            CensusDetails.UpdateDate = IIf(IsDBNull(.Item("UpdateDate")), MCommon.GetDefDate, .Item("UpdateDate"))
            ' UpdatedBy comes back as "" when null. It is copied together with UpdateDate, and
            ' neither is checked here.
            CensusDetails.UpdatedBy = IIf(IsDBNull(.Item("UpdatedBy")), "", .Item("UpdatedBy"))

            ' MilSvc and WhereEmployed are read through the constants PFL_CAN_CENSUS_MILSVC and
            ' PFL_CAN_CENSUS_WHEREEMPLOYED, and both fall back to "".
            CensusDetails.MilSvc = IIf(IsDBNull(.Item(PFL_CAN_CENSUS_MILSVC)), "", .Item(PFL_CAN_CENSUS_MILSVC))
            CensusDetails.WhereEmployed = IIf(IsDBNull(.Item(PFL_CAN_CENSUS_WHEREEMPLOYED)), "", .Item(PFL_CAN_CENSUS_WHEREEMPLOYED))

          End With

          ' Assigning to the function name sets the return value without leaving the function.
          ' Control then falls out of the Try and the Select to End Function, returning this
          ' CANCensusDetails instance typed as Object.
          CANCensusGet = CensusDetails
          ' Drops the local reference to the DataSet once every value has been assigned to the
          ' details object; the returned object is unaffected.
          rsCensus = Nothing

        Catch errCensus As Exception
          ' The caught exception object is rethrown, so a missing row, a missing column or a query
          ' failure reaches the caller with its original exception type, and no value is returned.
          Throw errCensus
        End Try
      ' Six values select the alternative layout: 61 through 64 inclusive, 66 and 67. 65 lies
      ' between them but belongs to the first branch, so the two lists interleave and need care
      ' when either is edited.
      Case 61 To 64, 66, 67
        ' This branch takes the same steps as the first one: clear the shared parameters, build a
        ' one-item list with the ID, run the query and copy row 0. Only the query constant and the
        ' target class differ.
        Try
          Dim sSQL As String
          Dim objParamParentList As System.Collections.ArrayList
          Dim objParam As System.Data.OleDb.OleDbParameter
          daFenvalix.mcomCommand.Parameters.Clear()
          objParamParentList = New System.Collections.ArrayList
          objParam = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("ID"), ID)
          objParamParentList.Add(objParam)
          ' The query name is set after the parameter list is built; nothing is sent until
          ' SPExecute, so this order has no effect.
          sSQL = PFL_CAN_CENSUS_GET_BY_ID_A
          Dim rsCensus As New DataSet
          rsCensus = daFenvalix.SPExecute(sSQL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, objParamParentList)

          ' CANCensusDetails_A has its own property set. Properties whose names also occur in the
          ' other class, such as Cows or Rooms, are filled here from this query's columns.
          Dim CensusDetails As New CANCensusDetails_A
          ' The requirements are the same as in the first branch: the result needs a table, at
          ' least one row and every column named below. A missing one throws, and the Catch
          ' rethrows it.
          With rsCensus.Tables(0).Rows(0)
            CensusDetails.ID = IIf(IsDBNull(.Item("ID")), 0, .Item("ID"))
            CensusDetails.PersonID = IIf(IsDBNull(.Item("PersonID")), 0, .Item("PersonID"))
            CensusDetails.DocumentID = IIf(IsDBNull(.Item("DocumentID")), 0, .Item("DocumentID"))
            ' BusinessID reads the column named by PFL_US_CENSUS_BUSINESSID and falls back to 0
            ' like the other ID columns.
            CensusDetails.BusinessID = IIf(IsDBNull(.Item(PFL_US_CENSUS_BUSINESSID)), 0, .Item(PFL_US_CENSUS_BUSINESSID))
            CensusDetails.Page = IIf(IsDBNull(.Item("Page")), "", .Item("Page"))
            CensusDetails.LineNo = IIf(IsDBNull(.Item("LineNo")), "", .Item("LineNo"))
            ' RefPage and RefLineNo are handled like Page and LineNo: strings, "" when null.
            CensusDetails.RefPage = IIf(IsDBNull(.Item("RefPage")), "", .Item("RefPage"))
            CensusDetails.RefLineNo = IIf(IsDBNull(.Item("RefLineNo")), "", .Item("RefLineNo"))
            CensusDetails.Remarks = IIf(IsDBNull(.Item("Remarks")), "", .Item("Remarks"))
            CensusDetails.SurnameID = IIf(IsDBNull(.Item("SurnameID")), 0, .Item("SurnameID"))
            CensusDetails.GivenID = IIf(IsDBNull(.Item("GivenID")), 0, .Item("GivenID"))
            CensusDetails.Day = IIf(IsDBNull(.Item("Day")), "", .Item("Day"))
            CensusDetails.MonthID = IIf(IsDBNull(.Item("MonthID")), 0, .Item("MonthID"))
            CensusDetails.Year = IIf(IsDBNull(.Item("Year")), "", .Item("Year"))

            ' Value1 reads its column through PFL_US_VALUE1, while Value2 to Value5 use literal
            ' names. Renaming these columns means changing the constant for the first and the
            ' literals for the rest.
            CensusDetails.Value1 = IIf(IsDBNull(.Item(PFL_US_VALUE1)), "", .Item(PFL_US_VALUE1))
            CensusDetails.Value2 = IIf(IsDBNull(.Item("Value2")), "", .Item("Value2"))
            CensusDetails.Value3 = IIf(IsDBNull(.Item("Value3")), "", .Item("Value3"))
            CensusDetails.Value4 = IIf(IsDBNull(.Item("Value4")), "", .Item("Value4"))
            CensusDetails.Value5 = IIf(IsDBNull(.Item("Value5")), "", .Item("Value5"))

            ' Concession and Lot, like every text column in this branch, fall back to "", so empty
            ' land fields read as "" rather than 0.
            CensusDetails.Concession = IIf(IsDBNull(.Item("Concession")), "", .Item("Concession"))
            CensusDetails.Lot = IIf(IsDBNull(.Item("Lot")), "", .Item("Lot"))

            ' Acreage and cash columns are copied as stored, with "" on null. No totals are
            ' checked, so AcresTotal is never compared with the parts that follow it.
            CensusDetails.AcresTotal = IIf(IsDBNull(.Item("AcresTotal")), "", .Item("AcresTotal"))
            CensusDetails.AcresUnderCult = IIf(IsDBNull(.Item("AcresUnderCult")), "", .Item("AcresUnderCult"))
            CensusDetails.AcresUnderCrops = IIf(IsDBNull(.Item("AcresUnderCrops")), "", .Item("AcresUnderCrops"))
            CensusDetails.AcresUnderPasture = IIf(IsDBNull(.Item("AcresUnderPasture")), "", .Item("AcresUnderPasture"))
            CensusDetails.AcresOrchards = IIf(IsDBNull(.Item("AcresOrchards")), "", .Item("AcresOrchards"))
            CensusDetails.AcresWood = IIf(IsDBNull(.Item("AcresWood")), "", .Item("AcresWood"))
            CensusDetails.AcresOccupied = IIf(IsDBNull(.Item("AcresOccupied")), "", .Item("AcresOccupied"))
            CensusDetails.AcresImproved = IIf(IsDBNull(.Item("AcresImproved")), "", .Item("AcresImproved"))
            CensusDetails.AcresSalt = IIf(IsDBNull(.Item("AcresSalt")), "", .Item("AcresSalt"))
            CensusDetails.CashFarm = IIf(IsDBNull(.Item("CashFarm")), "", .Item("CashFarm"))
            CensusDetails.CashFarmImp = IIf(IsDBNull(.Item("CashFarmImp")), "", .Item("CashFarmImp"))

            ' Crop columns come in acres and bushels pairs, and each half is read on its own. A
            ' row can therefore have FallWheatAcres filled while FallWheatBush is "".
            CensusDetails.FallWheatAcres = IIf(IsDBNull(.Item("FallWheatAcres")), "", .Item("FallWheatAcres"))
            CensusDetails.FallWheatBush = IIf(IsDBNull(.Item("FallWheatBush")), "", .Item("FallWheatBush"))
            CensusDetails.SpringWheatAcres = IIf(IsDBNull(.Item("SpringWheatAcres")), "", .Item("SpringWheatAcres"))
            CensusDetails.SpringWheatBush = IIf(IsDBNull(.Item("SpringWheatBush")), "", .Item("SpringWheatBush"))
            CensusDetails.BarleyAcres = IIf(IsDBNull(.Item("BarleyAcres")), "", .Item("BarleyAcres"))
            CensusDetails.BarleyBush = IIf(IsDBNull(.Item("BarleyBush")), "", .Item("BarleyBush"))
            CensusDetails.RyeAcres = IIf(IsDBNull(.Item("RyeAcres")), "", .Item("RyeAcres"))
            ' ReyBush is read by that exact literal, paired with RyeAcres above. The literal must
            ' match the column's spelling in the result, or .Item throws.
            CensusDetails.ReyBush = IIf(IsDBNull(.Item("ReyBush")), "", .Item("ReyBush"))
            CensusDetails.PeasAcres = IIf(IsDBNull(.Item("PeasAcres")), "", .Item("PeasAcres"))
            CensusDetails.PeasBush = IIf(IsDBNull(.Item("PeasBush")), "", .Item("PeasBush"))
            CensusDetails.OatsAcres = IIf(IsDBNull(.Item("OatsAcres")), "", .Item("OatsAcres"))
            CensusDetails.OatsBush = IIf(IsDBNull(.Item("OatsBush")), "", .Item("OatsBush"))
            CensusDetails.Corn = IIf(IsDBNull(.Item("Corn")), "", .Item("Corn"))
            CensusDetails.BuckWheatAcres = IIf(IsDBNull(.Item("BuckWheatAcres")), "", .Item("BuckWheatAcres"))
            CensusDetails.BuckWheatBush = IIf(IsDBNull(.Item("BuckWheatBush")), "", .Item("BuckWheatBush"))
            CensusDetails.IndianCornAcres = IIf(IsDBNull(.Item("IndianCornAcres")), "", .Item("IndianCornAcres"))
            CensusDetails.IndianCornBush = IIf(IsDBNull(.Item("IndianCornBush")), "", .Item("IndianCornBush"))
            CensusDetails.PotatoesAcres = IIf(IsDBNull(.Item("PotatoesAcres")), "", .Item("PotatoesAcres"))
            CensusDetails.PotatoesBush = IIf(IsDBNull(.Item("PotatoesBush")), "", .Item("PotatoesBush"))
            CensusDetails.TurnipsAcres = IIf(IsDBNull(.Item("TurnipsAcres")), "", .Item("TurnipsAcres"))
            CensusDetails.TurnipsBush = IIf(IsDBNull(.Item("TurnipsBush")), "", .Item("TurnipsBush"))
            CensusDetails.MangelAcres = IIf(IsDBNull(.Item("MangelAcres")), "", .Item("MangelAcres"))
            CensusDetails.MangelBush = IIf(IsDBNull(.Item("MangelBush")), "", .Item("MangelBush"))
            CensusDetails.CarrotsBush = IIf(IsDBNull(.Item("CarrotsBush")), "", .Item("CarrotsBush"))
            CensusDetails.BeansBush = IIf(IsDBNull(.Item("BeansBush")), "", .Item("BeansBush"))
            CensusDetails.HopsLbs = IIf(IsDBNull(.Item("HopsLbs")), "", .Item("HopsLbs"))
            CensusDetails.HayTons = IIf(IsDBNull(.Item("HayTons")), "", .Item("HayTons"))
            CensusDetails.HayAcres = IIf(IsDBNull(.Item("HayAcres")), "", .Item("HayAcres"))
            CensusDetails.CloverSeedBush = IIf(IsDBNull(.Item("CloverSeedBush")), "", .Item("CloverSeedBush"))
            CensusDetails.FlaxLbs = IIf(IsDBNull(.Item("FlaxLbs")), "", .Item("FlaxLbs"))
            CensusDetails.FlaxHemp = IIf(IsDBNull(.Item("FlaxHemp")), "", .Item("FlaxHemp"))
            CensusDetails.Tobacco = IIf(IsDBNull(.Item("Tobacco")), "", .Item("Tobacco"))
            CensusDetails.Grapes = IIf(IsDBNull(.Item("Grapes")), "", .Item("Grapes"))
            CensusDetails.Apples = IIf(IsDBNull(.Item("Apples")), "", .Item("Apples"))
            CensusDetails.Pears = IIf(IsDBNull(.Item("Pears")), "", .Item("Pears"))

            ' Wool, sugar, cider and cloth amounts keep the "" fallback; units are not converted
            ' here.
            CensusDetails.WoolLbs = IIf(IsDBNull(.Item("WoolLbs")), "", .Item("WoolLbs"))
            CensusDetails.MapleSugarLbs = IIf(IsDBNull(.Item("MapleSugarLbs")), "", .Item("MapleSugarLbs"))
            CensusDetails.CiderGal = IIf(IsDBNull(.Item("CiderGal")), "", .Item("CiderGal"))
            CensusDetails.FulledClothYards = IIf(IsDBNull(.Item("FulledClothYards")), "", .Item("FulledClothYards"))
            CensusDetails.LinenYards = IIf(IsDBNull(.Item("LinenYards")), "", .Item("LinenYards"))
            CensusDetails.FlannelYards = IIf(IsDBNull(.Item("FlannelYards")), "", .Item("FlannelYards"))

            ' Livestock counts fall back to "", so a null count stays distinct from a stored zero.
            ' The Killed columns are read separately from the live counts.
            CensusDetails.Bulls = IIf(IsDBNull(.Item("Bulls")), "", .Item("Bulls"))
            CensusDetails.Steers = IIf(IsDBNull(.Item("Steers")), "", .Item("Steers"))
            CensusDetails.Cows = IIf(IsDBNull(.Item("Cows")), "", .Item("Cows"))
            CensusDetails.Horses = IIf(IsDBNull(.Item("Horses")), "", .Item("Horses"))
            CensusDetails.Colts = IIf(IsDBNull(.Item("Colts")), "", .Item("Colts"))
            CensusDetails.Oxen = IIf(IsDBNull(.Item("Oxen")), "", .Item("Oxen"))
            CensusDetails.Cattle = IIf(IsDBNull(.Item("Cattle")), "", .Item("Cattle"))
            CensusDetails.Sheep = IIf(IsDBNull(.Item("Sheep")), "", .Item("Sheep"))
            CensusDetails.Pigs = IIf(IsDBNull(.Item("Pigs")), "", .Item("Pigs"))
            CensusDetails.Hives = IIf(IsDBNull(.Item("Hives")), "", .Item("Hives"))
            CensusDetails.Swine = IIf(IsDBNull(.Item("Swine")), "", .Item("Swine"))
            CensusDetails.SwineKilled = IIf(IsDBNull(.Item("SwineKilled")), "", .Item("SwineKilled"))
            CensusDetails.SheepKilled = IIf(IsDBNull(.Item("SheepKilled")), "", .Item("SheepKilled"))
            CensusDetails.CattleKilled = IIf(IsDBNull(.Item("CattleKilled")), "", .Item("CattleKilled"))

            CensusDetails.ButterLbs = IIf(IsDBNull(.Item("ButterLbs")), "", .Item("ButterLbs"))
            CensusDetails.CheeseLbs = IIf(IsDBNull(.Item("CheeseLbs")), "", .Item("CheeseLbs"))
            CensusDetails.Honey = IIf(IsDBNull(.Item("Honey")), "", .Item("Honey"))

            ' Fur counts follow the same "" rule and are not summed into Other, which is read as
            ' its own column.
            CensusDetails.BeaversSkin = IIf(IsDBNull(.Item("BeaversSkin")), "", .Item("BeaversSkin"))
            CensusDetails.MuskRats = IIf(IsDBNull(.Item("MuskRats")), "", .Item("MuskRats"))
            CensusDetails.Minks = IIf(IsDBNull(.Item("Minks")), "", .Item("Minks"))
            CensusDetails.Otters = IIf(IsDBNull(.Item("Otters")), "", .Item("Otters"))
            CensusDetails.Seals = IIf(IsDBNull(.Item("Seals")), "", .Item("Seals"))
            CensusDetails.Martins = IIf(IsDBNull(.Item("Martins")), "", .Item("Martins"))
            CensusDetails.Foxes = IIf(IsDBNull(.Item("Foxes")), "", .Item("Foxes"))
            CensusDetails.Bears = IIf(IsDBNull(.Item("Bears")), "", .Item("Bears"))
            CensusDetails.Moose = IIf(IsDBNull(.Item("Moose")), "", .Item("Moose"))
            CensusDetails.Other = IIf(IsDBNull(.Item("Other")), "", .Item("Other"))

            CensusDetails.BeefBar = IIf(IsDBNull(.Item("BeefBar")), "", .Item("BeefBar"))
            CensusDetails.PorkBar = IIf(IsDBNull(.Item("PorkBar")), "", .Item("PorkBar"))
            CensusDetails.FishDried = IIf(IsDBNull(.Item("FishDried")), "", .Item("FishDried"))
            CensusDetails.FishSalted = IIf(IsDBNull(.Item("FishSalted")), "", .Item("FishSalted"))
            CensusDetails.FishFresh = IIf(IsDBNull(.Item("FishFresh")), "", .Item("FishFresh"))
            CensusDetails.Carriage = IIf(IsDBNull(.Item("Carriage")), "", .Item("Carriage"))

            ' Ore tonnages are copied as stored, with "" on null.
            CensusDetails.CopperOreTons = IIf(IsDBNull(.Item("CopperOreTons")), "", .Item("CopperOreTons"))
            CensusDetails.IronOreTons = IIf(IsDBNull(.Item("IronOreTons")), "", .Item("IronOreTons"))

            CensusDetails.ProduceOrchads = IIf(IsDBNull(.Item("ProduceOrchads")), "", .Item("ProduceOrchads"))
            CensusDetails.Owner = IIf(IsDBNull(.Item("Owner")), "", .Item("Owner"))

            CensusDetails.Buildings = IIf(IsDBNull(.Item("Buildings")), "", .Item("Buildings"))
            CensusDetails.Families = IIf(IsDBNull(.Item("Families")), "", .Item("Families"))
            CensusDetails.Rooms = IIf(IsDBNull(.Item("Rooms")), "", .Item("Rooms"))

            CensusDetails.Inmates = IIf(IsDBNull(.Item("Inmates")), "", .Item("Inmates"))

            ' The RealEstate and RealEstateOth columns form two parallel sets. Each column is read
            ' on its own with "" on null, and nothing combines the two sets here.
            CensusDetails.RealEstateTotalAcres = IIf(IsDBNull(.Item("RealEstateTotalAcres")), "", .Item("RealEstateTotalAcres"))
            CensusDetails.RealEstateTown = IIf(IsDBNull(.Item("RealEstateTown")), "", .Item("RealEstateTown"))
            CensusDetails.RealEstateHouses = IIf(IsDBNull(.Item("RealEstateHouses")), "", .Item("RealEstateHouses"))
            CensusDetails.RealEstateWarehouses = IIf(IsDBNull(.Item("RealEstateWarehouses")), "", .Item("RealEstateWarehouses"))
            CensusDetails.RealEstateBarns = IIf(IsDBNull(.Item("RealEstateBarns")), "", .Item("RealEstateBarns"))
            CensusDetails.RealEstateSilos = IIf(IsDBNull(.Item("RealEstateSilos")), "", .Item("RealEstateSilos"))
            CensusDetails.RealEstateMan = IIf(IsDBNull(.Item("RealEstateMan")), "", .Item("RealEstateMan"))
            CensusDetails.RealEstateOthTotalAcres = IIf(IsDBNull(.Item("RealEstateOthTotalAcres")), "", .Item("RealEstateOthTotalAcres"))
            CensusDetails.RealEstateOthTown = IIf(IsDBNull(.Item("RealEstateOthTown")), "", .Item("RealEstateOthTown"))
            CensusDetails.RealEstateOthHouses = IIf(IsDBNull(.Item("RealEstateOthHouses")), "", .Item("RealEstateOthHouses"))
            CensusDetails.RealEstateOthWarehouses = IIf(IsDBNull(.Item("RealEstateOthWarehouses")), "", .Item("RealEstateOthWarehouses"))
            CensusDetails.RealEstateOthBarns = IIf(IsDBNull(.Item("RealEstateOthBarns")), "", .Item("RealEstateOthBarns"))
            CensusDetails.RealEstateOthSilos = IIf(IsDBNull(.Item("RealEstateOthSilos")), "", .Item("RealEstateOthSilos"))
            CensusDetails.RealEstateOthMan = IIf(IsDBNull(.Item("RealEstateOthMan")), "", .Item("RealEstateOthMan"))

            CensusDetails.VehiclesCarriages = IIf(IsDBNull(.Item("VehiclesCarriages")), "", .Item("VehiclesCarriages"))
            CensusDetails.VehiclesCars = IIf(IsDBNull(.Item("VehiclesCars")), "", .Item("VehiclesCars"))
            CensusDetails.VehiclesPleasureBoats = IIf(IsDBNull(.Item("VehiclesPleasureBoats")), "", .Item("VehiclesPleasureBoats"))
            CensusDetails.VehiclesPloughs = IIf(IsDBNull(.Item("VehiclesPloughs")), "", .Item("VehiclesPloughs"))
            CensusDetails.VehiclesRaspers = IIf(IsDBNull(.Item("VehiclesRaspers")), "", .Item("VehiclesRaspers"))
            CensusDetails.VehiclesHorseRakes = IIf(IsDBNull(.Item("VehiclesHorseRakes")), "", .Item("VehiclesHorseRakes"))
            CensusDetails.VehiclesTrashMach = IIf(IsDBNull(.Item("VehiclesTrashMach")), "", .Item("VehiclesTrashMach"))
            CensusDetails.VehiclesFanMills = IIf(IsDBNull(.Item("VehiclesFanMills")), "", .Item("VehiclesFanMills"))

            CensusDetails.HousesConstruction = IIf(IsDBNull(.Item("HousesConstruction")), "", .Item("HousesConstruction"))
            CensusDetails.HousesVacant = IIf(IsDBNull(.Item("HousesVacant")), "", .Item("HousesVacant"))
            CensusDetails.HousesInhabited = IIf(IsDBNull(.Item("HousesInhabited")), "", .Item("HousesInhabited"))

            CensusDetails.PlaceOfHabitation = IIf(IsDBNull(.Item("PlaceOfHabitation")), "", .Item("PlaceOfHabitation"))

            ' ChurchReligionID and SunSchoolReligionID fall back to 0 as ID columns, while the
            ' counts between and after them fall back to "".
            CensusDetails.ChurchReligionID = IIf(IsDBNull(.Item("ChurchReligionID")), 0, .Item("ChurchReligionID"))

            CensusDetails.ChurchCom = IIf(IsDBNull(.Item("ChurchCom")), "", .Item("ChurchCom"))
            CensusDetails.ChurchSeats = IIf(IsDBNull(.Item("ChurchSeats")), "", .Item("ChurchSeats"))
            CensusDetails.SunSchoolReligionID = IIf(IsDBNull(.Item("SunSchoolReligionID")), 0, .Item("SunSchoolReligionID"))
            CensusDetails.SunSchoolOffices = IIf(IsDBNull(.Item("SunSchoolOffices")), "", .Item("SunSchoolOffices"))
            CensusDetails.SunSchoolScholars = IIf(IsDBNull(.Item("SunSchoolScholars")), "", .Item("SunSchoolScholars"))
            CensusDetails.PubSchoolRooms = IIf(IsDBNull(.Item("PubSchoolRooms")), "", .Item("PubSchoolRooms"))
            CensusDetails.PubSchoolTeachers = IIf(IsDBNull(.Item("PubSchoolTeachers")), "", .Item("PubSchoolTeachers"))
            CensusDetails.PubSchoolScholars = IIf(IsDBNull(.Item("PubSchoolScholars")), "", .Item("PubSchoolScholars"))

            ' The public school date is split like the record date above: PubSchoolDay and
            ' PubSchoolYear are "" when null, and PubSchoolMonthID is 0.
            CensusDetails.PubSchoolDay = IIf(IsDBNull(.Item("PubSchoolDay")), "", .Item("PubSchoolDay"))
            CensusDetails.PubSchoolMonthID = IIf(IsDBNull(.Item("PubSchoolMonthID")), 0, .Item("PubSchoolMonthID"))
            CensusDetails.PubSchoolYear = IIf(IsDBNull(.Item("PubSchoolYear")), "", .Item("PubSchoolYear"))
            CensusDetails.Reason = IIf(IsDBNull(.Item("Reason")), "", .Item("Reason"))

            ' Timber columns each fall back to "" and are read independently of OtherTimber near
            ' the end of this block.
            CensusDetails.PineWhite = IIf(IsDBNull(.Item("PineWhite")), "", .Item("PineWhite"))
            CensusDetails.PineRed = IIf(IsDBNull(.Item("PineRed")), "", .Item("PineRed"))
            CensusDetails.Oak = IIf(IsDBNull(.Item("Oak")), "", .Item("Oak"))
            CensusDetails.Tamarac = IIf(IsDBNull(.Item("Tamarac")), "", .Item("Tamarac"))
            CensusDetails.Birch = IIf(IsDBNull(.Item("Birch")), "", .Item("Birch"))
            CensusDetails.Elm = IIf(IsDBNull(.Item("Elm")), "", .Item("Elm"))
            CensusDetails.WalnutBlack = IIf(IsDBNull(.Item("WalnutBlack")), "", .Item("WalnutBlack"))
            CensusDetails.WalnutOther = IIf(IsDBNull(.Item("WalnutOther")), "", .Item("WalnutOther"))
            CensusDetails.Hickory = IIf(IsDBNull(.Item("Hickory")), "", .Item("Hickory"))
            CensusDetails.PineLogs = IIf(IsDBNull(.Item("PineLogs")), "", .Item("PineLogs"))
            CensusDetails.SpruceLogs = IIf(IsDBNull(.Item("SpruceLogs")), "", .Item("SpruceLogs"))
            CensusDetails.Spars = IIf(IsDBNull(.Item("Spars")), "", .Item("Spars"))
            CensusDetails.Staves = IIf(IsDBNull(.Item("Staves")), "", .Item("Staves"))
            CensusDetails.LathWood = IIf(IsDBNull(.Item("LathWood")), "", .Item("LathWood"))
            CensusDetails.TanBark = IIf(IsDBNull(.Item("TanBark")), "", .Item("TanBark"))
            CensusDetails.Finewood = IIf(IsDBNull(.Item("Finewood")), "", .Item("Finewood"))

            ' Shares and ownership columns for each vessel kind are read in pairs, each with "" on
            ' null, so one half of a pair can be set without the other.
            CensusDetails.SteamShares = IIf(IsDBNull(.Item("SteamShares")), "", .Item("SteamShares"))
            CensusDetails.SteamOwn = IIf(IsDBNull(.Item("SteamOwn")), "", .Item("SteamOwn"))
            CensusDetails.SailShares = IIf(IsDBNull(.Item("SailShares")), "", .Item("SailShares"))
            CensusDetails.SailOwn = IIf(IsDBNull(.Item("SailOwn")), "", .Item("SailOwn"))
            CensusDetails.BargeShares = IIf(IsDBNull(.Item("BargeShares")), "", .Item("BargeShares"))
            CensusDetails.BargeOwn = IIf(IsDBNull(.Item("BargeOwn")), "", .Item("BargeOwn"))
            CensusDetails.FishVesselAmt = IIf(IsDBNull(.Item("FishVesselAmt")), "", .Item("FishVesselAmt"))
            CensusDetails.FishVesselMen = IIf(IsDBNull(.Item("FishVesselMen")), "", .Item("FishVesselMen"))
            CensusDetails.FishBoatsAmt = IIf(IsDBNull(.Item("FishBoatsAmt")), "", .Item("FishBoatsAmt"))
            CensusDetails.FishBoatsMen = IIf(IsDBNull(.Item("FishBoatsMen")), "", .Item("FishBoatsMen"))
            CensusDetails.Shoremen = IIf(IsDBNull(.Item("Shoremen")), "", .Item("Shoremen"))

            ' Fish catch and oil columns keep the "" fallback, so a null catch is not reported as
            ' zero.
            CensusDetails.Nets = IIf(IsDBNull(.Item("Nets")), "", .Item("Nets"))
            CensusDetails.Weir = IIf(IsDBNull(.Item("Weir")), "", .Item("Weir"))
            CensusDetails.Cod = IIf(IsDBNull(.Item("Cod")), "", .Item("Cod"))
            CensusDetails.Haddock = IIf(IsDBNull(.Item("Haddock")), "", .Item("Haddock"))
            CensusDetails.Sounds = IIf(IsDBNull(.Item("Sounds")), "", .Item("Sounds"))
            CensusDetails.Herrings = IIf(IsDBNull(.Item("Herrings")), "", .Item("Herrings"))
            CensusDetails.GasPareaux = IIf(IsDBNull(.Item("GasPareaux")), "", .Item("GasPareaux"))
            CensusDetails.Mackerel = IIf(IsDBNull(.Item("Mackerel")), "", .Item("Mackerel"))
            CensusDetails.Sardines = IIf(IsDBNull(.Item("Sardines")), "", .Item("Sardines"))
            CensusDetails.Halibut = IIf(IsDBNull(.Item("Halibut")), "", .Item("Halibut"))
            CensusDetails.Salmon = IIf(IsDBNull(.Item("Salmon")), "", .Item("Salmon"))
            CensusDetails.Shad = IIf(IsDBNull(.Item("Shad")), "", .Item("Shad"))
            CensusDetails.Eels = IIf(IsDBNull(.Item("Eels")), "", .Item("Eels"))
            CensusDetails.WhiteFish = IIf(IsDBNull(.Item("WhiteFish")), "", .Item("WhiteFish"))
            CensusDetails.Trout = IIf(IsDBNull(.Item("Trout")), "", .Item("Trout"))
            CensusDetails.OtherFish = IIf(IsDBNull(.Item("OtherFish")), "", .Item("OtherFish"))
            CensusDetails.Roes = IIf(IsDBNull(.Item("Roes")), "", .Item("Roes"))
            CensusDetails.Oysters = IIf(IsDBNull(.Item("Oysters")), "", .Item("Oysters"))
            CensusDetails.CodLiverOil = IIf(IsDBNull(.Item("CodLiverOil")), "", .Item("CodLiverOil"))
            CensusDetails.OtherFishOil = IIf(IsDBNull(.Item("OtherFishOil")), "", .Item("OtherFishOil"))

            ' Mineral columns follow the same rule; none of them is converted to a number here.
            CensusDetails.Gold = IIf(IsDBNull(.Item("Gold")), "", .Item("Gold"))
            CensusDetails.Silver = IIf(IsDBNull(.Item("Silver")), "", .Item("Silver"))
            CensusDetails.Perites = IIf(IsDBNull(.Item("Perites")), "", .Item("Perites"))
            CensusDetails.ManganeseOre = IIf(IsDBNull(.Item("ManganeseOre")), "", .Item("ManganeseOre"))
            CensusDetails.LeadOre = IIf(IsDBNull(.Item("LeadOre")), "", .Item("LeadOre"))
            CensusDetails.Coal = IIf(IsDBNull(.Item("Coal")), "", .Item("Coal"))
            CensusDetails.Peat = IIf(IsDBNull(.Item("Peat")), "", .Item("Peat"))
            CensusDetails.Plumbago = IIf(IsDBNull(.Item("Plumbago")), "", .Item("Plumbago"))
            CensusDetails.Gypsum = IIf(IsDBNull(.Item("Gypsum")), "", .Item("Gypsum"))
            CensusDetails.Phosphate = IIf(IsDBNull(.Item("Phosphate")), "", .Item("Phosphate"))
            CensusDetails.Mica = IIf(IsDBNull(.Item("Mica")), "", .Item("Mica"))
            CensusDetails.CrudePetroleum = IIf(IsDBNull(.Item("CrudePetroleum")), "", .Item("CrudePetroleum"))
            CensusDetails.Salt = IIf(IsDBNull(.Item("Salt")), "", .Item("Salt"))
            CensusDetails.GrainedMarble = IIf(IsDBNull(.Item("GrainedMarble")), "", .Item("GrainedMarble"))
            CensusDetails.BuildingStore = IIf(IsDBNull(.Item("BuildingStore")), "", .Item("BuildingStore"))
            CensusDetails.RoofingSlate = IIf(IsDBNull(.Item("RoofingSlate")), "", .Item("RoofingSlate"))

            ' KindEstab falls back to 0, unlike the capital and month columns after it, which fall
            ' back to "".
            CensusDetails.KindEstab = IIf(IsDBNull(.Item("KindEstab")), 0, .Item("KindEstab"))
            CensusDetails.FixedCapital = IIf(IsDBNull(.Item("FixedCapital")), "", .Item("FixedCapital"))
            CensusDetails.FloatCapital = IIf(IsDBNull(.Item("FloatCapital")), "", .Item("FloatCapital"))
            CensusDetails.MonthOperation = IIf(IsDBNull(.Item("MonthOperation")), "", .Item("MonthOperation"))

            CensusDetails.MaleOver16 = IIf(IsDBNull(.Item("MaleOver16")), "", .Item("MaleOver16"))
            CensusDetails.FemaleOver16 = IIf(IsDBNull(.Item("FemaleOver16")), "", .Item("FemaleOver16"))
            CensusDetails.BoysUnder16 = IIf(IsDBNull(.Item("BoysUnder16")), "", .Item("BoysUnder16"))
            CensusDetails.GirlsUnder16 = IIf(IsDBNull(.Item("GirlsUnder16")), "", .Item("GirlsUnder16"))

            CensusDetails.YearlyWages = IIf(IsDBNull(.Item("YearlyWages")), "", .Item("YearlyWages"))

            ' MovingPowerKind and MovingPowerForce, like the RawKind/RawQty and
            ' ProductsKind/ProductsQty pairs below, are kept as text with "" on null.
            CensusDetails.MovingPowerKind = IIf(IsDBNull(.Item("MovingPowerKind")), "", .Item("MovingPowerKind"))
            CensusDetails.MovingPowerForce = IIf(IsDBNull(.Item("MovingPowerForce")), "", .Item("MovingPowerForce"))

            CensusDetails.RawKind = IIf(IsDBNull(.Item("RawKind")), "", .Item("RawKind"))
            CensusDetails.RawQty = IIf(IsDBNull(.Item("RawQty")), "", .Item("RawQty"))

            CensusDetails.ProductsKind = IIf(IsDBNull(.Item("ProductsKind")), "", .Item("ProductsKind"))
            CensusDetails.ProductsQty = IIf(IsDBNull(.Item("ProductsQty")), "", .Item("ProductsQty"))

            CensusDetails.OtherTimber = IIf(IsDBNull(.Item("OtherTimber")), "", .Item("OtherTimber"))

            ' MCommon.GetDefDate is evaluated on every call here too, because IIf computes both
            ' arguments. A null date comes back as that default date, not Nothing.
            CensusDetails.UpdateDate = IIf(IsDBNull(.Item("UpdateDate")), MCommon.GetDefDate, .Item("UpdateDate"))
            ' UpdatedBy is "" when null, the same as in the first branch.
            CensusDetails.UpdatedBy = IIf(IsDBNull(.Item("UpdatedBy")), "", .Item("UpdatedBy"))

            ' Company is the last column read. A column added to the query reaches the object only
            ' if a line for it is added here, because columns are copied one by one by name.
            CensusDetails.Company = IIf(IsDBNull(.Item("Company")), "", .Item("Company"))
          End With

          ' Returns the CANCensusDetails_A instance typed as Object. Callers must use CensusType
          ' to know which class to cast the result to.
          CANCensusGet = CensusDetails

          ' The DataSet reference is dropped only after every value has been assigned.
          rsCensus = Nothing
        Catch errCensus As Exception
          ' Rethrows the caught exception object, as the first branch does, so failures in either
          ' layout reach the caller the same way.
          Throw errCensus
        End Try
      ' Any CensusType in neither list, such as 50 or 69, lands here.
      Case Else
        ' Returns Nothing without running a query, so callers must check for Nothing; no exception
        ' signals an unsupported type.
        CANCensusGet = Nothing
    End Select

  End Function

#End Region

End Class
