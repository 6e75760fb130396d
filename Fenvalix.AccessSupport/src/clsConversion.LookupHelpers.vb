' Helpers for a record conversion that reads rows through oOldFenvalixConnect and writes or looks
' up data through oNewFenvalixConnect. They log progress, create source records, find or add
' dictionary and nationality entries by their text, and classify a legacy row into a document
' type. DocInfoGet drives most of the classification. It splits Extra1 form codes with
' GetYearByExtra1 and GetCountryByExtra1, resolves the type with GetDocumentTypeID, and trims
' values with IsValidSizeValue, which reports each cut through WriteToLog. The shared state is the
' two connections and CountriesList.
Imports System.Data.OleDb

Partial Public Class clsConversion

#Region "Declarations"
    ''' <summary>
    ''' Every call writes to Conversion.txt first. Information messages then go to
    ''' ConversionLogMessage with the caller's Display flag, and warnings are always displayed.
    ''' Other priorities reach only the file. The Error text is sent as a second message only when
    ''' it is not empty.
    ''' </summary>
    Private Sub WriteToLog(ByVal FullString As String, ByVal [Error] As String, ByVal e As Common.ELogPriority, Optional ByVal Display As Boolean = False)
        MCommon.OutputToLog(FullString, [Error], e, "Conversion.txt")
        If e = Common.ELogPriority.Information Then
            ConversionLogMessage(FullString, Common.ELogPriority.Information, Display)
            If String.IsNullOrEmpty([Error]) = False Then ConversionLogMessage([Error], Common.ELogPriority.Information, Display)
        ElseIf e = Common.ELogPriority.Information Then
            If FullString.StartsWith("Image") = False Then
                ConversionLogMessage(FullString, Common.ELogPriority.Information, True)
                ConversionLogMessage([Error], Common.ELogPriority.Information, True)
            End If
        ElseIf e = Common.ELogPriority.Warning Then
            ' Warnings ignore the Display argument and are shown in every case.
            ConversionLogMessage(FullString, Common.ELogPriority.Warning, True)
            If String.IsNullOrEmpty([Error]) = False Then ConversionLogMessage([Error], Common.ELogPriority.Warning, True)
        End If
    End Sub
    ''' <summary>
    ''' Builds a title from the document type, fills in a new source record, saves it through CBLDoc
    ''' and returns the new SourceID. Census sources get "Year Country Census", with a padded number
    ''' when SourceNumber is given. Photos use their description, and every other type gets an empty
    ''' title.
    ''' </summary>
    Private Function AddNewSource(ByVal Source As Common.SourceDataStruct, ByVal Year As String, ByVal CountryID As Object, ByVal Description As String, ByVal Type As Common.v3DocTypeEnum, Optional ByVal RepositoryID As Integer = 0, Optional ByVal SourceNumber As Integer = -1) As Integer
        Dim SourceTitle As String
        Dim CBLDocObj As CBLDoc
        If Type = Common.v3DocTypeEnum.dtAllCensuses Then
            Dim Country As String
            ' A null CountryID, or one that is not above zero, leaves Country empty. Year "1881"
            ' then gives "1881  Census", with two spaces.
            If IsDBNull(CountryID) = False AndAlso CountryID > 0 Then
                Dim sq As String = "Select Country from tblCountry where CountryID=?"
                Dim oCom As New OleDbCommand(sq, oOldFenvalixConnect)
                oCom.Parameters.AddWithValue("?", CountryID)
                Dim oRet As Object = oCom.ExecuteScalar
                Country = CType(IIf(IsDBNull(oRet) = True, "", oRet), String)
            Else
                Country = ""
            End If
            If SourceNumber > -1 Then
                ' PadLeft pads the number to at least three digits: 7 becomes "007", so "1881
                ' Canada Census 007"; 1234 stays "1234".
                SourceTitle = Year & " " & Country & " Census " & SourceNumber.ToString.PadLeft(3, "0")
            Else
                SourceTitle = Year & " " & Country & " Census"
            End If
        ElseIf Type = Common.v3DocTypeEnum.dtPhoto Then
            ' Photo titles are capped at 100 characters; a 150-character description keeps only
            ' its first 100.
            If Description.Length > 100 Then
                SourceTitle = Description.Substring(0, 100)
            Else
                SourceTitle = Description
            End If
        Else
            SourceTitle = ""
        End If
        CBLDocObj = New CBLDoc
        ' The new ID is one past the highest existing one, so a maximum of 41 gives 42. The same
        ' number is used as FilingRef and as the return value.
        Source.SourceID = CBLDocObj.MaxSourceCloozeIDGet + 1
        Source.LegacyIDSR = 0
        ' LegacyID copies LegacyIDSR, which was just set, so both are 0.
        Source.LegacyID = Source.LegacyIDSR
        Source.SourceTitle = SourceTitle
        Source.SourceLabel = SourceTitle
        Source.Year = Year
        Source.DocumentTypeID = Type
        Source.FilingRef = Source.SourceID
        Source.IDAR = RepositoryID
        Source.UpdatedBy = ""
        Source.UpdateDate = GetDefDate()
        ' The record is stored with an add action; the ID returned below is the one assigned here.
        CBLDocObj.SourceManage(enmActionTypes.atAdd, Source)
        Return Source.SourceID
    End Function
    ''' <summary>
    ''' Returns the ID of the dictionary entry whose text matches Text, and adds a new entry when
    ''' none does. A DBNull Text returns 0 and nothing is added. Column 0 of the dictionary data
    ''' holds the ID and column 1 holds the text.
    ''' </summary>
    Private Function GetDictID(ByVal DictMode As CBLDictionary.DictionaryModesEnum, ByVal Text As Object) As Integer
        If IsDBNull(Text) Then Return 0
        Text = CType(Text, String)
        Dim CBLDictionaryObj As New CBLDictionary
        Dim ds As DataSet = CBLDictionaryObj.DictionaryDataGet(DictMode)
        ' Each call loads and scans the whole dictionary for the mode, so the cost grows with its
        ' size.
        For Each Row As DataRow In ds.Tables(0).Rows
            ' The match trims spaces and ignores case, so " Dublin " finds "dublin"; null texts in
            ' the dictionary are skipped.
            If IsDBNull(Row(1)) = False AndAlso Row(1).trim.ToLower = Text.trim.ToLower Then
                Return Row(0)
            End If
        Next
        Dim RowID As Integer
        Dim DescriptionData As String() = {Text}
        ' Parish, Place, Name, District and Village take the table's highest ID plus one. Location
        ' and Event pass -1, and any other mode leaves RowID at 0.
        Select Case DictMode
            Case CBLDictionary.DictionaryModesEnum.dmParish
                RowID = CBLCommon.MaxIDGet("tblParish", "ParishID") + 1
            Case CBLDictionary.DictionaryModesEnum.dmPlace
                RowID = CBLCommon.MaxIDGet("tblPlace", "PlaceID") + 1
            Case CBLDictionary.DictionaryModesEnum.dmName
                RowID = CBLCommon.MaxIDGet("tblName", "NameID") + 1
            Case CBLDictionary.DictionaryModesEnum.dmDistrict
                RowID = CBLCommon.MaxIDGet("tblDistrict", "DistrictID") + 1
            Case CBLDictionary.DictionaryModesEnum.dmVillage
                RowID = CBLCommon.MaxIDGet("tblVillage", "VillageID") + 1
            Case CBLDictionary.DictionaryModesEnum.dmLocation
                RowID = -1
            Case CBLDictionary.DictionaryModesEnum.dmEvent
                RowID = -1
        End Select
        CBLDictionaryObj.DictionaryDataAdd(DictMode, RowID, DescriptionData)
        If (DictMode = CBLDictionary.DictionaryModesEnum.dmLocation) Or DictMode = CBLDictionary.DictionaryModesEnum.dmEvent Then
            ' For Location and Event the real ID comes from FenvalixIdentityGet, read right after
            ' the add so it refers to that insert.
            RowID = FenvalixIdentityGet()
        End If
        Return RowID
    End Function

    ''' <summary>
    ''' Classifies a legacy row by its Census, Directory, Document and Valuation flags, checked in
    ''' that order, and the first true flag decides. Extra1 is an input that selects the special
    ''' census cases. Year is set only for census rows. If no flag is true, the function returns the
    ''' enum's zero value.
    ''' </summary>
    Private Function DocInfoGet(ByVal Row As DataRow, ByVal dsEvent As DataSet, Optional ByRef Year As String = "", Optional ByRef Extra1 As String = "") As Common.v3DocTypeEnum
        If CType(Row.Item("Census"), Boolean) And Extra1 = "frm1852Canada" Then
            ' A 1852 Canada form is treated as the 1851 Canada census: the code "frm1851Canada"
            ' gives year "1851" and country "Canada", and Year is forced to "1851".
            DocInfoGet = GetDocumentTypeID(GetYearByExtra1("frm1851Canada"), GetCountryByExtra1("frm1851Canada"), oNewFenvalixConnect)
            Year = "1851"
        ElseIf CType(Row.Item("Census"), Boolean) And Extra1 = "frm0000All" Then
            DocInfoGet = GetDocumentTypeID("0000", "All", oNewFenvalixConnect)
            If IsDBNull(Row("PersonalFileID")) = False Then
                ' Year comes from the personal file only when PersonalFileID is present; otherwise
                ' the caller's Year is left as passed.
                Year = GetYearFromPFLByPersonalFileID(Row("PersonalFileID"))
            End If
        ElseIf CType(Row.Item("Census"), Boolean) And Extra1 = "frm0000Head" Then
            DocInfoGet = GetDocumentTypeID("0000", "Head", oNewFenvalixConnect)
            Year = GetYearFromPFLByPersonalFileID(Row("PersonalFileID"))
        ElseIf CType(Row.Item("Census"), Boolean) Then
            ' A plain census takes its year and country from the row's Extra1, so "frm1881UK"
            ' gives "1881" and "UK". Year is then cut to the width of tblDocuments.Year, which
            ' logs a warning when the value is too long.
            DocInfoGet = GetDocumentTypeID(GetYearByExtra1(Row.Item("Extra1")), GetCountryByExtra1(Row.Item("Extra1")), oNewFenvalixConnect)
            Year = IsValidSizeValue(GetYearByExtra1(Row.Item("Extra1")), Row("PersonalFileID"), "Year", Row.Table.TableName, "Year", "tblDocuments")
        ElseIf CType(Row.Item("Directory"), Boolean) Then
            DocInfoGet = Common.v3DocTypeEnum.dtDirectory
        ElseIf CType(Row.Item("Document"), Boolean) And Not IsDBNull(Row.Item("EventID")) Then
            Dim EventName As String = GetEventName(dsEvent, Row.Item("EventID"))
            If EventName = "Death" Then
                DocInfoGet = Common.v3DocTypeEnum.dtDeathRecord
            ElseIf EventName = "Burial" Then
                DocInfoGet = Common.v3DocTypeEnum.dtFuneralRecord
            ElseIf EventName = "Correspondence" Then
                DocInfoGet = Common.v3DocTypeEnum.dtCorrespondence
            ElseIf EventName = "Tax" Then
                DocInfoGet = Common.v3DocTypeEnum.dtTaxRecord
            ElseIf EventName = "Birth" Then
                DocInfoGet = Common.v3DocTypeEnum.dtBirthRecord
            ElseIf EventName = "Marriage" Then
                DocInfoGet = Common.v3DocTypeEnum.dtMarriageRecord
            ElseIf EventName = "Naturalization" Or EventName = "Naturalize" Or EventName = "Citizenship" Then
                DocInfoGet = Common.v3DocTypeEnum.dtNaturalization
            ElseIf EventName = "Passenger List" Or EventName = "Ship Passenger List" Or EventName = "Customs List" Then
                DocInfoGet = Common.v3DocTypeEnum.dtPassengerListEarly
            ElseIf EventName = "SSDI" Or EventName = "Social Security Death Index" Then
                DocInfoGet = Common.v3DocTypeEnum.dtSSDI
            ElseIf EventName.StartsWith("Vot") Or EventName = "Poll" Then
                DocInfoGet = Common.v3DocTypeEnum.dtVotersList
            ElseIf EventName = "Deed" Or EventName = "Land purchase" Or EventName = "Land sale" Or EventName = "Land" Or EventName = "Public Sale of Land" Or _
                EventName = "Land Contract" Or EventName = "Mortgage" Or EventName = "Mortgage Satisfaction" Or EventName = "Land Purchase/Sale" Or _
                EventName = "Contract for Deed" Or EventName = "Lease" Then
                DocInfoGet = Common.v3DocTypeEnum.dtDeed
            Else
                DocInfoGet = Common.v3DocTypeEnum.dtGenericDocument
            End If
        ElseIf CType(Row.Item("Document"), Boolean) Then
            DocInfoGet = Common.v3DocTypeEnum.dtGenericDocument
        ElseIf CType(Row.Item("Valuation"), Boolean) Then
            ' A valuation row becomes an Irish valuation only when its event is named "Valuation";
            ' any other name gives a generic document.
            Dim EventName As String = GetEventName(dsEvent, Row.Item("EventID"))
            If EventName = "Valuation" Then
                DocInfoGet = Common.v3DocTypeEnum.dtIrishValuation
            Else
                DocInfoGet = Common.v3DocTypeEnum.dtGenericDocument
            End If
        End If
    End Function
    ''' <summary>
    ''' Reads the column schema of NewTableName through the new connection and finds NewColName.
    ''' When the value is longer than that column allows, it logs a warning naming the old table, ID
    ''' and column, and returns the leading characters. For example, "18815" against a maximum of 4
    ''' returns "1881". DBNull, and columns not found in the schema, pass through unchanged.
    ''' </summary>
    Private Function IsValidSizeValue(ByRef OldValue As Object, ByVal OldID As Object, ByVal OldColName As String, ByVal OldTableName As String, ByVal NewColName As String, ByVal NewTableName As String) As Object
        If OldValue Is DBNull.Value Then
            Return OldValue
        End If
        Dim sValue As String = CType(OldValue, String)
        Dim dtTable As New DataTable
        ' The schema is queried again on every call; it is not cached.
        dtTable = oNewFenvalixConnect.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, NewTableName, Nothing})
        For Each oRow As DataRow In dtTable.Rows
            If oRow("COLUMN_NAME") = NewColName Then
                If sValue.Length > oRow("CHARACTER_MAXIMUM_LENGTH") Then
                    Dim str As String = "Value was truncated. [" & OldTableName & ":ID=" & OldID & ", FieldName=" & OldColName & "]  to   [" & NewTableName & ": FieldName=" & NewColName & "] CHARACTER MAXIMUM LENGTH=" & oRow("CHARACTER_MAXIMUM_LENGTH") & ""
                    WriteToLog(str, "", Common.ELogPriority.Warning)
                    Return sValue.Substring(0, CInt(oRow("CHARACTER_MAXIMUM_LENGTH")))
                Else
                    Return OldValue
                End If
            End If
        Next
        Return OldValue
    End Function
    ''' <summary>
    ''' Extra1 is read as a three-character prefix, a four-character year at positions 3 to 6, and a
    ''' country in the rest. For example, "frm1881UK" gives "1881". Both "frm0000All" and
    ''' "frm0000Head" give "HEAD". A code shorter than seven characters makes Substring throw.
    ''' </summary>
    Private Function GetYearByExtra1(ByVal Extra1 As Object) As String
        If Extra1 Is DBNull.Value OrElse Extra1 Is Nothing Then
            Return ""
        End If
        Dim First As String = Extra1.Substring(3, 4)
        Dim Second As String = Extra1.Substring(7)
        If First = "0000" And Second = "All" Then
            Return "HEAD"
        ElseIf First = "0000" And Second = "Head" Then
            Return "HEAD"
        Else
            Return First
        End If
    End Function
    ''' <summary>
    ''' Uses the same layout as GetYearByExtra1 but returns the country part, so "frm1851Canada"
    ''' gives "Canada". The two combined-census codes both give "US".
    ''' </summary>
    Private Function GetCountryByExtra1(ByVal Extra1 As Object) As String
        If Extra1 Is DBNull.Value OrElse Extra1 Is Nothing Then
            Return ""
        End If
        Dim First As String = Extra1.Substring(3, 4)
        Dim Second As String = Extra1.Substring(7)
        If First = "0000" And Second = "All" Then
            Return "US"
        ElseIf First = "0000" And Second = "Head" Then
            Return "US"
        Else
            Return Second
        End If
    End Function
    ''' <summary>
    ''' Opens its own connection from OldFenvalixConnectionString and reloads CountriesList with
    ''' CountryID and Country pairs. On any error it closes the connection if it is open and
    ''' rethrows.
    ''' </summary>
    Private Sub FillCountriesList()
        Dim cn As New OleDbConnection(OldFenvalixConnectionString)
        Try
            cn.Open()
            Dim oComm As New OleDbCommand("select CountryID,Country from tblCountry", cn)
            Dim oReader As OleDbDataReader = oComm.ExecuteReader
            ' The list is cleared only after the reader opens, so a failed query leaves the
            ' previous contents in place.
            CountriesList.Clear()
            Do While oReader.Read
                CountriesList.Add(oReader.Item("CountryID"), oReader.Item("Country"))
            Loop
            cn.Close()
        Catch ex As Exception
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Returns the DocumentID of the first row for PersonalFileID on the given connection. When no
    ''' row matches, ExecuteScalar yields Nothing, which converts to 0.
    ''' </summary>
    Private Function GetDocumentID(ByVal PersonalFileID As String, ByVal oConnect As OleDbConnection) As Integer
        Dim oComm As New OleDbCommand("select DocumentID from tblDocuments where PersonalFileID=?", oConnect)
        oComm.Parameters.AddWithValue("?", PersonalFileID)
        Return (oComm.ExecuteScalar)
    End Function
    ''' <summary>
    ''' Returns the ID for a nationality name and inserts the name first if it is missing. A null
    ''' name returns 0.
    ''' </summary>
    Private Function GetNationalityIDByName(ByVal Name As Object) As Integer
        If Name Is DBNull.Value OrElse Name Is Nothing Then Return 0
        Dim strExist As String = "select count(*) from tblNationality where Nationality=?"
        Dim strIsExist As String = "select NationalityID from tblNationality where Nationality=?"
        Dim strGetMax As String = "select max(NationalityID) from tblNationality "
        Dim ocm As New OleDbCommand
        ocm.Connection = oNewFenvalixConnect
        ocm.CommandText = strExist
        ocm.Parameters.AddWithValue("?", CStr(Name))
        If ocm.ExecuteScalar > 0 Then
            ' The name parameter added above stays bound, so the ID query reuses it.
            ocm.CommandText = strIsExist
            Return ocm.ExecuteScalar()
        Else
            ' Parameters are cleared because the max query has no placeholder. The name is added
            ' again at the insert.
            ocm.Parameters.Clear()
            ocm.CommandText = strGetMax
            ' An empty table gives a null maximum, which is treated as 0, so the first nationality
            ' gets ID 1.
            Dim i As Integer = IIf(IsDBNull(ocm.ExecuteScalar), 0, ocm.ExecuteScalar)
            Dim strInsertRow As String = "insert into tblNationality (NationalityID,Nationality) values(" & CStr(i + 1) & ",?)"
            ocm.CommandText = strInsertRow
            ocm.Parameters.AddWithValue("?", CStr(Name))
            ocm.ExecuteNonQuery()
            ' The recursive call finds the row just inserted, so it takes the lookup branch and
            ' returns the new ID.
            Return GetNationalityIDByName(Name)
        End If
    End Function
    ''' <summary>
    ''' Scans tblDocumentType on a second connection built from the same connection string, and
    ''' returns the DocumentTypeID of the first title that matches. No match, or an unknown country,
    ''' returns 0. The connection is closed in the Finally block.
    ''' </summary>
    Private Function GetDocumentTypeID(ByVal Year As String, ByVal Country As String, ByVal oConnect As OleDbConnection) As Integer
        Dim cn As New OleDbConnection(oConnect.ConnectionString)
        cn.Open()
        Try
        Dim oComm As New OleDbCommand("select * from tblDocumentType", cn)
        Dim oReader As OleDbDataReader = oComm.ExecuteReader
        Do While oReader.Read
            Dim sSourceTitle As String = oReader("DocumentType")
            Select Case Country
                Case "Canada"
                    'Ensure title is at least 7 chars.  Ensure first 7 chars match 
                    'Format of 8 chars CAN18512 , 9 chars  CAN1851 Census, or CAN1851 Slave List, etc..
                    If sSourceTitle.Length >= 7 AndAlso sSourceTitle.Substring(0, 3) = "CAN" AndAlso sSourceTitle.Substring(3, 4) = Year Then
                        'In the case of wider templates CANyyyyyyy, ensure the 8th char begins these extended templates
                        If sSourceTitle.Length > 7 Then
                            ' A longer title matches only when the text after the year is exactly
                            ' "Census". For 1851 this means "CAN1851Census", while "CAN1851 Slave
                            ' List" leaves the Select and the scan moves on.
                            If sSourceTitle.Substring(7) = "Census" Then
                                GetDocumentTypeID = oReader("DocumentTypeID")
                                Exit Do
                            End If
                            Exit Select
                        Else
                            'ElseIf the template is simple just CANyyyy
                            GetDocumentTypeID = oReader("DocumentTypeID")
                            Exit Do
                        End If
                    End If
                Case "US"
                    ' US titles use a two-letter prefix, so year "1880" matches "US1880" or
                    ' "US1880Census".
                    If sSourceTitle.Length >= 6 AndAlso sSourceTitle.Substring(0, 2) = "US" AndAlso sSourceTitle.Substring(2, 4) = Year Then
                        If sSourceTitle.Length > 6 Then
                            If sSourceTitle.Substring(6) = "Census" Then
                                GetDocumentTypeID = oReader("DocumentTypeID")
                                Exit Do
                            End If
                            Exit Select
                        Else
                            GetDocumentTypeID = oReader("DocumentTypeID")
                            Exit Do
                        End If
                    End If
                Case "UK"
                    ' UK titles follow the same two-letter pattern, such as "UK1881" or
                    ' "UK1881Census".
                    If sSourceTitle.Length >= 6 AndAlso sSourceTitle.Substring(0, 2) = "UK" AndAlso sSourceTitle.Substring(2, 4) = Year Then
                        If sSourceTitle.Length > 6 Then
                            If sSourceTitle.Substring(6) = "Census" Then
                                GetDocumentTypeID = oReader("DocumentTypeID")
                                Exit Do
                            End If
                            Exit Select
                        Else
                            GetDocumentTypeID = oReader("DocumentTypeID")
                            Exit Do
                        End If
                    End If
                Case "Ireland"
                    ' Ireland uses the prefix "IR", such as "IR1901" or "IR1901Census".
                    If sSourceTitle.Length >= 6 AndAlso sSourceTitle.Substring(0, 2) = "IR" AndAlso sSourceTitle.Substring(2, 4) = Year Then
                        If sSourceTitle.Length > 6 Then
                            If sSourceTitle.Substring(6) = "Census" Then
                                GetDocumentTypeID = oReader("DocumentTypeID")
                                Exit Do
                            End If
                            Exit Select
                        Else
                            GetDocumentTypeID = oReader("DocumentTypeID")
                            Exit Do
                        End If
                    End If
                Case "All"
                    ' The combined types match only with year "0000" and an exact title.
                    If (Year = "0000" AndAlso sSourceTitle = "AllCensusesEveryMember") Then
                        GetDocumentTypeID = oReader("DocumentTypeID")
                        Exit Do
                    End If
                Case "Head"
                    If (Year = "0000" AndAlso sSourceTitle = "AllCensusesHeadOfHousehold") Then
                        GetDocumentTypeID = oReader("DocumentTypeID")
                        Exit Do
                    End If
                ' Other country values match nothing, so the scan runs to the end and the result
                ' stays 0.
                Case Else
            End Select
        Loop
        Finally
            cn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Maps month numbers 1 to 12 to English month names; 0, 13 and any other value return an empty
    ''' string.
    ''' </summary>
    Private Function GetMonthNameByNumber(ByVal Month As Integer) As String
        Select Case Month
            Case 1 : Return "January"
            Case 2 : Return "February"
            Case 3 : Return "March"
            Case 4 : Return "April"
            Case 5 : Return "May"
            Case 6 : Return "June"
            Case 7 : Return "July"
            Case 8 : Return "August"
            Case 9 : Return "September"
            Case 10 : Return "October"
            Case 11 : Return "November"
            Case 12 : Return "December"
            Case Else : Return ""
        End Select
    End Function
#End Region

End Class
