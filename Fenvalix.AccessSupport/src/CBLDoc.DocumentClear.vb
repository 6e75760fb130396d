' Resets a Document record to blank values by writing a fixed default into each field listed in
' DocumentClear. Numeric IDs become 0, text fields become empty strings and flags become False.
' The thumbnail becomes Nothing, the document type becomes dtNothing and the update date comes
' from MCommon.GetDefDate().
Option Explicit On

Imports System.Data.OleDb
Imports System.IO

Imports Fenvalix.Common.DocumentInfo

Imports UILib = Fenvalix.Common.UIUtils
Imports MLib = Fenvalix.Common.Library
Imports Mongodb = Fenvalix.Common.Library.MongoDb
Imports MJson = Fenvalix.Common.Library.JsonSerialiser

Partial Public Class CBLDoc

    ''' <summary>
    ''' ByRef makes the assignments land on the caller's variable; if Document is a structure,
    ''' passing it ByVal would clear only a copy and leave the caller's record unchanged.
    ''' </summary>
    Public Sub DocumentClear(ByRef udtDocument As Document)
        ' Text fields are cleared to empty strings rather than Nothing, so they still hold a
        ' string value after the reset.
        udtDocument.ID = 0
        udtDocument.PersonalFileID = ""
        udtDocument.Roll = ""
        udtDocument.MPub = ""
        udtDocument.Year = ""
        ' Month is cleared to the number 0, while Year, Day and YearPub are cleared to empty
        ' strings.
        udtDocument.Month = 0
        udtDocument.Day = ""
        udtDocument.YearPub = ""
        udtDocument.RepositoryID = 0
        udtDocument.StreetID = 0
        udtDocument.CityID = 0
        udtDocument.TownshipID = 0
        udtDocument.CountyID = 0
        udtDocument.StateID = 0
        udtDocument.CountryID = 0
        udtDocument.TypeID = 0
        udtDocument.TitleID = 0
        udtDocument.EventID = 0
        ' The document type is cleared to the dtNothing member of v3DocTypeEnum rather than to a
        ' literal number.
        udtDocument.DocumentTypeID = CBLDoc.v3DocTypeEnum.dtNothing
        udtDocument.CallNo = ""
        udtDocument.ED = ""
        udtDocument.SD = ""
        udtDocument.OS = ""
        udtDocument.OnFormB = ""
        udtDocument.Head = False
        udtDocument.All = False
        udtDocument.Place1ID = 0
        udtDocument.Place2ID = 0
        udtDocument.Place3ID = 0
        udtDocument.Place4ID = 0
        udtDocument.Place5ID = 0
        udtDocument.Extra1 = ""
        udtDocument.Extra2 = ""
        udtDocument.Extra3 = ""
        udtDocument.Extra4 = ""
        udtDocument.Extra5 = ""
        udtDocument.Extra6 = ""
        udtDocument.Extra7 = ""
        udtDocument.Extra8 = ""
        udtDocument.Extra9 = ""
        udtDocument.Extra10 = ""
        udtDocument.FHL = ""
        udtDocument.Item = ""
        udtDocument.Description = ""
        udtDocument.File = ""
        udtDocument.FileType = ""
        udtDocument.HistoricName = ""
        udtDocument.OtherName = ""
        udtDocument.HistoricFunction = ""
        udtDocument.CurrentFunction = ""
        udtDocument.Ownership = ""
        udtDocument.Foundation = ""
        udtDocument.Walls = ""
        udtDocument.Roof = ""
        udtDocument.Other = ""
        udtDocument.OtherBuildingsFeatures = ""
        udtDocument.History = ""
        udtDocument.Maps = ""
        udtDocument.TitleSearch = ""
        udtDocument.OriginalOwner = ""
        udtDocument.HistoricalSignificance = ""
        udtDocument.SignificanceStatement = ""
        udtDocument.SearchObjective = ""
        udtDocument.TimePeriod = ""
        udtDocument.Results = ""
        udtDocument.ParishID = 0
        udtDocument.ParishSubID = 0
        udtDocument.FarmID = 0
        udtDocument.DistrictID = 0
        udtDocument.VillageID = 0
        ' Thumbnail is the only field this method sets to Nothing, so code that reads it after a
        ' clear has to allow for Nothing.
        udtDocument.Thumbnail = Nothing
        udtDocument.ShipName = ""
        udtDocument.DepPort = ""
        udtDocument.ArPort = ""
        ' The update date is not blanked; it takes whatever default date MCommon.GetDefDate()
        ' returns.
        udtDocument.UpdateDate = MCommon.GetDefDate()
        udtDocument.UpdatedBy = ""
        udtDocument.RegDID = 0
        udtDocument.RegDNo = ""
        udtDocument.SubRDID = 0
        udtDocument.SubRDNo = ""
        udtDocument.ED2 = ""
    End Sub

End Class
