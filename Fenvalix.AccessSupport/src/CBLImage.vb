' Reads and writes photo file records, the links that tie a photo or map to a person or a
' business, and document-photo links, all through stored queries run by MCommon.gclsDAFenvalix.
' ImageGet, ImageDetailGet and DocPhotoLinkGet each run a query by ID and copy its first row into
' one of the three structures, turning database nulls into 0, empty strings or MCommon.GetDefDate.
' The write methods put their parameters on the shared command in the positional order their query
' expects, run it as a non-query and return the result converted to Integer. The v3DocTypeEnum
' value picks the people queries for dtPhoto and dtMap and the business queries for dtPhotoBus and
' dtMapBus. GetPFNCount runs its own command on the same connection to count photo file names for
' duplicate checks.
Imports Fenvalix.Common

''' <summary>
''' Data access for photo file records, their people and business links, and document-photo links.
''' Every query goes through the shared command of MCommon.gclsDAFenvalix, so each method clears its
''' parameters before filling them.
''' </summary>
Public Class CBLImage
    ''' <summary>
    ''' Holds one photo file record as ImageGet fills it and ParametersFill sends it; the five Chk
    ''' flags are Booleans, while Day, Year and Size are kept as strings.
    ''' </summary>
    Public Structure ImageStruct
        Public PhotoFileID As Integer
        Public PhotoFile As String
        Public DocumentTypeID As Integer
        Public MonthID As Integer
        Public RepositoryID As Integer
        Public SourceID As Integer
        Public EventID As Integer
        Public SubjectID As Integer
        Public Day As String
        Public Year As String
        Public Description As String
        Public File As String
        Public Size As String
        Public OriginalChk As Boolean
        Public CopyChk As Boolean
        Public NegChk As Boolean
        Public DigitizedChk As Boolean
        Public SlideChk As Boolean
        Public FileType As String
        Public Thumbnail As Byte()
        Public UpdateDate As Date
        Public UpdatedBy As String
    End Structure

    ''' <summary>
    ''' One row of a people or business photo link; PersonID serves the people types and BusinessID
    ''' the business types, so ImageDetailGet fills only one of the two and leaves the other at 0.
    ''' </summary>
    Public Structure ImageDetail
        Public ID As Integer
        Public PersonID As Integer
        Public BusinessID As Integer
        Public PhotoFileID As Integer
        Public DocumentTypeID As Integer
        Public SurnameID As Integer
        Public GivenID As Integer
        Public Surname As String
        Public GivenName As String
        Public StreetID As Integer
        Public CityID As Integer
        Public TownshipID As Integer
        Public ParishID As Integer
        Public CountyID As Integer
        Public StateID As Integer
        Public CountryID As Integer
        Public PlaceID As Integer
        Public RoleID As Integer
        Public Age As String
        Public Range As String
        Public Township As String
        Public Section As String
        Public Latitude As String
        Public Longtitude As String
        Public Page As String
        Public MapNo As String
        Public Acres As String
        Public Name As String
        Public Remarks As String
        Public StreetNo As String
        Public UpdateDate As Date
        Public UpdatedBy As String
    End Structure

    ''' <summary>
    ''' One document-photo link row, read by DocPhotoLinkGet and written by DocPhotoLinkManage
    ''' through the DocPhotoLink overload of ParametersFill.
    ''' </summary>
    Public Structure DocPhotoLink
        Public ID As Integer
        Public RefID As Integer
        Public PhotoFileID As Integer
        Public RefType As Integer
        Public Caption As String
        Public Description As String
    End Structure

    ''' <summary>
    ''' SP to insert a Image Record
    ''' </summary>
    Public Const IMAGE_SP_INSERT As String = "qryPhotoFilesInsert"

    ''' <summary>
    ''' SP to update a Image Record
    ''' </summary>
    Public Const IMAGE_SP_UPDATE As String = "qryPhotoFilesUpdate"

    ''' <summary>
    ''' SP to delete a Image Record
    ''' </summary>
    Public Const IMAGE_SP_DELETE As String = "qryPhotoFilesDeleteByID"

    ''' <summary>
    ''' SP to select a Image Record
    ''' </summary>
    Public Const IMAGE_SP_GET_BY_ID As String = "qryPhotoFilesGetByID"

    ''' <summary>
    ''' SP to select MAX ID
    ''' </summary>
    Public Const IMAGE_SP_GET_MAX_ID As String = "qryPhotoFilesGetMaxID"

    ''' <summary>
    ''' Stored query names used by DocPhotoLinkManage for add, update and delete.
    ''' </summary>
    Public Const DOCPHOTOLINK_SP_INSERT As String = "qryDocPhotoLinkInsert"
    Public Const DOCPHOTOLINK_SP_UPDATE As String = "qryDocPhotoLinkUpdate"
    Public Const DOCPHOTOLINK_SP_DELETE As String = "qryDocPhotoLinkDeleteByID"


    ''' <summary>
    ''' Loads one photo file record by PhotoFileID and maps its columns into an ImageStruct. If the
    ''' query returns no row, Rows(0) throws and the exception reaches the caller through the Catch.
    ''' </summary>
    Public Function ImageGet(DocumentType As v3DocTypeEnum, ImageID As Integer) As ImageStruct
        Try
            Dim pars As New ArrayList
            Dim par As OleDb.OleDbParameter
            Dim ds As DataSet
            ' Clearing first keeps any parameters left on the shared command by an earlier call
            ' out of this query; this query's own parameter travels in pars.
            MCommon.gclsDAFenvalix.mcomCommand.Parameters.Clear()
            par = New OleDb.OleDbParameter(FieldNameToParamName("PhotoFileID"), ImageID)
            pars.Add(par)
            ds = CType(MCommon.gclsDAFenvalix.SPExecute(IMAGE_SP_GET_BY_ID, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, pars), DataSet)
            Dim est As New ImageStruct
            ' IIf evaluates both branches and returns Object, so each value is converted
            ' implicitly to the field type; a null integer column becomes 0 and a null text column
            ' an empty string.
            With ds.Tables(0).Rows(0)
                est.PhotoFileID = IIf(IsDBNull(.Item("PhotoFileID")), 0, .Item("PhotoFileID"))
                est.PhotoFile = IIf(IsDBNull(.Item("PhotoFile")), "", .Item("PhotoFile"))
                est.DocumentTypeID = IIf(IsDBNull(.Item("DocumentTypeID")), 0, .Item("DocumentTypeID"))
                est.MonthID = IIf(IsDBNull(.Item("MonthID")), 0, .Item("MonthID"))
                est.RepositoryID = IIf(IsDBNull(.Item("RepositoryID")), 0, .Item("RepositoryID"))
                est.SourceID = IIf(IsDBNull(.Item("SourceID")), 0, .Item("SourceID"))
                est.EventID = IIf(IsDBNull(.Item("EventID")), 0, .Item("EventID"))
                est.SubjectID = IIf(IsDBNull(.Item("SubjectID")), 0, .Item("SubjectID"))
                est.Day = IIf(IsDBNull(.Item("Day")), "", .Item("Day"))
                est.Year = IIf(IsDBNull(.Item("Year")), "", .Item("Year"))
                est.Description = IIf(IsDBNull(.Item("Description")), "", .Item("Description"))
                est.File = IIf(IsDBNull(.Item("File")), "", .Item("File"))
                est.Size = IIf(IsDBNull(.Item("Size")), "", .Item("Size"))
                ' The 0 default for a null flag column converts to False.
                est.OriginalChk = IIf(IsDBNull(.Item("OriginalChk")), 0, .Item("OriginalChk"))
                est.CopyChk = IIf(IsDBNull(.Item("CopyChk")), 0, .Item("CopyChk"))
                est.NegChk = IIf(IsDBNull(.Item("NegChk")), 0, .Item("NegChk"))
                est.DigitizedChk = IIf(IsDBNull(.Item("DigitizedChk")), 0, .Item("DigitizedChk"))
                est.SlideChk = IIf(IsDBNull(.Item("SlideChk")), 0, .Item("SlideChk"))
                est.FileType = IIf(IsDBNull(.Item("FileType")), "", .Item("FileType"))
                ' A null UpdateDate takes MCommon.GetDefDate rather than the Date default.
                est.UpdateDate = IIf(IsDBNull(.Item("UpdateDate")), MCommon.GetDefDate, .Item("UpdateDate"))
                est.UpdatedBy = IIf(IsDBNull(.Item("UpdatedBy")), "", .Item("UpdatedBy"))
            End With

            Return est
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Loads one people or business link row by its link ID; DocumentType chooses both the query
    ''' and whether PersonID or BusinessID is read. Only dtPhoto, dtMap, dtPhotoBus and dtMapBus are
    ''' handled, and any other value leaves ds as Nothing, so callers must pass one of these four.
    ''' </summary>
    Public Function ImageDetailGet(DocumentType As v3DocTypeEnum, ID As Integer) As ImageDetail
        Try
            Dim pars As New ArrayList
            Dim par As OleDb.OleDbParameter
            MCommon.gclsDAFenvalix.mcomCommand.Parameters.Clear()
            par = New OleDb.OleDbParameter(FieldNameToParamName("ID"), ID)
            pars.Add(par)
            Dim ds As DataSet = Nothing
            ' The people and business queries take the same single ID parameter built above.
            Select Case DocumentType
                Case v3DocTypeEnum.dtPhoto, v3DocTypeEnum.dtMap
                    ds = CType(MCommon.gclsDAFenvalix.SPExecute("qryPeoplePhotoLinkGetByID", COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, pars), DataSet)
                Case v3DocTypeEnum.dtPhotoBus, v3DocTypeEnum.dtMapBus
                    ds = CType(MCommon.gclsDAFenvalix.SPExecute("qryBusinessPhotoLinkGetByID", COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, pars), DataSet)
            End Select

            Dim est As New ImageDetail
            With ds.Tables(0).Rows(0)
                est.ID = IIf(IsDBNull(.Item("ID")), 0, .Item("ID"))
                ' The people result is read for PersonID and the business result for BusinessID;
                ' the field for the other kind stays 0.
                Select Case DocumentType
                    Case v3DocTypeEnum.dtPhoto, v3DocTypeEnum.dtMap
                        est.PersonID = IIf(IsDBNull(.Item("PersonID")), 0, .Item("PersonID"))
                    Case v3DocTypeEnum.dtPhotoBus, v3DocTypeEnum.dtMapBus
                        est.BusinessID = IIf(IsDBNull(.Item("BusinessID")), 0, .Item("BusinessID"))
                End Select
                est.PhotoFileID = IIf(IsDBNull(.Item("PhotoFileID")), 0, .Item("PhotoFileID"))
                est.DocumentTypeID = IIf(IsDBNull(.Item("DocumentTypeID")), 0, .Item("DocumentTypeID"))
                est.SurnameID = IIf(IsDBNull(.Item("SurnameID")), 0, .Item("SurnameID"))
                est.GivenID = IIf(IsDBNull(.Item("GivenID")), 0, .Item("GivenID"))
                est.StreetID = IIf(IsDBNull(.Item("StreetID")), 0, .Item("StreetID"))
                est.CityID = IIf(IsDBNull(.Item("CityID")), 0, .Item("CityID"))
                est.TownshipID = IIf(IsDBNull(.Item("TownshipID")), 0, .Item("TownshipID"))
                est.ParishID = IIf(IsDBNull(.Item("ParishID")), 0, .Item("ParishID"))
                est.CountyID = IIf(IsDBNull(.Item("CountyID")), 0, .Item("CountyID"))
                est.StateID = IIf(IsDBNull(.Item("StateID")), 0, .Item("StateID"))
                est.CountryID = IIf(IsDBNull(.Item("CountryID")), 0, .Item("CountryID"))
                est.PlaceID = IIf(IsDBNull(.Item("PlaceID")), 0, .Item("PlaceID"))
                est.RoleID = IIf(IsDBNull(.Item("RoleID")), 0, .Item("RoleID"))
                est.Age = IIf(IsDBNull(.Item("Age")), "", .Item("Age"))
                est.Range = IIf(IsDBNull(.Item("Range")), "", .Item("Range"))
                est.Township = IIf(IsDBNull(.Item("Township")), "", .Item("Township"))
                est.Section = IIf(IsDBNull(.Item("Section")), "", .Item("Section"))
                est.Latitude = IIf(IsDBNull(.Item("Latitude")), "", .Item("Latitude"))
                est.Longtitude = IIf(IsDBNull(.Item("Longtitude")), "", .Item("Longtitude"))
                est.Page = IIf(IsDBNull(.Item("Page")), "", .Item("Page"))
                est.MapNo = IIf(IsDBNull(.Item("MapNo")), "", .Item("MapNo"))
                est.Acres = IIf(IsDBNull(.Item("Acres")), "", .Item("Acres"))
                est.Name = IIf(IsDBNull(.Item("Name")), "", .Item("Name"))
                est.StreetNo = IIf(IsDBNull(.Item("StreetNo")), "", .Item("StreetNo"))
                est.Remarks = IIf(IsDBNull(.Item("Remarks")), "", .Item("Remarks"))
                est.UpdateDate = IIf(IsDBNull(.Item("UpdateDate")), MCommon.GetDefDate, .Item("UpdateDate"))
                est.UpdatedBy = IIf(IsDBNull(.Item("UpdatedBy")), "", .Item("UpdatedBy"))
            End With

            Return est
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Updates a people or business link row from ImageDetail and returns the query's result
    ''' converted to Integer. OleDb binds parameters by position, not by name, so the order of the
    ''' AddWithValue calls below has to match the update query's parameter list.
    ''' </summary>
    Public Function ImageDetailUpdate(DocumentType As v3DocTypeEnum, ImageDetail As ImageDetail) As Integer
        MCommon.gclsDAFenvalix.mcomCommand.Parameters.Clear()
        With MCommon.gclsDAFenvalix.mcomCommand.Parameters
            Select Case DocumentType
                Case v3DocTypeEnum.dtPhoto, v3DocTypeEnum.dtMap
                    ' For an Integer, Nothing means 0, so a zero ID is sent as 0 and any other
                    ' value unchanged.
                    .AddWithValue("@PersonID", IIf(ImageDetail.PersonID = Nothing, 0, ImageDetail.PersonID))
                Case v3DocTypeEnum.dtPhotoBus, v3DocTypeEnum.dtMapBus
                    .AddWithValue("@BusinessID", IIf(ImageDetail.BusinessID = Nothing, 0, ImageDetail.BusinessID))
            End Select

            .AddWithValue("@PhotoFileID", IIf(ImageDetail.PhotoFileID = Nothing, 0, ImageDetail.PhotoFileID))
            .AddWithValue("@DocumentTypeID", IIf(ImageDetail.DocumentTypeID = Nothing, 0, ImageDetail.DocumentTypeID))
            .AddWithValue("@SurnameID", IIf(ImageDetail.SurnameID = Nothing, 0, ImageDetail.SurnameID))
            .AddWithValue("@GivenID", IIf(ImageDetail.GivenID = Nothing, 0, ImageDetail.GivenID))
            .AddWithValue("@StreetID", IIf(ImageDetail.StreetID = Nothing, 0, ImageDetail.StreetID))
            .AddWithValue("@CityID", IIf(ImageDetail.CityID = Nothing, 0, ImageDetail.CityID))
            .AddWithValue("@TownshipID", IIf(ImageDetail.TownshipID = Nothing, 0, ImageDetail.TownshipID))
            .AddWithValue("@ParishID", IIf(ImageDetail.ParishID = Nothing, 0, ImageDetail.ParishID))
            .AddWithValue("@CountyID", IIf(ImageDetail.CountyID = Nothing, 0, ImageDetail.CountyID))
            .AddWithValue("@StateID", IIf(ImageDetail.StateID = Nothing, 0, ImageDetail.StateID))
            .AddWithValue("@CountryID", IIf(ImageDetail.CountryID = Nothing, 0, ImageDetail.CountryID))
            .AddWithValue("@PlaceID", IIf(ImageDetail.PlaceID = Nothing, 0, ImageDetail.PlaceID))
            .AddWithValue("@RoleID", IIf(ImageDetail.RoleID = Nothing, 0, ImageDetail.RoleID))
            ' Age is sent only for the people types, so the business update receives one parameter
            ' fewer. For strings, comparing with Nothing is also true for an empty string, so Age
            ' "" is sent as DBNull while "34" is sent as "34"; the same holds for the text fields
            ' below.
            If DocumentType = v3DocTypeEnum.dtMap Or DocumentType = v3DocTypeEnum.dtPhoto Then .AddWithValue("@Age", IIf(ImageDetail.Age = Nothing, DBNull.Value, ImageDetail.Age))
            .AddWithValue("@Range", IIf(ImageDetail.Range = Nothing, DBNull.Value, ImageDetail.Range))
            .AddWithValue("@Township", IIf(ImageDetail.Township = Nothing, DBNull.Value, ImageDetail.Township))
            .AddWithValue("@Section", IIf(ImageDetail.Section = Nothing, DBNull.Value, ImageDetail.Section))
            .AddWithValue("@Latitude", IIf(ImageDetail.Latitude = Nothing, DBNull.Value, ImageDetail.Latitude))
            .AddWithValue("@Longtitude", IIf(ImageDetail.Longtitude = Nothing, DBNull.Value, ImageDetail.Longtitude))
            .AddWithValue("@Page", IIf(ImageDetail.Page = Nothing, DBNull.Value, ImageDetail.Page))
            .AddWithValue("@MapNo", IIf(ImageDetail.MapNo = Nothing, DBNull.Value, ImageDetail.MapNo))
            .AddWithValue("@Acres", IIf(ImageDetail.Acres = Nothing, DBNull.Value, ImageDetail.Acres))
            .AddWithValue("@Name", IIf(ImageDetail.Name = Nothing, DBNull.Value, ImageDetail.Name))
            .AddWithValue("@StreetNo", IIf(ImageDetail.StreetNo = Nothing, DBNull.Value, ImageDetail.StreetNo))
            .AddWithValue("@Remarks", IIf(ImageDetail.Remarks = Nothing, DBNull.Value, ImageDetail.Remarks))
            ' UpdateDate and UpdatedBy go as given, with no null substitution.
            .AddWithValue("@UpdateDate", ImageDetail.UpdateDate)
            .AddWithValue("@UpdatedBy", ImageDetail.UpdatedBy)
            ' ID is added after every value field, as the last positional parameter.
            .AddWithValue("@ID", IIf(ImageDetail.ID = Nothing, 0, ImageDetail.ID))
        End With
        ' The same DocumentType test as above picks the people or business update query, so the
        ' parameter set built above matches the query chosen here.
        Select Case DocumentType
            Case v3DocTypeEnum.dtPhoto, v3DocTypeEnum.dtMap
                ImageDetailUpdate = CType(MCommon.gclsDAFenvalix.SPExecute("qryPeoplePhotoLinkUpdate", COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, Nothing), Integer)
                ' After a people link is saved, MCommon.UpdateAltSurnames runs for that person
                ' unless PersonID is -1; business links skip it.
                If ImageDetail.PersonID <> -1 Then MCommon.UpdateAltSurnames(ImageDetail.PersonID)
            Case v3DocTypeEnum.dtPhotoBus, v3DocTypeEnum.dtMapBus
                ImageDetailUpdate = CType(MCommon.gclsDAFenvalix.SPExecute("qryBusinessPhotoLinkUpdate", COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, Nothing), Integer)
        End Select

        ' Clearing here leaves the shared command empty for the next caller.
        MCommon.gclsDAFenvalix.mcomCommand.Parameters.Clear()
    End Function

    ''' <summary>
    ''' Adds or updates a photo file record, filling the shared command through ParametersFill and
    ''' running the insert or update query. When the connection is not open it shows a message and
    ''' returns 0, the Integer default, without touching the database.
    ''' </summary>
    Public Function ImageManage(ByVal Actiontype As MCommon.enmActionTypes, ByVal Image As ImageStruct) As Integer
        If MCommon.gclsDAFenvalix.ConnectionStateGet = ConnectionState.Open Then
            Try
                Select Case Actiontype
                    Case MCommon.enmActionTypes.atAdd
                        'Fill CBLImage field values to Parameter collection
                        MCommon.gclsDAFenvalix.mcomCommand.Parameters.Clear()
                        ' ParametersFill appends to the shared command, which was just cleared, so
                        ' no earlier parameters shift the positions of the new ones.
                        Me.ParametersFill(MCommon.enmActionTypes.atAdd, Image)
                        'Insert values into PhotoFiles table
                        ImageManage = CType(MCommon.gclsDAFenvalix.SPExecute(IMAGE_SP_INSERT, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, Nothing), Integer)
                        MCommon.gclsDAFenvalix.mcomCommand.Parameters.Clear()
                    Case MCommon.enmActionTypes.atUpdate
                        'Fill CBLImage field values to Parameter collection
                        MCommon.gclsDAFenvalix.mcomCommand.Parameters.Clear()
                        Me.ParametersFill(MCommon.enmActionTypes.atUpdate, Image)
                        'Update values in PhotoFiles table
                        ImageManage = CType(MCommon.gclsDAFenvalix.SPExecute(IMAGE_SP_UPDATE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, Nothing), Integer)
                        MCommon.gclsDAFenvalix.mcomCommand.Parameters.Clear()
                    Case MCommon.enmActionTypes.atDelete

                End Select
            Catch Ex As Exception
                Throw Ex
            End Try
        Else
            MsgBox("Connection to DB is not open", MsgBoxStyle.Exclamation, "Error")
        End If
    End Function

    ''' <summary>
    ''' Adds the photo file fields to the shared command in the order the insert or update query
    ''' expects; the caller must clear the collection first, as ImageManage does.
    ''' </summary>
    Public Sub ParametersFill(ByVal Actiontype As MCommon.enmActionTypes, ByVal Image As ImageStruct)
        With MCommon.gclsDAFenvalix.mcomCommand.Parameters
            ' PhotoFileID leads the list on add, and on update it is appended after UpdatedBy
            ' instead, so the same field sits at the position each query uses for it.
            If Actiontype = MCommon.enmActionTypes.atAdd Then .AddWithValue(FieldNameToParamName("PhotoFileID"), Image.PhotoFileID)
            .AddWithValue(FieldNameToParamName("PhotoFile"), Image.PhotoFile)
            .AddWithValue(FieldNameToParamName("DocumentTypeID"), Image.DocumentTypeID)
            .AddWithValue(FieldNameToParamName("MonthID"), Image.MonthID)
            .AddWithValue(FieldNameToParamName("RepositoryID"), Image.RepositoryID)
            .AddWithValue(FieldNameToParamName("SourceID"), Image.SourceID)
            .AddWithValue(FieldNameToParamName("EventID"), Image.EventID)
            .AddWithValue(FieldNameToParamName("SubjectID"), Image.SubjectID)
            .AddWithValue(FieldNameToParamName("Day"), Image.Day)
            .AddWithValue(FieldNameToParamName("Year"), Image.Year)
            .AddWithValue(FieldNameToParamName("Description"), Image.Description)
            .AddWithValue(FieldNameToParamName("File"), Image.File)
            .AddWithValue(FieldNameToParamName("Size"), Image.Size)
            .AddWithValue(FieldNameToParamName("OriginalChk"), Image.OriginalChk)
            .AddWithValue(FieldNameToParamName("CopyChk"), Image.CopyChk)
            .AddWithValue(FieldNameToParamName("NegChk"), Image.NegChk)
            .AddWithValue(FieldNameToParamName("DigitizedChk"), Image.DigitizedChk)
            .AddWithValue(FieldNameToParamName("SlideChk"), Image.SlideChk)
            .AddWithValue(FieldNameToParamName("FileType"), Image.FileType)
            ' Thumbnail is named directly rather than through FieldNameToParamName; for OleDb only
            ' its position in the list matters.
            .AddWithValue("@Thumbnail", Image.Thumbnail)
            .AddWithValue(FieldNameToParamName("UpdateDate"), Image.UpdateDate)
            .AddWithValue(FieldNameToParamName("UpdatedBy"), Image.UpdatedBy)
            If Actiontype = MCommon.enmActionTypes.atUpdate Then .AddWithValue(FieldNameToParamName("PhotoFileID"), Image.PhotoFileID)

        End With
    End Sub

    ''' <summary>
    ''' Returns the value in the first cell of the max-ID query, or 0 when that cell is null. With
    ''' the connection closed it shows a message and returns 0.
    ''' </summary>
    Public Function MaxDocIDGet() As Integer
        Dim ds As New DataSet
        If MCommon.gclsDAFenvalix.ConnectionStateGet = ConnectionState.Open Then
            Try
                MCommon.gclsDAFenvalix.mcomCommand.Parameters.Clear()
                ds = CType(MCommon.gclsDAFenvalix.SPExecute(IMAGE_SP_GET_MAX_ID, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, Nothing), DataSet)
                MCommon.gclsDAFenvalix.mcomCommand.Parameters.Clear()
                MaxDocIDGet = IIf(IsDBNull(ds.Tables(0).Rows(0).Item(0)), 0, ds.Tables(0).Rows(0).Item(0))
            Catch Ex As Exception
                Throw Ex
            End Try

        Else
            MsgBox("Connection to DB is not open", MsgBoxStyle.Exclamation, "Error")
        End If
    End Function
    ''' <summary>
    ''' Returns all people or business links for one photo file; LinkFromID is a string sent as the
    ''' PhotoFileID parameter value. For a document type outside the four handled ones no query runs
    ''' and an empty DataSet is returned.
    ''' </summary>
    Public Function LinkDataGet(ByVal DocumentType As v3DocTypeEnum, ByVal LinkFromID As String) As DataSet
        Dim pars As New ArrayList
        Dim par As OleDb.OleDbParameter
        Dim ds As New DataSet
        Dim sSPName As String = ""
        MCommon.gclsDAFenvalix.mcomCommand.Parameters.Clear()
        par = New OleDb.OleDbParameter(FieldNameToParamName("PhotoFileID"), LinkFromID)
        pars.Add(par)
        Select Case DocumentType
            Case v3DocTypeEnum.dtPhoto, v3DocTypeEnum.dtMap
                sSPName = "qryPeoplePhotoLinkGetByPhotoFileID"
            Case v3DocTypeEnum.dtPhotoBus, v3DocTypeEnum.dtMapBus
                sSPName = "qryBusinessPhotoLinkGetByPhotoFileID"
        End Select
        If sSPName <> String.Empty Then
            ds = CType(MCommon.gclsDAFenvalix.SPExecute(sSPName, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, pars), DataSet)
        End If
        LinkDataGet = ds
    End Function

    ''' <summary>
    ''' Creates a link from photo file LinkFromID to person or business LinkToID and returns the
    ''' insert's result as an Integer. Both IDs are converted with CInt before the Try, so a
    ''' non-numeric string throws to the caller.
    ''' </summary>
    Public Function Link(ByVal DocumentType As v3DocTypeEnum, _
                            ByVal LinkFromID As String, _
                            ByVal LinkToID As String) As Integer
        Dim iResult As Long = 0
        Dim Pars As New ArrayList
        Dim par As New OleDb.OleDbParameter
        Dim sSPName As String = ""

        MCommon.gclsDAFenvalix.mcomCommand.Parameters.Clear()

        Dim newLink As ImageDetail

        Select Case DocumentType
            Case v3DocTypeEnum.dtPhoto, v3DocTypeEnum.dtMap
                ' The new link ID is one more than the table's current maximum from
                ' MCommon.MaxIDGet; a maximum of 41, for example, gives 42.
                newLink.ID = MCommon.MaxIDGet("tblPeoplePhotoLink", "ID") + 1
                newLink.PhotoFileID = CInt(LinkFromID)
                newLink.PersonID = CInt(LinkToID)
                ' The enum value itself is stored as DocumentTypeID, which tells dtPhoto and dtMap
                ' rows apart within the same table.
                newLink.DocumentTypeID = DocumentType
                With MCommon.gclsDAFenvalix.mcomCommand.Parameters
                    .Clear()
                    .AddWithValue("@ID", newLink.ID)
                    .AddWithValue("@PersonID", newLink.PersonID)
                    .AddWithValue("@PhotoFileID", newLink.PhotoFileID)
                    .AddWithValue("@DocumentTypeID", DocumentType)
                    sSPName = "qryPeoplePhotoLinkInsert"
                End With

            Case v3DocTypeEnum.dtPhotoBus, v3DocTypeEnum.dtMapBus
                newLink.ID = MCommon.MaxIDGet("tblBusinessPhotoLink", "ID") + 1
                newLink.PhotoFileID = CInt(LinkFromID)
                newLink.BusinessID = CInt(LinkToID)
                newLink.DocumentTypeID = DocumentType
                With MCommon.gclsDAFenvalix.mcomCommand.Parameters
                    .Clear()
                    .AddWithValue("@ID", newLink.ID)
                    .AddWithValue("@BusinessID", newLink.BusinessID)
                    .AddWithValue("@PhotoFileID", newLink.PhotoFileID)
                    .AddWithValue("@DocumentTypeID", DocumentType)
                    sSPName = "qryBusinessPhotoLinkInsert"
                End With
        End Select

        ' When no query name was chosen the result is 0. An OleDbException from the insert is
        ' caught and leaves iResult at 0, so callers get 0 instead of an exception.
        Try
            If sSPName <> String.Empty Then
                iResult = CType(gclsDAFenvalix.SPExecute(sSPName, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, Pars), Long)
            Else
                iResult = 0
            End If

        Catch ex As OleDb.OleDbException
        End Try
        Return CInt(iResult)
    End Function

    ''' <summary>
    ''' Deletes one people or business link by its own link ID, not by photo file ID, and returns
    ''' the query result as an Integer.
    ''' </summary>
    Public Function UnLink(ByVal DocumentType As v3DocTypeEnum, _
                            ByVal ID As Integer) As Integer
        Dim sSPName As String = ""
        Dim Pars As New ArrayList
        Dim par As New OleDb.OleDbParameter

        MCommon.gclsDAFenvalix.mcomCommand.Parameters.Clear()
        par = New OleDb.OleDbParameter(FieldNameToParamName("ID"), ID)
        Pars.Add(par)


        Select Case DocumentType
            Case v3DocTypeEnum.dtPhoto, v3DocTypeEnum.dtMap
                sSPName = "qryPeoplePhotoLinkDeleteByID"
            Case v3DocTypeEnum.dtPhotoBus, v3DocTypeEnum.dtMapBus
                sSPName = "qryBusinessPhotoLinkDeleteByID"
        End Select
        Return CInt(CType(gclsDAFenvalix.SPExecute(sSPName, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, Pars), Long))
    End Function

    ''' <summary>
    ''' Loads one document-photo link by ID; as in ImageGet, an empty result makes Rows(0) throw,
    ''' and null columns become 0 or empty strings.
    ''' </summary>
    Public Function DocPhotoLinkGet(ByVal LinkID As Integer) As DocPhotoLink
        Try
            Dim Pars As New ArrayList
            Dim Par As OleDb.OleDbParameter
            Dim ds As DataSet

            MCommon.gclsDAFenvalix.mcomCommand.Parameters.Clear()
            Par = New OleDb.OleDbParameter(FieldNameToParamName("ID"), LinkID)
            Pars.Add(Par)
            ds = CType(MCommon.gclsDAFenvalix.SPExecute("qryDocPhotoLinkGetByID", COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, Pars), DataSet)

            Dim est As New DocPhotoLink
            With ds.Tables(0).Rows(0)
                est.ID = IIf(IsDBNull(.Item("ID")), 0, .Item("ID"))
                est.RefID = IIf(IsDBNull(.Item("RefID")), 0, .Item("RefID"))
                est.PhotoFileID = IIf(IsDBNull(.Item("PhotoFileID")), 0, .Item("PhotoFileID"))
                est.RefType = IIf(IsDBNull(.Item("RefType")), 0, .Item("RefType"))
                est.Caption = IIf(IsDBNull(.Item("Caption")), "", .Item("Caption"))
                est.Description = IIf(IsDBNull(.Item("Description")), "", .Item("Description"))
            End With

            Return est
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Adds, updates or deletes a document-photo link. Add and update go through the DocPhotoLink
    ''' overload of ParametersFill, while delete sends only the link ID. With the connection closed
    ''' it shows a message and returns 0.
    ''' </summary>
    Public Function DocPhotoLinkManage(ByVal Actiontype As MCommon.enmActionTypes, ByVal Link As DocPhotoLink) As Integer
        If MCommon.gclsDAFenvalix.ConnectionStateGet = ConnectionState.Open Then
            Try
                Select Case Actiontype
                    Case MCommon.enmActionTypes.atAdd
                        MCommon.gclsDAFenvalix.mcomCommand.Parameters.Clear()
                        Me.ParametersFill(MCommon.enmActionTypes.atAdd, Link)
                        DocPhotoLinkManage = CType(MCommon.gclsDAFenvalix.SPExecute(DOCPHOTOLINK_SP_INSERT, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, Nothing), Integer)
                        MCommon.gclsDAFenvalix.mcomCommand.Parameters.Clear()
                    Case MCommon.enmActionTypes.atUpdate
                        MCommon.gclsDAFenvalix.mcomCommand.Parameters.Clear()
                        Me.ParametersFill(MCommon.enmActionTypes.atUpdate, Link)
                        DocPhotoLinkManage = CType(MCommon.gclsDAFenvalix.SPExecute(DOCPHOTOLINK_SP_UPDATE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, Nothing), Integer)
                        MCommon.gclsDAFenvalix.mcomCommand.Parameters.Clear()
                    Case MCommon.enmActionTypes.atDelete
                        MCommon.gclsDAFenvalix.mcomCommand.Parameters.Clear()
                        MCommon.gclsDAFenvalix.mcomCommand.Parameters.AddWithValue(FieldNameToParamName("ID"), Link.ID)
                        DocPhotoLinkManage = CType(MCommon.gclsDAFenvalix.SPExecute(DOCPHOTOLINK_SP_DELETE, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, Nothing), Integer)
                        MCommon.gclsDAFenvalix.mcomCommand.Parameters.Clear()
                End Select
            Catch Ex As Exception
                Throw Ex
            End Try
        Else
            MsgBox("Connection to DB is not open", MsgBoxStyle.Exclamation, "Error")
        End If
    End Function

    ''' <summary>
    ''' Adds the link fields to the shared command in query order; the ID is appended last and only
    ''' on update, so the insert receives no ID.
    ''' </summary>
    Public Sub ParametersFill(ByVal Actiontype As MCommon.enmActionTypes, ByVal Link As DocPhotoLink)
        With MCommon.gclsDAFenvalix.mcomCommand.Parameters
            .AddWithValue(FieldNameToParamName("RefID"), Link.RefID)
            .AddWithValue(FieldNameToParamName("PhotoFileID"), Link.PhotoFileID)
            .AddWithValue(FieldNameToParamName("RefType"), Link.RefType)
            .AddWithValue(FieldNameToParamName("Caption"), Link.Caption)
            .AddWithValue(FieldNameToParamName("Description"), Link.Description)
            If Actiontype = MCommon.enmActionTypes.atUpdate Then .AddWithValue(FieldNameToParamName("ID"), Link.ID)
        End With
    End Sub

    ''' <summary>
    ''' Counts photo file records whose PhotoFile equals pfn. It uses its own command on the shared
    ''' connection, not the shared command, so that command's parameters are left alone. A null or
    ''' empty pfn returns 0 without querying.
    ''' </summary>
    Friend Function GetPFNCount(pfn As String) As Integer
        Using cmd As OleDb.OleDbCommand = gclsDAFenvalix.Connection.CreateCommand
        If String.IsNullOrEmpty(pfn) Then Return 0
        ' OleDb ignores the parameter name and binds the value to the ? placeholder by position.
        cmd.CommandText = "SELECT COUNT(*) FROM tblPhotoFiles WHERE PhotoFile = ?"
        cmd.Parameters.AddWithValue("@PhotoFile", pfn)
        ' ExecuteScalar returns the COUNT value, which CInt turns into the Integer result.
        Dim iRet As Integer = CInt(cmd.ExecuteScalar)
        If IsDBNull(iRet) Then iRet = 0
        Return iRet
        End Using
    End Function

    ''' <summary>
    ''' Validates the new PFN if the original PFN is included
    ''' </summary>
    ''' <remarks>This overload performs logic in order to ignore the original PFN for the purpose of duplicate checking.</remarks>
    Friend Function GetPFNCount(pfn As String, OrigPfn As String) As Integer
        ' Counts pfn as usual, then drops one from the count when the record's original name
        ' equals pfn ignoring case, so the record's own row is not taken as a duplicate. For
        ' example, keeping original "A.jpg" as "A.jpg" with that one stored row gives 1 - 1 = 0,
        ' while changing it to "B.jpg" when another row already holds "B.jpg" keeps the count at
        ' 1.
        Dim iRet As Integer = GetPFNCount(pfn)
        If Not String.IsNullOrEmpty(OrigPfn) Then
            ' An empty pfn returns 0 even when an original name is given.
            If String.IsNullOrEmpty(pfn) Then Return 0
            ' ToLower on both sides makes the match case-insensitive.
            If OrigPfn.ToLower = pfn.ToLower Then iRet = iRet - 1
        End If
        Return iRet
    End Function

End Class
