' Converts three legacy tables into the new database: titles become sources, photo files become
' image documents that each get their own source and person links, and people-file links become
' document links. Each function reads the old rows into a DataSet, clears the target table, then
' walks the rows and hands each one to a business object. Old repository and event IDs are
' translated through the transAR and transET dictionaries. Every row is wrapped in
' BeginRowConversion/EndRowConversion and followed by DoEvents. A count is returned as a string,
' including when the loop stops early because gCancelDBUpgrade is set.
Imports System.IO
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Fenvalix.Common

Partial Public Class clsConversion

#Region "Transfer table functions"

    ''' <summary>
    ''' Adds one source through CBLDoc.SourceManage for every row of the input title table and
    ''' returns the number of rows visited, which is also the number returned if the run is
    ''' cancelled.
    ''' </summary>
    Private Function tblTitle(ByVal st As stTablesArray, ByVal oOldFenvalixConnect As OleDbConnection, ByVal oNewFenvalixConnect As OleDbConnection) As String
        Dim i As Integer
        Try
            Dim DA As OleDbDataAdapter = New OleDbDataAdapter()
            Dim command As OleDbCommand = New OleDbCommand()
            Dim DAOld As OleDbDataAdapter = New OleDbDataAdapter()
            Dim commandOld As OleDbCommand = New OleDbCommand()
            Dim oDS As DataSet = New DataSet
            Dim oOldDS As DataSet = New DataSet
            Dim strOldSql, strSql As String
            ' Table names from st are concatenated into the SQL unquoted, so they must be plain
            ' identifiers the OleDb provider accepts as they stand.
            strOldSql = "select * from " & st.InputTableName & ""
            strSql = "select * from " & st.OutputTableName & ""

            command.CommandText = strSql
            command.Connection = oNewFenvalixConnect
            DA.SelectCommand = command
            commandOld.CommandText = strOldSql
            commandOld.Connection = oOldFenvalixConnect
            DAOld.SelectCommand = commandOld

            Dim oCBO As OleDbCommandBuilder = New OleDbCommandBuilder(DA)
            DAOld.Fill(oOldDS, st.InputTableName)
            DA.Fill(oDS, st.OutputTableName)
            ' The target is cleared after both tables are read but before any source is added, so
            ' a rerun starts from an emptied output table.
            ClearNewFenvalixTable(oNewFenvalixConnect, st.OutputTableName)
            ' Both columns are probed once per table because older databases may have either one.
            ' Only "File" drives file-name parsing, while "Thumbnail" only gates whether a
            ' thumbnail is built.
            Dim blnTitleThmbExists As Boolean = IsFieldExists(oOldDS.Tables(st.InputTableName), "Thumbnail") 'renamed from Thumbnail to File
            Dim blnTitleFileExists As Boolean = IsFieldExists(oOldDS.Tables(st.InputTableName), "File") 'renamed from Thumbnail to File
            For Each oRow As DataRow In oOldDS.Tables(st.InputTableName).Rows
                ' i is 1-based and serves as the row number for BeginRowConversion, ImageFileError
                ' and the returned count.
                i = i + 1
                BeginRowConversion(oRow, i)
                Dim oCBO2 = New CBLDoc

                Dim oParams As SourceDataStruct = New SourceDataStruct
                ' The old TitleID becomes the SourceID and is reused as the FilingRef text further
                ' down.
                oParams.SourceID = oRow.Item("TitleID")
                oParams.LegacyIDSR = 0
                oParams.LegacyID = oParams.LegacyIDSR
                If IsDBNull(oRow.Item("Title")) Then
                    oParams.SourceTitle = ""
                Else
                    oParams.SourceTitle = oRow.Item("Title")
                End If
                oParams.SourceLabel = oParams.SourceTitle
                ' The raw Location value, DBNull included, is handed to GetDictID, which returns
                ' the dictionary ID stored in IDLR.
                oParams.IDLR = GetDictID(CBLDictionary.DictionaryModesEnum.dmLocation, oRow.Item("Location"))

                ' A DBNull repository becomes -1 and falls to the outer Else, giving 0. For
                ' example, old ID 5 present in transAR is replaced by its mapped value, old ID 5
                ' absent logs a warning and becomes 0, and old ID 0 absent becomes 0 with no
                ' warning.
                oParams.IDAR = CInt(IIf(IsDBNull(oRow.Item("RepositoryID")), -1, oRow.Item("RepositoryID")))
                If oParams.IDAR >= 0 Then
                    If transAR.ContainsKey(oParams.IDAR) Then
                        oParams.IDAR = transAR(oParams.IDAR)
                    Else
                        ' Only positive IDs are worth a warning, since 0 is how the old data marks
                        ' no repository.
                        If oParams.IDAR > 0 Then
                            WriteToLog("Table=" & st.InputTableName & " to " & st.OutputTableName, String.Format(" Repository not found for old RepositoryID: {0}.", oParams.IDAR), ELogPriority.Warning, False)
                        End If
                        oParams.IDAR = 0
                    End If
                Else
                    oParams.IDAR = 0
                End If

                oParams.IDST = 0
                oParams.PublisherID = GetDictID(CBLDictionary.DictionaryModesEnum.dmName, oRow.Item("Publisher"))
                oParams.AuthorID = GetDictID(CBLDictionary.DictionaryModesEnum.dmName, oRow.Item("Author"))
                oParams.DocumentTypeID = v3DocTypeEnum.dtSourcesDocument 'in the old version there was only source documents
                ' Concatenating with "" turns a DBNull field into an empty string instead of
                ' failing the assignment, and the same idiom is used for the following text
                ' fields.
                oParams.Year = oRow.Item("YearPub") & ""
                oParams.ItemNumber = oRow.Item("Item") & ""

                oParams.SrcRollNum = oRow.Item("Roll#") & ""
                oParams.SrcCallNum = oRow.Item("Call#") & "" 'Source call number
                oParams.SrcNote = oRow.Item("Remarks") & ""
                oParams.CDCallNumber = oRow.Item("FHL") & ""

                Dim strFileName As String = ""
                Dim strFileType As String = ""
                If blnTitleFileExists Then
                    If IsDBNull(oRow.Item("File")) Then
                        strFileName = ""
                        strFileType = ""
                    Else
                        'format is FileName#Location. There could be only filename
                        Dim str() As String = oRow.Item("File").Split("#")
                        ' One part after splitting on '#' means the whole value is the name,
                        ' otherwise the second part is used and any further parts are ignored. For
                        ' example, "Letter#C:\Docs\a.PDF" is tested as "c:\docs\a.pdf" and classed
                        ' Document.
                        If UBound(str) = 0 Then
                            strFileName = str(0).ToLower
                        Else
                            strFileName = str(1).ToLower
                        End If
                        If strFileName.EndsWith("bmp") Or strFileName.EndsWith("jpg") Or strFileName.EndsWith("gif") Or strFileName.EndsWith("tif") Or strFileName.EndsWith("png") Then
                            strFileName = CStr(IIf(UBound(str) = 0, str(0), str(1)))
                            strFileType = "Picture"
                        ElseIf strFileName.StartsWith("www") Or strFileName.StartsWith("http") Then
                            strFileName = CStr(IIf(UBound(str) = 0, str(0), str(1)))
                            strFileType = "Website"
                        ElseIf strFileName.Length > 0 Then
                            strFileName = CStr(IIf(UBound(str) = 0, str(0), str(1)))
                            strFileType = "Document"
                        Else
                            ' Reached when the chosen part is empty, as with "Name#", which splits
                            ' into "Name" and "".
                            strFileName = ""
                            strFileType = ""
                        End If
                    End If
                    ' DigitalFile and FileType are assigned only when the old table has a File
                    ' column, otherwise they keep the struct's defaults.
                    oParams.DigitalFile = strFileName
                    oParams.FileType = strFileType
                End If

                oParams.Thumbnail = Nothing
                ' Without a File column strFileType stays empty, so a Thumbnail column alone never
                ' produces a thumbnail.
                If blnTitleThmbExists And strFileType = "Picture" Then
                    ' File.Exists resolves a relative name against the process's current
                    ' directory. A missing or unreadable image is recorded against row i and
                    ' logged as a warning, and the title is still added with no thumbnail.
                    If File.Exists(strFileName) Then
                        Try
                            oParams.Thumbnail = cDBImage.CreateThumbnailBytes(strFileName, 100)
                        Catch ex As Exception
                            ImageFileError(i, "Image file '" & strFileName & "' is inaccessible or wrong format. Can not create thumbnail.")
                            WriteToLog("Image file '" & strFileName & "' is inaccessible or wrong format. Can not create thumbnail.", "", ELogPriority.Warning, False)
                        End Try
                    Else
                        ImageFileError(i, "Image file '" & strFileName & "' is not found. Can not create thumbnail.")
                        WriteToLog("Image file '" & strFileName & "' is not found. Can not create thumbnail.", "", ELogPriority.Warning, False)
                    End If
                End If

                oParams.FilingRef = CStr(oParams.SourceID)
                oParams.UpdatedBy = ""
                ' The converted source carries no editor name and GetDefDate as its update date.
                oParams.UpdateDate = GetDefDate()

                oCBO2.SourceManage(enmActionTypes.atAdd, oParams)
                EndRowConversion(i)
                ' DoEvents lets the UI run between rows, which is how gCancelDBUpgrade can change
                ' during the loop. Cancelling returns the count reached so far instead of the full
                ' table.
                DoEvents()
                If gCancelDBUpgrade Then
                    tblTitle = CStr(i)
                    Exit Function
                End If
            Next
            tblTitle = CStr(i)
        Catch err As Exception
            ' The failure is logged with both table names before being rethrown to the caller, so
            ' a single bad row aborts the whole table.
            WriteToLog("An error occurred converting table " & st.InputTableName & " to " & st.OutputTableName, err.Message, ELogPriority.[Error], False)
            Throw err
        End Try

    End Function

    ''' <summary>
    ''' Adds one image document per old photo-file row, creates a photo-type source for it and
    ''' stores that source's ID on the new tblPhotoFiles row. It then copies the photo's
    ''' PeoplePhotoLink rows as person links and returns the number of photo rows visited.
    ''' </summary>
    Private Function tblPhotoFiles(ByVal st As stTablesArray, ByVal oOldFenvalixConnect As OleDbConnection, ByVal oNewFenvalixConnect As OleDbConnection) As String
        Dim i As Integer
        Dim DA As OleDbDataAdapter = New OleDbDataAdapter()
        Dim command As OleDbCommand = New OleDbCommand()
        Dim DAOld As OleDbDataAdapter = New OleDbDataAdapter()
        Dim commandOld As OleDbCommand = New OleDbCommand()
        Dim oDS As DataSet = New DataSet
        Dim oOldDS As DataSet = New DataSet
        Dim strOldSql, strSql As String
        strOldSql = "select * from " & st.InputTableName & ""
        strSql = "select * from " & st.OutputTableName & ""

        command.CommandText = strSql
        command.Connection = oNewFenvalixConnect
        DA.SelectCommand = command
        commandOld.CommandText = strOldSql
        commandOld.Connection = oOldFenvalixConnect
        DAOld.SelectCommand = commandOld

        Dim oCBO As OleDbCommandBuilder = New OleDbCommandBuilder(DA)
        DAOld.Fill(oOldDS, st.InputTableName)
        DA.Fill(oDS, st.OutputTableName)
        ClearNewFenvalixTable(oNewFenvalixConnect, st.OutputTableName)

        ' The person-link table is cleared as well, because its rows are rebuilt from
        ' PeoplePhotoLink photo by photo below.
        ClearNewFenvalixTable(oNewFenvalixConnect, "tblPeoplePhotoLink")

        ' Without the Slide column SlideChk keeps the struct's default value.
        Dim blnExistSlideField As Boolean = IsFieldExists(oOldDS.Tables(st.InputTableName), "Slide") 'Sub text created in v13. Before PhotoFolders used
        Dim blnExistEventID As Boolean = IsFieldExists(oOldDS.Tables(st.InputTableName), "EventID")

        For Each oRow As DataRow In oOldDS.Tables(st.InputTableName).Rows
            i = i + 1
            BeginRowConversion(oRow, i)

            Dim oCBO2 = New CBLImage
            Dim oParams As CBLImage.ImageStruct = New CBLImage.ImageStruct

            ' The new ID is the current maximum plus one, read fresh for every row, so ImageManage
            ' must have stored the previous photo before the next MaxDocIDGet. The old PhotoFileID
            ' survives in PhotoFile and is used to look up the links.
            oParams.PhotoFileID = oCBO2.MaxDocIDGet() + 1 'New number, do not use number of old fenvalixV3
            ' The same type value is passed to oCBO2.Link further down, so the two must be kept in
            ' step.
            oParams.DocumentTypeID = 127 'Image
            oParams.PhotoFile = oRow.Item("PhotoFileID") & ""
            oParams.Description = oRow.Item("Description") & ""
            oParams.Year = oRow.Item("Year") & ""
            oParams.MonthID = GetMonthNumberByName(oRow.Item("Month"))
            oParams.Day = oRow.Item("Day") & ""
            ' A DBNull checkbox becomes False before CBool, and the next three flags follow the
            ' same pattern.
            oParams.OriginalChk = CBool(IIf(IsDBNull(oRow.Item("Original")), False, oRow.Item("Original")))
            oParams.CopyChk = CBool(IIf(IsDBNull(oRow.Item("Copy")), False, oRow.Item("Copy")))
            oParams.NegChk = CBool(IIf(IsDBNull(oRow.Item("Neg")), False, oRow.Item("Neg")))
            oParams.DigitizedChk = CBool(IIf(IsDBNull(oRow.Item("Digitized")), False, oRow.Item("Digitized")))
            oParams.RepositoryID = CInt(IIf(IsDBNull(oRow.Item("RepositoryID")), -1, oRow.Item("RepositoryID")))
            If oParams.RepositoryID >= 0 Then
                If transAR.ContainsKey(oParams.RepositoryID) Then
                    oParams.RepositoryID = transAR(oParams.RepositoryID)
                Else
                    If oParams.RepositoryID > 0 Then
                        WriteToLog("Table=" & st.InputTableName & " to " & st.OutputTableName, String.Format(" Repository not found for old RepositoryID: {0}.", oParams.RepositoryID), ELogPriority.Warning, False)
                    End If
                    oParams.RepositoryID = 0
                End If
            Else
                oParams.RepositoryID = 0
            End If

            If blnExistSlideField Then
                oParams.SlideChk = CBool(IIf(IsDBNull(oRow.Item("Slide")), False, oRow.Item("Slide")))
            End If
            ' A missing EventID column or a DBNull value gives 0. A positive old ID that is absent
            ' from transET is logged and also becomes 0.
            If blnExistEventID AndAlso Not IsDBNull(oRow.Item("EventID")) Then
                If transET.ContainsKey(oRow("EventID")) Then
                    oParams.EventID = transET(oRow("EventID"))
                Else
                    If oRow("EventID") > 0 Then
                        WriteToLog("Table=" & st.InputTableName & " to " & st.OutputTableName, String.Format(" Event not found for old EventID: {0}.", oRow("EventID")), ELogPriority.Warning, False)
                    End If
                    oParams.EventID = 0
                End If
            Else
                oParams.EventID = 0
            End If

            Dim strFileName As String = ""
            Dim strFileType As String = ""
            If IsDBNull(oRow.Item("File")) Then
                strFileName = ""
                strFileType = ""
            Else
                'format is FileName#Location. There could be only filename
                Dim str() As String = oRow.Item("File").Split("#")
                If UBound(str) = 0 Then
                    strFileName = str(0).ToLower
                Else
                    strFileName = str(1).ToLower
                End If
                ' The web prefix is tested first here, so a URL ending in an image extension is
                ' stored as Website, not Picture.
                If strFileName.StartsWith("www") Or strFileName.StartsWith("http") Then
                    strFileName = CStr(IIf(UBound(str) = 0, str(0), str(1)))
                    strFileType = "Website"
                ElseIf strFileName.EndsWith("bmp") Or strFileName.EndsWith("jpg") Or strFileName.EndsWith("gif") Or strFileName.EndsWith("tif") Or strFileName.EndsWith("png") Then
                    strFileName = CStr(IIf(UBound(str) = 0, str(0), str(1)))
                    strFileType = "Picture"
                ElseIf strFileName.Length > 0 Then
                    strFileName = CStr(IIf(UBound(str) = 0, str(0), str(1)))
                    strFileType = "Document"
                Else
                    strFileName = ""
                    strFileType = ""
                End If
            End If
            oParams.File = strFileName
            oParams.FileType = strFileType

            oParams.Thumbnail = Nothing
            If strFileType = "Picture" Then
                ' CR and LF are stripped only from the path used to find and read the image, while
                ' oParams.File was already assigned with them intact.
                strFileName = strFileName.Replace(vbCr, "")
                strFileName = strFileName.Replace(vbLf, "")
                If File.Exists(strFileName) Then
                    Try
                        oParams.Thumbnail = cDBImage.CreateThumbnailBytes(strFileName, 100)
                    Catch ex As Exception
                        ImageFileError(i, "Image file '" & strFileName & "' is inaccessible or wrong format. Can not create thumbnail.")
                        WriteToLog("Image file '" & strFileName & "' is inaccessible or wrong format. Can not create thumbnail.", "", ELogPriority.Warning, False)
                    End Try
                Else
                    ImageFileError(i, "Image file '" & strFileName & "' is not found. Can not create thumbnail.")
                    WriteToLog("Image file '" & strFileName & "' is not found. Can not create thumbnail.", "", ELogPriority.Warning, False)
                End If

            End If

            ' The image row must exist before the UPDATE below, because that statement locates it
            ' by the new PhotoFileID.
            oCBO2.ImageManage(enmActionTypes.atAdd, oParams) 'add photo doc
            '----------------------------------------------internal source photo file number and update in tblphotofiles SourceID
            Dim intRepositoryID As Integer = CInt(IIf(IsDBNull(oRow.Item("RepositoryID")), -1, oRow.Item("RepositoryID")))
            If intRepositoryID >= 0 Then
                If transAR.ContainsKey(intRepositoryID) Then
                    intRepositoryID = transAR(intRepositoryID)
                Else
                    If intRepositoryID > 0 Then
                        WriteToLog("Table=" & st.InputTableName & " to " & st.OutputTableName, String.Format(" Repository not found for old RepositoryID: {0}.", intRepositoryID), ELogPriority.Warning, False)
                    End If
                    intRepositoryID = 0
                End If
            Else
                intRepositoryID = 0
            End If

            Dim intSourceID As Integer
            ' Creates a photo-type source titled with the photo's description and returns its new
            ' ID, which is written into tblPhotoFiles.SourceID.
            intSourceID = AddNewSource(New SourceDataStruct, "", 0, oRow.Item("Description") & "", v3DocTypeEnum.dtPhoto, intRepositoryID, -1)
            Dim strUpdateSQL As String = "Update tblPhotoFiles SET SourceID=" & intSourceID & " WHERE PhotoFileID=" & oParams.PhotoFileID
            Dim commandInsert As OleDbCommand = New OleDbCommand(strUpdateSQL, oNewFenvalixConnect)
            commandInsert.ExecuteNonQuery()

            ' The old command and adapter are reused for each photo. Parameters are cleared every
            ' time so exactly one value binds to the positional '?'. With OleDb the parameter name
            ' is not used for matching.
            strOldSql = "select * from PeoplePhotoLink where PhotoFileID=?" 'tblPeoplePhotoLink changed from PeoplePhotoLink

            command.CommandText = strSql
            command.Connection = oNewFenvalixConnect
            DA.SelectCommand = command
            commandOld.CommandText = strOldSql
            commandOld.Parameters.Clear()
            ' The old PhotoFileID is bound as a string.
            commandOld.Parameters.AddWithValue("PhotoFileID", oRow.Item("PhotoFileID") & "")
            commandOld.Connection = oOldFenvalixConnect
            DAOld.SelectCommand = commandOld

            Dim oDSLinks As DataSet = New DataSet
            DAOld.Fill(oDSLinks, "PeoplePhotoLink")
            ' The Entered column is optional, and without it every link gets the default date and
            ' an empty editor.
            Dim blnExistEntered As Boolean = IsFieldExists(oDSLinks.Tables("PeoplePhotoLink"), "Entered")
            For Each oRowLink As DataRow In oDSLinks.Tables("PeoplePhotoLink").Rows
                Dim oParamsLink As CBLImage.ImageDetail = New CBLImage.ImageDetail
                ' Each link ID is the table maximum plus one, read again for every link, so it
                ' depends on each ImageDetailUpdate storing its row before the next read.
                oParamsLink.ID = MaxIDGet("tblPeoplePhotoLink", "ID") + 1
                oParamsLink.PersonID = oRowLink.Item("PersonID")
                oParamsLink.PhotoFileID = oParams.PhotoFileID
                oParamsLink.Age = oRowLink.Item("Age") & ""
                oParamsLink.SurnameID = CInt(IIf(IsDBNull(oRowLink("SurnameID")), 0, oRowLink("SurnameID")))
                oParamsLink.GivenID = CInt(IIf(IsDBNull(oRowLink("GivenID")), 0, oRowLink("GivenID")))
                oParamsLink.Remarks = oRowLink.Item("Remarks") & ""
                If blnExistEntered Then
                    ' A link marked as entered is stamped with today's date and the current user
                    ' name.
                    If oRowLink.Item("Entered") = True Then
                        oParamsLink.UpdateDate = Now.Date
                        oParamsLink.UpdatedBy = gstrUserName
                    Else
                        oParamsLink.UpdateDate = GetDefDate()
                        oParamsLink.UpdatedBy = ""
                    End If
                Else
                    oParamsLink.UpdateDate = GetDefDate()
                    oParamsLink.UpdatedBy = ""
                End If
                ' The link is created with the new PhotoFileID and the old PersonID before its
                ' details are written.
                oCBO2.Link(127, oParams.PhotoFileID, oParamsLink.PersonID)
                oCBO2.ImageDetailUpdate(v3DocTypeEnum.dtPhoto, oParamsLink)
            Next
            EndRowConversion(i)
            DoEvents()
            If gCancelDBUpgrade Then
                tblPhotoFiles = CStr(i)
                Exit Function
            End If

        Next
        tblPhotoFiles = CStr(i)

    End Function

    ''' <summary>
    ''' Copies old PeopleFileLink rows reached through their Document row, keeping only documents
    ''' whose type passes the filter below. It returns the number of links
    ''' AddNewRowTo_tblPeopleFileLinkDocument reports as added, not the number visited.
    ''' </summary>
    Private Function tblPeopleFileLinkDocument(ByVal st As stTablesArray, ByVal oOldFenvalixConnect As OleDbConnection, ByVal oNewFenvalixConnect As OleDbConnection) As String  'tblPeopleFileLinkDocument changed from PeopleFileLink
        Dim i As Integer
        Dim DaOld As OleDbDataAdapter = New OleDbDataAdapter()
        Dim commandOld As OleDbCommand = New OleDbCommand()
        Dim oOldDS As DataSet = New DataSet
        Dim strOldSql As String
        Dim strSql As String
        Dim relDocument As DataRelation

        ' Both old tables are read through the same adapter by swapping its SelectCommand. Neither
        ' table name comes from st.
        strSql = "select * from Document"
        strOldSql = "select * from PeopleFileLink"
        DaOld.SelectCommand = New OleDbCommand(strSql, oOldFenvalixConnect)
        DaOld.Fill(oOldDS, "Document")
        DaOld.SelectCommand = New OleDbCommand(strOldSql, oOldFenvalixConnect)
        DaOld.Fill(oOldDS, "PeopleFileLink")

        ' The relation is added without constraints, so a duplicate PersonalFileID in Document or a
        ' link without a matching document does not stop the table's conversion.
        ' Links are reached only through their Document row.
        relDocument = New System.Data.DataRelation("rlDocument", oOldDS.Tables("Document").Columns("PersonalFileID"), oOldDS.Tables("PeopleFileLink").Columns("PersonalFileID"), False)
        oOldDS.Relations.Add(relDocument)

        ' These column flags go into class fields instead of locals, so other members of the class
        ' called during this conversion can see them.
        mblnPFLReference = IsFieldExists(oOldDS.Tables("PeopleFileLink"), "Reference")
        mblnPFLDescription = IsFieldExists(oOldDS.Tables("PeopleFileLink"), "Description")
        mblnPFLColor = IsFieldExists(oOldDS.Tables("PeopleFileLink"), "Color")
        mblnPFLEntered = IsFieldExists(oOldDS.Tables("PeopleFileLink"), "Entered")

        FillCountriesList()
        ClearNewFenvalixTable(oNewFenvalixConnect, "tblPeopleFileLinkDocument")  'tblPeopleFileLinkDocument changed from PeopleFileLink

        ' A Document row with no matching link produces no output.
        For Each oRow As DataRow In relDocument.ParentTable.Rows
            Dim oChRows As DataRow()
            oChRows = oRow.GetChildRows("rlDocument")
            For Each oChRow As DataRow In oChRows
                ' The type depends only on the parent Document row, so every child of that
                ' document gets the same result.
                Dim bt As v3DocTypeEnum = DocInfoGet(oRow, mdsEvent, "", "") 'determine object record type
                ' This relies on the enum order: every value from dtGenericDocument through dtSSDI
                ' passes, plus dtResearch. Reordering the enum changes which documents are copied.
                If (bt >= v3DocTypeEnum.dtGenericDocument AndAlso bt <= v3DocTypeEnum.dtSSDI) OrElse bt = v3DocTypeEnum.dtResearch Then
                    ' BeginRowConversion receives the count of successful adds, while the add
                    ' receives that count plus one. A failed add leaves i unchanged, so after
                    ' three successes a failing link and the next link are both numbered 4.
                    BeginRowConversion(oRow, i)
                    If AddNewRowTo_tblPeopleFileLinkDocument(oRow, oChRow, oNewFenvalixConnect, i + 1, bt) Then 'add document only for specific doc types.
                        i = i + 1
                    End If
                    EndRowConversion(i)
                End If
                ' The UI is serviced and cancellation checked for every link, including those
                ' skipped by the type filter.
                DoEvents()
                If gCancelDBUpgrade Then
                    tblPeopleFileLinkDocument = CStr(i)
                    Exit Function
                End If

            Next
        Next

        tblPeopleFileLinkDocument = CStr(i)

    End Function

#End Region

End Class
