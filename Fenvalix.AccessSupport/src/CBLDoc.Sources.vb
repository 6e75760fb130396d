' Clears, loads and saves source records for CBLDoc through the shared data-access object
' gclsDAFenvalix and its single command object. SourceClear resets a SourceDataStruct in place.
' SourceGet runs the get-by-ID saved query and copies the first result row into a new structure.
' SourceManage runs the insert, update or delete saved query for a structure. All of them share
' one command, so each query empties its Parameters collection before binding its own values, and
' SourceManage also empties it after an insert or update.
Imports System.Data.OleDb
Imports Fenvalix.Common

Partial Public Class CBLDoc

#Region "SourceDataStructure"

    ''' <summary>
    ''' Works on the caller's structure through ByRef, so nothing is returned. SourceID becomes -1,
    ''' which differs from the 0 that SourceGet stores for a null SourceID column. Text fields
    ''' become empty strings, ID and lookup fields Nothing, and the two date fields the value of
    ''' GetDefDate.
    ''' </summary>
    Public Sub SourceClear(ByRef udtSource As SourceDataStruct)
        udtSource.SourceID = -1
        udtSource.LegacyID = Nothing
        udtSource.SourceTitle = ""
        udtSource.DocumentTypeID = Nothing
        udtSource.Year = ""
        udtSource.EditionNumber = ""
        udtSource.VolumeNumber = ""
        udtSource.NumberOfVolumes = ""
        udtSource.ReprintYear = ""
        udtSource.Cost = ""
        udtSource.DigitalFile = ""
        udtSource.URL = "" '10/19/2024
        udtSource.SourceLabel = ""
        udtSource.SourceLocation = ""
        udtSource.CDPublisherID = Nothing
        udtSource.CDCallNumber = ""
        udtSource.CDItemNumber = ""
        udtSource.CDPublYear = ""
        udtSource.PersonName = ""   '2/24/2010
        udtSource.CertificateNumber = ""            '7/29/09
        udtSource.Location = ""                     '7/29/09
        udtSource.ArticleTitle = ""       '12/23/2010
        udtSource.AuthorID = Nothing
        udtSource.PublMonth = Nothing
        udtSource.PublDay = ""
        udtSource.ItemNumber = ""
        udtSource.FileNumber = ""
        udtSource.CollectionNumber = ""
        udtSource.FileOrCollectionName = ""
        ' DownloadDate and UpdateDate take GetDefDate rather than Nothing. SourceGet uses the same
        ' default for a null date column, so a cleared structure and a loaded one with null dates
        ' hold equal values.
        udtSource.DownloadDate = GetDefDate()
        udtSource.CityID = Nothing
        udtSource.StateID = Nothing
        udtSource.CountryID = Nothing
        udtSource.PublisherID = Nothing
        udtSource.FileType = "" '11/26/2019
        udtSource.Thumbnail = Nothing
        udtSource.UpdateDate = GetDefDate()
        udtSource.UpdatedBy = ""
        udtSource.BulkCapture = ""    '6/19/2018
        '8/20/2013
        udtSource.SrcNote = ""
        udtSource.SrcMPub = ""
        udtSource.SrcRollNum = ""
        udtSource.IDST = Nothing
        udtSource.IDAR = Nothing
        udtSource.IDLR = Nothing
        udtSource.FilingRef = ""
        udtSource.SrcCallNum = ""
        udtSource.CreditLine = ""
        udtSource.ItemTypeID = Nothing
        udtSource.MediaTypeID = Nothing
        ' The Legacy fields below, together with tAuthor, tRepository, tPublisher, SourceTypeCode
        ' and InfoTypeCode, are reset here but are never filled by SourceGet.
        udtSource.LegacyIDSR = Nothing
        udtSource.LegacySrcName = ""
        udtSource.LegacySrcTitle = ""
        udtSource.LegacySrcAuthor = ""
        udtSource.LegacySrcPubl = ""
        udtSource.LegacySrcText = ""
        udtSource.LegacySrcNote = ""
        udtSource.LegacySrcTag = Nothing
        udtSource.LegacySrcMPub = ""
        udtSource.LegacySrcRollNum = ""
        udtSource.LegacySrcExclude = Nothing
        udtSource.LegacyIDST = Nothing
        udtSource.LegacyUsed = Nothing
        udtSource.LegacypSrcNote = Nothing
        udtSource.LegacyfSrcNote = Nothing
        udtSource.LegacytSrcNote = Nothing
        udtSource.LegacypSrcText = Nothing
        udtSource.LegacyfSrcText = Nothing
        udtSource.LegacytSrcText = Nothing
        udtSource.LegacyIDAR = Nothing
        udtSource.LegacyEnteredSD = Nothing
        udtSource.LegacyEnteredD = ""
        udtSource.LegacyFilingRef = ""
        udtSource.LegacySrcCallNum = ""
        udtSource.LegacyVerified = Nothing
        udtSource.LegacyPublished = Nothing
        udtSource.LegacyIDLR = Nothing
        udtSource.LegacyqsTag = Nothing

        udtSource.LegacySrcOverride = ""
        udtSource.LegacySrcSubsequent = ""
        udtSource.LegacySrcBibliography = ""
        udtSource.tAuthor = ""
        udtSource.tRepository = ""
        udtSource.tPublisher = ""
        udtSource.SourceTypeCode = Nothing
        udtSource.InfoTypeCode = Nothing

    End Sub

