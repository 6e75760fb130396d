' Copies one census entry for a person from an older database into the tblPeopleFileLinkUSCensus
' table of a new database over OleDb. The census year is read from the Extra1 column of the source
' document row, and it selects which source columns are read. The years 1790, 1800/1810, 1820,
' 1850 and 1860 each have their own set of columns, and any other year makes the function return
' False without writing anything. The chosen values are gathered into local variables, and each
' one is passed through PR when the INSERT text is built; locals that a year does not fill are
' passed still unassigned. The caller supplies the new row's ID and an open connection, and that
' connection also serves the document and document-type lookups made before the insert.
Imports System.Data.OleDb
Imports Fenvalix.Common.VersionMigration
Imports Fenvalix.Common.conversion

Partial Public Class clsConversion

#Region "Import Occupation methods"

#Region "tblPeopleFileLinkUSCensus"

    ''' <summary>
    ''' OldRowD is the source document row whose Extra1 value yields the census year and country,
    ''' and OldRowPFL is the source person-to-file link row that supplies the census fields. The
    ''' value i becomes the new row's ID. Returns True once the INSERT has executed, and False when
    ''' Extra1 yields a blank or unsupported year, in which case no SQL is built.
    ''' </summary>
    Private Function AddNewRowTo_tblPeopleFileLinkUSCensus(ByVal OldRowD As System.Data.DataRow, ByVal OldRowPFL As System.Data.DataRow _
                        , ByVal oNewFenvalixConnect As OleDbConnection _
                        , ByVal i As Integer _
                        ) As Boolean
        ' Holds the complete INSERT statement, assembled as literal text from the PR-formatted
        ' values below.
        Dim sCmd As String

        Dim oCmd As New OleDbCommand
        Dim DocumentTypeID As Object
        Dim ID As Object
        Dim PersonID As Object
        Dim DocumentID As Object
        Dim SurnameID As Object
        Dim GivenID As Object
        Dim Page As Object
        Dim Line As Object
        Dim Day As Object
        Dim Month As Object
        Dim Year As Object
        ' Unlike the other locals this is typed Date, and every supported year assigns it, so it
        ' is either today's date or GetDefDate().
        Dim DateEntered As Date
        Dim UpdatedBy As Object

        Dim Pers As Object
        Dim Color As Object
        Dim Sex As Object
        Dim Age As Object
        Dim BirthPlace As Object
        Dim School As Object
        Dim Read As Object
        Dim Health As Object
        Dim Real As Object
        Dim Occupation As Object
        Dim Remarks As Object
        Dim Dwelling As Object
        Dim Family As Object

        ' Mmonth keeps the raw source value, and mMatch is a True/False flag derived from whether
        ' that value is present.
        Dim Mmonth As Object
        Dim mMatch As Object

        Dim AllOthers As Object
        Dim Agriculture As Object
        Dim Commerce As Object
        Dim ManTrade As Object
        Dim Slaves As Object
        Dim Males_110 As Object
        Dim Males10_16 As Object
        Dim Males16_26 As Object
        Dim Males26_45 As Object
        Dim Males45 As Object
        Dim Females_110 As Object
        Dim Females10_16 As Object
        Dim Females16_26 As Object
        Dim Females26_45 As Object
        Dim Females45 As Object
        Dim FWMales_10 As Object
        Dim FWMales10_16 As Object
        Dim FWMales16_18 As Object
        Dim FWMales16_26 As Object
        Dim FWMales26_45 As Object
        Dim FWMales45 As Object
        Dim FWFemales_10 As Object
        Dim FWFemales10_16 As Object
        Dim FWFemales16_26 As Object
        Dim FWFemales26_45 As Object
        Dim FWFemales45 As Object
        Dim MSlaves_14 As Object
        Dim MSlaves14_26 As Object
        Dim MSlaves26_45 As Object
        Dim MSlaves45 As Object
        Dim FSlaves_14 As Object
        Dim FSlaves14_26 As Object
        Dim FSlaves26_45 As Object
        Dim FSlaves45 As Object
        Dim FCMales_14 As Object
        Dim FCMales14_26 As Object
        Dim FCMales26_45 As Object
        Dim FCMales45 As Object
        Dim FCFemales_14 As Object
        Dim FCFemales14_26 As Object
        Dim FCFemales26_45 As Object
        Dim FCFemales45 As Object
        ' Males16andOver and MalesUnder16 are filled only for 1790, and ForeignersNotNaturalized
        ' only for 1820; for other years they reach PR unassigned.
        Dim Males16andOver As Object
        Dim Females As Object
        Dim MalesUnder16 As Object
        Dim ForeignersNotNaturalized As Object

        ' The command runs on the new database's connection, the same one passed to GetDocumentID
        ' and GetDocumentTypeID.
        oCmd.Connection = oNewFenvalixConnect


        'currently, does not like a blank notation in Extra1, if there is a character, it will go through
        'this step even if character is space
        If Not Me.GetYearByExtra1(OldRowD("Extra1")) = "" Then
            ' Extra1 is parsed again here and once more for DocumentTypeID, so all three calls
            ' must yield the same year for a given row.
            Select Case Me.GetYearByExtra1(OldRowD("Extra1"))
                Case "1790"
                    ' The new ID comes from the caller's counter, not from the source row; the
                    ' source "id" is used only as an argument to IsValidSizeValue.
                    ID = i
                    ' The new DocumentID is resolved by passing the source PersonalFileID to a
                    ' lookup on the new connection.
                    DocumentID = GetDocumentID(OldRowPFL("PersonalFileID"), oNewFenvalixConnect)
                    PersonID = OldRowPFL("PersonID")
                    SurnameID = OldRowPFL("SurnameID")
                    GivenID = OldRowPFL("GivenID")
                    Page = OldRowPFL("Page")
                    ' Day is the only field routed through IsValidSizeValue, which also receives
                    ' the source row id, the column name and both table names; every other field
                    ' is copied as it stands.
                    Day = IsValidSizeValue(OldRowPFL("Day"), OldRowPFL("id"), "Day", OldRowPFL.Table.TableName, "Day", "tblPeopleFileLinkUSCensus")
                    Month = OldRowPFL("Month")
                    ' The year is fixed by the case label rather than read from the source Year
                    ' column.
                    Year = "1790"
                    Remarks = OldRowPFL("Remarks")
                    ' The 1790 layout reads the Males16 and Under16 source columns and has no
                    ' age-band columns.
                    Males16andOver = OldRowPFL("Males16")
                    Females = OldRowPFL("Females")
                    AllOthers = OldRowPFL("AllOthers")
                    Slaves = OldRowPFL("Slaves")
                    Line = OldRowPFL("Line#")
                    MalesUnder16 = OldRowPFL("Under16")

                    ' A row counts as entered only when mblnPFLEntered is set and the row's
                    ' Entered value is True; it then gets today's date and the current user name.
                    ' In all other cases it gets GetDefDate() and an empty UpdatedBy.
                    If mblnPFLEntered Then
                        If OldRowPFL("Entered") = True Then
                            DateEntered = Now.Date
                            UpdatedBy = MCommon.gstrUserName
                        Else
                            DateEntered = GetDefDate()
                            UpdatedBy = ""
                        End If
                    Else
                        DateEntered = GetDefDate()
                        UpdatedBy = ""
                    End If

                    ' The document type is looked up from the year and country that Extra1
                    ' encodes.
                    DocumentTypeID = GetDocumentTypeID(Me.GetYearByExtra1(OldRowD("Extra1")), GetCountryByExtra1(OldRowD("Extra1")), oNewFenvalixConnect)
                ' 1800 and 1810 share one column layout, so Year is taken from the source row
                ' rather than fixed by the case label.
                Case "1800", "1810"
                    ID = i
                    DocumentID = GetDocumentID(OldRowPFL("PersonalFileID"), oNewFenvalixConnect)
                    PersonID = OldRowPFL("PersonID")
                    SurnameID = OldRowPFL("SurnameID")
                    GivenID = OldRowPFL("GivenID")
                    Page = OldRowPFL("Page")

                    Day = IsValidSizeValue(OldRowPFL("Day"), OldRowPFL("id"), "Day", OldRowPFL.Table.TableName, "Day", "tblPeopleFileLinkUSCensus")

                    Month = OldRowPFL("Month")
                    Year = OldRowPFL("Year")
                    Remarks = OldRowPFL("Remarks")
                    AllOthers = OldRowPFL("AllOthers")
                    Slaves = OldRowPFL("Slaves")
                    ' Source names with hyphens map to locals with underscores, for example the
                    ' Males-10 column goes to Males_110 and then to the Males_Under10 target
                    ' column.
                    Males_110 = OldRowPFL("Males-10")
                    Males10_16 = OldRowPFL("Males10-16")
                    Males16_26 = OldRowPFL("Males16-26")
                    Males45 = OldRowPFL("Males45+")
                    Females_110 = OldRowPFL("Females-10")
                    Females10_16 = OldRowPFL("Females10-16")
                    Females16_26 = OldRowPFL("Females16-26")
                    Females45 = OldRowPFL("Females45+")
                    Females26_45 = OldRowPFL("Females26-45")
                    Males26_45 = OldRowPFL("Males26-45")
                    Line = OldRowPFL("Line#")

                    If mblnPFLEntered Then
                        If OldRowPFL("Entered") = True Then
                            DateEntered = Now.Date
                            UpdatedBy = MCommon.gstrUserName
                        Else
                            DateEntered = GetDefDate()
                            UpdatedBy = ""
                        End If
                    Else
                        DateEntered = GetDefDate()
                        UpdatedBy = ""
                    End If

                    DocumentTypeID = GetDocumentTypeID(Me.GetYearByExtra1(OldRowD("Extra1")), GetCountryByExtra1(OldRowD("Extra1")), oNewFenvalixConnect)
                ' The 1820 layout splits people into free white, slave and free colored groups,
                ' and also carries occupation counts for Agriculture, Commerce and Man&Trade.
                Case "1820"
                    ID = i
                    DocumentID = GetDocumentID(OldRowPFL("PersonalFileID"), oNewFenvalixConnect)
                    PersonID = OldRowPFL("PersonID")
                    SurnameID = OldRowPFL("SurnameID")
                    GivenID = OldRowPFL("GivenID")
                    Page = OldRowPFL("Page")

                    Day = IsValidSizeValue(OldRowPFL("Day"), OldRowPFL("id"), "Day", OldRowPFL.Table.TableName, "Day", "tblPeopleFileLinkUSCensus")

                    Month = OldRowPFL("Month")
                    Year = "1820"
                    Remarks = OldRowPFL("Remarks")
                    Agriculture = OldRowPFL("Agriculture")
                    Commerce = OldRowPFL("Commerce")
                    ManTrade = OldRowPFL("Man&Trade")
                    ' Here the AllOthers source column feeds ForeignersNotNaturalized. The
                    ' AllOthers local stays unassigned in this case, so the AllOther target column
                    ' receives PR of an unassigned value.
                    ForeignersNotNaturalized = OldRowPFL("AllOthers")
                    ' The same Males-10…Females45+ source columns that 1800/1810 read into the
                    ' plain Males/Females locals are read here into the FreeWhite locals, so they
                    ' land in the FreeWhite target columns.
                    FWMales_10 = OldRowPFL("Males-10")
                    FWMales10_16 = OldRowPFL("Males10-16")
                    FWMales16_18 = OldRowPFL("Males16-18")
                    FWMales16_26 = OldRowPFL("Males16-26")
                    FWMales26_45 = OldRowPFL("Males26-45")
                    FWMales45 = OldRowPFL("Males45+")
                    FWFemales_10 = OldRowPFL("Females-10")
                    FWFemales10_16 = OldRowPFL("Females10-16")
                    FWFemales16_26 = OldRowPFL("Females16-26")
                    FWFemales26_45 = OldRowPFL("Females26-45")
                    FWFemales45 = OldRowPFL("Females45+")
                    MSlaves_14 = OldRowPFL("MSlaves-14")
                    MSlaves14_26 = OldRowPFL("MSlaves14-26")
                    MSlaves26_45 = OldRowPFL("MSlaves26-45")
                    MSlaves45 = OldRowPFL("MSlaves45+")
                    FSlaves_14 = OldRowPFL("FSlaves-14")
                    FSlaves14_26 = OldRowPFL("FSlaves14-26")
                    FSlaves26_45 = OldRowPFL("FSlaves26-45")
                    FSlaves45 = OldRowPFL("FSlaves45+")
                    FCMales_14 = OldRowPFL("FCMales-14")
                    FCMales14_26 = OldRowPFL("FCMales14-26")
                    FCMales26_45 = OldRowPFL("FCMales26-45")
                    FCMales45 = OldRowPFL("FCMales45+")
                    FCFemales_14 = OldRowPFL("FCFemales-14")
                    FCFemales14_26 = OldRowPFL("FCFemales14-26")
                    FCFemales26_45 = OldRowPFL("FCFemales26-45")
                    FCFemales45 = OldRowPFL("FCFemales45+")
                    Line = OldRowPFL("Line#")

                    If mblnPFLEntered Then
                        If OldRowPFL("Entered") = True Then
                            DateEntered = Now.Date
                            UpdatedBy = MCommon.gstrUserName
                        Else
                            DateEntered = GetDefDate()
                            UpdatedBy = ""
                        End If
                    Else
                        DateEntered = GetDefDate()
                        UpdatedBy = ""
                    End If

                    DocumentTypeID = GetDocumentTypeID(Me.GetYearByExtra1(OldRowD("Extra1")), GetCountryByExtra1(OldRowD("Extra1")), oNewFenvalixConnect)
                ' 1850 uses a per-person layout with dwelling, family, personal traits and
                ' occupation, instead of household head counts.
                Case "1850"
                    ID = i
                    DocumentID = GetDocumentID(OldRowPFL("PersonalFileID"), oNewFenvalixConnect)
                    PersonID = OldRowPFL("PersonID")
                    SurnameID = OldRowPFL("SurnameID")
                    GivenID = OldRowPFL("GivenID")
                    Page = OldRowPFL("Page")

                    Day = IsValidSizeValue(OldRowPFL("Day"), OldRowPFL("id"), "Day", OldRowPFL.Table.TableName, "Day", "tblPeopleFileLinkUSCensus")

                    Month = OldRowPFL("Month")
                    Year = "1850"
                    Remarks = OldRowPFL("Remarks")
                    ' Dwelling# and Family# are written to the Dw and Fam target columns.
                    Dwelling = OldRowPFL("Dwelling#")
                    Family = OldRowPFL("Family#")
                    ' Color is read only when mblnPFLColor is set; otherwise DBNull is stored and
                    ' the Color column of the source row is never touched.
                    Color = If(mblnPFLColor, OldRowPFL("Color"), System.DBNull.Value)
                    Sex = OldRowPFL("Sex")
                    Age = OldRowPFL("Age")
                    BirthPlace = OldRowPFL("BirthPlace")
                    School = OldRowPFL("School?")
                    ' Read goes to ReadWrite, Health to Status, and Real to RealEstate in the
                    ' target table.
                    Read = OldRowPFL("Read")
                    Health = OldRowPFL("Health")
                    Real = OldRowPFL("Real")
                    Occupation = OldRowPFL("OccupationID")
                    Line = OldRowPFL("Line#")

                    ' Mmonth is written to MarriedWithinYear, and mMatch to Married. Any non-null
                    ' Mmonth, for example "May", gives Married = True, while DBNull gives False.
                    Mmonth = OldRowPFL("Mmonth")
                    mMatch = IIf(IsDBNull(Mmonth), False, True)


                    If mblnPFLEntered Then
                        If OldRowPFL("Entered") = True Then
                            DateEntered = Now.Date
                            UpdatedBy = MCommon.gstrUserName
                        Else
                            DateEntered = GetDefDate()
                            UpdatedBy = ""
                        End If
                    Else
                        DateEntered = GetDefDate()
                        UpdatedBy = ""
                    End If

                    DocumentTypeID = GetDocumentTypeID(Me.GetYearByExtra1(OldRowD("Extra1")), GetCountryByExtra1(OldRowD("Extra1")), oNewFenvalixConnect)

                ' 1860 copies the same fields as 1850 and adds Pers, which goes to the
                ' PersonalEstate column.
                Case "1860"
                    ID = i
                    DocumentID = GetDocumentID(OldRowPFL("PersonalFileID"), oNewFenvalixConnect)
                    PersonID = OldRowPFL("PersonID")
                    SurnameID = OldRowPFL("SurnameID")
                    GivenID = OldRowPFL("GivenID")
                    Page = OldRowPFL("Page")

                    Day = IsValidSizeValue(OldRowPFL("Day"), OldRowPFL("id"), "Day", OldRowPFL.Table.TableName, "Day", "tblPeopleFileLinkUSCensus")

                    Month = OldRowPFL("Month")
                    Year = "1860"
                    Remarks = OldRowPFL("Remarks")
                    Dwelling = OldRowPFL("Dwelling#")
                    Family = OldRowPFL("Family#")
                    Color = If(mblnPFLColor, OldRowPFL("Color"), System.DBNull.Value)
                    Sex = OldRowPFL("Sex")
                    Age = OldRowPFL("Age")
                    BirthPlace = OldRowPFL("BirthPlace")
                    School = OldRowPFL("School?")
                    Read = OldRowPFL("Read")
                    Health = OldRowPFL("Health")
                    Real = OldRowPFL("Real")
                    Occupation = OldRowPFL("OccupationID")
                    Line = OldRowPFL("Line#")

                    Mmonth = OldRowPFL("Mmonth")
                    mMatch = IIf(IsDBNull(Mmonth), False, True)
                    Pers = OldRowPFL("Pers")


                    If mblnPFLEntered Then
                        ' The lowercase "entered" still finds the Entered column, because DataRow
                        ' column lookup by name falls back to a case-insensitive match. The value
                        ' is tested directly rather than compared to True.
                        If OldRowPFL("entered") Then
                            DateEntered = Date.Now.Date
                            UpdatedBy = MCommon.gstrUserName
                        Else
                            DateEntered = GetDefDate()
                            UpdatedBy = ""
                        End If
                    Else
                        DateEntered = GetDefDate()
                        UpdatedBy = ""
                    End If

                    DocumentTypeID = GetDocumentTypeID(Me.GetYearByExtra1(OldRowD("Extra1")), GetCountryByExtra1(OldRowD("Extra1")), oNewFenvalixConnect)
                ' Years with no layout here, such as 1830, 1840 or 1870, return False before any
                ' SQL is built.
                Case Else
                    Return False
            End Select
        Else
            ' A blank year from Extra1 also returns False without inserting.
            Return False
        End If


        ' Values are matched to columns by position only, and the column order does not follow the
        ' order of the locals. For example, FreeWhiteFemales_1016 sits right after Manufactures,
        ' and the 26-45 columns come near the end, so any column added or moved must be mirrored
        ' at the same place in the VALUES list. Month is first rendered with
        ' eEnumTypeData.IsOriginal. If that gives the text "Null", a literal SQL Null is written;
        ' otherwise the text is converted with GetMonthNumberByName.
        sCmd = "INSERT INTO tblPeopleFileLinkUSCensus(" _
                    & "ID, PersonID,DocumentTypeID, SurnameID, DocumentID, GivenID, Page, [Day], [Month], [Year], Remarks, Dw, Fam, Color, Sex, Age, BirthPlace, School, ReadWrite, Status, RealEstate, OccupationID, Line, UpdateDate, UpdatedBy, Males16andOver, Females, AllOther, Slaves, Males_Under10, Males_1016, Males_1626, Males_Over45, Females_Under10, Females_1016, Females_1626, Females_Over45, Agriculture, Commerce, Manufactures, FreeWhiteFemales_1016, FreeWhiteMales_10, FreeWhiteMales_1016, FreeWhiteMales_1618, FreeWhiteMales_1626, FreeWhiteMales_45, FreeWhiteFemales_10, FreeWhiteFemales_1626, FreeWhiteFemales_45, MaleSlaves_Under14, MaleSlaves_1426, MaleSlaves_2645, MaleSlaves_Over45, FemaleSlaves_14, FemaleSlaves_1426, FemaleSlaves_2645, FemaleSlaves_45, FreeColoredMales_Under14, FreeColoredMales_1426, FreeColoredMales_2645, FreeColoredMales_Over45, FreeColoredFemales_14, FreeColoredFemales_1426, FreeColoredFemales_2645, FreeColoredFemales_Over45,MalesUnder16, MarriedWithinYear, PersonalEstate, Females_2645, Males_2645, FreeWhiteMales_2645, FreeWhiteFemales_2645, Married, ForeignersNotNaturalized) VALUES (" _
                    & PR(ID) & ", " _
                    & PR(PersonID) & ", " _
                    & PR(DocumentTypeID) & "," _
                    & PR(SurnameID) & ", " _
                    & PR(DocumentID) & ", " _
                    & PR(GivenID) & ", " _
                    & PR(Page) & ", " _
                    & PR(Day) & ", " _
                    & IIf(PR(Month, eEnumTypeData.IsOriginal) = "Null", "Null", GetMonthNumberByName(PR(Month, eEnumTypeData.IsOriginal))) & ", " _
                    & PR(Year) & ", " _
                    & PR(Remarks) & ", " _
                    & PR(Dwelling) & ", " _
                    & PR(Family) & ", " _
                    & PR(Color) & ", " _
                    & PR(Sex) & ", " _
                    & PR(Age) & ", " _
                    & PR(BirthPlace) & ", " _
                    & PR(School) & ", " _
                    & PR(Read) & ", " _
                    & PR(Health) & ", " _
                    & PR(Real) & ", " _
                    & PR(Occupation) & ", " _
                    & PR(Line) & ", " _
                    & PR(DateEntered) & ", " _
                    & PR(UpdatedBy) & "," _
                    & PR(Males16andOver) & ", " _
                    & PR(Females) & ", " _
                    & PR(AllOthers) & ", " _
                    & PR(Slaves) & ", " _
                    & PR(Males_110) & ", " _
                    & PR(Males10_16) & ", " _
                    & PR(Males16_26) & ", " _
                    & PR(Males45) & ", " _
                    & PR(Females_110) & ", " _
                    & PR(Females10_16) & ", " _
                    & PR(Females16_26) & "," _
                    & PR(Females45) & ", " _
                    & PR(Agriculture) & ", " _
                    & PR(Commerce) & ", " _
                    & PR(ManTrade) & ", " _
                    & PR(FWFemales10_16) & ", " _
                    & PR(FWMales_10) & ", " _
                    & PR(FWMales10_16) & ", " _
                    & PR(FWMales16_18) & ", " _
                    & PR(FWMales16_26) & ", " _
                    & PR(FWMales45) & ", " _
                    & PR(FWFemales_10) & ", " _
                    & PR(FWFemales16_26) & ", " _
                    & PR(FWFemales45) & ", " _
                    & PR(MSlaves_14) & ", " _
                    & PR(MSlaves14_26) & ", " _
                    & PR(MSlaves26_45) & ", " _
                    & PR(MSlaves45) & ", " _
                    & PR(FSlaves_14) & ", " _
                    & PR(FSlaves14_26) & ", " _
                    & PR(FSlaves26_45) & ", " _
                    & PR(FSlaves45) & ", " _
                    & PR(FCMales_14) & ", " _
                    & PR(FCMales14_26) & ", " _
                    & PR(FCMales26_45) & ", " _
                    & PR(FCMales45) & ", " _
                    & PR(FCFemales_14) & ", " _
                    & PR(FCFemales14_26) & ", " _
                    & PR(FCFemales26_45) & ", " _
                    & PR(FCFemales45) & "," _
                    & PR(MalesUnder16) & "," _
                    & PR(Mmonth) & "," _
                    & PR(Pers) & ", " _
                    & PR(Females26_45) & "," _
                    & PR(Males26_45) & "," _
                    & PR(FWMales26_45) & "," _
                    & PR(FWFemales26_45) & "," _
                    & PR(mMatch) & "," _
                    & PR(ForeignersNotNaturalized) & ")"


        ' Each call inserts at most one row, on whichever connection (and any transaction state)
        ' the caller opened.
        oCmd.CommandText = sCmd
        Try
            oCmd.ExecuteNonQuery()
        Catch ex As OleDbException
            ' A provider error is rethrown as a plain Exception whose message starts with the
            ' source PersonalFileID, so the caller can tell which row failed. Exceptions of other
            ' types pass through unwrapped.
            Throw New Exception("  [PFL: " & " PersonalFileID=" & OldRowPFL("PersonalFileID") & "]  " & ex.Message & "")
        Finally
            ' The command is disposed here whether ExecuteNonQuery succeeds or throws.
            oCmd.Dispose()
        End Try
        ' This point is reached only after ExecuteNonQuery completes without an exception.
        Return True

    End Function

#End Region


#End Region


End Class
