' Maps v3 document types to the link tables for people or businesses, reads every row of
' tblPhotoFiles into the in-memory media list, loads event type names keyed by ID, and releases
' all cached collections. GetMedia looks up event and subject names in _Dictionaries and uses
' _MediaSvc to classify files and build thumbnails, so both must be set before it runs. GetMedia
' reports progress through BeginConversionTask, EndRowConversion and EndConversionTask, in that
' order. ClearAll sets the shared collections to Nothing, so they must be loaded again before the
' next use.
Imports System.Data.OleDb
Imports System.Drawing
Imports Fenvalix.Common
Imports DevExpress.Mvvm

Partial Public Class V3Migration

    Public Enum enmDocTypes
        Normal = 1
        Building = 2
        Research = 3
        PhotoMaps = 4
    End Enum

    ''' <summary>
    ''' The members have explicit values, so reordering them does not change the numeric codes they
    ''' stand for.
    ''' </summary>
    Public Enum DATATYPES
        dtStr = 0
        dtInt16 = 1
        dtBool = 2
        dtInt32 = 3
        dtDateTime = 4
        dtDouble = 5
        dtBinary = 6
    End Enum

    ''' <summary>
    ''' Picks the link table from the document type and then from the subject type, which is
    ''' compared with = against exactly "People" or "Business". Any other subject type, or a
    ''' document type not listed in any Case, returns the empty string. For example, dtPhoto with
    ''' "Business" gives "tblBusinessPhotoLink", and dtUK1851Census with "Business" gives "".
    ''' </summary>
    Private Function GetTableNameForDocType(ByVal doctype As CBLDoc.v3DocTypeEnum, subjType As String) As String

        ' Assigning to the function name sets the return value, so every path that matches no
        ' branch below returns this empty string.
        GetTableNameForDocType = ""

        Select Case doctype
            ' Generic documents and the vital, naturalization, funeral, correspondence and deed
            ' records are the only document types here whose people and business link tables
            ' differ in name.
            Case CBLDoc.v3DocTypeEnum.dtGenericDocument, CBLDoc.v3DocTypeEnum.dtBirthRecord, CBLDoc.v3DocTypeEnum.dtDeathRecord,
                CBLDoc.v3DocTypeEnum.dtMarriageRecord, CBLDoc.v3DocTypeEnum.dtSSDI, CBLDoc.v3DocTypeEnum.dtNaturalization,
                CBLDoc.v3DocTypeEnum.dtFuneralRecord, CBLDoc.v3DocTypeEnum.dtCorrespondence, CBLDoc.v3DocTypeEnum.dtDeed
                If subjType = "People" Then
                    GetTableNameForDocType = "tblPeopleFileLinkDocument"
                ElseIf subjType = "Business" Then
                    GetTableNameForDocType = "tblBusinessFileLink"
                End If

            Case CBLDoc.v3DocTypeEnum.dtPassengerListEarly, CBLDoc.v3DocTypeEnum.dtPassengerListLater
                If subjType = "People" Then
                    GetTableNameForDocType = "tblPeopleFileLinkDocument"
                ElseIf subjType = "Business" Then
                    GetTableNameForDocType = ""
                End If

            Case CBLDoc.v3DocTypeEnum.dtUK1841Census, CBLDoc.v3DocTypeEnum.dtUK1851Census, CBLDoc.v3DocTypeEnum.dtUK1861Census,
                CBLDoc.v3DocTypeEnum.dtUK1871Census, CBLDoc.v3DocTypeEnum.dtUK1881Census, CBLDoc.v3DocTypeEnum.dtUK1891Census,
                CBLDoc.v3DocTypeEnum.dtUK1901Census, CBLDoc.v3DocTypeEnum.dtUK1911Census
                If subjType = "People" Then
                    GetTableNameForDocType = "tblPeopleFileLinkUKCensus"
                ElseIf subjType = "Business" Then
                    GetTableNameForDocType = ""
                End If

            Case CBLDoc.v3DocTypeEnum.dtFR1831Census, CBLDoc.v3DocTypeEnum.dtFR1836Census, CBLDoc.v3DocTypeEnum.dtFR1841Census,
                CBLDoc.v3DocTypeEnum.dtFR1846Census, CBLDoc.v3DocTypeEnum.dtFR1851Census, CBLDoc.v3DocTypeEnum.dtFR1856Census,
                CBLDoc.v3DocTypeEnum.dtFR1861Census, CBLDoc.v3DocTypeEnum.dtFR1866Census, CBLDoc.v3DocTypeEnum.dtFR1872Census,
                CBLDoc.v3DocTypeEnum.dtFR1876Census, CBLDoc.v3DocTypeEnum.dtFR1881Census, CBLDoc.v3DocTypeEnum.dtFR1886Census,
                CBLDoc.v3DocTypeEnum.dtFR1891Census, CBLDoc.v3DocTypeEnum.dtFR1896Census, CBLDoc.v3DocTypeEnum.dtFR1901Census
                If subjType = "People" Then
                    GetTableNameForDocType = "tblPeopleFileLinkFRCensus"
                ElseIf subjType = "Business" Then
                    GetTableNameForDocType = ""
                End If

            Case CBLDoc.v3DocTypeEnum.dtGR1819Census, CBLDoc.v3DocTypeEnum.dtIR1901Census, CBLDoc.v3DocTypeEnum.dtIR1911Census,
                CBLDoc.v3DocTypeEnum.dtNRW1801Census, CBLDoc.v3DocTypeEnum.dtNRW1865Census, CBLDoc.v3DocTypeEnum.dtNRW1875Census,
                CBLDoc.v3DocTypeEnum.dtNRW1900Census
                If subjType = "People" Then
                    GetTableNameForDocType = "tblPeopleFileLinkFORCensus"
                ElseIf subjType = "Business" Then
                    GetTableNameForDocType = ""
                End If

            Case CBLDoc.v3DocTypeEnum.dtCAN1836Census, CBLDoc.v3DocTypeEnum.dtCAN1851Census, CBLDoc.v3DocTypeEnum.dtCAN1861Census,
                CBLDoc.v3DocTypeEnum.dtCAN1871Census, CBLDoc.v3DocTypeEnum.dtCAN1881Census, CBLDoc.v3DocTypeEnum.dtCAN1891Census,
                CBLDoc.v3DocTypeEnum.dtCAN1901Census, CBLDoc.v3DocTypeEnum.dtCAN1921CensusNL, CBLDoc.v3DocTypeEnum.dtCAN1935CensusNL,
                CBLDoc.v3DocTypeEnum.dtCAN1945CensusNL, CBLDoc.v3DocTypeEnum.dtCAN1871MortCensus, CBLDoc.v3DocTypeEnum.dtCAN1906Census,
                CBLDoc.v3DocTypeEnum.dtCAN1911Census, CBLDoc.v3DocTypeEnum.dtCAN1916Census, CBLDoc.v3DocTypeEnum.dtCAN1921Census
                If subjType = "People" Then
                    GetTableNameForDocType = "tblPeopleFileLinkCANCensus"
                ElseIf subjType = "Business" Then
                    GetTableNameForDocType = ""
                End If

            ' These Canadian agricultural, building, industrial and manufacturing census types
            ' return the same people table for both subject types, unlike the population censuses
            ' above, which return "" for businesses.
            Case CBLDoc.v3DocTypeEnum.dtCAN1871AgCensus, CBLDoc.v3DocTypeEnum.dtCAN1871BldgCensus, CBLDoc.v3DocTypeEnum.dtCAN1901BldgCensus,
                            CBLDoc.v3DocTypeEnum.dtCAN1871IndustrialCensus, CBLDoc.v3DocTypeEnum.dtCAN1861AgCensus, CBLDoc.v3DocTypeEnum.dtCAN1871ManCensus
                If subjType = "People" Then
                    GetTableNameForDocType = "tblPeopleFileLinkCANCensus_A"
                ElseIf subjType = "Business" Then
                    GetTableNameForDocType = "tblPeopleFileLinkCANCensus_A"
                End If

            Case CBLDoc.v3DocTypeEnum.dtUS1790Census, CBLDoc.v3DocTypeEnum.dtUS1800Census, CBLDoc.v3DocTypeEnum.dtUS1820Census,
                CBLDoc.v3DocTypeEnum.dtUS1850Census, CBLDoc.v3DocTypeEnum.dtUS1860Census, CBLDoc.v3DocTypeEnum.dtUS1810Census
                If subjType = "People" Then
                    GetTableNameForDocType = "tblPeopleFileLinkUSCensus"
                ElseIf subjType = "Business" Then
                    GetTableNameForDocType = ""
                End If

            Case CBLDoc.v3DocTypeEnum.dtUS1830Census, CBLDoc.v3DocTypeEnum.dtUS1840Census, CBLDoc.v3DocTypeEnum.dtAllCensusesHeadOfHousehold
                If subjType = "People" Then
                    GetTableNameForDocType = "tblPeopleFileLinkUSCensus_A"
                ElseIf subjType = "Business" Then
                    GetTableNameForDocType = ""
                End If

            ' The US manufacturing, mortality and agricultural schedules and the 1870 census share
            ' table _B, and both subject types get the same name.
            Case CBLDoc.v3DocTypeEnum.dtUS1850ManCensus, CBLDoc.v3DocTypeEnum.dtUS1850MortCensus, CBLDoc.v3DocTypeEnum.dtUS1860AgCensus,
                CBLDoc.v3DocTypeEnum.dtUS1870AgCensus, CBLDoc.v3DocTypeEnum.dtUS1870Census, CBLDoc.v3DocTypeEnum.dtUS1870ManCensus,
                CBLDoc.v3DocTypeEnum.dtUS1870MortCensus, CBLDoc.v3DocTypeEnum.dtUS1850AgCensus, CBLDoc.v3DocTypeEnum.dtUS1860ManCensus,
                CBLDoc.v3DocTypeEnum.dtUS1860MortCensus
                If subjType = "People" Then
                    GetTableNameForDocType = "tblPeopleFileLinkUSCensus_B"
                ElseIf subjType = "Business" Then
                    GetTableNameForDocType = "tblPeopleFileLinkUSCensus_B"
                End If

            Case CBLDoc.v3DocTypeEnum.dtUS1880Census, CBLDoc.v3DocTypeEnum.dtUS1880MortCensus, CBLDoc.v3DocTypeEnum.dtUS1890Census,
                CBLDoc.v3DocTypeEnum.dtUS1900Census, CBLDoc.v3DocTypeEnum.dtUS1910Census, CBLDoc.v3DocTypeEnum.dtUS1920Census,
                CBLDoc.v3DocTypeEnum.dtUS1930Census, CBLDoc.v3DocTypeEnum.dtAllCensusesEveryMember, CBLDoc.v3DocTypeEnum.dtUS1885Census,
                CBLDoc.v3DocTypeEnum.dtUS1885MortCensus, CBLDoc.v3DocTypeEnum.dtUS1940Census
                If subjType = "People" Then
                    GetTableNameForDocType = "tblPeopleFileLinkUSCensus_C"
                ElseIf subjType = "Business" Then
                    GetTableNameForDocType = ""
                End If

            Case CBLDoc.v3DocTypeEnum.dtUS1880DDDCensus
                If subjType = "People" Then
                    GetTableNameForDocType = "tblPeopleFileLinkUSCensus_D"
                ElseIf subjType = "Business" Then
                    GetTableNameForDocType = ""
                End If

            ' Tables _E and _F follow the _B pattern: the same table name is returned for both
            ' people and business subjects.
            Case CBLDoc.v3DocTypeEnum.dtUS1880AgCensus, CBLDoc.v3DocTypeEnum.dtUS1880ManCensus1, CBLDoc.v3DocTypeEnum.dtUS1885ManCensus1,
                CBLDoc.v3DocTypeEnum.dtUS1885AgCensus
                If subjType = "People" Then
                    GetTableNameForDocType = "tblPeopleFileLinkUSCensus_E"
                ElseIf subjType = "Business" Then
                    GetTableNameForDocType = "tblPeopleFileLinkUSCensus_E"
                End If

            Case CBLDoc.v3DocTypeEnum.dtUS1880ManCensus2,
                CBLDoc.v3DocTypeEnum.dtUS1885ManCensus2
                If subjType = "People" Then
                    GetTableNameForDocType = "tblPeopleFileLinkUSCensus_F"
                ElseIf subjType = "Business" Then
                    GetTableNameForDocType = "tblPeopleFileLinkUSCensus_F"
                End If

            ' Directories, valuations, tithe, tax and voter lists send people to the census
            ' substitute table but send businesses to the general business file link table.
            Case CBLDoc.v3DocTypeEnum.dtDirectory, CBLDoc.v3DocTypeEnum.dtIrishValuation, CBLDoc.v3DocTypeEnum.dtTaxRecord,
                CBLDoc.v3DocTypeEnum.dtIrishTithe, CBLDoc.v3DocTypeEnum.dtVotersList, CBLDoc.v3DocTypeEnum.dtDirReligious,
                CBLDoc.v3DocTypeEnum.dtDirSchool, CBLDoc.v3DocTypeEnum.dtDirPopulation, CBLDoc.v3DocTypeEnum.dtDirFarm,
                CBLDoc.v3DocTypeEnum.dtDirBusPopulation, CBLDoc.v3DocTypeEnum.dtDirBusFarm
                If subjType = "People" Then
                    GetTableNameForDocType = "tblPeopleFileLinkCensusSubst"
                ElseIf subjType = "Business" Then
                    GetTableNameForDocType = "tblBusinessFileLink"
                End If

            ' The table follows the subject type, not the Bus suffix of the document type. So
            ' dtPhotoBus with "People" still returns tblPeoplePhotoLink.
            Case CBLDoc.v3DocTypeEnum.dtPhoto, CBLDoc.v3DocTypeEnum.dtPhotoBus, CBLDoc.v3DocTypeEnum.dtMap, CBLDoc.v3DocTypeEnum.dtMapBus
                If subjType = "People" Then
                    GetTableNameForDocType = "tblPeoplePhotoLink"
                ElseIf subjType = "Business" Then
                    GetTableNameForDocType = "tblBusinessPhotoLink"
                End If

            Case CBLDoc.v3DocTypeEnum.dtBuilding, CBLDoc.v3DocTypeEnum.dtBuildingPeople, CBLDoc.v3DocTypeEnum.dtBuildingBusiness
                If subjType = "People" Then
                    GetTableNameForDocType = "tblPeopleFileLink"
                ElseIf subjType = "Business" Then
                    GetTableNameForDocType = "tblBusinessFileLink"
                End If
        End Select

    End Function

    ''' <summary>
    ''' Rebuilds _Media with one v3Media for each tblPhotoFiles row. A row count is read first so
    ''' the progress task knows its total. Each row's nullable columns are given defaults, names are
    ''' looked up for its event and subject IDs, and its thumbnail is created or regenerated when
    ''' missing or larger than 100 pixels.
    ''' </summary>
    Public Sub GetMedia()

        ' Index 0 is empty, so a MonthID of 0 or DBNull gives an empty month, and 1 through 12
        ' give the month names. Any MonthID below 0 or above 12 makes orderList(monthID) throw.
        Dim orderList As New List(Of String)
        orderList.Add("")
        orderList.Add("January")
        orderList.Add("February")
        orderList.Add("March")
        orderList.Add("April")
        orderList.Add("May")
        orderList.Add("June")
        orderList.Add("July")
        orderList.Add("August")
        orderList.Add("September")
        orderList.Add("October")
        orderList.Add("November")
        orderList.Add("December")

        ' One command serves both queries; the count is read before the reader is opened on the
        ' same command.
        Dim cmd As OleDbCommand = gclsDAFenvalix.Connection.CreateCommand
        cmd.CommandText = "SELECT COUNT(*) FROM tblPhotoFiles "

        Dim cntRows As Integer = cmd.ExecuteScalar
        cmd.CommandText = "SELECT * FROM tblPhotoFiles "
        Dim dr As OleDbDataReader = cmd.ExecuteReader
        ' The Finally closes the reader even if a row fails. An exception still propagates,
        ' though, and then EndConversionTask below is not reached.
        Try

        ' A new list replaces any earlier one, so calling GetMedia twice does not duplicate
        ' entries.
        _Media = New List(Of v3Media)

        BeginConversionTask("Processing Media / building thumbnail images...", cntRows)

        While dr.Read

            Dim media As v3Media = New v3Media
            media.PhotoFileID = dr!PhotoFileID
            media.PhotoFile = SetToString(dr!PhotoFile)
            media.PhotoID = dr!PhotoID
            ' A DBNull document type becomes 0, and the other nullable ID and check columns below
            ' follow the same pattern.
            media.DocumentTypeID = IIf(IsDBNull(dr!DocumentTypeID), 0, dr!DocumentTypeID)
            With media
                ' Document type 128 is stored as 127 and 130 as 129. Later code therefore sees
                ' only the lower ID of each pair.
                If .DocumentTypeID = 128 Then
                    .DocumentTypeID = 127
                End If
                If .DocumentTypeID = 130 Then
                    .DocumentTypeID = 129
                End If
            End With
            media.RepositoryID = IIf(IsDBNull(dr!RepositoryID), 0, dr!RepositoryID)
            media.SourceID = IIf(IsDBNull(dr!SourceID), 0, dr!SourceID)
            media.EventID = IIf(IsDBNull(dr!EventID), 0, dr!EventID)
            ' The lookup runs only for a positive ID. A missing event, read as 0, gets an empty
            ' EventType without touching _Dictionaries.
            If media.EventID > 0 Then
                media.EventType = _Dictionaries.GetDictString(media.EventID, CBLDictionary.DictionaryModesEnum.dmEvent)
            Else
                media.EventType = ""
            End If
            media.SubjectID = IIf(IsDBNull(dr!SubjectID), 0, dr!SubjectID)
            If media.SubjectID > 0 Then
                media.Subject = _Dictionaries.GetDictString(media.SubjectID, CBLDictionary.DictionaryModesEnum.dmSubject)
            Else
                media.Subject = ""
            End If
            Dim monthID As Integer = IIf(IsDBNull(dr!MonthID), 0, dr!MonthID)
            Dim month As String = orderList(monthID)
            media.Month = month
            media.Day = SetToString(dr!Day)
            media.Year = SetToString(dr!Year)
            media.Description = SetToString(dr!Description)
            media.File = SetToString(dr!File)
            media.Size = SetToString(dr!Size)
            media.OriginalChk = IIf(IsDBNull(dr!OriginalChk), 0, dr!OriginalChk)
            media.CopyChk = IIf(IsDBNull(dr!CopyChk), 0, dr!CopyChk)
            media.NegChk = IIf(IsDBNull(dr!NegChk), 0, dr!NegChk)
            media.DigitizedChk = IIf(IsDBNull(dr!DigitizedChk), 0, dr!DigitizedChk)
            media.SlideChk = IIf(IsDBNull(dr!SlideChk), 0, dr!SlideChk)
            media.FileType = SetToString(dr!FileType)
            ' A null UpdateDate falls back to GetDefDate, so UpdateDate always holds a value.
            media.UpdateDate = IIf(IsDBNull(dr!UpdateDate), GetDefDate, dr!UpdateDate)
            media.UpdatedBy = SetToString(dr!UpdatedBy)
            media.Thumbnail = IIf(IsDBNull(dr!Thumbnail), Nothing, dr!Thumbnail)

            Dim mediaType As EMediaType
            ' FileType must equal "Website" exactly to be treated as a URL. Every other row is
            ' classified by the media service from its File path.
            If media.FileType = "Website" Then
                mediaType = EMediaType.URL
            Else
                mediaType = _MediaSvc.DetermineMediaType(media.File)
            End If
            media.MediaType = mediaType

            Dim newThumbnailHeight As Integer
            Dim newThumbnailWidth As Integer
            Dim thumbnailFlag As Boolean

            ' A stored thumbnail shorter than 5 bytes counts as missing. Whatever
            ' newThumbnailHeight and newThumbnailWidth hold after this call is what gets saved on
            ' the media record below.
            If media.Thumbnail Is Nothing OrElse media.Thumbnail.Length < 5 Then
                ' There is no thumbnail - create one
                ' Note: This may cause problems if the image was removed.
                media.Thumbnail = _MediaSvc.CreateThumbnailBytes(media.File, mediaType, newThumbnailHeight, newThumbnailWidth, thumbnailFlag)
            Else
                ' Thumbnail exists - check that the dimensions are correct 
                ' (Width and Height need to be less than ~100)
                Dim sz As Size = _MediaSvc.GetThumbnailSize(media.Thumbnail)
                ' The measured size of the existing thumbnail is kept unless a side exceeds 100.
                ' For example, 120x80 is rebuilt, while 90x100 is kept and stored as 90x100.
                newThumbnailHeight = sz.Height
                newThumbnailWidth = sz.Width
                If newThumbnailHeight > 100 Or newThumbnailWidth > 100 Then
                    ' Create a new one
                    media.Thumbnail = _MediaSvc.CreateThumbnailBytes(media.File, mediaType, newThumbnailHeight, newThumbnailWidth, thumbnailFlag)
                End If
            End If

            ' A full collection is forced after every row so the image buffers from the thumbnail
            ' work are freed before the next row is loaded. DBUtils.DoEvents then runs between
            ' rows so progress can be shown during a long load.
            GC.Collect()
            GC.WaitForFullGCApproach()
            DBUtils.DoEvents()

            ' These dimensions are copied even when the existing thumbnail was kept, so the record
            ' always matches the bytes it holds.
            media.ThumbnailHeight = newThumbnailHeight
            media.ThumbnailWidth = newThumbnailWidth
            _Media.Add(media)

            ' The current list count is passed as the number of rows done, so progress advances by
            ' one for each row read.
            EndRowConversion(_Media.Count)
        End While

        Finally
            dr.Close()
        End Try

        ' This is reached only when the loop finished without an exception, after the reader has
        ' already been closed.
        EndConversionTask()

    End Sub

    ''' <summary>
    ''' Loads tblET into a new dictionary keyed by IDET, replacing any earlier one. A repeated IDET
    ''' throws on Add.
    ''' </summary>
    Public Sub GetEventTypes()

        Dim cmd = gclsDAFenvalix.Connection.CreateCommand
        cmd.CommandText = "SELECT * FROM tblET"
        Dim dr As OleDbDataReader = cmd.ExecuteReader
        Try
        ' The dictionary is replaced only after the reader opens. If ExecuteReader throws, the
        ' earlier dictionary stays in place.
        _EventTypesDict = New Dictionary(Of Long, String)
        While dr.Read
            ' IDET is converted to the Long key, and SetToString gives the EventType column a
            ' string value.
            _EventTypesDict.Add(dr!IDET, SetToString(dr!EventType))
        End While
        Finally
            dr.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Each non-null collection is cleared before its field is set to Nothing. Clearing empties the
    ''' object itself, so any other variable still holding the same list also sees it empty. Fields
    ''' that are already Nothing are skipped, so calling this twice is harmless.
    ''' </summary>
    Public Sub ClearAll()
        If Not _People Is Nothing Then
            _People.Clear()
            _People = Nothing
        End If
        If Not _Businesses Is Nothing Then
            _Businesses.Clear()
            _Businesses = Nothing
        End If
        If Not _Buildings Is Nothing Then
            _Buildings.Clear()
            _Buildings = Nothing
        End If
        If Not _Repositories Is Nothing Then
            _Repositories.Clear()
            _Repositories = Nothing
        End If
        If Not _Media Is Nothing Then
            _Media.Clear()
            _Media = Nothing
        End If
        If Not _Sources Is Nothing Then
            _Sources.Clear()
            _Sources = Nothing
        End If
        If Not _Documents Is Nothing Then
            _Documents.Clear()
            _Documents = Nothing
        End If
        If Not _BuildingDocs Is Nothing Then
            _BuildingDocs.Clear()
            _BuildingDocs = Nothing
        End If
        If Not _Details Is Nothing Then
            _Details.Clear()
            _Details = Nothing
        End If
        If Not _PhotoLinks Is Nothing Then
            _PhotoLinks.Clear()
            _PhotoLinks = Nothing
        End If
        If Not _ResearchDocs Is Nothing Then
            _ResearchDocs.Clear()
            _ResearchDocs = Nothing
        End If

        ' The two dictionaries are dropped without being cleared, so other references to them keep
        ' their contents. _Dictionaries must be assigned again before GetMedia can look up event
        ' or subject names.
        _Dictionaries = Nothing
        _EventTypesDict = Nothing

    End Sub

End Class