#End Region

#Region "Source Operations"
    ''' <summary>
    ''' No return type is declared, so the function returns Object holding the filled
    ''' SourceDataStruct, and callers must convert it back.
    ''' </summary>
    Public Function SourceGet(iSourceType As v3DocTypeEnum, iSourceID As Integer)
        Try
            Dim lcolParameters As New ArrayList
            Dim colSources As New ArrayList
            Dim dsSources As DataSet
            Dim lparParam As OleDbParameter
            ' The structure is created with New and not passed through SourceClear. Fields this
            ' method never sets, such as the Legacy fields and tAuthor, therefore keep the
            ' defaults of a new SourceDataStruct, not the values SourceClear assigns.
            Dim udtSource As New SourceDataStruct
            Dim row As DataRow

            ' The command object is shared through gclsDAFenvalix, so its parameter list is emptied
            ' before this query runs.
            gclsDAFenvalix.mcomCommand.Parameters.Clear()
            ' The single SourceID parameter goes into a local list that is handed to SPExecute.
            ' SourceManage instead binds directly on mcomCommand.Parameters and passes Nothing.
            lparParam = New OleDbParameter(FieldNameToParamName(SOURCE_COL_SOURCEID), iSourceID)
            lcolParameters.Add(lparParam)

            dsSources = gclsDAFenvalix.SPExecute(FENVALIX_SOURCE_SP_GET_BY_ID, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, lcolParameters)

            ' Only the first row is read. If the query returns no rows, Rows(0) throws and the
            ' Catch below passes the exception to the caller, so no partly filled structure is
            ' returned.
            row = dsSources.Tables(0).Rows(0)

            With udtSource
                ' Nullable numeric columns are read with IIf: DBNull becomes 0, otherwise the
                ' column value is stored. IIf evaluates both branches, so the column is read
                ' twice, and that does not throw for DBNull. Text columns go through SetToString
                ' instead.
                .SourceID = IIf(IsDBNull(row(SOURCE_COL_SOURCEID)) = True, 0, row(SOURCE_COL_SOURCEID))
                .LegacyID = IIf(IsDBNull(row("LegacyID")) = True, 0, row("LegacyID"))
                .SourceTitle = SetToString(row("SourceTitle"))
                .Year = SetToString(row("Year"))
                .EditionNumber = SetToString(row.Item(SOURCE_COL_EDITION_NUMBER))                 '4/8/2017
                .VolumeNumber = SetToString(row.Item(SOURCE_COL_VOLUME_NUMBER))                   '12/12/2017
                .NumberOfVolumes = SetToString(row.Item(SOURCE_COL_NUMBER_OFVOLUMES))             '12/12/2017
                .ReprintYear = SetToString(row.Item(SOURCE_COL_REPRINT_YEAR))                     '12/12/2017
                .Cost = SetToString(row("Cost"))
                .DigitalFile = SetToString(row.Item(SOURCE_COL_DIGITAL_FILE))               '5/24/2020
                .URL = SetToString(row.Item(SOURCE_COL_URL))                             '10/19/2024
                .SourceLabel = SetToString(row.Item(SOURCE_COL_SOURCE_LABEL))               '6/11/2020
                .SourceLocation = SetToString(row.Item(SOURCE_COL_SOURCE_LOCATION))         '7/3/2020
                .CDPublisherID = IIf(IsDBNull(row(SOURCE_COL_CD_PUBLISHERID)) = True, 0, row(SOURCE_COL_CD_PUBLISHERID))
                .CDCallNumber = SetToString(row.Item(SOURCE_COL_CD_CALL_NUMBER))            '6/11/2020
                .CDItemNumber = SetToString(row.Item(SOURCE_COL_CD_ITEM_NUMBER))            '6/11/2020
                .CDPublYear = SetToString(row.Item(SOURCE_COL_CD_PUBL_YEAR))                '6/11/2020

                .PersonName = SetToString(row.Item(SOURCE_COL_PERSON_NAME))                      '2/24/2010
                .CertificateNumber = SetToString(row.Item(SOURCE_COL_CERTIFICATE_NUMBER))        '7/29/09
                .Location = SetToString(row.Item(SOURCE_COL_LOCATION))                           '7/29/09
                .ArticleTitle = SetToString(row.Item(SOURCE_COL_ARTICLE_TITLE))
                .AuthorID = IIf(IsDBNull(row(SOURCE_COL_ARTICLE_AUTHOR)) = True, 0, row(SOURCE_COL_ARTICLE_AUTHOR))
                .PublMonth = IIf(IsDBNull(row(SOURCE_COL_PUBL_MONTH)) = True, 0, row(SOURCE_COL_PUBL_MONTH))
                .PublDay = SetToString(row.Item(SOURCE_COL_PUBL_DAY))
                .ItemNumber = SetToString(row.Item(SOURCE_COL_ITEM_NUMBER))
                .FileNumber = SetToString(row.Item(SOURCE_COL_FILE_NUMBER))
                .CollectionNumber = SetToString(row.Item(SOURCE_COL_COLLECTION_NUMBER))
                .FileOrCollectionName = SetToString(row.Item(SOURCE_COL_FILE_OR_COLLECTION_NAME))
                ' A null date gets GetDefDate, the same default SourceClear assigns, rather than
                ' 0.
                .DownloadDate = IIf(IsDBNull(row(SOURCE_COL_DOWNLOAD_DATE)) = True, GetDefDate, row(SOURCE_COL_DOWNLOAD_DATE))

                .CityID = IIf(IsDBNull(row("CityID")) = True, 0, row("CityID"))

                .StateID = IIf(IsDBNull(row("StateID")) = True, 0, row("StateID"))
                .CountryID = IIf(IsDBNull(row("CountryID")) = True, 0, row("CountryID"))
                .DocumentTypeID = IIf(IsDBNull(row("DocumentTypeID")) = True, 0, row("DocumentTypeID"))
                .PublisherID = IIf(IsDBNull(row("PublisherID")) = True, 0, row("PublisherID"))
                ' The file type is looked up with the document column-name constant, not a source
                ' one, so the get-by-ID query must return a column under that name or row.Item
                ' throws.
                .FileType = SetToString(row.Item(DOCUMENT_COL_FILE_TYPE)) '11/26/2019
                ' For a null column, Thumbnail is left as Nothing instead of 0.
                .Thumbnail = IIf(IsDBNull(row("Thumbnail")) = True, Nothing, row("Thumbnail"))
                .UpdateDate = IIf(IsDBNull(row("UpdateDate")) = True, GetDefDate, row("UpdateDate"))
                .UpdatedBy = SetToString(row("UpdatedBy"))

                .IDLR = IIf(IsDBNull(row(SOURCE_COL_IDLR)) = True, 0, row(SOURCE_COL_IDLR))
                .BulkCapture = SetToString(row.Item(SOURCE_COL_BULKCAPTURE))               '6/12/2018
                .SrcNote = SetToString(row.Item(SOURCE_COL_SRCNOTE))
                .SrcMPub = SetToString(row.Item(SOURCE_COL_SRCMPUB))
                .SrcRollNum = SetToString(row.Item(SOURCE_COL_SRCROLLNUM))
                .IDST = IIf(IsDBNull(row(SOURCE_COL_IDST)) = True, 0, row(SOURCE_COL_IDST))
                .IDAR = IIf(IsDBNull(row("IDAR")) = True, 0, row("IDAR"))
                .FilingRef = SetToString(row.Item(SOURCE_COL_FILINGREF))
                .SrcCallNum = SetToString(row.Item(SOURCE_COL_SRCCALLNUM))
                .CreditLine = SetToString(row.Item(SOURCE_COL_CREDITLINE))
                .ItemTypeID = IIf(IsDBNull(row("ItemTypeID")) = True, 0, row("ItemTypeID"))
                .MediaTypeID = IIf(IsDBNull(row("MediaTypeID")) = True, 0, row("MediaTypeID"))
            End With

            row = Nothing

            Return udtSource

        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Returns the value SPExecute gives for the executed query. It returns 0 when the connection
    ''' is closed or iActiontype matches no case, because the function's implicit result starts at
    ''' 0.
    ''' </summary>
    Public Function SourceManage(ByVal iActiontype As enmActionTypes, ByVal iSource As SourceDataStruct) As Integer

        ' When the connection is not open, no query runs. The user sees a message box and the
        ' function returns 0 rather than throwing.
        If gclsDAFenvalix.ConnectionStateGet = ConnectionState.Open Then
            Try
                gclsDAFenvalix.mcomCommand.Parameters.Clear()

                Select Case iActiontype
                    Case enmActionTypes.atAdd
                        ' OLE DB parameters bind by position, not by name, so the order
                        ' FenvalixSourceParametersFill adds them in must match the order declared in
                        ' the saved query.
                        FenvalixSourceParametersFill(enmActionTypes.atAdd, iSource)
                        ' SourceManage is still 0 at this point, so += leaves it equal to this one
                        ' SPExecute result.
                        SourceManage += gclsDAFenvalix.SPExecute(FENVALIX_SOURCE_SP_INSERT, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, Nothing)
                        ' Clearing afterwards stops the many bound source parameters from staying
                        ' on the shared command for the next caller.
                        gclsDAFenvalix.mcomCommand.Parameters.Clear()

                    Case enmActionTypes.atUpdate
                        ' In this branch iActiontype is always atUpdate, so
                        ' FenvalixSourceParametersFill receives the same value as the literal
                        ' passed for insert. The positional-order rule noted there applies to the
                        ' update query too.
                        FenvalixSourceParametersFill(iActiontype, iSource)
                        SourceManage += gclsDAFenvalix.SPExecute(FENVALIX_SOURCE_SP_UPDATE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, Nothing)
                        gclsDAFenvalix.mcomCommand.Parameters.Clear()

                    Case enmActionTypes.atDelete
                        ' Delete binds only SourceID, straight onto the shared command. Because
                        ' OLE DB binds by position, it must be the first or only parameter of the
                        ' delete query. This parameter is not cleared afterwards; the next
                        ' SourceGet or SourceManage call clears it before binding its own.
                        gclsDAFenvalix.mcomCommand.Parameters.AddWithValue(FieldNameToParamName(SOURCE_COL_SOURCEID), iSource.SourceID)
                        SourceManage = gclsDAFenvalix.SPExecute(FENVALIX_SOURCE_SP_DELETE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, Nothing)

                End Select

            Catch ex As Exception
                ' Errors from the query reach the caller; the message box is shown only for a
                ' closed connection.
                Throw ex
            End Try
        Else
            MsgBox("Connection to DB is not open", MsgBoxStyle.Exclamation, "Error")
        End If

    End Function

#End Region
End Class
