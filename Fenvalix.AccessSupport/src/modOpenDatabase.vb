' Holds the global database file names, status flags and OleDb connections, and opens or closes
' the Fenvalix data access object. CreateConnections builds gclsDAFenvalix and its connection on
' first use, so it runs before that object is used; CloseConnections closes it and releases the
' legacy object.
Imports System.Data.OleDb
Imports Fenvalix.Common

Public Module modOpenDatabase
	
	' This is the main name for the database file
	Public gstrFenvalixDBName As String = ""
	Public gstrFenvalixDBNameToConvert As String = ""
	Public gstrFenvalixDBNameToArchive As String = ""
	Public blSuccessful As Boolean
	Public blNew As Boolean
	Public blConversion As Boolean
	Public gstrLegacyDBName As String = ""

	Public gconFenvalix As OleDbConnection = New OleDbConnection()
	Public gconLegacy As OleDbConnection = New OleDbConnection()

	Public gCancelDBUpgrade As Boolean = False

	Public Enum eFileInterfaceType
		None = 0
		Fenvalix = 1
		Legacy = 2
		GEDCOM = 3
		RootsMagic = 4
		TMG = 5
		FHist = 6
		AncQuest = 7
		FTM = 8
	End Enum

	''' <summary>
	''' Creates the data access object and its connection on first use, then opens gstrFenvalixDBName.
	''' </summary>
	Public Sub CreateConnections(Optional blNew As Boolean = False)
		If gclsDAFenvalix Is Nothing Then gclsDAFenvalix = New COLEDBDataAccess
		If gclsDAFenvalix.Connection Is Nothing Then gclsDAFenvalix.Connection = New OleDbConnection
		' A nonzero State means the connection is not Closed, so it is closed before reopening on
		' the current gstrFenvalixDBName.
		If gclsDAFenvalix.Connection.State Then
			gclsDAFenvalix.ConnectionClose()
		End If
		gclsDAFenvalix.ConnectionOpen(gclsDAFenvalix(gstrFenvalixDBName))
	End Sub

	Public Sub CloseConnections()
		Try
			gclsDAFenvalix.ConnectionClose()
			' The legacy object may be absent; when present it is closed and then set to Nothing.
			If gclsDALegacy Is Nothing Then Exit Sub
			gclsDALegacy.ConnectionClose()
			gclsDALegacy = Nothing
		Catch ex As Exception
			Throw ex
		End Try
	End Sub

End Module
