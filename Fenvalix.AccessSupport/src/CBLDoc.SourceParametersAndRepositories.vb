' Builds OLE DB parameters for a source record, and reads, finds, deletes and saves repository
' rows in tblAR, all through gclsDAFenvalix and its shared command mcomCommand. Because that
' command is reused, each repository method clears its Parameters before adding its own and then
' executes. FenvalixSourceParametersFill clears nothing, so its caller must clear the collection
' first and run the statement before anything else touches it. Missing values follow set
' conventions: ID-like fields go out as 0, other empty fields as DBNull, and repository records
' use -1 or 0 in IDAR to mark a blank or unfound record.
Imports System.Data.OleDb
Imports Fenvalix.Common

Partial Public Class CBLDoc


    ''' <summary>
    ''' Appends one parameter per source field to the shared command in a fixed order. OLE DB binds
    ''' parameters by position, not by name, so this order must match the placeholders of whatever
    ''' statement runs next. In VB, comparing with Nothing means the type's default value, so a
    ''' number of 0 and a string that is either Nothing or "" all count as missing. IIf evaluates
    ''' both branches before it chooses, so neither branch may rely on the test having passed.
    ''' </summary>
    Public Sub FenvalixSourceParametersFill(ByVal Actiontype As MCommon.enmActionTypes, ByVal iNewSource As SourceDataStruct)

        Dim collIParams As OleDbParameterCollection

        '        updatedby, updatedate, sourceid
        collIParams = gclsDAFenvalix.mcomCommand.Parameters

        ' For ID and foreign-key fields, a missing value becomes 0, never DBNull. For an Integer,
        ' "= Nothing" is the same as "= 0", so these expressions send the field's own value either
        ' way.
        collIParams.AddWithValue(FieldNameToParamName(SOURCE_COL_SOURCEID), IIf(iNewSource.SourceID = Nothing, 0, iNewSource.SourceID))
        collIParams.AddWithValue(FieldNameToParamName("LegacyID"), IIf(iNewSource.LegacyID = Nothing, 0, iNewSource.LegacyID))

        ' Title and label are cleaned before use, so stored text never holds line breaks. CRLF
        ' pairs are removed first, then lone CRs. For example, "Vol 1" & vbCrLf & "Part 2" becomes
        ' "Vol 1Part 2".
        iNewSource.SourceTitle = If(iNewSource.SourceTitle = Nothing, "", iNewSource.SourceTitle.Replace(vbCrLf, ""))

        ' A Nothing label becomes "" here, so the Replace calls below cannot fail on a null
        ' string.
        If String.IsNullOrEmpty(iNewSource.SourceLabel) Then
            iNewSource.SourceLabel = ""
        End If
        iNewSource.SourceLabel = iNewSource.SourceLabel.Replace(vbCrLf, "")
        iNewSource.SourceTitle = iNewSource.SourceTitle.Replace(vbCr, "")
        iNewSource.SourceLabel = iNewSource.SourceLabel.Replace(vbCr, "")

        ' An empty title becomes DBNull. The test runs before Trim, so a title made only of spaces
        ' passes the test and is stored as "" after trimming. The same holds for the label.
        collIParams.AddWithValue(FieldNameToParamName("SourceTitle"), IIf(iNewSource.SourceTitle = Nothing, DBNull.Value, Trim(iNewSource.SourceTitle)))
        ' For numeric fields such as Year, edition or volume, a value of 0 is sent as DBNull
        ' rather than 0.
        collIParams.AddWithValue(FieldNameToParamName("Year"), IIf(iNewSource.Year = Nothing, DBNull.Value, iNewSource.Year))
        collIParams.AddWithValue(FieldNameToParamName(SOURCE_COL_EDITION_NUMBER), IIf(iNewSource.EditionNumber = Nothing, DBNull.Value, iNewSource.EditionNumber))
        collIParams.AddWithValue(FieldNameToParamName(SOURCE_COL_VOLUME_NUMBER), IIf(iNewSource.VolumeNumber = Nothing, DBNull.Value, iNewSource.VolumeNumber))
        collIParams.AddWithValue(FieldNameToParamName(SOURCE_COL_NUMBER_OFVOLUMES), IIf(iNewSource.NumberOfVolumes = Nothing, DBNull.Value, iNewSource.NumberOfVolumes))
        collIParams.AddWithValue(FieldNameToParamName(SOURCE_COL_REPRINT_YEAR), IIf(iNewSource.ReprintYear = Nothing, DBNull.Value, iNewSource.ReprintYear))
        collIParams.AddWithValue(FieldNameToParamName("Cost"), IIf(iNewSource.Cost = Nothing, DBNull.Value, iNewSource.Cost))
        collIParams.AddWithValue(FieldNameToParamName(SOURCE_COL_DIGITAL_FILE), IIf(iNewSource.DigitalFile = Nothing, DBNull.Value, iNewSource.DigitalFile))
        collIParams.AddWithValue(FieldNameToParamName(SOURCE_COL_URL), IIf(iNewSource.URL = Nothing, DBNull.Value, iNewSource.URL))
        collIParams.AddWithValue(FieldNameToParamName(SOURCE_COL_SOURCE_LABEL), IIf(iNewSource.SourceLabel = Nothing, DBNull.Value, Trim(iNewSource.SourceLabel)))
        collIParams.AddWithValue(FieldNameToParamName(SOURCE_COL_SOURCE_LOCATION), IIf(iNewSource.SourceLocation = Nothing, DBNull.Value, iNewSource.SourceLocation))
        ' Publisher, author, month and the later ID columns take 0 when missing, unlike the text
        ' fields around them, which take DBNull.
        collIParams.AddWithValue(FieldNameToParamName(SOURCE_COL_CD_PUBLISHERID), IIf(iNewSource.CDPublisherID = Nothing, 0, iNewSource.CDPublisherID))
        collIParams.AddWithValue(FieldNameToParamName(SOURCE_COL_CD_CALL_NUMBER), IIf(iNewSource.CDCallNumber = Nothing, DBNull.Value, iNewSource.CDCallNumber))
        collIParams.AddWithValue(FieldNameToParamName(SOURCE_COL_CD_ITEM_NUMBER), IIf(iNewSource.CDItemNumber = Nothing, DBNull.Value, iNewSource.CDItemNumber))
        collIParams.AddWithValue(FieldNameToParamName(SOURCE_COL_PERSON_NAME), IIf(iNewSource.PersonName = Nothing, DBNull.Value, iNewSource.PersonName))
        collIParams.AddWithValue(FieldNameToParamName(SOURCE_COL_CERTIFICATE_NUMBER), IIf(iNewSource.CertificateNumber = Nothing, DBNull.Value, iNewSource.CertificateNumber))
        collIParams.AddWithValue(FieldNameToParamName(SOURCE_COL_LOCATION), IIf(iNewSource.Location = Nothing, DBNull.Value, iNewSource.Location))
        collIParams.AddWithValue(FieldNameToParamName(SOURCE_COL_ARTICLE_TITLE), IIf(iNewSource.ArticleTitle = Nothing, DBNull.Value, iNewSource.ArticleTitle))
        collIParams.AddWithValue(FieldNameToParamName(SOURCE_COL_ARTICLE_AUTHOR), IIf(iNewSource.AuthorID = Nothing, 0, iNewSource.AuthorID))
        collIParams.AddWithValue(FieldNameToParamName(SOURCE_COL_PUBL_MONTH), IIf(iNewSource.PublMonth = Nothing, 0, iNewSource.PublMonth))
        collIParams.AddWithValue(FieldNameToParamName(SOURCE_COL_PUBL_DAY), IIf(iNewSource.PublDay = Nothing, DBNull.Value, iNewSource.PublDay))
        collIParams.AddWithValue(FieldNameToParamName(SOURCE_COL_ITEM_NUMBER), IIf(iNewSource.ItemNumber = Nothing, DBNull.Value, iNewSource.ItemNumber))
        collIParams.AddWithValue(FieldNameToParamName(SOURCE_COL_FILE_NUMBER), IIf(iNewSource.FileNumber = Nothing, DBNull.Value, iNewSource.FileNumber))
        collIParams.AddWithValue(FieldNameToParamName(SOURCE_COL_COLLECTION_NUMBER), IIf(iNewSource.CollectionNumber = Nothing, DBNull.Value, iNewSource.CollectionNumber))
        collIParams.AddWithValue(FieldNameToParamName(SOURCE_COL_FILE_OR_COLLECTION_NAME), IIf(iNewSource.FileOrCollectionName = Nothing, DBNull.Value, iNewSource.FileOrCollectionName))
        ' DownloadDate, UpdateDate and UpdatedBy are passed as they are, with no missing-value
        ' substitution.
        collIParams.AddWithValue(FieldNameToParamName(SOURCE_COL_DOWNLOAD_DATE), iNewSource.DownloadDate)
        collIParams.AddWithValue(FieldNameToParamName("CityID"), IIf(iNewSource.CityID = Nothing, 0, iNewSource.CityID))
        collIParams.AddWithValue(FieldNameToParamName("StateID"), IIf(iNewSource.StateID = Nothing, 0, iNewSource.StateID))
        collIParams.AddWithValue(FieldNameToParamName("CountryID"), IIf(iNewSource.CountryID = Nothing, 0, iNewSource.CountryID))
        collIParams.AddWithValue(FieldNameToParamName("DocumentTypeID"), IIf(iNewSource.DocumentTypeID = Nothing, 0, iNewSource.DocumentTypeID))
        collIParams.AddWithValue(FieldNameToParamName("PublisherID"), IIf(iNewSource.PublisherID = Nothing, 0, iNewSource.PublisherID))
        collIParams.AddWithValue(FieldNameToParamName(DOCUMENT_COL_FILE_TYPE), IIf(iNewSource.FileType = Nothing, DBNull.Value, iNewSource.FileType))
        ' Thumbnail and BulkCapture are tested with Is Nothing, a reference check, so only a null
        ' reference is replaced, with 0 and DBNull respectively.
        collIParams.AddWithValue(FieldNameToParamName("Thumbnail"), IIf(iNewSource.Thumbnail Is Nothing, 0, iNewSource.Thumbnail))
        collIParams.AddWithValue(FieldNameToParamName(SOURCE_COL_IDLR), IIf(iNewSource.IDLR = Nothing, 0, iNewSource.IDLR))
        collIParams.AddWithValue(FieldNameToParamName("UpdateDate"), iNewSource.UpdateDate)
        collIParams.AddWithValue(FieldNameToParamName("UpdatedBy"), iNewSource.UpdatedBy)
        collIParams.AddWithValue(FieldNameToParamName(SOURCE_COL_BULKCAPTURE), IIf(iNewSource.BulkCapture Is Nothing, DBNull.Value, iNewSource.BulkCapture))
        collIParams.AddWithValue(FieldNameToParamName(SOURCE_COL_SRCNOTE), IIf(iNewSource.SrcNote = Nothing, DBNull.Value, iNewSource.SrcNote))
        collIParams.AddWithValue(FieldNameToParamName(SOURCE_COL_SRCMPUB), IIf(iNewSource.SrcMPub = Nothing, DBNull.Value, iNewSource.SrcMPub))
        collIParams.AddWithValue(FieldNameToParamName(SOURCE_COL_SRCROLLNUM), IIf(iNewSource.SrcRollNum = Nothing, DBNull.Value, iNewSource.SrcRollNum))
        collIParams.AddWithValue(FieldNameToParamName(SOURCE_COL_IDST), IIf(iNewSource.IDST = Nothing, 0, iNewSource.IDST))
        collIParams.AddWithValue(FieldNameToParamName("IDAR"), IIf(iNewSource.IDAR = Nothing, 0, iNewSource.IDAR))
        collIParams.AddWithValue(FieldNameToParamName(SOURCE_COL_FILINGREF), IIf(iNewSource.FilingRef = Nothing, DBNull.Value, iNewSource.FilingRef))
        collIParams.AddWithValue(FieldNameToParamName(SOURCE_COL_SRCCALLNUM), IIf(iNewSource.SrcCallNum = Nothing, DBNull.Value, iNewSource.SrcCallNum))
        collIParams.AddWithValue(FieldNameToParamName(SOURCE_COL_CREDITLINE), IIf(iNewSource.CreditLine = Nothing, DBNull.Value, iNewSource.CreditLine))
        collIParams.AddWithValue(FieldNameToParamName("ItemTypeID"), IIf(iNewSource.ItemTypeID = Nothing, 0, iNewSource.ItemTypeID))
        collIParams.AddWithValue(FieldNameToParamName("MediaTypeID"), IIf(iNewSource.MediaTypeID = Nothing, 0, iNewSource.MediaTypeID))
        collIParams.AddWithValue(FieldNameToParamName(SOURCE_COL_CD_PUBL_YEAR), IIf(iNewSource.CDPublYear = Nothing, DBNull.Value, iNewSource.CDPublYear))

    End Sub

    ''' <summary>
    ''' Resets every field of the caller's repository variable in place, since it is ByRef. The ID
    ''' fields are set to -1, which differs from the 0 that ReposGet uses when no row is found.
    ''' </summary>
    Public Sub RepositoryClear(ByRef udtRepos As Repository)

        udtRepos.IDAR = -1
        udtRepos.AddrName = ""
        udtRepos.Address1 = ""
        udtRepos.Address2 = ""
        udtRepos.City = ""
        udtRepos.State = ""
        udtRepos.ZipCode = ""
        udtRepos.Country = ""
        udtRepos.Phone1 = ""
        udtRepos.Phone2 = ""
        udtRepos.Email = ""
        udtRepos.HomePage = ""
        udtRepos.AddrNotes = ""
        udtRepos.ExtID = -1

    End Sub

    ''' <summary>
    ''' Runs the get-by-ID stored procedure and copies the first row into a Repository. The function
    ''' declares no return type, so the record is returned as Object. When no row matches, a record
    ''' with IDAR 0 is returned, so callers test IDAR for 0 rather than for Nothing.
    ''' </summary>
    Public Function ReposGet(ByVal iIDAR As Integer)

        Dim dsMain As DataSet

        '        IdAR, ArcName, Address1, Address2, City, State, Zipcode, Country, Phone1, Phone2, Email, HomePage, Notes
        Dim udtRepos As Repository
        Dim colParams As ArrayList
        Dim lTemp As ArrayList

        Try
            ' Clear the dbcommand object before executing another statement
            colParams = New ArrayList
            lTemp = New ArrayList
            ' Clears the shared command's parameters so that none left over from an earlier call
            ' go to this procedure. The IDAR value is passed through colParams instead.
            gclsDAFenvalix.mcomCommand.Parameters.Clear()

            '       ID the reader going into
            Dim tParam = New OleDbParameter(FieldNameToParamName("IDAR"), iIDAR)
            colParams.Add(tParam)

            dsMain = gclsDAFenvalix.SPExecute(FENVALIX_REPOS_SP_GET_BY_ID, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, colParams)
            ' Resets the structure to default values before it is filled, so fields that are not
            ' copied below start out empty or 0.
            udtRepos = Nothing
            If dsMain.Tables(0).Rows.Count > 0 Then
                Dim wRow = dsMain.Tables(0).Rows(0)
                ' A DBNull IDAR becomes 0, and text columns go through MCommon.SetToString. ExtID
                ' is always -1 because it has no column in the result.
                udtRepos.IDAR = IIf(IsDBNull(wRow("IDAR")), 0, wRow("IDAR"))
                udtRepos.AddrName = MCommon.SetToString(wRow(REPOS_COL_AddrName))
                udtRepos.Address1 = MCommon.SetToString(wRow(REPOS_COL_Address1))
                udtRepos.Address2 = MCommon.SetToString(wRow(REPOS_COL_Address2))
                udtRepos.City = MCommon.SetToString(wRow(REPOS_COL_City))
                udtRepos.State = MCommon.SetToString(wRow(REPOS_COL_State))
                udtRepos.ZipCode = MCommon.SetToString(wRow(REPOS_COL_ZipCode))
                udtRepos.Country = MCommon.SetToString(wRow(REPOS_COL_Country))
                udtRepos.Phone1 = MCommon.SetToString(wRow(REPOS_COL_Phone1))
                udtRepos.Phone2 = MCommon.SetToString(wRow(REPOS_COL_Phone2))
                udtRepos.Email = MCommon.SetToString(wRow(REPOS_COL_Email))
                udtRepos.HomePage = MCommon.SetToString(wRow(REPOS_COL_HomePage))
                udtRepos.AddrNotes = MCommon.SetToString(wRow(REPOS_COL_AddrNotes))
                udtRepos.ExtID = -1
                wRow = Nothing

                ReposGet = udtRepos ' Set the return value
            Else
                udtRepos.IDAR = 0
                ReposGet = udtRepos
            End If

        Catch ex As Exception
            Throw ex
        End Try


    End Function

    ''' <summary>
    ''' Returns the IDAR of the first tblAR row whose AddrName matches the given name, or 0 if no
    ''' row matches. It uses its own command from the connection instead of the shared one, so
    ''' parameters on mcomCommand are left untouched.
    ''' </summary>
    Public Function ReposIDbyName(ByVal addrname As String) As Integer

        Dim i As Integer

        Try

            Dim cmbTmp As OleDb.OleDbCommand
            cmbTmp = gclsDAFenvalix.Connection.CreateCommand()
            cmbTmp.CommandText = "SELECT IDAR FROM tblAR WHERE tblAR.AddrName = ?"
            ' The "?" placeholder is filled by position; the name "@AddrName" is only a label. A
            ' Nothing name is sent as "".
            cmbTmp.Parameters.AddWithValue("@AddrName", If(addrname, ""))
            ' ExecuteScalar gives Nothing when no row matches. Assigning that to the Integer gives
            ' 0, so the check below sees 0.
            i = cmbTmp.ExecuteScalar

            ' An empty or Nothing name cannot match a NULL column with "=", so a second query
            ' looks for AddrName IS NULL. For example, "" with a stored NULL-name row whose IDAR
            ' is 7 returns 7 here, and 0 if no such row exists.
            If IsDBNull(i) OrElse i = 0 Then
                '               check the special case for empty name - truly blank names go by name being null
                If addrname = "" Then
                    cmbTmp.Parameters.Clear()
                    cmbTmp.CommandText = "SELECT IDAR FROM tblAR WHERE tblAR.AddrName IS NULL"
                    i = cmbTmp.ExecuteScalar
                    If IsDBNull(i) OrElse i = 0 Then
                        i = Nothing
                    End If
                End If
            End If

            cmbTmp.Dispose()

            ReposIDbyName = i

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Deletes a repository row by ID with literal SQL and returns the affected row count. It
    ''' returns 0 if the connection is not open, after showing a message box.
    ''' </summary>
    Public Function ReposDelete(ByVal iReposID As Integer) As Integer

        '       IdAR, ArcName, Address1, Address2, City, State, Zipcode, Country, Phone1, Phone2, Email, HomePage, Notes
        Dim iRows As Integer
        Dim strSQL As String

        iRows = 0

        If gclsDAFenvalix.ConnectionStateGet = ConnectionState.Open Then
            Try
                gclsDAFenvalix.mcomCommand.Parameters.Clear()

                ' The ID is an Integer, so formatting it into the text can only produce digits and
                ' an optional sign. "DELETE *" is the Access/Jet form of the statement.
                strSQL = String.Format("DELETE * FROM tblAR WHERE tblAR.IDAR={0};",
                                    iReposID)

                iRows = gclsDAFenvalix.SQLExecuteNoQuery(strSQL)

            Catch ex As Exception
                Throw ex
            End Try

        Else
            MsgBox("Connection to DB is not open", MsgBoxStyle.Exclamation, "Error")
        End If

        Return iRows

    End Function

    ''' <summary>
    ''' Adds, updates or deletes one repository through stored procedures and returns the count that
    ''' SPExecute reports. Action types other than these three leave the result at 0. If the
    ''' connection is closed, a message box is shown and 0 is returned.
    ''' </summary>
    Public Function ReposManage(ByVal iActiontype As MCommon.enmActionTypes, ByVal iRepos As Repository) As Integer

        '       return the number of rows affected
        Dim Result As Integer


        If gclsDAFenvalix.ConnectionStateGet = ConnectionState.Open Then
            Try
                '       Clear the dbcommand object before executing another statement
                gclsDAFenvalix.mcomCommand.Parameters.Clear()

                Select Case iActiontype

                    '           just execute the SQL
                    Case MCommon.enmActionTypes.atAdd
                        ' FenvalixReposParametersFill fills the shared command that SPExecute then
                        ' runs. The parameters are cleared afterwards so later statements start
                        ' with an empty collection.
                        FenvalixReposParametersFill(MCommon.enmActionTypes.atAdd, iRepos)
                        Result += gclsDAFenvalix.SPExecute(FENVALIX_REPOS_SP_INSERT, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery)
                        gclsDAFenvalix.mcomCommand.Parameters.Clear()

                    Case MCommon.enmActionTypes.atUpdate
                        FenvalixReposParametersFill(iActiontype, iRepos)
                        Result += gclsDAFenvalix.SPExecute(FENVALIX_REPOS_SP_UPDATE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery)
                        gclsDAFenvalix.mcomCommand.Parameters.Clear()

                    Case MCommon.enmActionTypes.atDelete
                        '   just delete based on the Repos ID
                        gclsDAFenvalix.mcomCommand.Parameters.AddWithValue(FieldNameToParamName("IDAR"), iRepos.IDAR)
                        Result = gclsDAFenvalix.SPExecute(FENVALIX_REPOS_SP_DELETE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery)

                End Select

            Catch ex As Exception
                Throw ex
            End Try

        Else
            MsgBox("Connection to DB is not open", MsgBoxStyle.Exclamation, "Error")
        End If

        Return Result

    End Function

End Class
