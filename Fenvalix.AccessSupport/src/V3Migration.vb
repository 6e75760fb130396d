' Loads tables from the Access database on the shared gclsDAFenvalix.Connection into lists of v3
' objects and serves them through properties that load on first read. Each getter calls its loader
' when the backing field is Nothing. Each loader runs one query, builds a new list, maps columns,
' and closes its reader in a Finally block. The three document properties instead store what
' GetDocuments returns for the enmDocTypes value given. A separate group of methods sends
' UpgradeStatusMessage objects through the DevExpress Messenger so a listener can follow a
' conversion's progress.
Imports Fenvalix.Common
Imports DevExpress.Mvvm

Partial Public Class V3Migration
	Private _People As List(Of v3Person)
	Public Property People As List(Of v3Person)
		Get
			' GetPeople returns nothing and fills _People as a side effect, so the getter depends
			' on the loader assigning the field before it returns.
			If _People Is Nothing Then GetPeople()
			Return _People
		End Get
		Set(ByVal value As List(Of v3Person))
			' Setting Nothing clears the cache, so the next read queries tblPeople again; the same
			' holds for every list property in this class.
			_People = value
		End Set
	End Property
	Private _Businesses As List(Of v3Business)
	Public Property Businesses As List(Of v3Business)
		Get
			If _Businesses Is Nothing Then GetBusinesses()
			Return _Businesses
		End Get
		Set(ByVal value As List(Of v3Business))
			_Businesses = value
		End Set
	End Property
	Private _Buildings As List(Of v3Building)
	Public Property Buildings As List(Of v3Building)
		Get
			If _Buildings Is Nothing Then GetBuildings()
			Return _Buildings
		End Get
		Set(ByVal value As List(Of v3Building))
			_Buildings = value
		End Set
	End Property
	Private _Repositories As List(Of v3Repository)
	Public Property Repositories As List(Of v3Repository)
		Get
			If _Repositories Is Nothing Then GetRepositories()
			Return _Repositories
		End Get
		Set(ByVal value As List(Of v3Repository))
			_Repositories = value
		End Set
	End Property
	Private _Media As List(Of v3Media)
	Public Property Media As List(Of v3Media)
		Get
			If _Media Is Nothing Then GetMedia()
			Return _Media
		End Get
		Set(ByVal value As List(Of v3Media))
			_Media = value
		End Set
	End Property
	Private _PhotoLinks As List(Of v3DocPhotoLink)
	Public Property DocPhotoLinks As List(Of v3DocPhotoLink)
		Get
			' The loader is spelled GetDocPhotoLInks, and this call must keep that exact name.
			If _PhotoLinks Is Nothing Then GetDocPhotoLInks()
			Return _PhotoLinks
		End Get
		Set(ByVal value As List(Of v3DocPhotoLink))
			_PhotoLinks = value
		End Set
	End Property

	Private _Sources As List(Of Dictionary(Of String, String))
	Public Property Sources As List(Of Dictionary(Of String, String))
		Get
			If _Sources Is Nothing Then GetSources()
			Return _Sources
		End Get
		Set(ByVal value As List(Of Dictionary(Of String, String)))
			_Sources = Value
		End Set
	End Property
	Private _Documents As List(Of Dictionary(Of String, String))
	Public Property Documents As List(Of Dictionary(Of String, String))
		Get
			' These three properties share one loader and keep its return value, and the
			' enmDocTypes argument picks the set, so each property has its own cache.
			If _Documents Is Nothing Then _Documents = GetDocuments(enmDocTypes.Normal)
			Return _Documents
		End Get
		Set(ByVal value As List(Of Dictionary(Of String, String)))
			_Documents = Value
		End Set
	End Property
	Private _BuildingDocs As List(Of Dictionary(Of String, String))
	Public Property BuildingDocs As List(Of Dictionary(Of String, String))
		Get
			If _BuildingDocs Is Nothing Then _BuildingDocs = GetDocuments(enmDocTypes.Building)
			Return _BuildingDocs
		End Get
		Set(ByVal value As List(Of Dictionary(Of String, String)))
			_BuildingDocs = Value
		End Set
	End Property
	Private _ResearchDocs As List(Of Dictionary(Of String, String))
	Public Property ResearchDocs As List(Of Dictionary(Of String, String))
		Get
			If _ResearchDocs Is Nothing Then _ResearchDocs = GetDocuments(enmDocTypes.Research)
			Return _ResearchDocs
		End Get
		Set(ByVal value As List(Of Dictionary(Of String, String)))
			_ResearchDocs = Value
		End Set
	End Property

	Private _Details As List(Of Dictionary(Of String, String))
	Private _Dictionaries As New CBLDictionary

	Private _SyncFiles As List(Of v3SyncFile)
	Public Property SyncFiles As List(Of v3SyncFile)
		Get
			If _SyncFiles Is Nothing Then GetSyncFiles()
			Return _SyncFiles
		End Get
		Set(ByVal value As List(Of v3SyncFile))
			_SyncFiles = value
		End Set
	End Property
	Private _SyncLinks As List(Of v3SyncLink)
	Public Property SyncLinks As List(Of v3SyncLink)
		Get
			If _SyncLinks Is Nothing Then GetSyncLinks()
			Return _SyncLinks
		End Get
		Set(ByVal value As List(Of v3SyncLink))
			_SyncLinks = value
		End Set
	End Property

