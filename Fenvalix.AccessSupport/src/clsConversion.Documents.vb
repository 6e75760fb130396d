' Converts rows of an old documents table into the new tblDocuments table, one INSERT per row.
' tblDocuments loads the whole old table over the old connection and clears the output table. For
' each row it works out the document type, the translated event and repository IDs, a file path
' and file type from the #-separated File/File2 values, and place dictionary IDs, then builds a
' literal SQL INSERT in which QuotedFileLiteral quotes the file value. After each insert the same
' command object is reused for a parameterized thumbnail update and a TitleID update, which
' creates a census source for census rows that have no title. The row counter doubles as the new
' DocumentID and as the returned count, and the loop stops early when the shared cancel flag is
' set.
Imports VB = Microsoft.VisualBasic
Imports Fenvalix.Common
Imports System.Data.OleDb
Imports System.Collections.Generic
Imports System.Data
Imports System.ComponentModel
Imports System.IO

Partial Public Class clsConversion

    ''' <summary>
    ''' Produces the SQL text for the File column, passing the keyword Null through unchanged. One
    ''' pair of enclosing quotes is removed, inner quotes are doubled and the result is re-wrapped.
    ''' For example, the value "C:\a"b.jpg" with its outer quotes becomes "C:\a""b.jpg". A value
    ''' without enclosing quotes is only escaped and wrapped.
    ''' </summary>
    Private Shared Function QuotedFileLiteral(ByVal strValue As String) As String
        If strValue = "Null" Then Return strValue
        Dim strInner As String = strValue
        If strInner.Length >= 2 AndAlso strInner.StartsWith("""") AndAlso strInner.EndsWith("""") Then
            strInner = strInner.Substring(1, strInner.Length - 2)
        End If
        Return """" & strInner.Replace("""", """""") & """"
    End Function

    ''' <summary>
    ''' Returns the number of rows processed, as a string. That count is also the highest DocumentID
    ''' written. Any failing SQL statement for a row throws out of the function and ends the whole
    ''' conversion.
    ''' </summary>
    Private Function tblDocuments(ByVal st As stTablesArray, ByVal oOldFenvalixConnect As OleDbConnection, ByVal oNewFenvalixConnect As OleDbConnection) As String

        Dim di As Integer
        Dim diData As New OleDbCommandBuilder
        Dim diAdapter As New OleDbDataAdapter
        Dim sSyntax As String
        Dim diCommand As New OleDbCommand
        Dim odaDel As New OleDbDataAdapter
        Dim odcDel As New OleDbCommand
        Dim diFileDS As New DataSet
        Dim diOldAccessDS As New DataSet
        Dim sSQL As String
        Dim sSQLNew As String
        Dim s3ID As Integer, s2ID As Integer


        'set select statement
        sSQL = "select * from " & st.InputTableName & ""
        sSQLNew = "SELECT * from tblDocuments"

        Dim s As String


        Dim s1ID As Integer
        s3ID = 0
        s2ID = 0
        s1ID = 0

        diCommand.CommandText = sSQLNew

        diCommand.Connection = oNewFenvalixConnect
        diAdapter.SelectCommand = diCommand

        odcDel.CommandText = sSQL
        odcDel.Connection = oOldFenvalixConnect
        odaDel.SelectCommand = odcDel

        ' A single command object on the new connection carries the INSERT and every later UPDATE
        ' for each row. Its parameter list must therefore be left empty between statements.
        Dim odcInsert As New OleDbCommand
        odcInsert.Connection = oNewFenvalixConnect
        diAdapter.InsertCommand = odcInsert

        ' The old table is read completely into memory, and the loop below walks this snapshot
        ' rather than a live reader.
        odaDel.Fill(diOldAccessDS, st.InputTableName)
        diAdapter.Fill(diFileDS, st.OutputTableName)


        'Delete all old tblDocuments Data
        ClearNewFenvalixTable(oNewFenvalixConnect, st.OutputTableName)

        ' File handling needs both File and File2, and thumbnails need a Thumbnail column. Columns
        ' read directly with r(...) later, such as Year, Day and SD, must exist in the old table.
        Dim blFile As Boolean = IsFieldExists(diOldAccessDS.Tables(st.InputTableName), "File")
        Dim blFile2 As Boolean = IsFieldExists(diOldAccessDS.Tables(st.InputTableName), "File2")
        Dim blThumbnail As Boolean = IsFieldExists(diOldAccessDS.Tables(st.InputTableName), "Thumbnail")
        Dim blDescription As Boolean = IsFieldExists(diOldAccessDS.Tables(st.InputTableName), "Description")

        ' Counter passed to AddNewSource for each census source created, starting at 1 and
        ' advancing only when one is made.
        Dim iTitleId As Integer = 1
        For Each r As DataRow In diOldAccessDS.Tables(st.InputTableName).Rows
            ' di starts at 0, so the first row gets DocumentID 1. The later UPDATE statements
            ' locate the row through this same value.
            di += 1
            ' EndRowConversion at the end of the iteration is reached only when the row succeeds,
            ' because a failure throws out of the loop.
            BeginRowConversion(r, di)
            ' Reset per row because only the first Select Case branch assigns these place IDs.
            ' Without the reset, a later row of another type would inherit the previous row's
            ' values.
            s3ID = 0
            s2ID = 0
            s1ID = 0
            ' Concatenating with an empty string turns a null Year into "". The value goes into
            ' the Year column and is also passed to DocInfoGet and AddNewSource.
            Dim strOriginalText As Object = r("Year") & ""
            Dim strDay As Object = IsValidSizeValue(r("Day"), r("PersonalFileID"), "Day", r.Table.TableName, "Day", "tblDocuments")
            Dim strSourceJoinDate As DateTime = DateTime.Now()
            Dim userName As String = gstrUserName
            ' This initial Extra1 value only feeds DocInfoGet. Every branch of the Select Case
            ' below replaces it with the old SD value before the insert.
            Dim strOwnership As Object = IIf(IsDBNull(r("extra1")), "", r("extra1"))

            Dim intMonth As Integer = GetMonthNumberByName(r("Month"))
            Dim strDescript As String = ""

            ' The returned type selects the Select Case branch below and is written as
            ' DocumentTypeID.
            Dim typDocType As v3DocTypeEnum = DocInfoGet(r, mdsEvent, strOriginalText, strOwnership)

            Dim strFile As String = "Null"
            Dim strFileType As String = "Null"
            ' A null EventID becomes 0. Only positive IDs are translated through transET. A
            ' missing translation is logged and stored as 0. For example, old ID 42 mapped to 310
            ' is written as 310 into the EventID column.
            Dim intEventID As Integer = IIf(IsDBNull(r("EventID")), 0, r("EventID"))
            Dim intRepoID As Integer
            If intEventID > 0 Then
                If transET.ContainsKey(intEventID) Then
                    intRepoID = transET.Item(intEventID)
                Else
                    If intEventID > 0 Then
                        WriteToLog("InputTable=" & st.InputTableName & "; OutputTable=" & st.OutputTableName & String.Format(" Event not found for old eventID: {0}.", intEventID), "", ELogPriority.Information, False)
                    End If

                    intRepoID = 0
                End If
            Else
                intRepoID = 0
            End If

            If blDescription Then


                If IsDBNull(r("Description")) Then
                    strDescript = ""
                Else
                    ' Each double quote is doubled, so He said "hi" becomes He said ""hi"".
                    strDescript = CStr(r("Description")).Replace(Chr(34), Chr(34) + Chr(34))
                End If

            End If


            If blFile And blFile2 Then

                If IsDBNull(r("File")) And IsDBNull(r("File2")) Then
                    strFile = "Null"
                    strFileType = "Null"
                Else
                    Dim strSplit As String() = Nothing

                    ' When both columns hold a value, File wins because it is assigned second. The
                    ' #-separated value keeps element 1 when there are several parts and element 0
                    ' when there is only one. For example, "Photo#C:\a.jpg#" yields C:\a.jpg,
                    ' while "C:\a.jpg" yields itself.
                    If Not IsDBNull(r("File2")) Then strSplit = r("File2").Split("#")
                    If Not IsDBNull(r("File")) Then strSplit = r("File").Split("#")

                    If strSplit IsNot Nothing And UBound(strSplit) = 0 Then
                        strFile = strSplit(0)
                    ElseIf strSplit IsNot Nothing Then
                        strFile = strSplit(1)
                    End If

                    ' The path is wrapped in double quotes unless it already starts or ends with
                    ' one. The type checks below depend on this closing quote.
                    If Not strFile.StartsWith("""") And Not strFile.EndsWith("""") Then
                        strFile = If(UBound(strSplit) = 0, """" & strSplit(0) & """", """" & strSplit(1) & """")
                    End If

                    'bmp extension was missed
                    If strFile.ToLower.EndsWith("bmp""") Or strFile.ToLower.EndsWith("jpg""") Or strFile.ToLower.EndsWith("jpeg""") Or strFile.ToLower.EndsWith("gif""") Or strFile.ToLower.EndsWith("tif""") Or strFile.ToLower.EndsWith("tiff""") Or strFile.ToLower.EndsWith("png""") Then
                        ' Extensions are compared together with the closing quote after
                        ' lowercasing, so "C:\A.JPG" matches jpg". A value starting with "http or
                        ' "www is a Website, and anything else non-empty is a Document. The type
                        ' strings carry their own quotes and are inserted into the SQL as they
                        ' are.
                        strFileType = """Picture"""
                    ElseIf strFile.ToLower.StartsWith("""www") Or strFile.ToLower.StartsWith("""http") Then
                        strFileType = """Website"""
                    ElseIf strFile.Length > 0 Then
                        strFileType = """Document"""
                    Else
                        strFile = "Null"
                        strFileType = "Null"
                    End If
                End If

            End If

            ' The thumbnail is built only for Picture rows when the old table has a Thumbnail
            ' column. The quotes are removed to recover the file system path. On a missing or
            ' unreadable file the error is reported and logged, buf stays Nothing, and the row is
            ' still inserted without a thumbnail.
            Dim buf() As Byte = Nothing
            If blThumbnail And strFileType = """Picture""" Then
                Dim strImagePath As String = strFile.Trim(""""c)
                If File.Exists(strImagePath) Then
                    Try
                        buf = cDBImage.CreateThumbnailBytes(strImagePath, 100)
                    Catch ex As Exception
                        ImageFileError(di, "Image file '" & strFile & "' is inaccessible or wrong format. Can not create thumbnail.")
                        WriteToLog("Image file '" & strFile & "' is inaccessible or wrong format. Can not create thumbnail.", "", ELogPriority.Information, False)
                    End Try
                Else
                    ImageFileError(di, "Image file '" & strFile & "' is not found. Can not create thumbnail.")
                    WriteToLog("Image file '" & strFile & "' is not found. Can not create thumbnail.", "", ELogPriority.Information, False)
                End If
            End If

            Dim strCallNum As Object = New Object
            Dim strTypeData As Object = New Object
            Dim strStateID As Object = New Object
            Dim strExtra2 As Object = New Object


            ' Branches that do not assign one of these leave it Nothing, and Nothing is then
            ' passed to PR. The dtGenericDocument branch does this for the ED and OS columns.
            strCallNum = Nothing
            strTypeData = Nothing
            strStateID = Nothing
            strExtra2 = Nothing


            ' Per document type, decides which old columns feed the new ED column (strCallNum), OS
            ' (strTypeData), StateID, Extra1 (strOwnership) and Extra2. Every branch takes Extra1
            ' from the old SD.
            Select Case typDocType
                ' 1.1.7.6 Add Immigration docs
                Case v3DocTypeEnum.dtNaturalization, v3DocTypeEnum.dtNaturalization, v3DocTypeEnum.dtPassengerListEarly, v3DocTypeEnum.dtPassengerListLater, v3DocTypeEnum.dtNaturalization, v3DocTypeEnum.dtNaturalization, v3DocTypeEnum.dtNaturalization, v3DocTypeEnum.dtDirectory

                    ' 1.1.7.6 Change Call to Call#
                    strCallNum = r("Call#")
                    If Not IsDBNull(r("Extra2")) Then
                        Dim sp() As String = r("Extra2").Split("#")
                        If UBound(sp) = 0 Then
                            strTypeData = sp(0)
                            strTypeData = strTypeData.ToString.Replace("http://", "")
                        Else
                            strTypeData = sp(1)
                            strTypeData = strTypeData.ToString.Replace("http://", "")
                        End If
                    End If


                    ' These immigration and directory types always get StateID 0 instead of the
                    ' old StateID.
                    strStateID = 0
                    strOwnership = r("SD")

                    ' 1.1.7.6 Fix SD/ED problem
                    strExtra2 = r("Extra2")

                    ' 1.1.7.16 Add resolving ID for new Township/County/State fields
                    ' 1.1.4.5 Add Parish ID to reflect event town
                    ' Begin District & Suburb IDs use new table, 6.x
                    If Not IsDBNull(r("TownshipID")) AndAlso (r("TownshipID") > 0) Then

                        ' The township name is read through gclsDAFenvalix.Connection, while
                        ' county and village names come from the old database. Each name is then
                        ' mapped to a dictionary ID: Township to Parish, Place3 to District,
                        ' Place2 to Village.
                        Dim cmdTown As New OleDbCommand("Select Township from tblTownship where TownshipID=?", gclsDAFenvalix.Connection)
                        cmdTown.Parameters.AddWithValue("@TownshipID", r("TownshipID"))
                        Dim sTown As Object = cmdTown.ExecuteScalar()
                        ' AndAlso above keeps a null TownshipID from being compared with 0. A
                        ' DBNull name leaves ParishID at 0, as does a missing or non-positive ID.
                        If Not IsDBNull(sTown) Then
                            s3ID = GetDictID(CBLDictionary.DictionaryModesEnum.dmParish, sTown)
                        Else
                            s3ID = 0
                        End If
                    Else
                        s3ID = 0
                    End If

                    If Not IsDBNull(r("Place3ID")) AndAlso (r("Place3ID") > 0) Then

                        ' Same pattern as the township lookup, but the name is read from the old
                        ' database and becomes DistrictID.
                        Dim cmdCounty As New OleDbCommand("Select Place3 from tblPlace3 where Place3ID=?", oOldFenvalixConnect)
                        cmdCounty.Parameters.AddWithValue("@Place3ID", r("Place3ID"))
                        Dim sCounty As Object = cmdCounty.ExecuteScalar()
                        If Not IsDBNull(sCounty) Then
                            s2ID = GetDictID(CBLDictionary.DictionaryModesEnum.dmDistrict, sCounty)
                        Else
                            s2ID = 0
                        End If
                    Else
                        s2ID = 0
                    End If

                    ' v2.0 Change Place4 to Village field
                    If Not IsDBNull(r("Place2ID")) AndAlso (r("Place2ID") > 0) Then
                        ' The village name is read from the old database and becomes VillageID. A
                        ' null or non-positive Place2ID gives 0.
                        Dim cmdPlace4 As New OleDbCommand("Select Place2 from tblPlace2 where Place2ID=?", oOldFenvalixConnect)
                        cmdPlace4.Parameters.AddWithValue("@Place2ID", r("Place2ID"))
                        Dim sPlace4 As Object = cmdPlace4.ExecuteScalar()
                        If Not IsDBNull(sPlace4) Then

                            s1ID = GetDictID(CBLDictionary.DictionaryModesEnum.dmVillage, sPlace4)
                        Else
                            s1ID = 0
                        End If
                    Else
                        s1ID = 0
                    End If

                    ' End District & Suburb IDs use new table

                    ' 1.1.7.0 Change App/Cohab/Divorce SD for old public data from 'Pub Yr' to ED to make queries easier
                Case v3DocTypeEnum.dtCorrespondence, v3DocTypeEnum.dtMarriageRecord, v3DocTypeEnum.dtMarriageRecord, v3DocTypeEnum.dtMarriageRecord, v3DocTypeEnum.dtMarriageRecord, v3DocTypeEnum.dtMarriageRecord, v3DocTypeEnum.dtDeed

                    ' ED feeds both the ED column (through strCallNum) and Extra2, while the old
                    ' OS and StateID carry over.
                    strCallNum = r("ED")
                    strTypeData = r("OS")
                    strStateID = r("StateID")
                    strOwnership = r("SD")
                    strExtra2 = r("ED")

                ' Only StateID, Extra1 and Extra2 are set here, so ED and OS receive Nothing.
                Case v3DocTypeEnum.dtGenericDocument

                    strStateID = r("StateID")
                    strOwnership = r("SD")
                    strExtra2 = r("ED")

                Case v3DocTypeEnum.dtTaxRecord
                    ' Repeats the event translation done above. For a non-null EventID, the lookup
                    ' runs even when the ID is zero or negative, and only positive IDs are logged
                    ' when missing.
                    If Not IsDBNull(r("EventID")) Then

                        If transET.ContainsKey(r("EventID")) Then
                            intRepoID = transET.Item(r("EventID"))
                        Else
                            intRepoID = 0

                            If r("EventID") > 0 Then WriteToLog("Table=" & st.InputTableName & " to " & st.OutputTableName, String.Format(" Event Not found for old EventID:  {0}.", r("EventID")), ELogPriority.Information, False)
                        End If
                    Else
                        intRepoID = 0
                    End If

                    strCallNum = r("ED")
                    strTypeData = r("OS")
                    strStateID = r("StateID")
                    strExtra2 = r("Extra2")
                    strOwnership = r("SD")

                ' Unlisted types keep ED, OS, StateID and Extra2 from the same old columns.
                Case Else
                    strCallNum = r("ED")
                    strTypeData = r("OS")
                    strStateID = r("StateID")
                    strExtra2 = r("Extra2")
                    strOwnership = r("SD")
            End Select
            ' end v2.00 Updated code 

            ' 2.0.0.1 Revived repo ID transfer; removed repositoryID from event table.
            Dim intRepoIDSource As Integer = IIf(IsDBNull(r("RepositoryID")), -1, r("RepositoryID"))
            ' A null RepositoryID becomes -1 so that it skips the lookup and ends as 0. A found ID
            ' is translated through transAR; for example, old 7 mapped to 12 is written as 12. A
            ' missing positive ID is logged and written as 0.
            If intRepoIDSource >= 0 Then
                If transAR.ContainsKey(intRepoIDSource) Then
                    intRepoIDSource = transAR.Item(intRepoIDSource)
                Else
                    If intRepoIDSource > 0 Then WriteToLog("Table=" & st.InputTableName & " to " & st.OutputTableName, String.Format(" Repository not found for old RepositoryID: {0}.", intRepoIDSource), ELogPriority.Information, False)
                    intRepoIDSource = 0
                End If
            Else
                intRepoIDSource = 0
            End If

            ' A null Place3ID becomes 0. The INSERT stores this value plus mintDistrictIncreament,
            ' so if the offset were 100, old Place3ID 5 would be written as 105 and a null one as
            ' 100.
            Dim iP3ID As Integer = IIf(IsDBNull(r("Place3ID")), 0, r("Place3ID"))

            ' 2.0.1.0 Add District and Suburb fields, etc.
            '2.2.0.1 Remove District field; dict changes
            ' 2.2.1.1 Add original text field for docs (previously only sources)
            odcInsert.CommandText = "INSERT INTO tblDocuments([#OnFormB], [All], [Call#], CityID, CountryID, CountyID, [Current Function], [Day], Description, DocumentID, DocumentTypeID, ED, EventID, Extra1, Extra10, Extra2, Extra3, Extra4, Extra5, Extra6, Extra7, Extra8, Extra9, FHL, File, FileType, Foundation, Head, [Historic Function], [Historic Name], [Historical Significance], History, Item, Maps, [Month], MPub, [Original Owner], OS, Other, [Other Buildings/Features], [Other Name], Ownership, PersonalFileID, Place1ID, Place2ID, Place3ID, Place4ID, Place5ID, RepositoryID, Results, [Roll#], Roof, SD, [Search Objective], [Significance Statement], StateID, StreetID, [Time Period], [Title Search], TitleID, TownshipID, TypeID, UpdateDate, UpdatedBy, Walls, [Year], YearPub,ParishID,DistrictID,VillageID" & ") VALUES (" & PR(r("#onFormB")) & "," & PR(r("All")) & "," & PR(r("Call#")) _
            & "," & PR(r("CityID")) & "," & PR(r("CountryID")) & "," & PR(r("CountyID")) & ",Null," & PR(strDay) _
            & "," & PR(strDescript, eEnumTypeData.IsString) & "," & di & "," & typDocType & "," & PR(strCallNum) & "," & intRepoID & "," & PR(strOwnership) _
            & "," & PR(r("Extra10")) & "," & PR(strExtra2) & "," & PR(r("Extra3")) & "," & PR(r("Extra4")) & "," & PR(r("Extra5")) _
            & "," & PR(r("Extra6")) & "," & PR(r("Extra7")) & "," & PR(r("Extra8")) & "," & PR(r("Extra9")) & "," & PR(r("FHL")) _
            & "," & QuotedFileLiteral(strFile) & "," & strFileType _
            & ",Null" _
            & "," & PR(r("Head")) & ", Null, Null, Null, Null" & "," & PR(r("Item")) _
            & ", Null, " & PR(intMonth) & ", " & PR(r("MPub")) _
            & ",Null," & PR(strTypeData) & ", Null, Null , Null, Null, " _
            & PR(r("PersonalFileID")) & "," & PR(r("Place1ID")) & "," & PR(r("Place2ID")) & "," & CStr(iP3ID + mintDistrictIncreament) & "," & PR(r("Place4ID")) & "," & PR(r("Place5ID")) & "," & intRepoIDSource _
            & ",Null," & PR(r("Roll#")) & ", Null," & PR(r("SD")) & ",Null,Null," & PR(strStateID) _
            & ",Null, Null, Null," & PR(r("TitleID")) & ", " & PR(r("TownshipID")) & ",Null, " & PR(strSourceJoinDate) & ", " & PR(userName, eEnumTypeData.IsString) _
            & ", Null," & PR(strOriginalText) & "," & PR(r("YearPub")) & "," & CStr(s3ID) & "," & CStr(s2ID) & "," & CStr(s1ID) & ")"

            ' The INSERT built above writes di as DocumentID, the translated event ID into
            ' EventID, the Select Case values into ED, OS, StateID, Extra1 and Extra2, the current
            ' time and gstrUserName as the update stamp, and Null into columns with no old
            ' counterpart.
            Try
                odcInsert.ExecuteNonQuery()
                ' End v2.00 New command syntax
                ' 1.2.2.1 01/10/2012 Add thumbnail save
                If buf IsNot Nothing Then
                    ' The image bytes travel as a parameter instead of in the SQL text. The single
                    ' OleDb parameter binds to the one placeholder by position.
                    odcInsert.CommandText = "UPDATE tblDocuments SET Thumbnail=[@Thumbnail] Where DocumentID=" & di

                    Dim pThumb As New OleDbParameter("Thumbnail", buf)
                    odcInsert.Parameters.Add(pThumb)

                    odcInsert.ExecuteNonQuery()
                    ' Cleared so the TitleID UPDATE that follows on the same command carries no
                    ' leftover parameter.
                    odcInsert.Parameters.Clear()
                End If
                ' A census row without a TitleID gets a new source, and the returned ID is stored
                ' as its TitleID. Any other row with a null TitleID gets 0. A row that already has
                ' a TitleID keeps it.
                If r("Census") = True And IsDBNull(r("TitleID")) Then
                    Dim rd As New SourceDataStruct

                    rd.SrcMPub = r("MPub") & ""
                    rd.SrcRollNum = r("Roll#") & ""
                    rd.SrcCallNum = r("FHL") & ""
                    ' These still hold the surrounding quotes added above, for example "C:\a.jpg"
                    ' and "Picture". The Null keyword maps to "".
                    rd.DigitalFile = IIf(strFile = "Null", "", strFile)
                    rd.FileType = IIf(strFileType = "Null", "", strFileType)

                    ' Same repository translation as before the insert, applied to the new source.
                    Dim srcrepo As Integer = IIf(IsDBNull(r("RepositoryID")), -1, r("RepositoryID"))

                    If srcrepo >= 0 Then
                        If transAR.ContainsKey(srcrepo) Then
                            srcrepo = transAR.Item(srcrepo)
                        Else
                            If srcrepo > 0 Then WriteToLog("Table=" & st.InputTableName & " to " & st.OutputTableName, String.Format(" Repository not found for old RepositoryID: {0}.", srcrepo), ELogPriority.Information, False)
                            srcrepo = 0
                        End If
                    Else
                        srcrepo = 0
                    End If

                    ' iTitleId is passed in and then advanced after the update, so each census
                    ' source created in this run receives the next number.
                    Dim srcTitleID As Integer = AddNewSource(rd, strOriginalText & "", r("CountryID"), "", v3DocTypeEnum.dtAllCensuses, srcrepo, iTitleId)
                    Dim strSQL As String
                    strSQL = "Update tblDocuments SET TitleID=" & srcTitleID & " WHERE DocumentID=" & di
                    odcInsert.CommandText = strSQL
                    odcInsert.ExecuteNonQuery()

                    iTitleId = iTitleId + 1
                Else
                    ' 1.2.2.5 Set TitleID to 0 if null

                    If IsDBNull(r("TitleID")) Then
                        Dim strSQL As String
                        ' Stores 0 so the column never stays null for non-census rows.
                        strSQL = "Update tblDocuments SET TitleID=0 WHERE DocumentID=" & di
                        odcInsert.CommandText = strSQL
                        odcInsert.ExecuteNonQuery()
                    End If
                End If

            Catch ex As Exception
                ' The message names the row's PersonalFileID. The exception leaves the loop, so
                ' the rows after it are not converted.
                Throw New Exception("Document:  " & "PersonalFileID=" & r("PersonalFileID") & "  " & ex.Message & "")

            End Try

            EndRowConversion(di)

            ' Lets pending window messages run between rows, which is how a cancel request can set
            ' gCancelDBUpgrade during the loop.
            DoEvents()

            ' On cancel, returns the count of rows handled so far, including this one.
            If gCancelDBUpgrade Then Return CStr(di)

        Next
        ' After the last row this equals the number of old rows converted.
        Return CStr(di)

    End Function
End Class
