' Converts one pair of old rows, a document row and its people-file-link row, into a single row of
' tblPeopleFileLinkUSCensus_A in the new database. The year decoded from the document's Extra1
' field picks the branch. Both accepted branches read the same named columns from the link row
' into Object locals and differ only in the Year they store. Each branch also sets an update date
' and user depending on the class-level mblnPFLEntered flag. Document and document-type
' identifiers are looked up through the new connection, then every value is rendered by PR into
' one INSERT run on that connection. The caller supplies the row ID and an open connection, and
' owns the connection's lifetime.
Imports System.Data.OleDb
Imports Fenvalix.Common

Partial Public Class clsConversion
#Region "CENSUS_A (1830 and 1840)"


    ''' <summary>
    ''' Builds one row of tblPeopleFileLinkUSCensus_A from an old document row (OldRowD) and its
    ''' people-file-link row (OldRowPFL), then inserts it through oNewFenvalixConnect. Returns False
    ''' without inserting when Extra1 yields no year or a year other than "1840", "1830" or "HEAD".
    ''' Returns True only after the insert has run. A failed insert is thrown again with the
    ''' PersonalFileID added to the message.
    ''' </summary>
    Private Function AddNewRowTo_tblPeopleFileLinkUSCensus_A(ByVal OldRowD As DataRow, ByVal OldRowPFL As DataRow, ByVal oNewFenvalixConnect As OleDb.OleDbConnection, ByVal i As Integer) As Boolean

        ' The command gets its connection and text only just before execution, and it is disposed
        ' in the Finally block around the insert.
        Dim oCommand As New OleDb.OleDbCommand
        ' Row values are held as Object so that whatever the DataRow holds, DBNull included,
        ' reaches PR unconverted; PR alone decides how each becomes SQL text.
        Dim strID, strDocumentId, strDocumentTypeId, strPersonId, strGivenid, strSurnameId As Object
        Dim strPage, strDay, strMonth, strYear, strRemarks As Object
        Dim strWhitePerson_Aliens As Object
        Dim strFreeWhiteMales_Under5, strFreeWhiteMales_5102 As Object
        Dim strFreeWhiteMales_1015, strFreeWhiteMales_1520, strFreeWhiteMales_2030 As Object
        Dim strFreeWhiteMales_3040, strFreeWhiteMales_4050, strFreeWhiteMales_5060 As Object
        Dim strFreeWhiteMales_6070, strFreeWhiteMales_7080, strFreeWhiteMales_8090 As Object
        Dim strFreeWhiteMales_90100, strFreeWhiteMales_100 As Object
        Dim strFreeWhiteFemales_Under5, strFreeWhiteFemales_5102 As Object
        Dim strFreeWhiteFemales_1015, strFreeWhiteFemales_1520 As Object
        Dim strFreeWhiteFemales_2030, strFreeWhiteFemales_3040 As Object
        Dim strFreeWhiteFemales_4050, strFreeWhiteFemales_5060 As Object
        Dim strFreeWhiteFemales_6070, strFreeWhiteFemales_7080 As Object
        Dim strFreeWhiteFemales_8090, strFreeWhiteFemales_90100 As Object
        Dim strFreeWhiteFemales_100 As Object
        Dim strMaleSlaves_Under10, strMaleSlaves_1024, strMaleSlaves_2436 As Object
        Dim strMaleSlaves_3655, strMaleSlaves_55100, strMaleSlaves_100P As Object
        Dim strFemaleSlaves_Under10, strFemaleSlaves_1024, strFemaleSlaves_2436 As Object
        Dim strFemaleSlaves_3655, strFemaleSlaves_55100, strFemaleSlaves_100P As Object
        Dim strFreeColoredMales_Under10, strFreeColoredMales_1024, strFreeColoredMales_2436, strFreeColoredMales_3655 As Object
        Dim strFreeColoredMales_55100, strFreeColoredMales_100P As Object
        Dim strFreeColoredFemales_Under10, strFreeColoredFemales_1024, strFreeColoredFemales_2436, strFreeColoredFemales_3655 As Object
        Dim strFreeColoredFemales_55100, strFreeColoredFemales_100P As Object
        Dim strTotal, strLine As Object
        ' Set on every path that reaches the INSERT, either to today's date or to GetDefDate().
        Dim dteUpdateDate As Date
        ' Stays empty unless the row counts as entered; see the mblnPFLEntered test below.
        Dim strUpdateBy As String
        Dim strSQL As String

        ' Ages	PensionersName	Mining	Agriculture	Commerce	Manufactured	OceanNavigation	OtherNavigation	Engineers

        Dim strAges, strPensionersName, strMining, strAgriculture, strCommerce, strManufactured As Object
        Dim strOceanNavigation, strOtherNavigation, strEngineers As Object

        ' GetYearByExtra1 is evaluated here, again for the Select and once more for the document
        ' type, so it must give the same answer for the same Extra1 value. An empty year returns
        ' False at the outer Else. A non-empty year that no Case accepts, such as "1850", returns
        ' False through Case Else. In both cases nothing is inserted.
        If GetYearByExtra1(OldRowD.Item("Extra1")) <> "" Then

        'Year
        Select Case GetYearByExtra1(OldRowD.Item("Extra1"))
            ' Each branch must assign every local used in the INSERT, because the statement is
            ' built after the Select from these locals.
            Case "1840"

                ' The new ID comes from the caller's i, not from the old row, so keeping IDs
                ' unique across calls is up to the caller.
                strID = i

                ' Resolves the document in the new database by the old PersonalFileID. This runs
                ' before the Try, so a failure here is not tagged with the PersonalFileID.
                strDocumentId = GetDocumentID(OldRowPFL.Item("PersonalFileID"), oNewFenvalixConnect)

                strPersonId = OldRowPFL.Item("PersonID")

                strSurnameId = OldRowPFL.Item("SurnameID")

                strGivenid = OldRowPFL.Item("GivenID")

                strPage = OldRowPFL.Item("Page")

                ' The Day value goes through IsValidSizeValue together with the old row's id, the
                ' field name and both the source and target table names. Its result, not the raw
                ' value, is what gets inserted.
                strDay = IsValidSizeValue(OldRowPFL.Item("Day"), OldRowPFL.Item("id"), "Day", OldRowPFL.Table.TableName, "Day", "tblPeopleFileLinkUSCensus_A")


                ' Month is kept as read; it is turned into a number only when the SQL is built.
                strMonth = OldRowPFL.Item("Month")

                ' The Year column gets this literal, not the decoded Extra1 text.
                strYear = "1840"

                strRemarks = OldRowPFL.Item("Remarks")

                ' Source and target names differ from here on (Nat to WhitePerson_Aliens, "5-10"
                ' to _5102 and so on), so renaming a column on one side does not carry over to the
                ' other.
                strWhitePerson_Aliens = OldRowPFL.Item("Nat")

                ' DataRow.Item throws if a named column is missing from the link row's table, so
                ' the source table must have every column read in this branch. Such a failure
                ' happens before the Try and carries no PersonalFileID.
                strFreeWhiteMales_Under5 = OldRowPFL.Item("Under5")

                strFreeWhiteMales_5102 = OldRowPFL.Item("5-10")

                strFreeWhiteMales_1015 = OldRowPFL.Item("10-15")

                strFreeWhiteMales_1520 = OldRowPFL.Item("15-20")

                strFreeWhiteMales_2030 = OldRowPFL.Item("20-30")

                strFreeWhiteMales_3040 = OldRowPFL.Item("30-40")

                strFreeWhiteMales_4050 = OldRowPFL.Item("40-50")

                strFreeWhiteMales_5060 = OldRowPFL.Item("50-60")

                strFreeWhiteMales_6070 = OldRowPFL.Item("60-70")

                strFreeWhiteMales_7080 = OldRowPFL.Item("70-80")

                strFreeWhiteMales_8090 = OldRowPFL.Item("80-90")

                strFreeWhiteMales_90100 = OldRowPFL.Item("90-100")

                strFreeWhiteMales_100 = OldRowPFL.Item("100+")

                strFreeWhiteFemales_Under5 = OldRowPFL.Item("FUnder5")

                strFreeWhiteFemales_5102 = OldRowPFL.Item("F5-10")

                strFreeWhiteFemales_1015 = OldRowPFL.Item("F10-15")

                strFreeWhiteFemales_1520 = OldRowPFL.Item("F15-20")

                strFreeWhiteFemales_2030 = OldRowPFL.Item("F20-30")

                strFreeWhiteFemales_3040 = OldRowPFL.Item("F30-40")

                strFreeWhiteFemales_4050 = OldRowPFL.Item("F40-50")

                strFreeWhiteFemales_5060 = OldRowPFL.Item("F50-60")

                strFreeWhiteFemales_6070 = OldRowPFL.Item("F60-70")

                strFreeWhiteFemales_7080 = OldRowPFL.Item("F70-80")

                strFreeWhiteFemales_8090 = OldRowPFL.Item("F80-90")

                strFreeWhiteFemales_90100 = OldRowPFL.Item("F90-100")

                strFreeWhiteFemales_100 = OldRowPFL.Item("F100+")

                ' Slave age bands use their own source column names; "10-24" has no sex prefix,
                ' while its female counterpart is "F10-24".
                strMaleSlaves_Under10 = OldRowPFL.Item("Slaves-10")

                strMaleSlaves_1024 = OldRowPFL.Item("10-24")

                strMaleSlaves_2436 = OldRowPFL.Item("24-36")

                strMaleSlaves_3655 = OldRowPFL.Item("36-55")

                strMaleSlaves_55100 = OldRowPFL.Item("55-100")

                strMaleSlaves_100P = OldRowPFL.Item("S100+")

                strFemaleSlaves_Under10 = OldRowPFL.Item("F-10")

                strFemaleSlaves_1024 = OldRowPFL.Item("F10-24")

                strFemaleSlaves_2436 = OldRowPFL.Item("F24-36")

                strFemaleSlaves_3655 = OldRowPFL.Item("F36-55")

                strFemaleSlaves_55100 = OldRowPFL.Item("F55-100")

                strFemaleSlaves_100P = OldRowPFL.Item("FS100+")

                strTotal = OldRowPFL.Item("Total")

                ' The free-coloured locals are filled from the Mslaves, Fslaves, FCMales and
                ' FCFemales columns exactly as paired here. The source names do not follow the
                ' local names, so check each pairing against the source table before changing one.
                strFreeColoredMales_Under10 = OldRowPFL.Item("Mslaves-14")

                strFreeColoredMales_1024 = OldRowPFL.Item("Mslaves14-26")

                strFreeColoredFemales_Under10 = OldRowPFL.Item("Fslaves-14")

                strFreeColoredFemales_1024 = OldRowPFL.Item("Fslaves14-26")

                strFreeColoredMales_2436 = OldRowPFL.Item("FCMales-14")

                strFreeColoredMales_3655 = OldRowPFL.Item("FCMales14-26")

                strFreeColoredMales_55100 = OldRowPFL.Item("FCMales26-45")

                strFreeColoredMales_100P = OldRowPFL.Item("FCMales45+")

                strFreeColoredFemales_2436 = OldRowPFL.Item("FCFemales-14")

                strFreeColoredFemales_3655 = OldRowPFL.Item("FCFemales14-26")

                strFreeColoredFemales_55100 = OldRowPFL.Item("FCFemales26-45")

                strFreeColoredFemales_100P = OldRowPFL.Item("FCFemales45+")
                ' The "Line#" column feeds the Line column of the new table.
                strLine = OldRowPFL.Item("Line#")

                ' mblnPFLEntered is class-level state set outside this method. When it is False
                ' the Entered column is not read at all, so the source table needs that column
                ' only when the flag is set.
                If mblnPFLEntered Then

                    If OldRowPFL.Item("Entered") = True Then

                        ' Now.Date drops the time of day, so rows converted on the same day share
                        ' one UpdateDate.
                        dteUpdateDate = Now.Date

                        strUpdateBy = MCommon.gstrUserName

                    Else

                        ' Rows not marked as entered get GetDefDate() and an empty UpdatedBy, the
                        ' same as when the flag is off.
                        dteUpdateDate = GetDefDate()


                        strUpdateBy = ""

                    End If
                Else
                    dteUpdateDate = GetDefDate()


                    strUpdateBy = ""

                End If

                ' Age, PensionerName, Mining, Agriculture, Commerce, Man&Trade, Navigation, Canals
                ' and Learned feed Ages, PensionersName, Mining, Agriculture, Commerce,
                ' Manufactured, OceanNavigation, OtherNavigation and Engineers, in that order.
                strAges = OldRowPFL.Item("Age")
                strPensionersName = OldRowPFL.Item("PensionerName")
                strMining = OldRowPFL.Item("Mining")
                strAgriculture = OldRowPFL.Item("Agriculture")
                strCommerce = OldRowPFL.Item("Commerce")
                strManufactured = OldRowPFL.Item("Man&Trade")
                strOceanNavigation = OldRowPFL.Item("Navigation")
                strOtherNavigation = OldRowPFL.Item("Canals")
                strEngineers = OldRowPFL.Item("Learned")

            ' The reads below repeat the 1840 branch column for column, and only strYear differs.
            ' A change to one branch's mapping has to be made in both.
            Case "1830", "HEAD"

                strID = i

                strDocumentId = GetDocumentID(OldRowPFL.Item("PersonalFileID"), oNewFenvalixConnect)

                strPersonId = OldRowPFL.Item("PersonID")

                strSurnameId = OldRowPFL.Item("SurnameID")

                strGivenid = OldRowPFL.Item("GivenID")

                strPage = OldRowPFL.Item("Page")

                strDay = IsValidSizeValue(OldRowPFL.Item("Day"), OldRowPFL.Item("id"), "Day", OldRowPFL.Table.TableName, "Day", "tblPeopleFileLinkUSCensus_A")

                strMonth = OldRowPFL.Item("Month")

                ' HEAD rows are stored with the year "1830" as well.
                strYear = "1830"

                strRemarks = OldRowPFL.Item("Remarks")

                strWhitePerson_Aliens = OldRowPFL.Item("Nat")

                strFreeWhiteMales_Under5 = OldRowPFL.Item("Under5")

                strFreeWhiteMales_5102 = OldRowPFL.Item("5-10")

                strFreeWhiteMales_1015 = OldRowPFL.Item("10-15")

                strFreeWhiteMales_1520 = OldRowPFL.Item("15-20")

                strFreeWhiteMales_2030 = OldRowPFL.Item("20-30")

                strFreeWhiteMales_3040 = OldRowPFL.Item("30-40")

                strFreeWhiteMales_4050 = OldRowPFL.Item("40-50")

                strFreeWhiteMales_5060 = OldRowPFL.Item("50-60")

                strFreeWhiteMales_6070 = OldRowPFL.Item("60-70")

                strFreeWhiteMales_7080 = OldRowPFL.Item("70-80")

                strFreeWhiteMales_8090 = OldRowPFL.Item("80-90")

                strFreeWhiteMales_90100 = OldRowPFL.Item("90-100")

                strFreeWhiteMales_100 = OldRowPFL.Item("100+")

                strFreeWhiteFemales_Under5 = OldRowPFL.Item("FUnder5")

                strFreeWhiteFemales_5102 = OldRowPFL.Item("F5-10")

                strFreeWhiteFemales_1015 = OldRowPFL.Item("F10-15")

                strFreeWhiteFemales_1520 = OldRowPFL.Item("F15-20")

                strFreeWhiteFemales_2030 = OldRowPFL.Item("F20-30")

                strFreeWhiteFemales_3040 = OldRowPFL.Item("F30-40")

                strFreeWhiteFemales_4050 = OldRowPFL.Item("F40-50")

                strFreeWhiteFemales_5060 = OldRowPFL.Item("F50-60")

                strFreeWhiteFemales_6070 = OldRowPFL.Item("F60-70")

                strFreeWhiteFemales_7080 = OldRowPFL.Item("F70-80")

                strFreeWhiteFemales_8090 = OldRowPFL.Item("F80-90")

                strFreeWhiteFemales_90100 = OldRowPFL.Item("F90-100")

                strFreeWhiteFemales_100 = OldRowPFL.Item("F100+")

                strMaleSlaves_Under10 = OldRowPFL.Item("Slaves-10")

                strMaleSlaves_1024 = OldRowPFL.Item("10-24")

                strMaleSlaves_2436 = OldRowPFL.Item("24-36")

                strMaleSlaves_3655 = OldRowPFL.Item("36-55")

                strMaleSlaves_55100 = OldRowPFL.Item("55-100")

                strMaleSlaves_100P = OldRowPFL.Item("S100+")

                strFemaleSlaves_Under10 = OldRowPFL.Item("F-10")

                strFemaleSlaves_1024 = OldRowPFL.Item("F10-24")

                strFemaleSlaves_2436 = OldRowPFL.Item("F24-36")

                strFemaleSlaves_3655 = OldRowPFL.Item("F36-55")

                strFemaleSlaves_55100 = OldRowPFL.Item("F55-100")

                strFemaleSlaves_100P = OldRowPFL.Item("FS100+")

                strTotal = OldRowPFL.Item("Total")

                strFreeColoredMales_Under10 = OldRowPFL.Item("Mslaves-14")

                strFreeColoredMales_1024 = OldRowPFL.Item("Mslaves14-26")

                strFreeColoredFemales_Under10 = OldRowPFL.Item("Fslaves-14")

                strFreeColoredFemales_1024 = OldRowPFL.Item("Fslaves14-26")

                strFreeColoredMales_2436 = OldRowPFL.Item("FCMales-14")

                strFreeColoredMales_3655 = OldRowPFL.Item("FCMales14-26")

                strFreeColoredMales_55100 = OldRowPFL.Item("FCMales26-45")

                strFreeColoredMales_100P = OldRowPFL.Item("FCMales45+")

                strFreeColoredFemales_2436 = OldRowPFL.Item("FCFemales-14")

                strFreeColoredFemales_3655 = OldRowPFL.Item("FCFemales14-26")

                strFreeColoredFemales_55100 = OldRowPFL.Item("FCFemales26-45")

                strFreeColoredFemales_100P = OldRowPFL.Item("FCFemales45+")
                strLine = OldRowPFL.Item("Line#")

                If mblnPFLEntered Then

                    If OldRowPFL.Item("Entered") = True Then

                        dteUpdateDate = Now.Date

                        strUpdateBy = MCommon.gstrUserName

                    Else

                        dteUpdateDate = GetDefDate()


                        strUpdateBy = ""

                    End If
                Else
                    dteUpdateDate = GetDefDate()


                    strUpdateBy = ""

                End If

                strAges = OldRowPFL.Item("Age")
                strPensionersName = OldRowPFL.Item("PensionerName")
                strMining = OldRowPFL.Item("Mining")
                strAgriculture = OldRowPFL.Item("Agriculture")
                strCommerce = OldRowPFL.Item("Commerce")
                strManufactured = OldRowPFL.Item("Man&Trade")
                strOceanNavigation = OldRowPFL.Item("Navigation")
                strOtherNavigation = OldRowPFL.Item("Canals")
                strEngineers = OldRowPFL.Item("Learned")

            ' Returns before any lookup, so a rejected year causes no database call.
            Case Else
                Return False

        End Select

        Else
            Return False
        End If

        ' The document type is looked up from the raw decoded year and from the country given by
        ' GetCountryByExtra1. For an Extra1 that decodes to "HEAD", the year passed here is
        ' "HEAD", not the "1830" written to the Year column.
        strDocumentTypeId = GetDocumentTypeID(GetYearByExtra1(OldRowD.Item("Extra1")), GetCountryByExtra1(OldRowD.Item("Extra1")), oNewFenvalixConnect)

        ' Values are matched to columns by position only, so a column added to or moved in the
        ' column list must be added at the same position in the VALUES list. [Day], [Month] and
        ' [Year] are bracketed so they are read as column names, not the date functions of the
        ' same names. For Month, when PR with IsOriginal renders the value as "Null", the literal
        ' Null is written; otherwise the rendered month goes through GetMonthNumberByName. IIf
        ' evaluates both of its arguments, so GetMonthNumberByName is called even in the Null
        ' case.
        strSQL = "INSERT INTO tblPeopleFileLinkUSCensus_A(ID, PersonID,DocumentTypeID, SurnameID, DocumentID," &
                 " GivenID, Page, [Day], [Month], [Year], Remarks, WhitePerson_Aliens, FreeWhiteMales_Under5," &
                 " FreeWhiteMales_5102, FreeWhiteMales_1015, FreeWhiteMales_1520, FreeWhiteMales_2030, " &
                 "FreeWhiteMales_3040, FreeWhiteMales_4050, FreeWhiteMales_5060, FreeWhiteMales_6070," &
                 " FreeWhiteMales_7080, FreeWhiteMales_8090, FreeWhiteMales_90100, FreeWhiteMales_100," &
                 " FreeWhiteFemales_Under5, FreeWhiteFemales_5102, FreeWhiteFemales_1015," &
                 " FreeWhiteFemales_1520, FreeWhiteFemales_2030, FreeWhiteFemales_3040," &
                 " FreeWhiteFemales_4050, FreeWhiteFemales_5060, FreeWhiteFemales_6070," &
                 " FreeWhiteFemales_7080, FreeWhiteFemales_8090, FreeWhiteFemales_90100," &
                 " FreeWhiteFemales_100, MaleSlaves_Under10, MaleSlaves_1024, " &
                 "MaleSlaves_2436, MaleSlaves_3655, MaleSlaves_55100, MaleSlaves_100P," &
                 " FemaleSlaves_Under10, FemaleSlaves_1024, FemaleSlaves_2436, " &
                 "FemaleSlaves_3655, FemaleSlaves_55100, FemaleSlaves_100P, Total, " &
                 "FreeColoredMales_55100, FreeColoredMales_100P, FreeColoredFemales_55100," &
                 " FreeColoredFemales_100P, FreeColoredFemales_Under10," &
                 " FreeColoredMales_1024, FreeColoredMales_2436, FreeColoredMales_3655," &
                 " FreeColoredMales_Under10, FreeColoredFemales_1024, " &
                 "FreeColoredFemales_2436, FreeColoredFemales_3655, Line," &
                 " UpdateDate, UpdatedBy, Ages, PensionersName, Mining, Agriculture, Commerce," &
                 " Manufactured, OceanNavigation, OtherNavigation, Engineers) VALUES (" &
                 PR(strID) & ", " & PR(strPersonId) & ", " & PR(strDocumentTypeId) & "," & PR(strSurnameId) & ", " &
                 PR(strDocumentId) & ", " & PR(strGivenid) & ", " & PR(strPage) & ", " & PR(strDay) & ", " &
                 IIf(PR(strMonth, eEnumTypeData.IsOriginal) = "Null", "Null", GetMonthNumberByName(PR(strMonth, eEnumTypeData.IsOriginal))) & ", " & PR(strYear) & ", " & PR(strRemarks) & ", " &
                 PR(strWhitePerson_Aliens) & ", " & PR(strFreeWhiteMales_Under5) & ", " &
                 PR(strFreeWhiteMales_5102) & ", " & PR(strFreeWhiteMales_1015) & ", " & PR(strFreeWhiteMales_1520) & ", " &
                 PR(strFreeWhiteMales_2030) & ", " & PR(strFreeWhiteMales_3040) & ", " & PR(strFreeWhiteMales_4050) & ", " &
                 PR(strFreeWhiteMales_5060) & ", " & PR(strFreeWhiteMales_6070) & ", " & PR(strFreeWhiteMales_7080) & ", " &
                 PR(strFreeWhiteMales_8090) & ", " & PR(strFreeWhiteMales_90100) & ", " & PR(strFreeWhiteMales_100) & ", " &
                 PR(strFreeWhiteFemales_Under5) & ", " & PR(strFreeWhiteFemales_5102) & ", " & PR(strFreeWhiteFemales_1015) & ", " &
                 PR(strFreeWhiteFemales_1520) & ", " & PR(strFreeWhiteFemales_2030) & ", " & PR(strFreeWhiteFemales_3040) & ", " &
                 PR(strFreeWhiteFemales_4050) & ", " & PR(strFreeWhiteFemales_5060) & ", " & PR(strFreeWhiteFemales_6070) & ", " &
                 PR(strFreeWhiteFemales_7080) & ", " & PR(strFreeWhiteFemales_8090) & ", " & PR(strFreeWhiteFemales_90100) & ", " &
                 PR(strFreeWhiteFemales_100) & ", " & PR(strMaleSlaves_Under10) & ", " & PR(strMaleSlaves_1024) & ", " &
                 PR(strMaleSlaves_2436) & ", " & PR(strMaleSlaves_3655) & ", " & PR(strMaleSlaves_55100) & ", " &
                 PR(strMaleSlaves_100P) & ", " & PR(strFemaleSlaves_Under10) & ", " & PR(strFemaleSlaves_1024) & ", " &
                 PR(strFemaleSlaves_2436) & ", " & PR(strFemaleSlaves_3655) & ", " & PR(strFemaleSlaves_55100) & ", " &
                 PR(strFemaleSlaves_100P) & ", " & PR(strTotal) & ", " & PR(strFreeColoredMales_Under10) & ", " &
                 PR(strFreeColoredMales_1024) & ", " & PR(strFreeColoredFemales_Under10) & ", " & PR(strFreeColoredFemales_1024) & ", " &
                 PR(strFreeColoredFemales_2436) & ", " & PR(strFreeColoredMales_3655) & ", " & PR(strFreeColoredMales_55100) & ", " &
                 PR(strFreeColoredMales_100P) & ", " & PR(strFreeColoredMales_2436) & ", " & PR(strFreeColoredFemales_3655) & ", " &
                 PR(strFreeColoredFemales_55100) & ", " & PR(strFreeColoredFemales_100P) & ", " & PR(strLine) & ", " &
                 PR(dteUpdateDate) & ", " & PR(strUpdateBy) & ", " & PR(strAges) & ", " & PR(strPensionersName) & ", " & PR(strMining) & ", " &
                 PR(strAgriculture) & ", " & PR(strCommerce) & ", " & PR(strManufactured) & ", " &
                 PR(strOceanNavigation) & ", " & PR(strOtherNavigation) & ", " & PR(strEngineers) & ")"

        ' The connection belongs to the caller and must already be open; it is neither opened nor
        ' closed here.
        oCommand.Connection = oNewFenvalixConnect

        oCommand.CommandText = strSQL

        Try
            ' Inserts one row; the affected-row count that ExecuteNonQuery returns is not checked.
            oCommand.ExecuteNonQuery()
        Catch ex As Exception

            ' The old PersonalFileID is put in front of the original message so the failing source
            ' row can be found. Only that message is kept, and the new exception has no inner
            ' exception.
            Throw New Exception("  [PFL:  PersonalFileID=" & OldRowPFL.Item("PersonalFileID") & "]  " & ex.Message & "")

        Finally
            ' Disposing the command leaves the caller's connection open for the next row.
            oCommand.Dispose()
        End Try

        ' Reached only when ExecuteNonQuery returned without throwing.
        Return True

    End Function


#End Region

End Class