#Region "Progress Bar"
	''' <summary>
	''' Field initializers run in declaration order, so _DialogSvc must stay above _MediaSvc;
	''' otherwise MediaService would receive Nothing.
	''' </summary>
	Private _DialogSvc As New FenvalixDialogService(Nothing)
	Private _MediaSvc As New MediaService(_DialogSvc)

	Private _EventTypesDict As Dictionary(Of Long, String) = Nothing
	Public Property EventTypesDict As Dictionary(Of Long, String)
		Get
			' The field is explicitly Nothing at start, so the first read always calls
			' GetEventTypes to fill it.
			If _EventTypesDict Is Nothing Then GetEventTypes()
			Return _EventTypesDict
		End Get
		Set(value As Dictionary(Of Long, String))
			_EventTypesDict = value
		End Set
	End Property

	''' <summary>
	''' Only Action and RowIndex are set, so Message and Rows keep their defaults; Rows is set only
	''' by BeginConversionTask.
	''' </summary>
	Public Sub EndRowConversion(rowIndex As Integer)
		Dim msg As New UpgradeStatusMessage With {
	   .Action = EConvMsgType.cvEndItem,
	   .RowIndex = rowIndex}
		' Messenger.Default delivers the message to recipients registered for
		' UpgradeStatusMessage; if none are registered, the send has no effect.
		Messenger.Default.Send(msg)
	End Sub

	''' <summary>
	''' maxValue travels as Rows, the total a listener can measure the later cvEndItem row indexes
	''' against.
	''' </summary>
	Public Sub BeginConversionTask(message As String, maxValue As Integer)
		Dim msg As New UpgradeStatusMessage With {
	   .Action = EConvMsgType.cvBeginTask,
	   .Message = message,
	   .Rows = maxValue}
		Messenger.Default.Send(msg)
	End Sub

	Public Sub EndConversionTask()
		Dim msg As New UpgradeStatusMessage With {
	   .Action = EConvMsgType.cvEndTask}
		Messenger.Default.Send(msg)
	End Sub
	''' <summary>
	''' The flag picks between two separate actions, cvBeginMemClear for True and cvEndMemClear for
	''' False, instead of being carried inside the message.
	''' </summary>
	Public Sub SetMemClean(vis As Boolean)
		If vis Then
			Dim msg1 As New UpgradeStatusMessage With {
				.Action = EConvMsgType.cvBeginMemClear}
			Messenger.Default.Send(msg1)
		Else
			Dim msg2 As New UpgradeStatusMessage With {
				.Action = EConvMsgType.cvEndMemClear}
			Messenger.Default.Send(msg2)
		End If
	End Sub
