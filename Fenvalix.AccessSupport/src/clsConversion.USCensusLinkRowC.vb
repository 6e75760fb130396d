' Copies one person-to-census link row from the old database into the new table
' tblPeopleFileLinkUSCensus_C, choosing which source columns to copy by the census year. The year
' comes from the document row's Extra1 value through GetYearByExtra1, and each year branch fills
' only the local variables that its census form has. Any variable a branch does not set stays
' Nothing and is still written to its column. After the branch, the document type is looked up
' from year and country, an INSERT is built with PR formatting each value, and the statement runs
' on the caller's connection. The class flags mblnPFLColor and mblnPFLEntered and the user name
' gstrUserName shape what is written.
Imports DevExpress.Mvvm.Native
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Imports Fenvalix.Common

Partial Public Class clsConversion

#Region "Private Functions"

#Region "1800"

#Region "tblPeopleFileLinkUSCensus"

    ''' <summary>
    ''' OldRowD is the document row whose Extra1 holds the year and country; OldRowPFL is the old
    ''' link row whose columns are copied; i becomes the new row's ID. The method returns True once
    ''' the INSERT has run, or False with nothing written when the year is empty or not one of the
    ''' listed values. A failed insert is raised again as an exception rather than returned as
    ''' False.
    ''' </summary>
    Private Function AddNewRowTo_tblPeopleFileLinkUSCensus_C(ByVal OldRowD As DataRow _
            , ByVal OldRowPFL As DataRow _
            , ByVal oNewFenvalixConnect As OleDb.OleDbConnection _
            , ByVal i As Integer _
            ) As Boolean

        ' A new command is made on the caller's connection for each call. After an insert has been
        ' attempted it is disposed in the Finally block; the connection is not closed here and
        ' stays with the caller.
        Dim oNewFenvalixCommand As New OleDb.OleDbCommand

        oNewFenvalixCommand.Connection = oNewFenvalixConnect
        ' Object locals start as Nothing even without an initializer, so these variables and the
        ' ones below all begin empty. Only the branch chosen by the year assigns values, and the
        ' INSERT still sends every one of them through PR.
        Dim _ID As Object
        Dim _documentTypeID As Object
        Dim _PersonID As Object
        Dim _SurnameID As Object
        Dim _documentID As Object
        Dim _GivenID As Object
        Dim _Page As Object
        Dim _Day As Object
        Dim _Month As Object
        Dim _Year As Object
        Dim _Commentary As Object
        Dim _StreetID As Object
        Dim _DwellingNum As Object
        Dim _familyNum As Object
        Dim _House As Object
        Dim _Relationship As Object
        ' The variables from here on hold columns that only some census years carry. Each Case
        ' fills its own subset, and the shared INSERT writes all of them whether they were set or
        ' not.
        Dim _Color As Object = Nothing
        Dim _Sex As Object = Nothing
        Dim _Age As Object = Nothing
        Dim _BirthMonth As Object = Nothing
        Dim _MarriageYear As Object = Nothing
        Dim _WidowYear As Object = Nothing
        Dim _FatherPlace As Object = Nothing
        Dim _MotherPlace As Object = Nothing
        Dim _School As Object = Nothing
        Dim _NumMonths As Object = Nothing
        Dim _Blind As Object = Nothing
        Dim _DeafOrDumb As Object = Nothing
        Dim _Disability As Object = Nothing
        Dim _OccupationId As Object = Nothing
        Dim _Line As Object = Nothing
        Dim _Rank As Object = Nothing
        Dim _CompanyName As Object = Nothing
        Dim _Regiment As Object = Nothing
        Dim _EnlistmentDate As Object = Nothing
        Dim _DischargeDate As Object = Nothing
        Dim _ServiceLength As Object = Nothing
        Dim _EnlistAddress As Object = Nothing
        Dim _Military As Object = Nothing
        Dim _Vessel As Object = Nothing
        Dim _Year1 As Object = Nothing
        Dim _MartialStatus As Object = Nothing
        Dim _BirthPlace As Object = Nothing
        Dim _English As Object = Nothing
        Dim _Schools As Object = Nothing
        Dim _Read As Object = Nothing
        Dim _Write As Object = Nothing
        Dim _Weeks As Object = Nothing
        Dim _ChildrenBorn As Object = Nothing
        Dim _Children As Object = Nothing
        Dim _YearImmigranted As Object = Nothing
        Dim _Naturalization As Object = Nothing
        Dim _YearUS As Object = Nothing
        Dim _OA As Object = Nothing
        Dim _OutWork As Object = Nothing
        Dim _Veteran As Object = Nothing
        Dim _Industry As Object = Nothing
        Dim _Language As Object = Nothing
        Dim _War As Object = Nothing
        Dim _Value1 As Object = Nothing
        Dim _Farm As Object = Nothing
        Dim _MotherTongue As Object = Nothing
        Dim _FatherTongue As Object = Nothing
        Dim _Radio As Object = Nothing
        Dim _Houses As Object = Nothing
        Dim _Relatinship As Object = Nothing
        Dim _Wd As Object = Nothing
        Dim _Monthes As Object = Nothing
        Dim _Sick As Object = Nothing
        Dim _Idiotik As Object = Nothing
        Dim _Insane As Object = Nothing
        Dim _Disabled As Object = Nothing
        Dim _Ages As Object = Nothing
        Dim _Nat As Object = Nothing
        Dim _FM As Object = Nothing
        Dim _Work As Object = Nothing
        Dim _VeteranB As Object = Nothing
        Dim _Shedule As Object = Nothing
        Dim _FarmB As Object = Nothing


        ' lDate and sName become the UpdateDate and UpdatedBy columns. Every branch sets both
        ' before the INSERT is built.
        Dim lDate As Date
        Dim sName As Object

        ' An empty year ends the conversion at once with False. Any other year that is not listed
        ' below reaches Case Else and gives the same result, so an unrecognised document type is
        ' skipped without an insert.
        If GetYearByExtra1(OldRowD("Extra1")) = String.Empty Then
            Return False
        End If

        ' The year string picks the branch. "EVERY" shares the 1900 branch, so those rows read
        ' their year from the row itself instead of a fixed value.
        Select Case GetYearByExtra1(OldRowD("Extra1"))
            Case "1880"

                ' The new ID is whatever the caller passes in; this method does not check whether
                ' it is already used in the target table.
                _ID = i
                ' The old PersonalFileID is turned into the new document ID by a lookup over the
                ' same connection that later runs the insert.
                _documentID = GetDocumentID(OldRowPFL("PersonalFileID"), oNewFenvalixConnect)
                _PersonID = OldRowPFL("PersonID")
                _SurnameID = OldRowPFL("SurnameID")
                _GivenID = OldRowPFL("GivenID")
                _Page = OldRowPFL("Page")
                ' Day is the only field sent through IsValidSizeValue instead of being copied
                ' directly. The row id, the source table name and the target table name go with
                ' it.
                _Day = IsValidSizeValue(OldRowPFL("Day"), OldRowPFL("id"), "Day", OldRowPFL.Table.TableName, "Day", "tblPeopleFileLinkUSCensus_C")
                _Month = OldRowPFL("Month")
                ' In 1880 the year is written as a fixed "1880" rather than read from the row. The
                ' other fixed-year branches do the same, and only the 1900/EVERY branch reads the
                ' Year column.
                _Year = "1880"
                _Commentary = OldRowPFL("Remarks")
                _StreetID = OldRowPFL("streetid")
                _DwellingNum = OldRowPFL("Dwelling#")
                _familyNum = OldRowPFL("Family#")
                _House = OldRowPFL("Street#")
                ' In this branch the Relationship column is copied only into _Relatinship, which
                ' feeds the Relatinship column. _Relationship stays Nothing, so the Relationship
                ' column receives PR of Nothing.
                _Relatinship = OldRowPFL("Relationship")
                ' When mblnPFLColor is False the Color column is not read at all, and DBNull.Value
                ' is written in its place. The same test appears in every branch that carries
                ' Color.
                _Color = If(mblnPFLColor, OldRowPFL("Color"), DBNull.Value)
                _Sex = OldRowPFL("Sex")
                _Age = OldRowPFL("Age")
                _BirthMonth = OldRowPFL("Bmonth")
                _MarriageYear = OldRowPFL("Mmonth")
                _Wd = OldRowPFL("M/S/Wd")
                _FatherPlace = OldRowPFL("Father")
                _Monthes = OldRowPFL("Weeks")
                _Blind = OldRowPFL("Blind")
                _DeafOrDumb = OldRowPFL("Deaf")
                _Disability = OldRowPFL("Disability")
                _OccupationId = OldRowPFL("OccupationID")
                _Line = OldRowPFL("Line#")
                _Sick = OldRowPFL("Health")
                _MotherPlace = OldRowPFL("Mother")
                _Idiotik = OldRowPFL("Idiotic")
                _Insane = OldRowPFL("Insane")
                _Disabled = OldRowPFL("Disabled")
                _School = OldRowPFL("School?")
                _Read = OldRowPFL("Read")
                _Write = OldRowPFL("Write")
                _BirthPlace = OldRowPFL("BirthPlace")

                ' A row gets today's date and the current user's name only when mblnPFLEntered is
                ' set and the row's Entered value is True. Otherwise GetDefDate supplies the date
                ' and the name is an empty string. This block is repeated unchanged in every
                ' branch.
                If mblnPFLEntered Then
                    If OldRowPFL("Entered") = True Then
                        lDate = Now.Date
                        sName = gstrUserName
                    Else
                        lDate = GetDefDate()
                        sName = ""
                    End If
                Else
                    lDate = GetDefDate()
                    sName = ""
                End If

            ' The 1890 branch fills the identity and location fields plus the veterans' service
            ' fields. It does not set Color, Sex, Age, Relationship or the place-of-birth fields,
            ' so those columns get PR of Nothing.
            Case "1890"
                _ID = i
                _documentID = GetDocumentID(OldRowPFL("PersonalFileID"), oNewFenvalixConnect)
                _PersonID = OldRowPFL("PersonID")
                _SurnameID = OldRowPFL("SurnameID")
                _GivenID = OldRowPFL("GivenID")
                _Page = OldRowPFL("Page")
                _Day = IsValidSizeValue(OldRowPFL("Day"), OldRowPFL("id"), "Day", OldRowPFL.Table.TableName, "Day", "tblPeopleFileLinkUSCensus_C")
                _Month = OldRowPFL("Month")
                _Year = "1890"
                _Commentary = OldRowPFL("Remarks")
                _StreetID = OldRowPFL("streetid")
                _DwellingNum = OldRowPFL("Dwelling#")
                _familyNum = OldRowPFL("Family#")
                _House = OldRowPFL("Street#")
                _Disability = OldRowPFL("Disability")
                ' Veteran'sWidow feeds _WidowYear, which is written to the Widow column. This
                ' branch is the only one that sets it.
                _WidowYear = OldRowPFL("Veteran'sWidow")
                _Rank = OldRowPFL("Rank")
                _CompanyName = OldRowPFL("Company")
                ' Reg/Vess, DateEnlist, DateDischarge and Length map to the Regiment, Enlisment,
                ' Discharge and Length columns, in the same order as in the INSERT.
                _Regiment = OldRowPFL("Reg/Vess")
                _EnlistmentDate = OldRowPFL("DateEnlist")
                _DischargeDate = OldRowPFL("DateDischarge")
                _ServiceLength = OldRowPFL("Length")
                _Line = OldRowPFL("Line#")

                If mblnPFLEntered Then
                    If OldRowPFL("Entered") = True Then
                        lDate = Now.Date
                        sName = gstrUserName
                    Else
                        lDate = GetDefDate()
                        sName = ""
                    End If
                Else
                    lDate = GetDefDate()
                    sName = ""
                End If

            ' This branch covers both "1900" and "EVERY", so any change here affects both kinds of
            ' row.
            Case "1900", "EVERY"
                _ID = i
                _PersonID = OldRowPFL("PersonID")
                _SurnameID = OldRowPFL("SurnameID")
                _documentID = GetDocumentID(OldRowPFL("PersonalFileID"), oNewFenvalixConnect)
                _GivenID = OldRowPFL("GivenID")
                _Page = OldRowPFL("Page")
                _Day = IsValidSizeValue(OldRowPFL("Day"), OldRowPFL("id"), "Day", OldRowPFL.Table.TableName, "Day", "tblPeopleFileLinkUSCensus_C")
                _Month = OldRowPFL("Month")
                ' Unlike the other branches, the year comes from the row's Year column. An EVERY
                ' row is therefore stored with its own recorded year.
                _Year = OldRowPFL("Year")
                _Commentary = OldRowPFL("Remarks")
                _StreetID = OldRowPFL("StreetID")
                _DwellingNum = OldRowPFL("Dwelling#")
                _familyNum = OldRowPFL("family#")
                _House = OldRowPFL("Street#")
                _Relationship = OldRowPFL("Relationship")
                ' O/R, M/F and F/H go into the ORS, MF and FH columns through _EnlistAddress,
                ' _Military and _Vessel. The 1910 branch uses the same mapping, while 1920 fills
                ' only ORS and MF and 1930 only ORS.
                _EnlistAddress = OldRowPFL("O/R")
                _Military = OldRowPFL("M/F")
                _Vessel = OldRowPFL("F/H")
                _Color = If(mblnPFLColor, OldRowPFL("Color"), DBNull.Value)
                _Farm = OldRowPFL("Farm#")
                _Sex = OldRowPFL("Sex")
                _Age = OldRowPFL("Age")
                _BirthMonth = OldRowPFL("Bmonth")
                ' Byear fills _Year1, which is written to the Years column. In 1920 the same slot
                ' receives Nyear instead.
                _Year1 = OldRowPFL("Byear")
                _MarriageYear = OldRowPFL("Myear")
                _MartialStatus = OldRowPFL("M/S/Wd")
                _BirthPlace = OldRowPFL("BirthPlace")
                _FatherPlace = OldRowPFL("Father")
                _MotherPlace = OldRowPFL("Mother")
                _English = OldRowPFL("English?")
                _Schools = OldRowPFL("School#")
                _Read = OldRowPFL("Read")
                _Write = OldRowPFL("Write")
                _Weeks = OldRowPFL("Weeks")
                ' #B and #L hold the counts of children born and living, and they are written to
                ' ChildrenBorn and Children.
                _ChildrenBorn = OldRowPFL("#B")
                _Children = OldRowPFL("#L")
                _YearImmigranted = OldRowPFL("YrImm")
                _Naturalization = OldRowPFL("Nat")
                _YearUS = OldRowPFL("InUS")
                _OccupationId = OldRowPFL("OccupationID")
                _Line = OldRowPFL("Line#")
                ' Several source columns are copied twice in this branch: Relationship goes to
                ' both Relationship and Relatinship, M/S/Wd to both MartialStatus and Wd, Weeks to
                ' both Weeks and Monthes, and Age to both Age and Ages.
                _Relatinship = OldRowPFL("Relationship")
                _Wd = OldRowPFL("M/S/Wd")
                _Monthes = OldRowPFL("Weeks")
                _Ages = OldRowPFL("Age")

                If mblnPFLEntered Then
                    If OldRowPFL("Entered") = True Then
                        lDate = Now.Date
                        sName = gstrUserName
                    Else
                        lDate = GetDefDate()
                        sName = ""
                    End If
                Else
                    lDate = GetDefDate()
                    sName = ""
                End If

            ' The 1910 branch adds language, employment, survivor and industry fields on top of
            ' the 1900 set. It drops the birth month and year and the years-in-US value.
            Case "1910"
                _ID = i
                _PersonID = OldRowPFL("PersonID")
                _SurnameID = OldRowPFL("SurnameID")
                _documentID = GetDocumentID(OldRowPFL("PersonalFileID"), oNewFenvalixConnect)
                _GivenID = OldRowPFL("GivenID")
                _Page = OldRowPFL("Page")
                _Day = IsValidSizeValue(OldRowPFL("Day"), OldRowPFL("id"), "Day", OldRowPFL.Table.TableName, "Day", "tblPeopleFileLinkUSCensus_C")
                _Month = OldRowPFL("Month")
                _Year = "1910"
                _Commentary = OldRowPFL("Remarks")
                _StreetID = OldRowPFL("StreetID")
                _DwellingNum = OldRowPFL("Dwelling#")
                _familyNum = OldRowPFL("family#")
                _House = OldRowPFL("Street#")
                _Relationship = OldRowPFL("Relationship")
                _EnlistAddress = OldRowPFL("O/R")
                _Military = OldRowPFL("M/F")
                _Vessel = OldRowPFL("F/H")
                _Color = If(mblnPFLColor, OldRowPFL("Color"), DBNull.Value)
                _Farm = OldRowPFL("Farm#")
                _Sex = OldRowPFL("Sex")
                _Age = OldRowPFL("Age")
                _MarriageYear = OldRowPFL("Myear")
                _MartialStatus = OldRowPFL("M/S/Wd")
                _BirthPlace = OldRowPFL("BirthPlace")
                _FatherPlace = OldRowPFL("Father")
                _MotherPlace = OldRowPFL("Mother")
                ' Tongue is written to the bracketed Language column. The 1920 and 1930 branches
                ' use the same mapping.
                _Language = OldRowPFL("Tongue")
                _School = OldRowPFL("School?")
                _Read = OldRowPFL("Read")
                _Write = OldRowPFL("Write")
                _OA = OldRowPFL("E/S/W/OA")
                _OutWork = OldRowPFL("OutOfWork")
                _Weeks = OldRowPFL("Weeks")
                ' In 1910 Survivor goes to the Veteran column, while the 1930 branch sends the
                ' same source column to War instead.
                _Veteran = OldRowPFL("Survivor")
                _Blind = OldRowPFL("Blind")
                _DeafOrDumb = OldRowPFL("Deaf")
                _ChildrenBorn = OldRowPFL("#B")
                _Children = OldRowPFL("#L")
                _YearImmigranted = OldRowPFL("YrImm")
                _Naturalization = OldRowPFL("Nat")
                _OccupationId = OldRowPFL("OccupationID")
                _Industry = OldRowPFL("Industry")
                _Line = OldRowPFL("Line#")
                _Relatinship = OldRowPFL("Relationship")
                _Wd = OldRowPFL("M/S/Wd")
                ' Nat and M/F are each copied a second time, into the Nat and FM columns. The 1920
                ' branch does the same.
                _Nat = OldRowPFL("Nat")
                _FM = OldRowPFL("M/F")

                If mblnPFLEntered Then
                    If OldRowPFL("Entered") = True Then
                        lDate = Now.Date
                        sName = gstrUserName
                    Else
                        lDate = GetDefDate()
                        sName = ""
                    End If
                Else
                    lDate = GetDefDate()
                    sName = ""
                End If

            ' The 1920 branch adds the mother's and father's tongue and the naturalisation year.
            ' It has no F/H, Weeks or OutOfWork fields.
            Case "1920"
                _ID = i
                _PersonID = OldRowPFL("PersonID")
                _SurnameID = OldRowPFL("SurnameID")
                _documentID = GetDocumentID(OldRowPFL("PersonalFileID"), oNewFenvalixConnect)
                _GivenID = OldRowPFL("GivenID")
                _StreetID = OldRowPFL("StreetID")
                _Page = OldRowPFL("Page")
                _Day = IsValidSizeValue(OldRowPFL("Day"), OldRowPFL("id"), "Day", OldRowPFL.Table.TableName, "Day", "tblPeopleFileLinkUSCensus_C")
                _Month = OldRowPFL("Month")
                _Year = "1920"
                _Commentary = OldRowPFL("Remarks")
                _DwellingNum = OldRowPFL("Dwelling#")
                _familyNum = OldRowPFL("family#")
                _House = OldRowPFL("Street#")
                _Relationship = OldRowPFL("Relationship")
                _EnlistAddress = OldRowPFL("O/R")
                _Military = OldRowPFL("M/F")
                _Color = If(mblnPFLColor, OldRowPFL("Color"), DBNull.Value)
                _Farm = OldRowPFL("Farm#")
                _Sex = OldRowPFL("Sex")
                _Age = OldRowPFL("Age")
                _MartialStatus = OldRowPFL("M/S/Wd")
                _BirthPlace = OldRowPFL("BirthPlace")
                _FatherPlace = OldRowPFL("Father")
                _MotherPlace = OldRowPFL("Mother")
                _Language = OldRowPFL("Tongue")
                ' MTongue and FTongue fill MotherTongue and FatherTongue. This is the only branch
                ' that sets them.
                _MotherTongue = OldRowPFL("MTongue")
                _FatherTongue = OldRowPFL("FTongue")
                _English = OldRowPFL("English?")
                _School = OldRowPFL("School?")
                _Read = OldRowPFL("Read")
                _Write = OldRowPFL("Write")
                _OA = OldRowPFL("E/S/W/OA")
                _YearImmigranted = OldRowPFL("YrImm")
                _Naturalization = OldRowPFL("Nat")
                ' The naturalisation year Nyear shares the Years column that 1900 uses for the
                ' birth year, so that column's meaning depends on the Year stored beside it.
                _Year1 = OldRowPFL("Nyear")
                _OccupationId = OldRowPFL("OccupationID")
                _Industry = OldRowPFL("Industry")
                _Line = OldRowPFL("Line#")
                _Nat = OldRowPFL("Nat")
                _FM = OldRowPFL("M/F")

                If mblnPFLEntered Then
                    If OldRowPFL("Entered") = True Then
                        lDate = Now.Date
                        sName = gstrUserName
                    Else
                        lDate = GetDefDate()
                        sName = ""
                    End If
                Else
                    lDate = GetDefDate()
                    sName = ""
                End If

            ' The 1930 branch adds the Real value, Rank and the second copies written to Work,
            ' VeteranB, Shedule and FarmB.
            Case "1930"
                _ID = i
                _PersonID = OldRowPFL("PersonID")
                _SurnameID = OldRowPFL("SurnameID")
                _documentID = GetDocumentID(OldRowPFL("PersonalFileID"), oNewFenvalixConnect)
                _GivenID = OldRowPFL("GivenID")
                _Page = OldRowPFL("Page")
                _Day = IsValidSizeValue(OldRowPFL("Day"), OldRowPFL("id"), "Day", OldRowPFL.Table.TableName, "Day", "tblPeopleFileLinkUSCensus_C")
                _Month = OldRowPFL("Month")
                _Year = "1930"
                _Commentary = OldRowPFL("Remarks")
                _StreetID = OldRowPFL("StreetID")
                _DwellingNum = OldRowPFL("Dwelling#")
                _familyNum = OldRowPFL("family#")
                _House = OldRowPFL("Street#")
                _Relationship = OldRowPFL("Relationship")
                _EnlistAddress = OldRowPFL("O/R")
                _Color = If(mblnPFLColor, OldRowPFL("Color"), DBNull.Value)
                _Farm = OldRowPFL("Farm#")
                _Sex = OldRowPFL("Sex")
                _Age = OldRowPFL("Age")
                _MarriageYear = OldRowPFL("Myear")
                _MartialStatus = OldRowPFL("M/S/Wd")
                _BirthPlace = OldRowPFL("BirthPlace")
                _FatherPlace = OldRowPFL("Father")
                _MotherPlace = OldRowPFL("Mother")
                _Language = OldRowPFL("Tongue")
                _English = OldRowPFL("English?")
                _School = OldRowPFL("School?")
                _Read = OldRowPFL("Read")
                _Write = OldRowPFL("Write")
                _OA = OldRowPFL("E/S/W/OA")
                _OutWork = OldRowPFL("OutOfWork")
                _Weeks = OldRowPFL("Weeks")
                _War = OldRowPFL("Survivor")
                _Disability = OldRowPFL("Disabled")
                _YearImmigranted = OldRowPFL("YrImm")
                _Naturalization = OldRowPFL("Nat")
                ' Real is written to the Value1 column, and Rank on the next lines is written to
                ' the Radio column.
                _Value1 = OldRowPFL("Real")
                _OccupationId = OldRowPFL("OccupationID")
                _Industry = OldRowPFL("Industry")
                _Radio = OldRowPFL("Rank")
                _Line = OldRowPFL("Line#")
                _Relatinship = OldRowPFL("Relationship")
                _Wd = OldRowPFL("M/S/Wd")
                _Nat = OldRowPFL("Nat")
                ' Outofwork, Disabled, Weeks and Write are each copied a second time, into Work,
                ' VeteranB, Shedule and FarmB respectively.
                _Work = OldRowPFL("Outofwork")
                _VeteranB = OldRowPFL("Disabled")
                _Shedule = OldRowPFL("Weeks")
                _FarmB = OldRowPFL("Write")

                If mblnPFLEntered Then
                    If OldRowPFL("Entered") = True Then
                        lDate = Now.Date
                        sName = gstrUserName
                    Else
                        lDate = GetDefDate()
                        sName = ""
                    End If
                Else
                    lDate = GetDefDate()
                    sName = ""
                End If

            ' Any year not listed above returns False before the document type is looked up or any
            ' SQL is built.
            Case Else
                Return False
        End Select


        Dim sSQL As String

        ' The document type is looked up from both the year and the country in Extra1, over the
        ' same connection. Because this runs only after a known year, every row that gets this far
        ' has a branch's values filled in.
        _documentTypeID = GetDocumentTypeID(GetYearByExtra1(OldRowD("Extra1")), GetCountryByExtra1(OldRowD("Extra1")), oNewFenvalixConnect)

        ' The column list and the VALUES list pair up strictly by position, so a new field must go
        ' into both at the same place. Day, Month, Year, Read, Write, Language and Work are
        ' bracketed because these names clash with Access SQL keywords or functions. Month and
        ' BirthMonth are read in their original form; when PR gives the literal "Null" they stay
        ' Null, and otherwise GetMonthNumberByName turns the name into a number. Dw and Fam are
        ' formatted as strings.
        sSQL = "INSERT INTO tblPeopleFileLinkUSCensus_C" & _
                    "(ID, PersonID,DocumentTypeID, SurnameID, DocumentID, GivenID, Page, [Day], [Month], [Year], Remarks, StreetID, Dw, Fam, House, Relationship, " & _
                    "Color, Sex, Age, BirthMonth, YearsMarried, Widow, FatherPlace, MotherPlace, School, NumMonths, Blind, Deaf, Disability, OccupationID, Line, " & _
                    "UpdateDate, UpdatedBy, Rank, CompanyT, Regiment, Enlisment, Discharge, Length, ORS, MF, FH, Years, MartialStatus, BirthPlace, " & _
                    "English, Schools, " & _
                    " [Read], " & _
                    " [Write], Weeks, ChildrenBorn, Children, YearImmigranted, Naturalization, YearUS, OA, OutWork, Veteran, Industry, " & _
                    " [Language], War, Value1, Farm, MotherTongue, FatherTongue, Radio, Houses, " & _
                    " Relatinship, Wd, Monthes, Sick, Idiotik, Insane, Disabled, Ages, Nat, FM, [Work], VeteranB, " & _
                    "Shedule, FarmB" & _
                    ") " & _
                "VALUES (" & _
                    PR(_ID) & ", " & _
                    PR(_PersonID) & ", " & _
                    PR(_documentTypeID) & "," & _
                    PR(_SurnameID) & ", " & _
                    PR(_documentID) & ", " & _
                    PR(_GivenID) & ", " & _
                    PR(_Page) & ", " & _
                    PR(_Day) & ", " & _
                    IIf(PR(_Month, eEnumTypeData.IsOriginal) = "Null", "Null", GetMonthNumberByName(PR(_Month, eEnumTypeData.IsOriginal))) & ", " & _
                    PR(_Year) & ", " & _
                    PR(_Commentary) & ", " & _
                    PR(_StreetID) & ", " & _
                    PR(_DwellingNum, eEnumTypeData.IsString) & ", " & _
                    PR(_familyNum, eEnumTypeData.IsString) & ", " & _
                    PR(_House) & ", " & _
                    PR(_Relationship) & ", " & _
                    PR(_Color) & ", " & _
                    PR(_Sex) & ", " & _
                    PR(_Age) & ", " & _
                    IIf(PR(_BirthMonth, eEnumTypeData.IsOriginal) = "Null", "Null", GetMonthNumberByName(PR(_BirthMonth, eEnumTypeData.IsOriginal))) & ", " & _
                    PR(_MarriageYear) & ", " & _
                    PR(_WidowYear) & ", " & _
                    PR(_FatherPlace) & ", " & _
                    PR(_MotherPlace) & ", " & _
                    PR(_School) & ", " & _
                    PR(_NumMonths) & ", " & _
                    PR(_Blind) & "," & _
                    PR(_DeafOrDumb) & ", " & _
                    PR(_Disability) & ", " & _
                    PR(_OccupationId) & ", " & _
                    PR(_Line) & ", " & _
                    PR(lDate) & ", " & _
                    PR(sName) & ", " & _
                    PR(_Rank) & ", " & _
                    PR(_CompanyName) & ", " & _
                    PR(_Regiment) & ", " & _
                    PR(_EnlistmentDate) & ", " & _
                    PR(_DischargeDate) & ", " & _
                    PR(_ServiceLength) & ", " & _
                    PR(_EnlistAddress) & ", " & _
                    PR(_Military) & ", " & _
                    PR(_Vessel) & ", " & _
                    PR(_Year1) & ", " & _
                    PR(_MartialStatus) & ", " & _
                    PR(_BirthPlace) & ", " & _
                    PR(_English) & ", " & _
                    PR(_Schools) & ", " & _
                     PR(_Read) & ", " & _
                    PR(_Write) & ", " & _
                    PR(_Weeks) & ", " & _
                    PR(_ChildrenBorn) & ", " & _
                    PR(_Children) & ", " & _
                    PR(_YearImmigranted) & ", " & _
                    PR(_Naturalization) & ", " & _
                    PR(_YearUS) & ", " & _
                    PR(_OA) & ", " & _
                    PR(_OutWork) & ", " & _
                    PR(_Veteran) & ", " & _
                    PR(_Industry) & ", " & _
                    PR(_Language) & ", " & _
                    PR(_War) & ", " & _
                    PR(_Value1) & ", " & _
                    PR(_Farm) & ", " & _
                    PR(_MotherTongue) & ", " & _
                    PR(_FatherTongue) & ", " & _
                    PR(_Radio) & "," & _
                    PR(_Houses) & "," & _
                    PR(_Relatinship) & "," & _
                    PR(_Wd) & "," & _
                    PR(_Monthes) & "," & _
                    PR(_Sick) & "," & _
                    PR(_Idiotik) & "," & _
                    PR(_Insane) & "," & _
                    PR(_Disabled) & "," & _
                    PR(_Ages) & "," & _
                    PR(_Nat) & "," & _
                    PR(_FM) & "," & _
                    PR(_Work) & "," & _
                    PR(_VeteranB) & "," & _
                    PR(_Shedule) & "," & _
                    PR(_FarmB) & _
                    ")"

        ' The statement has no parameters: every value is already inside the SQL text as PR
        ' produced it.
        oNewFenvalixCommand.CommandText = sSQL
        Try
            oNewFenvalixCommand.ExecuteNonQuery()
        Catch ex As Exception
            ' The new exception starts with the PersonalFileID so the caller can tell which source
            ' row failed. Only the original message is carried over, not its exception type or
            ' stack trace.
            Throw New Exception("  [PFL:  PersonalFileID=" & OldRowPFL("PersonalFileID") & "]  " & _
                                                                ex.Message _
                                                                )
        Finally
            ' Dispose runs whether the insert succeeds or throws.
            oNewFenvalixCommand.Dispose()
        End Try

        ' True is reached only after ExecuteNonQuery has completed without an exception.
        Return True
    End Function
#End Region

#End Region

#End Region

End Class
