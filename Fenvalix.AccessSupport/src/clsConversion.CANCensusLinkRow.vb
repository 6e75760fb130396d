' Copies one legacy census entry, made of a document row and a person row, into a new row of
' tblPeopleFileLinkCANCensus on an OleDb connection. The census year comes from the document row's
' Extra1 value. That year picks which legacy person columns fill which target columns. Target
' columns a year does not map stay Nothing and are still passed through PR into a single
' concatenated INSERT. Once the INSERT succeeds, the 1852 and 1861 years run a follow-up UPDATE
' that sets a birth marker column on the same ID. The class-level flags mblnPFLEntered and
' mblnPFLColor also change what is written.
Imports System.Data.OleDb
Imports Fenvalix.Common

Partial Public Class clsConversion

#Region "RowAdd"
    ''' <summary>
    ''' Returns False and writes nothing when Extra1 yields an empty year or a year outside the six
    ''' handled cases. Returns True once the INSERT and any follow-up UPDATE have run. The parameter
    ''' i becomes the row's ID and is also the WHERE key of the follow-up UPDATE, so a repeated i
    ''' would set the marker on every row sharing that ID.
    ''' </summary>
    Private Function AddNewRowTo_tblPeopleFileLinkCANCensus(ByVal OldRowD As DataRow,
                                                            ByVal OldRowPFL As DataRow,
                                                            ByVal oNewFenvalixConnect As OleDbConnection,
                                                            ByVal i As Integer) As Boolean
        ' The command borrows the caller's connection and never opens or closes it, so the
        ' connection must already be open when ExecuteNonQuery runs.
        Dim oOleDbCommand As New OleDbCommand
        oOleDbCommand.Connection = oNewFenvalixConnect

        Dim strsql As String
        Dim ID, PersonID, SurnameID, GivenID As Object
        ' Variables set to Nothing are the columns that at least one year leaves unassigned. Sex,
        ' Age, M_S, OccupationID, ReligionID, LineNo, UpdatedBy and DocumentID have no
        ' initialiser, and every handled year assigns them.
        Dim Inhabited As Object = Nothing
        Dim Vessels As Object = Nothing
        Dim DwellingNo As Object = Nothing
        Dim Families As Object = Nothing
        Dim HouseNo As Object = Nothing
        Dim Relation As Object = Nothing
        Dim Colored As Object = Nothing
        Dim Sex As Object
        Dim Age As Object
        Dim BirthMonth As Object = Nothing
        Dim Birth1851 As Object = Nothing
        Dim M_S As Object
        Dim Origin As Object = Nothing
        Dim BornIn1860 As Object = Nothing
        Dim Nationality As Object = Nothing
        Dim MotherTongue As Object = Nothing
        Dim French As Object = Nothing
        Dim English As Object = Nothing
        Dim School As Object = Nothing
        Dim MonthsFactory As Object = Nothing
        Dim Blind As Object = Nothing
        Dim MarriedInYear As Object = Nothing
        Dim OwnMeans As Object = Nothing
        Dim Deaf As Object = Nothing
        Dim Employer As Object = Nothing
        Dim Employees As Object = Nothing
        Dim OwnAcc As Object = Nothing
        Dim YearImmi As Object = Nothing
        Dim YearNat As Object = Nothing
        Dim MonthsHome As Object = Nothing
        Dim Remarks As Object = Nothing
        Dim Infirmities As Object = Nothing
        Dim Earnigs As Object = Nothing
        Dim Extra As Object = Nothing
        Dim OccupationID As Object
        Dim MonthsOther As Object = Nothing
        Dim ReligionID As Object
        Dim LineNo As Object
        Dim UpdatedBy As Object
        ' UpdateDate is a Date, not an Object, so it can never be null; unentered rows get
        ' MCommon.GetDefDate() instead.
        Dim UpdateDate As Date
        Dim DocumentID As Object
        Dim [Day] As Object = Nothing
        Dim Page As Object = Nothing
        Dim [Read] As Object = Nothing
        Dim Write As Object = Nothing
        Dim BirthPlace As Object = Nothing
        Dim CauseOfDeath As Object = Nothing
        Dim AgeAtDeath As Object = Nothing
        Dim MotherBirthPlace As Object = Nothing
        Dim FatherBirthPlace As Object = Nothing
        Dim WorkingAtTrade As Object = Nothing
        Dim DocumentTypeID As Integer
        Dim DeafChk As Object = Nothing
        Dim BlindChk As Object = Nothing
        Dim Unsound As Object = Nothing
        Dim Constraction As Object = Nothing
        Dim Uninhabited As Object = Nothing
        Dim MonthID As Object = Nothing
        Dim [Year] As Object = Nothing
        Dim MosAtSchool As Object = Nothing
        Dim RawMotive As Object = Nothing
        Dim EmployeeChk As Object = Nothing
        Dim NationalityID As Object = Nothing
        'This routine is working, must change when new column lists get done
        If GetYearByExtra1(OldRowD("Extra1")) <> "" Then
            Select Case GetYearByExtra1(OldRowD("Extra1"))
                Case "1852"
                    ID = i
                    ' This branch looks up the document type from the fixed key "frm1851Canada"
                    ' for both year and country, not from this row's Extra1, so every 1852 row
                    ' gets the type stored for that key.
                    DocumentTypeID = GetDocumentTypeID(GetYearByExtra1("frm1851Canada"), GetCountryByExtra1("frm1851Canada"), oNewFenvalixConnect)
                    DocumentID = GetDocumentID(OldRowPFL("PersonalFileID"), oNewFenvalixConnect)
                    PersonID = OldRowPFL("PersonID")
                    SurnameID = OldRowPFL("SurnameID")
                    GivenID = OldRowPFL("GivenID")
                    Page = OldRowPFL("Page")
                    Sex = OldRowPFL("Sex")
                    Age = OldRowPFL("age")
                    ' MonthID stores the month number. BirthMonth keeps the raw name, and the
                    ' INSERT converts it again, so the BirthMonth column also receives a number
                    ' rather than the name.
                    MonthID = GetMonthNumberByName(OldRowPFL("BMonth"))
                    BirthMonth = OldRowPFL("BMonth")
                    BirthPlace = OldRowPFL("BirthPlace")
                    ' The legacy Weeks value fills both MonthsFactory here and AgeAtDeath below.
                    MonthsFactory = OldRowPFL("Weeks")
                    Remarks = OldRowPFL("Remarks")
                    OccupationID = OldRowPFL("OccupationID")
                    CauseOfDeath = OldRowPFL("Health")
                    ReligionID = OldRowPFL("ReligionID")
                    LineNo = OldRowPFL("Line#")
                    ' In this year the legacy Blind column is what fills MarriedInYear.
                    MarriedInYear = OldRowPFL("Blind")
                    M_S = OldRowPFL("M/S/Wd")
                    AgeAtDeath = OldRowPFL("Weeks")
                    ' A row is stamped with today's date and the current user only when the class
                    ' flag mblnPFLEntered is set and this row's Entered value is True. Every other
                    ' combination writes the default date and an empty user name.
                    If mblnPFLEntered Then
                        If OldRowPFL("Entered") = True Then
                            UpdateDate = Now.Date
                            UpdatedBy = MCommon.gstrUserName
                        Else
                            UpdateDate = MCommon.GetDefDate()
                            UpdatedBy = ""
                        End If
                    Else
                        UpdateDate = MCommon.GetDefDate()
                        UpdatedBy = ""
                    End If
                Case "1861"
                    ID = i
                    ' Apart from taking the document type from this row's Extra1, this year maps
                    ' exactly the same columns as 1852.
                    DocumentTypeID = GetDocumentTypeID(GetYearByExtra1(OldRowD("Extra1")), GetCountryByExtra1(OldRowD("Extra1")), oNewFenvalixConnect)
                    DocumentID = GetDocumentID(OldRowPFL("PersonalFileID"), oNewFenvalixConnect)
                    PersonID = OldRowPFL("PersonID")
                    SurnameID = OldRowPFL("SurnameID")
                    GivenID = OldRowPFL("GivenID")
                    Page = OldRowPFL("Page")
                    Sex = OldRowPFL("Sex")
                    Age = OldRowPFL("age")
                    MonthID = GetMonthNumberByName(OldRowPFL("BMonth"))
                    BirthMonth = OldRowPFL("BMonth")
                    BirthPlace = OldRowPFL("BirthPlace")
                    MonthsFactory = OldRowPFL("Weeks")
                    Remarks = OldRowPFL("Remarks")
                    OccupationID = OldRowPFL("OccupationID")
                    CauseOfDeath = OldRowPFL("Health")
                    ReligionID = OldRowPFL("ReligionID")
                    LineNo = OldRowPFL("Line#")
                    MarriedInYear = OldRowPFL("Blind")
                    M_S = OldRowPFL("M/S/Wd")
                    AgeAtDeath = OldRowPFL("Weeks")
                    If mblnPFLEntered Then
                        If OldRowPFL("Entered") = True Then
                            UpdateDate = Now.Date
                            UpdatedBy = MCommon.gstrUserName
                        Else
                            UpdateDate = MCommon.GetDefDate()
                            UpdatedBy = ""
                        End If
                    Else
                        UpdateDate = MCommon.GetDefDate()
                        UpdatedBy = ""
                    End If
                Case "1871"
                    ID = i
                    DocumentTypeID = GetDocumentTypeID(GetYearByExtra1(OldRowD("Extra1")), GetCountryByExtra1(OldRowD("Extra1")), oNewFenvalixConnect)
                    DocumentID = GetDocumentID(OldRowPFL("PersonalFileID"), oNewFenvalixConnect)
                    PersonID = OldRowPFL("PersonID")
                    SurnameID = OldRowPFL("SurnameID")
                    GivenID = OldRowPFL("GivenID")
                    Page = OldRowPFL("Page")
                    Sex = OldRowPFL("Sex")
                    Age = OldRowPFL("age")
                    MonthID = GetMonthNumberByName(OldRowPFL("BMonth"))
                    BirthMonth = OldRowPFL("BMonth")
                    BirthPlace = OldRowPFL("BirthPlace")
                    MonthsFactory = OldRowPFL("Weeks")
                    Remarks = OldRowPFL("Remarks")
                    OccupationID = OldRowPFL("OccupationID")
                    CauseOfDeath = OldRowPFL("Health")
                    ReligionID = OldRowPFL("ReligionID")
                    LineNo = OldRowPFL("Line#")
                    MarriedInYear = OldRowPFL("Blind")
                    M_S = OldRowPFL("M/S/Wd")
                    AgeAtDeath = OldRowPFL("Weeks")
                    ' On top of the 1861 mapping, 1871 reads French from School?, resolves
                    ' NationalityID from the Father text, and takes Inhabited and Families from
                    ' Street# and Family#.
                    French = OldRowPFL("School?")
                    NationalityID = GetNationalityIDByName(OldRowPFL("Father"))
                    Inhabited = OldRowPFL("Street#")
                    Families = OldRowPFL("Family#")
                    If mblnPFLEntered Then
                        If OldRowPFL("Entered") = True Then
                            UpdateDate = Now.Date
                            UpdatedBy = MCommon.gstrUserName
                        Else
                            UpdateDate = MCommon.GetDefDate()
                            UpdatedBy = ""
                        End If
                    Else
                        UpdateDate = MCommon.GetDefDate()
                        UpdatedBy = ""
                    End If
                Case "1881"
                    ID = i
                    DocumentTypeID = GetDocumentTypeID(GetYearByExtra1(OldRowD("Extra1")), GetCountryByExtra1(OldRowD("Extra1")), oNewFenvalixConnect)
                    DocumentID = GetDocumentID(OldRowPFL("PersonalFileID"), oNewFenvalixConnect)
                    PersonID = OldRowPFL("PersonID")
                    SurnameID = OldRowPFL("SurnameID")
                    GivenID = OldRowPFL("GivenID")
                    Page = OldRowPFL("Page")
                    Sex = OldRowPFL("Sex")
                    Age = OldRowPFL("age")
                    MonthID = GetMonthNumberByName(OldRowPFL("BMonth"))
                    BirthMonth = OldRowPFL("BMonth")
                    BirthPlace = OldRowPFL("BirthPlace")
                    MonthsFactory = OldRowPFL("Weeks")
                    Remarks = OldRowPFL("Remarks")
                    OccupationID = OldRowPFL("OccupationID")
                    CauseOfDeath = OldRowPFL("Health")
                    ReligionID = OldRowPFL("ReligionID")
                    LineNo = OldRowPFL("Line#")
                    MarriedInYear = OldRowPFL("Blind")
                    M_S = OldRowPFL("M/S/Wd")
                    AgeAtDeath = OldRowPFL("Weeks")
                    French = OldRowPFL("School?")
                    NationalityID = GetNationalityIDByName(OldRowPFL("Father"))
                    Inhabited = OldRowPFL("Street#")
                    Families = OldRowPFL("Family#")
                    ' 1881 adds three check columns to the 1871 mapping. The legacy Blind value
                    ' therefore lands in both MarriedInYear and BlindChk.
                    DeafChk = OldRowPFL("Deaf")
                    BlindChk = OldRowPFL("Blind")
                    Unsound = OldRowPFL("Idiotic")
                    If mblnPFLEntered Then
                        If OldRowPFL("Entered") = True Then
                            UpdateDate = Now.Date
                            UpdatedBy = MCommon.gstrUserName
                        Else
                            UpdateDate = MCommon.GetDefDate()
                            UpdatedBy = ""
                        End If
                    Else
                        UpdateDate = MCommon.GetDefDate()
                        UpdatedBy = ""
                    End If
                Case "1891"
                    ID = i
                    DocumentTypeID = GetDocumentTypeID(GetYearByExtra1(OldRowD("Extra1")), GetCountryByExtra1(OldRowD("Extra1")), oNewFenvalixConnect)
                    DocumentID = GetDocumentID(OldRowPFL("PersonalFileID"), oNewFenvalixConnect)
                    PersonID = OldRowPFL("PersonID")
                    SurnameID = OldRowPFL("SurnameID")
                    GivenID = OldRowPFL("GivenID")
                    Page = OldRowPFL("Page")
                    Sex = OldRowPFL("Sex")
                    Age = OldRowPFL("age")
                    ' 1891 assigns neither MonthID nor BirthMonth, so both reach the INSERT as
                    ' Nothing.
                    M_S = OldRowPFL("M/S/Wd")
                    BirthPlace = OldRowPFL("BirthPlace")
                    Remarks = OldRowPFL("Remarks")
                    OccupationID = OldRowPFL("OccupationID")
                    ReligionID = OldRowPFL("ReligionID")
                    School = OldRowPFL("School?")
                    English = OldRowPFL("English?")
                    ' In this year Ward#, Dwelling# and Farm# fill Inhabited, Vessels and
                    ' Families, while Street# and Family# move to Constraction and Uninhabited
                    ' further down.
                    Inhabited = OldRowPFL("Ward#")
                    Vessels = OldRowPFL("Dwelling#")
                    Families = OldRowPFL("Farm#")
                    Relation = OldRowPFL("Relationship")
                    FatherBirthPlace = OldRowPFL("Father")
                    MotherBirthPlace = OldRowPFL("Mother")
                    ' English? fills both English and French in this year.
                    French = OldRowPFL("English?")
                    LineNo = OldRowPFL("Line#")
                    Constraction = OldRowPFL("Street#")
                    Uninhabited = OldRowPFL("Family#")
                    If mblnPFLEntered Then
                        If OldRowPFL("Entered") = True Then
                            UpdateDate = Now.Date
                            UpdatedBy = MCommon.gstrUserName
                        Else
                            UpdateDate = MCommon.GetDefDate()
                            UpdatedBy = ""
                        End If
                    Else
                        UpdateDate = MCommon.GetDefDate()
                        UpdatedBy = ""
                    End If
                Case "1901"
                    ID = i
                    DocumentTypeID = GetDocumentTypeID(GetYearByExtra1(OldRowD("Extra1")), GetCountryByExtra1(OldRowD("Extra1")), oNewFenvalixConnect)
                    DocumentID = GetDocumentID(OldRowPFL("PersonalFileID"), oNewFenvalixConnect)
                    PersonID = OldRowPFL("PersonID")
                    SurnameID = OldRowPFL("SurnameID")
                    GivenID = OldRowPFL("GivenID")
                    Page = OldRowPFL("Page")
                    Sex = OldRowPFL("Sex")
                    Age = OldRowPFL("age")
                    MonthID = GetMonthNumberByName(OldRowPFL("BMonth"))
                    M_S = OldRowPFL("M/S/Wd")
                    BirthPlace = OldRowPFL("BirthPlace")
                    Remarks = OldRowPFL("Remarks")
                    OccupationID = OldRowPFL("OccupationID")
                    ReligionID = OldRowPFL("ReligionID")
                    ' 1901 has the widest mapping. Dwelling# fills both Vessels and DwellingNo,
                    ' and the Mother text fills both Nationality and NationalityID. BirthMonth is
                    ' left Nothing even though MonthID is set.
                    Origin = OldRowPFL("Father")
                    MosAtSchool = OldRowPFL("School#")
                    School = OldRowPFL("School?")
                    Deaf = OldRowPFL("Deaf")
                    EmployeeChk = OldRowPFL("Idiotic")
                    Vessels = OldRowPFL("Dwelling#")
                    ' IsValidSizeValue receives the value together with the source row id, source
                    ' column and table, and the target column and table. Whatever it returns is
                    ' what gets stored in Day.
                    [Day] = IsValidSizeValue(OldRowPFL("Day"), OldRowPFL("id"), "Day", OldRowPFL.Table.TableName, "Day", "tblPeopleFileLinkCanCensus")
                    Nationality = OldRowPFL("Mother")
                    Families = OldRowPFL("Family#")
                    Relation = OldRowPFL("Relationship")
                    DwellingNo = OldRowPFL("Dwelling#")
                    ' The If operator only evaluates the chosen branch, so the source table only
                    ' needs a Color column when mblnPFLColor is set; otherwise DBNull is stored.
                    Colored = If(mblnPFLColor, OldRowPFL("Color"), DBNull.Value)
                    NationalityID = GetNationalityIDByName(OldRowPFL("Mother"))
                    MotherTongue = OldRowPFL("Tongue")
                    English = OldRowPFL("English?")
                    [Read] = OldRowPFL("Read")
                    Write = OldRowPFL("Write")
                    ' Several legacy columns are reused here under unrelated target names. For
                    ' example, Outofwork fills French, Blind fills OwnMeans, and Deaf fills both
                    ' Deaf and Employer.
                    WorkingAtTrade = OldRowPFL("E/S/W/OA")
                    French = OldRowPFL("Outofwork")
                    MonthsFactory = OldRowPFL("Weeks")
                    OwnMeans = OldRowPFL("Blind")
                    Employer = OldRowPFL("Deaf")
                    Employees = OldRowPFL("Idiotic")
                    OwnAcc = OldRowPFL("Insane")
                    YearImmi = OldRowPFL("YrImm")
                    YearNat = OldRowPFL("NYear")
                    ' The birth year goes through the same IsValidSizeValue check as Day, this
                    ' time targeting the Year column.
                    [Year] = IsValidSizeValue(OldRowPFL("BYear"), OldRowPFL("id"), "BYear", OldRowPFL.Table.TableName, "Year", "tblPeopleFileLinkCanCensus")
                    MonthsHome = OldRowPFL("InUS")
                    RawMotive = OldRowPFL("Health")
                    Earnigs = OldRowPFL("Real")
                    Extra = OldRowPFL("Pers")
                    MonthsOther = OldRowPFL("Length")
                    LineNo = OldRowPFL("Line#")
                    Constraction = OldRowPFL("Street#")
                    Uninhabited = OldRowPFL("Family#")
                    If mblnPFLEntered Then
                        If OldRowPFL("Entered") = True Then
                            UpdateDate = Now.Date
                            UpdatedBy = MCommon.gstrUserName
                        Else
                            UpdateDate = MCommon.GetDefDate()
                            UpdatedBy = ""
                        End If
                    Else
                        UpdateDate = MCommon.GetDefDate()
                        UpdatedBy = ""
                    End If
                ' A year the lookup returns but this Select does not handle ends the call with
                ' False before any SQL runs.
                Case Else
                    Return False
            End Select
        Else
            Return False
        End If

        ' The INSERT is one concatenated string, so its column list and its value list must stay
        ' in the same order, and a new column needs a matching entry in both. PR is called with
        ' the IsOriginal option for BirthMonth. If that result is "Null", the text Null is
        ' emitted; otherwise the result goes through GetMonthNumberByName. Because IIf evaluates
        ' both branches, GetMonthNumberByName also runs when the result is "Null", so it must
        ' accept that text. Day goes through the IsString option of PR.
        strsql = "INSERT INTO tblPeopleFileLinkCANCensus(ID, PersonID, SurnameID, GivenID, Inhabited, Vessels, DwellingNo, Families, HouseNo, Relation, Colored, Sex, Age, BirthMonth, Birth1851, M_S, Origin, BornIn1860, Nationality, MotherTongue, French, English, School, MonthsFactory, Blind, MarriedInYear, OwnMeans, Deaf, Employer, Employees, OwnAcc, YearImmi, YearNat, MonthsHome, Remarks, Infirmities, Earnigs, Extra, OccupationID, MonthsOther, ReligionID, LineNo, UpdatedBy, UpdateDate, DocumentID, [Day], Page, [Read] , [Write] , BirthPlace, CauseOfDeath, AgeAtDeath, MotherBirthPlace, FatherBirthPlace, WorkingAtTrade, DocumentTypeID, DeafChk, BlindChk, Unsound, Constraction,Uninhabited, MonthID, [Year], MosAtSchool, RawMotive, EmployeeChk, NationalityID) VALUES (" & PR(ID) & ", " & PR(PersonID) & ", " & PR(SurnameID) & ", " & PR(GivenID) & ", " & PR(Inhabited) & ", " & PR(Vessels) & ", " & PR(DwellingNo) & ", " & PR(Families) & ", " & PR(HouseNo) & ", " & PR(Relation) & ", " & PR(Colored) & ", " & PR(Sex) & ", " & PR(Age) & ", " & IIf(PR(BirthMonth, eEnumTypeData.IsOriginal) = "Null", "Null", GetMonthNumberByName(PR(BirthMonth, eEnumTypeData.IsOriginal))) & ", " & PR(Birth1851) & ", " & PR(M_S) & ", " & PR(Origin) & ", " & PR(BornIn1860) & ", " & PR(Nationality) & ", " & PR(MotherTongue) & ", " & PR(French) & ", " & PR(English) & ", " & PR(School) & ", " & PR(MonthsFactory) & ", " & PR(Blind) & ", " & PR(MarriedInYear) & ", " & PR(OwnMeans) & ", " & PR(Deaf) & ", " & PR(Employer) & ", " & PR(Employees) & ", " & PR(OwnAcc) & ", " & PR(YearImmi) & ", " & PR(YearNat) & ", " & PR(MonthsHome) & ", " & PR(Remarks) & ", " & PR(Infirmities) & ", " & PR(Earnigs) & ", " & PR(Extra) & ", " & PR(OccupationID) & ", " & PR(MonthsOther) & ", " & PR(ReligionID) & ", " & PR(LineNo) & ", " & PR(UpdatedBy) & ", " & PR(UpdateDate) & ", " & PR(DocumentID) & ", " & PR([Day], eEnumTypeData.IsString) & ", " & PR(Page) & ", " & PR([Read]) & ", " & PR(Write) & ", " & PR(BirthPlace) & "," & PR(CauseOfDeath) & "," & PR(AgeAtDeath) & ", " & PR(MotherBirthPlace) & "," & PR(FatherBirthPlace) & "," & PR(WorkingAtTrade) & "," & PR(DocumentTypeID) & ", " & PR(DeafChk) & "," & PR(BlindChk) & "," & PR(Unsound) & "," & PR(Constraction) & "," & PR(Uninhabited) & ", " & PR(MonthID) & "," & PR([Year]) & "," & PR(MosAtSchool) & "," & PR(RawMotive) & "," & PR(EmployeeChk) & " ," & PR(NationalityID) & ")"
        oOleDbCommand.CommandText = strsql
        Try
            ' Any failure in the INSERT or in a follow-up UPDATE skips straight to the Catch, so
            ' no marker is set without its row.
            oOleDbCommand.ExecuteNonQuery()

            ' Only 1852 and 1861 get a follow-up UPDATE, because those branches leave Birth1851
            ' and BornIn1860 as Nothing in the INSERT. For example, a 1861 row whose BMonth is
            ' "May" has BornIn1860 set to X, while an empty or null BMonth leaves it as inserted.
            Select Case GetYearByExtra1(OldRowD("Extra1"))
                Case "1852"
                    ' The IsDBNull test comes first and AndAlso short-circuits, so the comparison
                    ' with an empty string never sees DBNull.
                    If IsDBNull(OldRowPFL("BMonth")) = False AndAlso OldRowPFL("BMonth") <> "" Then
                        ' ID holds the integer i, so it is concatenated into the WHERE clause
                        ' without quotes.
                        strsql = "Update tblPeopleFileLinkCANCensus SET Birth1851=""X"" Where ID=" & ID
                        oOleDbCommand.CommandText = strsql
                        oOleDbCommand.ExecuteNonQuery()
                    End If

                Case "1861"
                    If IsDBNull(OldRowPFL("BMonth")) = False AndAlso OldRowPFL("BMonth") <> "" Then
                        strsql = "Update tblPeopleFileLinkCANCensus SET BornIn1860=""X"" Where ID=" & ID
                        oOleDbCommand.CommandText = strsql
                        oOleDbCommand.ExecuteNonQuery()
                    End If
            End Select
        Catch ex As Exception
            ' The original exception is replaced by a new one that keeps only its message,
            ' prefixed with the legacy PersonalFileID so the failing source row can be found. The
            ' original type and stack trace are not carried over.
            Throw New Exception("  [PFL:  PersonalFileID=" & OldRowPFL("PersonalFileID") & "]  " & ex.Message & "")
        Finally
            ' The command is disposed whether the statements succeed or throw, but the shared
            ' connection is left open for the caller.
            oOleDbCommand.Dispose()
        End Try
        ' Reached only when the INSERT and any marker UPDATE have succeeded.
        Return True
    End Function

#End Region

End Class