#End Region

	''' <summary>
	''' ExecuteReader is called without opening the connection, so gclsDAFenvalix.Connection must
	''' already be open or OleDb throws.
	''' </summary>
	Public Sub GetPeople()
		Dim cmd As OleDb.OleDbCommand = gclsDAFenvalix.Connection.CreateCommand
		cmd.CommandText = "SELECT * FROM tblPeople"
		' The reader is created before the Try, so a failed query throws before _People is
		' replaced, and the Finally runs only once a reader exists.
		Dim rdr As OleDb.OleDbDataReader = cmd.ExecuteReader
		Try
		' A new list is made on every call, so calling GetPeople directly throws away the cached
		' list and reloads it.
		_People = New List(Of v3Person)
		While rdr.Read
			' IIf is a function that evaluates both arguments, so GetDefDate is called for every
			' row, even when UpdateDate has a value.
			Dim vPerson As New v3Person With {
				.PersonID = rdr.Item("PersonID"),
				.AlternatePersonID = SetToString(rdr.Item("AlternatePersonID")),
				.Surname = SetToString(rdr.Item("Surname")),
				.Given = SetToString(rdr.Item("Given")),
				.Prefix = SetToString(rdr.Item("Prefix")),
				.Suffix = SetToString(rdr.Item("Suffix")),
				.AltSurnames = SetToString(rdr.Item("AltSurnames")),
				.MarriedNames = SetToString(rdr.Item("MarriedNames")),
				.BirthYear = SetToString(rdr.Item("BirthYear")),
				.MarriageYear = SetToString(rdr.Item("MarriageYear")),
				.DeathYear = SetToString(rdr.Item("DeathYear")),
				.Remarks = SetToString(rdr.Item("Remarks")),
				.UpdateDate = IIf(IsDBNull(rdr.Item("UpdateDate")), GetDefDate(), rdr.Item("UpdateDate")),
				.UpdatedBy = SetToString(rdr.Item("UpdatedBy")),
				.SortBirth = SetToString(rdr.Item("SortBirth")),
				.SortDeath = SetToString(rdr.Item("SortDeath")),
				.SortMarriage = SetToString(rdr.Item("SortMarriage"))
			}
			_People.Add(vPerson)
		End While
		Finally
			rdr.Close()
		End Try
	End Sub
	''' <summary>
	''' Each call runs the query again with no caching. Dictionary.Add throws on a duplicate ID, and
	''' narrowing the ID to Int16 throws OverflowException outside -32768 to 32767.
	''' </summary>
	Function GetMediaTypes() As Dictionary(Of Int16, String)
		Dim MedTypeDict As New Dictionary(Of Int16, String)
		Dim cmd As OleDb.OleDbCommand = gclsDAFenvalix.Connection.CreateCommand
		cmd.CommandText = "SELECT * FROM tblMediaType"
		Dim rdr As OleDb.OleDbDataReader = cmd.ExecuteReader
		Try
		While rdr.Read
			Dim tmpID As Int16 = rdr.Item("ID")
			Dim tmpName As String = SetToString(rdr.Item("MediaType"))
			MedTypeDict.Add(tmpID, tmpName)
		End While
		Finally
			rdr.Close()
		End Try
		Return MedTypeDict
	End Function

	''' <summary>
	''' Works the same way as GetMediaTypes, but reads TypeID and Type from tblType; the local keeps
	''' the name MedTypeDict.
	''' </summary>
	Function GetBuildingTypes() As Dictionary(Of Int16, String)
		Dim MedTypeDict As New Dictionary(Of Int16, String)
		Dim cmd As OleDb.OleDbCommand = gclsDAFenvalix.Connection.CreateCommand
		cmd.CommandText = "SELECT * FROM tblType"
		Dim rdr As OleDb.OleDbDataReader = cmd.ExecuteReader
		Try
		While rdr.Read
			Dim tmpID As Int16 = rdr.Item("TypeID")
			Dim tmpName As String = SetToString(rdr.Item("Type"))
			MedTypeDict.Add(tmpID, tmpName)
		End While
		Finally
			rdr.Close()
		End Try
		Return MedTypeDict
	End Function

	Public Sub GetBusinesses()
		Dim cmd As OleDb.OleDbCommand = gclsDAFenvalix.Connection.CreateCommand
		cmd.CommandText = "SELECT * FROM tblBusiness"
		Dim rdr As OleDb.OleDbDataReader = cmd.ExecuteReader
		Try
		_Businesses = New List(Of v3Business)
		While rdr.Read
			Dim vBusiness As New v3Business With {
			   .BusinessID = rdr.Item("BusinessID"),
			   .AlternateBusinessID = SetToString(rdr.Item("AlternateBusinessID")),
			   .BusinessName = SetToString(rdr.Item("Business/Organization Name")),
			   .OwnerName = SetToString(rdr.Item("Owner Name")),
			   .DateOpened = SetToString(rdr.Item("Date Opened")),
			   .DateClosed = SetToString(rdr.Item("Date Closed")),
			   .Remarks = SetToString(rdr.Item("Remarks")),
			   .UpdateDate = IIf(IsDBNull(rdr.Item("UpdateDate")), GetDefDate(), rdr.Item("UpdateDate")),
			   .UpdatedBy = SetToString(rdr.Item("UpdatedBy"))
			}
			_Businesses.Add(vBusiness)
		End While
		Finally
			rdr.Close()
		End Try
	End Sub
	''' <summary>
	''' Buildings are tblDocuments rows with DocumentTypeID = 1. The LEFT JOINs keep a document even
	''' when a lookup row is missing, and such columns come back as DBNull. Access SQL needs the
	''' nested parentheses around chained joins.
	''' </summary>
	Public Sub GetBuildings()

		Dim cmd As OleDb.OleDbCommand = gclsDAFenvalix.Connection.CreateCommand
		cmd.CommandText = "SELECT tblDocuments.DocumentID, tblDocuments.PersonalFileID, tblType.Type, tblDocuments.DocumentTypeID, tblStreet.Street, " & _
	 "tblDocuments.Year, tblCities.City, tblTownship.Township, tblCounty.County, tblState.State, tblCountry.Country, tblStreet.FormerStreetName, " & _
	 "tblDocuments.Extra1,  tblDocuments.Description, tblDocuments.UpdateDate, tblDocuments.UpdatedBy, " & _
	 "tblDocuments.File, tblDocuments.FileType, tblDocuments.[Current Function],  tblDocuments.[Historic Function],  " & _
	 "tblDocuments.Ownership,  tblDocuments.Foundation,  tblDocuments.Walls, tblDocuments.[Other Buildings/Features],  " & _
	 "tblDocuments.Roof,  tblDocuments.Other,  tblDocuments.History,  tblDocuments.Maps,  tblDocuments.[Title Search],  " & _
	 "tblDocuments.[Original Owner],  tblDocuments.[Historical Significance],  tblDocuments.[Significance Statement], tblDocuments.[TitleID] " & _
	 " FROM ((((((tblDocuments LEFT JOIN tblState ON tblDocuments.StateID = tblState.StateID) LEFT JOIN tblCountry " & _
	 "ON tblDocuments.CountryID = tblCountry.CountryID) LEFT JOIN " & _
	 "tblCities ON tblDocuments.CityID = tblCities.CityID) LEFT JOIN tblTownship ON tblDocuments.TownshipID = tblTownship.TownshipID) " & _
	 "LEFT JOIN tblCounty ON tblDocuments.CountyID = tblCounty.CountyID) LEFT JOIN tblType ON tblDocuments.TypeID = tblType.TypeID) " & _
	 "LEFT JOIN tblStreet ON tblDocuments.StreetID = tblStreet.StreetID WHERE tblDocuments.DocumentTypeID = 1"
		Dim rdr As OleDb.OleDbDataReader = cmd.ExecuteReader
		Try
		_Buildings = New List(Of v3Building)
		While rdr.Read
			Dim tmpBuild As v3Building
			Dim sbLoc As New System.Text.StringBuilder
			Dim vBuilding As New v3Building With {
			.BuildingID = rdr.Item("DocumentID"),
			.AlternateBuildingID = "",
			.SourceID = IIf(IsDBNull(rdr.Item("TitleID")), 0, rdr.Item("TitleID")),
			.BuildingName = SetToString(rdr.Item("PersonalFileID")),
			.StreetNumber = SetToString(rdr.Item("Extra1")),
			.StreetName = SetToString(rdr.Item("Street")),
			.FormerStreetName = SetToString(rdr.Item("FormerStreetName")),
			.City = SetToString(rdr.Item("City")),
			.Township = SetToString(rdr.Item("Township")),
			.County = SetToString(rdr.Item("County")),
			.State = SetToString(rdr.Item("State")),
			.Country = SetToString(rdr.Item("Country"))
			}
			tmpBuild = vBuilding
			' A separator is added only when the next part is non-empty and text already exists.
			' For City "Ayr", empty Township, County "Greene", State "MO" and empty Country, the
			' result is "Ayr, Greene, MO". With an empty City, the same data gives "Greene, MO",
			' with no leading comma.
			sbLoc.Append(tmpBuild.City)
			If Not String.IsNullOrEmpty(tmpBuild.Township) And sbLoc.Length > 0 Then sbLoc.Append(", ")
			sbLoc.Append(tmpBuild.Township)
			If Not String.IsNullOrEmpty(tmpBuild.County) And sbLoc.Length > 0 Then sbLoc.Append(", ")
			sbLoc.Append(tmpBuild.County)
			If Not String.IsNullOrEmpty(tmpBuild.State) And sbLoc.Length > 0 Then sbLoc.Append(", ")
			sbLoc.Append(tmpBuild.State)
			If Not String.IsNullOrEmpty(tmpBuild.Country) And sbLoc.Length > 0 Then sbLoc.Append(", ")
			sbLoc.Append(tmpBuild.Country)
			tmpBuild.Location = sbLoc.ToString

			' Style comes from the joined tblType.Type. DateDestroyed has no source column.
			' Description fills both Remarks here and BldgHistory.Description below.
			tmpBuild.Style = SetToString(rdr.Item("Type"))
			tmpBuild.DateBuilt = SetToString(rdr.Item("Year"))
			tmpBuild.DateDestroyed = ""
			tmpBuild.Remarks = SetToString(rdr.Item("Description"))
			tmpBuild.UpdateDate = IIf(IsDBNull(rdr.Item("UpdateDate")), GetDefDate(), rdr.Item("UpdateDate"))
			tmpBuild.UpdatedBy = SetToString(rdr.Item("UpdatedBy"))

			' The history record holds DocumentID as a string, while the building's BuildingID was
			' assigned the raw column value.
			Dim vBldgHist As New v3BldgHistory With {
			.BuildingID = SetToString(rdr.Item("DocumentID")),
			.File = SetToString(rdr.Item("File")),
			.FileType = SetToString(rdr.Item("FileType")),
			.CurrentFunction = SetToString(rdr.Item("Current Function")),
			.HistoricFunction = SetToString(rdr.Item("Historic Function")),
			.Ownership = SetToString(rdr.Item("Ownership")),
			.Foundation = SetToString(rdr.Item("Foundation")),
			.Walls = SetToString(rdr.Item("Walls")),
			.Description = SetToString(rdr.Item("Description")),
			.OtherBuildingFeatures = SetToString(rdr.Item("Other Buildings/Features")),
			.Roof = SetToString(rdr.Item("Roof")),
			.Other = SetToString(rdr.Item("Other")),
			.History = SetToString(rdr.Item("History")),
			.Maps = SetToString(rdr.Item("Maps")),
			.TitleSearch = SetToString(rdr.Item("Title Search")),
			.OriginalOwner = SetToString(rdr.Item("Original Owner")),
			.HistoricalSignificance = SetToString(rdr.Item("Historical Significance")),
			.SignificanceStatement = SetToString(rdr.Item("Significance Statement"))
			}
			tmpBuild.BldgHistory = vBldgHist
			_Buildings.Add(tmpBuild)
		End While
		Finally
			rdr.Close()
		End Try
	End Sub
	''' <summary>
	''' Repositories come from tblAR, with IDAR mapped to RepositoryID, ZipCode to PostalCode and
	''' HomePage to HomePageURL.
	''' </summary>
	Public Sub GetRepositories()
		Dim cmd As OleDb.OleDbCommand = gclsDAFenvalix.Connection.CreateCommand
		cmd.CommandText = "SELECT * FROM tblAR"
		Dim rdr As OleDb.OleDbDataReader = cmd.ExecuteReader
		Try
		_Repositories = New List(Of v3Repository)
		While rdr.Read
			Dim vRepo As New v3Repository With {
			.RepositoryID = rdr.Item("IDAR"),
			.RepositoryName = SetToString(rdr.Item("AddrName")),
			.Address1 = SetToString(rdr.Item("Address1")),
			.Address2 = SetToString(rdr.Item("Address2")),
			.City = SetToString(rdr.Item("City")),
			.State = SetToString(rdr.Item("State")),
			.PostalCode = SetToString(rdr.Item("ZipCode")),
			.Country = SetToString(rdr.Item("Country")),
			.Email = SetToString(rdr.Item("Email")),
			.Phone1 = SetToString(rdr.Item("Phone1")),
			.Phone2 = SetToString(rdr.Item("Phone2")),
			.HomePageURL = SetToString(rdr.Item("HomePage")),
			.AddrNotes = SetToString(rdr.Item("AddrNotes"))
			}
			_Repositories.Add(vRepo)
		End While
		Finally
			rdr.Close()
		End Try
	End Sub
	''' <summary>
	''' No update columns are read from tblDocPhotoLink, so every link gets GetDefDate as UpdateDate
	''' and an empty UpdatedBy. RefID, PhotoFileID and RefType are assigned without null checks.
	''' </summary>
	Public Sub GetDocPhotoLInks()
		Dim cmd As OleDb.OleDbCommand = gclsDAFenvalix.Connection.CreateCommand
		cmd.CommandText = "SELECT * FROM tblDocPhotoLink"
		Dim rdr As OleDb.OleDbDataReader = cmd.ExecuteReader
		Try
		_PhotoLinks = New List(Of v3DocPhotoLink)
		While rdr.Read
			Dim vPhotoLink As New v3DocPhotoLink With {
			.RefID = rdr.Item("RefID"),
			.PhotoFileID = rdr.Item("PhotoFileID"),
			.RefType = rdr.Item("RefType"),
			.Description = SetToString(rdr.Item("Description")),
			.UpdateDate = GetDefDate,
			.UpdatedBy = ""
			}
			_PhotoLinks.Add(vPhotoLink)
		End While
		Finally
			rdr.Close()
		End Try
	End Sub
	''' <summary>
	''' FileID and SyncFileType are assigned raw. Only SyncFilePath and UpdatedBy go through
	''' SetToString, and a null UpdateDate falls back to GetDefDate.
	''' </summary>
	Public Sub GetSyncFiles()
		Dim cmd As OleDb.OleDbCommand = gclsDAFenvalix.Connection.CreateCommand
		cmd.CommandText = "SELECT * FROM tblSyncFile"
		Dim rdr As OleDb.OleDbDataReader = cmd.ExecuteReader
		Try
		_SyncFiles = New List(Of v3SyncFile)
		While rdr.Read
			Dim vSyncFile As New v3SyncFile With {
			.FileID = rdr.Item("FileID"),
			.SyncFilePath = SetToString(rdr.Item("SyncFilePath")),
			.SyncFileType = rdr.Item("SyncFileType"),
			.UpdateDate = IIf(IsDBNull(rdr.Item("UpdateDate")), GetDefDate, rdr.Item("UpdateDate")),
			.UpdatedBy = SetToString(rdr.Item("UpdatedBy"))
			}
			_SyncFiles.Add(vSyncFile)
		End While
		Finally
			rdr.Close()
		End Try
	End Sub
	''' <summary>
	''' Each tblSyncRecLink row pairs a FenvalixID and FenvalixRecType with a SyncFileID and up to
	''' five text sync identifiers, loaded in table order into a new _SyncLinks list.
	''' </summary>
	Public Sub GetSyncLinks()
		Dim cmd As OleDb.OleDbCommand = gclsDAFenvalix.Connection.CreateCommand
		cmd.CommandText = "SELECT * FROM tblSyncRecLink"
		Dim rdr As OleDb.OleDbDataReader = cmd.ExecuteReader
		Try
		_SyncLinks = New List(Of v3SyncLink)
		While rdr.Read
			' ID, SyncFileID, FenvalixID and FenvalixRecType must be non-null. The text columns go
			' through SetToString, and UpdateDate falls back to the default date.
			Dim vSyncLink As New v3SyncLink With {
			.ID = rdr.Item("ID"),
			.SyncFileID = rdr.Item("SyncFileID"),
			.SyncUniqueID = SetToString(rdr.Item("SyncUniqueID")),
			.SyncID = SetToString(rdr.Item("SyncID")),
			.FenvalixID = rdr.Item("FenvalixID"),
			.FenvalixRecType = rdr.Item("FenvalixRecType"),
			.SyncID2 = SetToString(rdr.Item("SyncID2")),
			.SyncID3 = SetToString(rdr.Item("SyncID3")),
			.SyncID4 = SetToString(rdr.Item("SyncID4")),
			.UpdateDate = IIf(IsDBNull(rdr.Item("UpdateDate")), GetDefDate, rdr.Item("UpdateDate")),
			.UpdatedBy = SetToString(rdr.Item("UpdatedBy"))
			}
			_SyncLinks.Add(vSyncLink)
		End While
		Finally
			rdr.Close()
		End Try
	End Sub

End Class
