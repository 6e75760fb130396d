' Creates, reads and deletes link rows that tie people or businesses to documents, photo files and
' census or other records in an Access database, all through the shared gclsDAFenvalix object.
' LinkDataGet, Link and UnLink each first clear the parameters of that object's shared command,
' then choose a query or a table from the LinkTypeEnum value. LinkDataGet and UnLink handle every
' value from 1 to 8 with saved queries run by SPExecute, and Link handles 1, 2, 5 and 6 that way.
' Link and UnLink handle values 10 to 24 with SQL text run by SQLExecute instead. New link IDs
' come from MaxIDGet plus one, computed here rather than by the database.
Imports System.Data.OleDb
Imports Fenvalix.Common

''' <summary>
''' Maps each LinkTypeEnum value either to a saved Access query (values 1 to 8) or to a link
''' table name (values 10 to 24). Each is run through the shared gclsDAFenvalix data-access object.
''' </summary>
Public Class CBLLink
    ''' <summary>
    ''' Saved queries read by LinkDataGet; each selects the rows of one kind of link by one key
    ''' column, the one the constant's name ends with.
    ''' </summary>
    Private Const GET_SP_BUSINESS_FILE_LINK_BY_BUSINESS_ID As String = "qryBusinessFileLinkGetByBusinessID"
    Private Const GET_SP_BUSINESS_FILE_LINK_BY_DOCUMENT_ID As String = "qryBusinessFileLinkGetByDocumentID"
    Private Const GET_SP_BUSINESS_PHOTO_LINK_BY_BUSINESS_ID As String = "qryBusinessPhotoLinkGetByBusinessID"
    Private Const GET_SP_BUSINESS_PHOTO_LINK_BY_PHOTO_FILE_ID As String = "qryBusinessPhotoLinkGetByPhotoFileID"

    Private Const GET_SP_PFL_BY_DOCUMENT_ID As String = "qryPeopleFileLinkGetByDocumentID"
    Friend Const GET_SP_PFL_BY_PERSON_ID As String = "qryPeopleFileLinkGetByPersonID"
    Private Const GET_SP_PEOPLE_PHOTO_LINK_BY_PERSONAL_FILE_ID As String = "qryPeoplePhotoLinkGetByPersonalFileID"
    Private Const GET_SP_PEOPLE_PHOTO_LINK_BY_PERSON_ID As String = "qryPeoplePhotoLinkGetByPersonID"
    Private Const GET_SP_PEOPLE_PHOTO_LINK_BY_PHOTO_FILE_ID As String = "qryPeoplePhotoLinkGetByPhotoFileID"

    ''' <summary>
    ''' Insert queries run by Link for values 1, 2, 5 and 6; the query depends only on the target
    ''' table, so both directions of a pair share one query.
    ''' </summary>
    Friend Const BUSINESS_FILE_LINK_INSERT As String = "qryBusinessFileLinkInsert"
    Friend Const PFL_INSERT As String = "qryPeopleFileLinkInsert"
    Friend Const BUSINESS_PHOTO_LINK_INSERT As String = "qryBusinessPhotoLinkInsert"
    Friend Const PEOPLE_PHOTO_LINK_INSERT As String = "qryPeoplePhotoLinkInsert"

    ''' <summary>
    ''' Delete queries run by UnLink; each takes the single ID parameter built there, so each
    ''' removes one row by its own key.
    ''' </summary>
    Friend Const BUSINESS_FILE_LINK_DELETE As String = "qryBusinessFileLinkDeleteByID"
    Friend Const PFL_DELETE As String = "qryPeopleFileLinkDeleteByID"
    Friend Const BUSINESS_PHOTO_LINK_DELETE As String = "qryBusinessPhotoLinkDeleteByID"
    Friend Const PEOPLE_PHOTO_LINK_DELETE As String = "qryPeoplePhotoLinkDeleteByID"

    Friend Const LINK_SP_BUSUNESS_TO_DOC As String = "qryLinkBusinessToDocument"
    Friend Const LINK_SP_BUSUNESS_TO_PHOTOFILE As String = "qryLinkBusinessToPhotoFile"
    Friend Const LINK_SP_PEOPLE_TO_DOC As String = "qryLinkPeopleToDocument"
    Friend Const LINK_SP_PEOPLE_TO_PHOTOFILE As String = "qryLinkPeolpleToPhotoFile"

    Friend Const UNLINK_SP_BUSUNESS_TO_DOC As String = "qryUnLinkBusinessToDocument"
    Friend Const UNLINK_SP_BUSUNESS_TO_PHOTOFILE As String = "qryUnLinkBusinessToPhotoFile"
    Friend Const UNLINK_SP_PEOPLE_TO_DOC As String = "qryUnLinkPeopleToDocument"
    Friend Const UNLINK_SP_PEOPLE_TO_PHOTOFILE As String = "qryUnLinkPeolpleToPhotoFile"

    ''' <summary>
    ''' Link table names passed to MaxIDGet to find the next ID; tblPeopleFileLink and
    ''' tblPeoplePhotoLink are also direct-SQL targets for values 12 to 14.
    ''' </summary>
    Friend Const BUSINESS_FILE_LINK_TABLE_NAME As String = "tblBusinessFileLink"
    Friend Const PFL_TABLE_NAME As String = "tblPeopleFileLink"
    Friend Const BUSINESS_PHOTO_LINK_TABLE_NAME As String = "tblBusinessPhotoLink"
    Friend Const PEOPLE_PHOTO_LINK_TABLE_NAME As String = "tblPeoplePhotoLink"

    ''' <summary>
    ''' Key column of the link tables used here, serving both as the MaxIDGet column and, through
    ''' FieldNameToParamName, as the name of the first parameter in Link and UnLink.
    ''' </summary>
    Friend Const LINK_COL_ID As String = "ID"
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns the DataSet that SPExecute produces for one ID, with the query and key column chosen
    ''' by direction: ltDocumentToBusiness filters the business file links by DocumentID, and
    ''' ltBusinessToDocument filters them by BusinessID. Values 10 to 24 match no case and get back
    ''' the DataSet created above, which has no tables, so callers should check Tables.Count before
    ''' indexing.
    ''' </summary>
    Public Function LinkDataGet(ByVal LinkType As LinkTypeEnum, ByVal LinkFromID As String) As DataSet
        Dim alParameters As New ArrayList
        Dim parmSingle As OleDbParameter
        Dim ds As New DataSet

        ' The command object belongs to the shared gclsDAFenvalix, so parameters left by an
        ' earlier call are cleared before the new list is built.
        gclsDAFenvalix.mcomCommand.Parameters.Clear()
        Select Case LinkType
            Case LinkTypeEnum.ltDocumentToBusiness
                ' The direction decides the key column: DocumentID here and BusinessID for the
                ' reverse case, so the same LinkFromID is matched against different columns.
                parmSingle = New OleDbParameter(FieldNameToParamName("DocumentID"), LinkFromID)
                alParameters.Add(parmSingle)
                ds = gclsDAFenvalix.SPExecute(GET_SP_BUSINESS_FILE_LINK_BY_DOCUMENT_ID, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, alParameters)
            Case LinkTypeEnum.ltBusinessToDocument
                parmSingle = New OleDbParameter(FieldNameToParamName("BusinessID"), LinkFromID)
                alParameters.Add(parmSingle)
                ds = gclsDAFenvalix.SPExecute(GET_SP_BUSINESS_FILE_LINK_BY_BUSINESS_ID, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, alParameters)
            Case LinkTypeEnum.ltDocumentToPeople
                parmSingle = New OleDbParameter(FieldNameToParamName("DocumentID"), LinkFromID)
                alParameters.Add(parmSingle)
                ds = gclsDAFenvalix.SPExecute(GET_SP_PFL_BY_DOCUMENT_ID, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, alParameters)
            Case LinkTypeEnum.ltPeopleToDocument
                parmSingle = New OleDbParameter(FieldNameToParamName("PersonID"), LinkFromID)
                alParameters.Add(parmSingle)
                ds = gclsDAFenvalix.SPExecute(GET_SP_PFL_BY_PERSON_ID, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, alParameters)
            Case LinkTypeEnum.ltPeopleToPhotoFile
                parmSingle = New OleDbParameter(FieldNameToParamName("PersonID"), LinkFromID)
                alParameters.Add(parmSingle)
                ds = gclsDAFenvalix.SPExecute(GET_SP_PEOPLE_PHOTO_LINK_BY_PERSON_ID, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, alParameters)
            Case LinkTypeEnum.ltBusinessToPhotoFile
                parmSingle = New OleDbParameter(FieldNameToParamName("BusinessID"), LinkFromID)
                alParameters.Add(parmSingle)
                ds = gclsDAFenvalix.SPExecute(GET_SP_BUSINESS_PHOTO_LINK_BY_BUSINESS_ID, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, alParameters)
            Case LinkTypeEnum.ltPhotoFileToBusiness
                parmSingle = New OleDbParameter(FieldNameToParamName("PhotoFileID"), LinkFromID)
                alParameters.Add(parmSingle)
                ds = gclsDAFenvalix.SPExecute(GET_SP_BUSINESS_PHOTO_LINK_BY_PHOTO_FILE_ID, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, alParameters)
            Case LinkTypeEnum.ltPhotoFileToPeople
                parmSingle = New OleDbParameter(FieldNameToParamName("PhotoFileID"), LinkFromID)
                alParameters.Add(parmSingle)
                ds = gclsDAFenvalix.SPExecute(GET_SP_PEOPLE_PHOTO_LINK_BY_PHOTO_FILE_ID, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, alParameters)
        End Select
        LinkDataGet = ds
    End Function

    ''' <summary>
    ''' Adds one link row. It returns SPExecute's result in the saved-query cases and 0 in the
    ''' direct-SQL cases, because lngID is set only in the saved-query branch. Which ID becomes
    ''' BusinessID, PersonID or DocumentID depends on the direction. DocumentTypeID is written only
    ''' for values 1 and 2, and its default of -1 is stored as given when the caller omits it.
    ''' </summary>
    Public Function Link(ByVal LinkType As LinkTypeEnum, ByVal LinkFromID As String,
            ByVal LinkToID As String, Optional ByVal DocumentTypeID As Integer = -1) As Integer
        Dim lngID As Long
        Dim alParameters As New ArrayList
        Dim parmSingle As New OleDbParameter
        Dim strSPName As String = ""
        Dim strTableName As String = ""

        ' Clears the shared command's parameters, as LinkDataGet does, before the new list is
        ' built.
        gclsDAFenvalix.mcomCommand.Parameters.Clear()
        Select Case LinkType
            Case LinkTypeEnum.ltBusinessToDocument
                ' The new row ID is MaxIDGet plus one, read just before the insert: if MaxIDGet
                ' returns 41, the row gets ID 42. OleDb binds parameters by position, so the order
                ' ID, BusinessID, DocumentID, DocumentTypeID must match the saved insert query.
                parmSingle = New OleDbParameter(FieldNameToParamName(LINK_COL_ID),
                        MaxIDGet(BUSINESS_FILE_LINK_TABLE_NAME, LINK_COL_ID) + 1)
                alParameters.Add(parmSingle)
                parmSingle = New OleDbParameter(FieldNameToParamName("BusinessID"), _
                        LinkFromID)
                alParameters.Add(parmSingle)
                parmSingle = New OleDbParameter(FieldNameToParamName("DocumentID"), _
                        LinkToID)
                alParameters.Add(parmSingle)
                parmSingle = New OleDbParameter(FieldNameToParamName("DocumentTypeID"), _
                   DocumentTypeID)
                alParameters.Add(parmSingle)
                strSPName = BUSINESS_FILE_LINK_INSERT
            Case LinkTypeEnum.ltDocumentToBusiness
                ' Mirror of the case above, with the same four parameters in the same order, but
                ' LinkToID becomes BusinessID and LinkFromID becomes DocumentID. Linking from
                ' document 7 to business 3 writes BusinessID 3 and DocumentID 7, the same row that
                ' ltBusinessToDocument writes for from 3 and to 7.
                parmSingle = New OleDbParameter(FieldNameToParamName(LINK_COL_ID),
                        MaxIDGet(BUSINESS_FILE_LINK_TABLE_NAME, LINK_COL_ID) + 1)
                alParameters.Add(parmSingle)
                parmSingle = New OleDbParameter(FieldNameToParamName("BusinessID"),
                        LinkToID)
                alParameters.Add(parmSingle)
                parmSingle = New OleDbParameter(FieldNameToParamName("DocumentID"),
                        LinkFromID)
                alParameters.Add(parmSingle)
                parmSingle = New OleDbParameter(FieldNameToParamName("DocumentTypeID"),
                    DocumentTypeID)
                alParameters.Add(parmSingle)
                strSPName = BUSINESS_FILE_LINK_INSERT
            ' People-to-document inserts carry only ID, PersonID and DocumentID, so DocumentTypeID
            ' is ignored for values 5 and 6.
            Case LinkTypeEnum.ltPeopleToDocument
                Dim lngRetval As Integer
                lngRetval = MaxIDGet(PFL_TABLE_NAME, LINK_COL_ID) + 1
                parmSingle = New OleDbParameter(FieldNameToParamName(LINK_COL_ID),
                        MaxIDGet(PFL_TABLE_NAME, LINK_COL_ID) + 1)
                alParameters.Add(parmSingle)
                parmSingle = New OleDbParameter(FieldNameToParamName("PersonID"), _
                        LinkFromID)
                alParameters.Add(parmSingle)
                parmSingle = New OleDbParameter(FieldNameToParamName("DocumentID"), _
                        LinkToID)
                alParameters.Add(parmSingle)
                strSPName = PFL_INSERT
            ' Mirror of the case above, with PersonID taken from LinkToID and DocumentID taken
            ' from LinkFromID.
            Case LinkTypeEnum.ltDocumentToPeople
                Dim lngRetval As Integer
                lngRetval = MaxIDGet(PFL_TABLE_NAME, LINK_COL_ID) + 1
                parmSingle = New OleDbParameter(FieldNameToParamName(LINK_COL_ID),
                        MaxIDGet(PFL_TABLE_NAME, LINK_COL_ID) + 1)
                alParameters.Add(parmSingle)
                parmSingle = New OleDbParameter(FieldNameToParamName("PersonID"), _
                        LinkToID)
                alParameters.Add(parmSingle)
                parmSingle = New OleDbParameter(FieldNameToParamName("DocumentID"), _
                        LinkFromID)
                alParameters.Add(parmSingle)
                strSPName = PFL_INSERT
            ' Values 10 to 24 only choose a table here, and the insert is built as SQL text in the
            ' Try block below. ltPersonToBuilding and ltPersonToResearchLog share
            ' tblPeopleFileLink, the table that values 5 and 6 use for their IDs.
            Case LinkTypeEnum.ltPersonToDocument
                strTableName = "tblPeopleFileLinkDoc"
            Case LinkTypeEnum.ltPersonToCensusSubst
                strTableName = "tblPeopleFileLinkCensusSubst"
            Case LinkTypeEnum.ltPersonToImage
                strTableName = PEOPLE_PHOTO_LINK_TABLE_NAME
            Case LinkTypeEnum.ltPersonToBuilding, LinkTypeEnum.ltPersonToResearchLog
                strTableName = PFL_TABLE_NAME
            Case LinkTypeEnum.ltPersonToCensusCAN
                strTableName = "tblPeopleFileLinkCANCensus"
            Case LinkTypeEnum.ltPersonToCensusCAN_A
                strTableName = "tblPeopleFileLinkCANCensus_A"
            Case LinkTypeEnum.ltPersonToCensusFOR
                strTableName = "tblPeopleFileLinkFORCensus"
            Case LinkTypeEnum.ltPersonToCensusFR
                strTableName = "tblPeopleFileLinkFRCensus"
            Case LinkTypeEnum.ltPersonToCensusUK
                strTableName = "tblPeopleFileLinkUKCensus"
            Case LinkTypeEnum.ltPersonToCensusUS
                strTableName = "tblPeopleFileLinkUSCensus"
            Case LinkTypeEnum.ltPersonToCensusUS_A
                strTableName = "tblPeopleFileLinkUSCensus_A"
            Case LinkTypeEnum.ltPersonToCensusUS_B
                strTableName = "tblPeopleFileLinkUSCensus_B"
            Case LinkTypeEnum.ltPersonToCensusUS_C
                strTableName = "tblPeopleFileLinkUSCensus_C"
            Case LinkTypeEnum.ltPersonToCensusUS_D
                strTableName = "tblPeopleFileLinkUSCensus_D"
        End Select

        ' An OleDbException is passed on to the caller. The "Record already exists" exception
        ' is a plain Exception and also reaches the caller.
        Try
            ' A non-empty table name selects direct SQL; otherwise the saved query chosen above
            ' runs.
            If strTableName <> "" Then
                Dim lngCount As Long
                Dim lngFromID As Long
                Dim lngToID As Long

                ' Both IDs must parse as Long. If either fails, for example "12a", nothing is
                ' written and 0 is returned. Only the parsed numbers, not the caller's strings,
                ' are joined into the SQL below.
                If Not Long.TryParse(LinkFromID, lngFromID) OrElse Not Long.TryParse(LinkToID, lngToID) Then
                    Return 0
                End If
                ' Person-to-image links store the target in PhotoFileID, while every other table
                ' in this branch uses DocumentID.
                If strTableName = PEOPLE_PHOTO_LINK_TABLE_NAME Then
                    ' Looks for an existing row with the same PersonID and PhotoFileID before
                    ' inserting, so each pair appears once; a match raises the plain Exception and
                    ' nothing is written.
                    If gclsDAFenvalix.SQLExecute("SELECT ID FROM " & strTableName _
                            & " WHERE PersonID=" & lngFromID _
                            & " AND PhotoFileID=" & lngToID).Tables(0).Rows.Count > 0 Then
                        Throw New Exception("Record already exists")
                    Else
                        ' Uses the same MaxIDGet-plus-one scheme as the saved-query cases, applied
                        ' to this branch's table.
                        lngCount = MaxIDGet(strTableName, LINK_COL_ID) + 1
                        gclsDAFenvalix.SQLExecute("INSERT INTO " & strTableName _
                                & "(ID,PersonID,PhotoFileID) VALUES(" _
                                & lngCount & "," & lngFromID & "," _
                                & lngToID & ")")
                    End If
                Else
                    ' Runs the same duplicate check keyed on PersonID and DocumentID: if person 5
                    ' is already linked to document 9, a second Link of 5 to 9 throws.
                    If gclsDAFenvalix.SQLExecute("SELECT ID FROM " & strTableName _
                            & " WHERE PersonID=" & lngFromID _
                            & " AND DocumentID=" & lngToID).Tables(0).Rows.Count > 0 Then
                        Throw New Exception("Record already exists")
                    Else
                        lngCount = MaxIDGet(strTableName, LINK_COL_ID) + 1
                        gclsDAFenvalix.SQLExecute("INSERT INTO " & strTableName _
                                & "(ID,PersonID,DocumentID) VALUES(" _
                                & lngCount & "," & lngFromID & "," _
                                & lngToID & ")")
                    End If
                End If
            Else
                ' This is the only place lngID is assigned, so it is the only source of a non-zero
                ' return.
                lngID = gclsDAFenvalix.SPExecute(strSPName, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, alParameters)
            End If
        Catch objException As OleDbException
            Throw
        End Try
        Return lngID
    End Function

    ''' <summary>
    ''' Deletes one link row by its own ID, not by the person or business pair. Values 1 to 8
    ''' use a saved delete query and return its result. Values 10 to 24 delete with direct SQL
    ''' and always return 0. As in Link, database errors are not caught here.
    ''' </summary>
    Public Function UnLink(ByVal UnLinkType As LinkTypeEnum, ByVal ID As Integer, _
            Optional ByVal DocumentTypeID As Long = -1) As Integer
        Dim strSPName As String = ""
        Dim strTableName As String = ""
        Dim lngDelCount As Long = 0
        Dim alParameters As New ArrayList
        Dim parmSingle As New OleDbParameter

        gclsDAFenvalix.mcomCommand.Parameters.Clear()
        ' The ID parameter is built for every type, but only the saved-query branch passes it on;
        ' the direct-SQL branch puts ID into the statement text instead.
        parmSingle = New OleDbParameter(FieldNameToParamName(LINK_COL_ID), ID)
        alParameters.Add(parmSingle)
        Select Case UnLinkType
            ' Both directions of a pair delete through the same query, since the row is found by
            ' its own ID and not by which side it was linked from.
            Case LinkTypeEnum.ltBusinessToDocument, LinkTypeEnum.ltDocumentToBusiness
                strSPName = BUSINESS_FILE_LINK_DELETE
            Case LinkTypeEnum.ltPeopleToDocument, LinkTypeEnum.ltDocumentToPeople
                strSPName = PFL_DELETE
            Case LinkTypeEnum.ltBusinessToPhotoFile, LinkTypeEnum.ltPhotoFileToBusiness
                strSPName = BUSINESS_PHOTO_LINK_DELETE
            Case LinkTypeEnum.ltPeopleToPhotoFile, LinkTypeEnum.ltPhotoFileToPeople
                strSPName = PEOPLE_PHOTO_LINK_DELETE
            ' The table choice matches Link's, so a row added with a given value is deleted by
            ' passing the same value.
            Case LinkTypeEnum.ltPersonToDocument
                strTableName = "tblPeopleFileLinkDoc"
            Case LinkTypeEnum.ltPersonToCensusSubst
                strTableName = "tblPeopleFileLinkCensusSubst"
            Case LinkTypeEnum.ltPersonToImage
                strTableName = PEOPLE_PHOTO_LINK_TABLE_NAME
            Case LinkTypeEnum.ltPersonToBuilding, LinkTypeEnum.ltPersonToResearchLog
                strTableName = PFL_TABLE_NAME
            Case LinkTypeEnum.ltPersonToCensusCAN
                strTableName = "tblPeopleFileLinkCANCensus"
            Case LinkTypeEnum.ltPersonToCensusCAN_A
                strTableName = "tblPeopleFileLinkCANCensus_A"
            Case LinkTypeEnum.ltPersonToCensusFOR
                strTableName = "tblPeopleFileLinkFORCensus"
            Case LinkTypeEnum.ltPersonToCensusFR
                strTableName = "tblPeopleFileLinkFRCensus"
            Case LinkTypeEnum.ltPersonToCensusUK
                strTableName = "tblPeopleFileLinkUKCensus"
            Case LinkTypeEnum.ltPersonToCensusUS
                strTableName = "tblPeopleFileLinkUSCensus"
            Case LinkTypeEnum.ltPersonToCensusUS_A
                strTableName = "tblPeopleFileLinkUSCensus_A"
            Case LinkTypeEnum.ltPersonToCensusUS_B
                strTableName = "tblPeopleFileLinkUSCensus_B"
            Case LinkTypeEnum.ltPersonToCensusUS_C
                strTableName = "tblPeopleFileLinkUSCensus_C"
            Case LinkTypeEnum.ltPersonToCensusUS_D
                strTableName = "tblPeopleFileLinkUSCensus_D"
        End Select

        ' ID is an Integer, so the DELETE text holds only a number: ID 42 on ltPersonToCensusUS
        ' gives DELETE FROM tblPeopleFileLinkUSCensus WHERE ID=42.
        If strTableName <> "" Then
            gclsDAFenvalix.SQLExecute("DELETE FROM " & strTableName & " WHERE ID=" & ID)
        Else
            lngDelCount = gclsDAFenvalix.SPExecute( _
                    strSPName, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, alParameters)
        End If
        Return lngDelCount
    End Function
    ''' <summary>
    ''' Values 1 to 8 form four from/to pairs: business file, business photo, people file and people
    ''' photo links. There is no 9, and in Link and UnLink each value from 10 to 24 maps to a person
    ''' link table.
    ''' </summary>
    Public Enum LinkTypeEnum
        ltBusinessToDocument = 1
        ltDocumentToBusiness = 2
        ltBusinessToPhotoFile = 3
        ltPhotoFileToBusiness = 4
        ltPeopleToDocument = 5
        ltDocumentToPeople = 6
        ltPeopleToPhotoFile = 7
        ltPhotoFileToPeople = 8
        ltPersonToDocument = 10
        ltPersonToCensusSubst = 11
        ltPersonToImage = 12
        ltPersonToBuilding = 13
        ltPersonToResearchLog = 14
        ltPersonToCensusCAN = 15
        ltPersonToCensusCAN_A = 16
        ltPersonToCensusFOR = 17
        ltPersonToCensusFR = 18
        ltPersonToCensusUK = 19
        ltPersonToCensusUS = 20
        ltPersonToCensusUS_A = 21
        ltPersonToCensusUS_B = 22
        ltPersonToCensusUS_C = 23
        ltPersonToCensusUS_D = 24
    End Enum
End Class
