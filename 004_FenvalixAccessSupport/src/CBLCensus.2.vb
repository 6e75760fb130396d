Imports System.Data.OleDb
Imports MCommon.ComparisonOperatorEnum
Imports MCommon.FilterValueTypeEnum
Imports Fenvalix.view
Imports Fenvalix.CBLBusinessFile
Imports MCommon

Partial Public Class CBLCensus

#Region "Clear Public Details"

    ''' <summary>
    ''' Resets every field of a census detail record so the instance can be filled again for another
    ''' row. Text fields become empty strings and ID and month fields become Nothing, so after this
    ''' call none of the text fields is Nothing. ByRef lets the reset reach the caller's variable
    ''' even when the details type is a value type.
    ''' </summary>
    Public Sub ClearCommonCensusDetails(ByRef details As CommonCensusDetails)
        details.ID = Nothing
        details.PersonID = Nothing
        details.DocumentID = Nothing
        details.DocumentTypeID = Nothing
        details.Page = ""
        details.Line = ""
        details.Day = ""
        details.Month = Nothing
        details.Year = ""
        details.StreetID = Nothing
        details.DwellingNo = ""
        details.FamilyNo = ""
        details.SurnameID = Nothing
        details.GivenID = Nothing
        details.Surname = ""
        details.GivenName = ""
        details.ActualSurname = ""
        details.ActualGiven = ""
        details.Age = ""
        details.Sex = ""
        details.MaritalStatus = ""
        details.OccupationID = Nothing
        details.CityID = Nothing
        details.Remarks = ""
        details.NationalityID = Nothing
        details.ReligionID = Nothing
        details.Disability = ""
        details.BirthPlace = ""
        details.Relationship = ""
        details.RelationID = Nothing
        details.SourceDetail = ""
        details.Role = ""
        details.RoleIsRelation = False
        details.FatherBirthPlace = ""
        details.MotherBirthPlace = ""
		details.AgeAtDeath = ""
		details.CauseOfDeath = ""
		details.DeathMonth = Nothing
		' The location lists are replaced with new ArrayList instances rather than cleared, so any
		' other reference to the old lists keeps its old items.
		details.DeathLocList = New ArrayList
		details.DeathLocTypes = New ArrayList
		details.BirthMonth = Nothing
		details.ResidenceDate = Nothing
		details.ResidenceLocList = New ArrayList
		details.ResidenceLocTypes = New ArrayList
		details.ResidenceStreet =""
        details.ImmigrationYear = ""
        details.Naturalization = ""
        details.BirthYear = ""
        details.BirthDay = ""
	End Sub

    ''' <summary>
    ''' Same reset as ClearCommonCensusDetails, for census-substitute records. These have fewer
    ''' fields, plus Description and YearInSchool.
    ''' </summary>
    Public Sub ClearCommonSubstDetails(ByRef details As CommonSubstDetails)
        details.ID = Nothing
        details.PersonID = Nothing
        details.DocumentID = Nothing
        details.DocumentTypeID = Nothing
        details.Page = ""
        details.Day = ""
        details.Month = Nothing
        details.Year = ""
        details.StreetID = Nothing
        details.DwellingNo = ""
        details.SurnameID = Nothing
        details.GivenID = Nothing
        details.ActualSurname = ""
        details.ActualGiven = ""
        details.Age = ""
        details.Sex = ""
        details.OccupationID = Nothing
        details.CityID = Nothing
        details.Remarks = ""
        details.SourceDetail = ""
        details.Role = ""
        details.RoleIsRelation = False
        details.ResidenceDate = Nothing
		' As in the census reset, fresh lists are assigned and the old lists are left untouched.
		details.ResidenceLocList = New ArrayList
		details.ResidenceLocTypes = New ArrayList
		details.ResidenceStreet = ""
        details.BirthYear = ""
        details.Description = ""
        details.YearInSchool = ""
    End Sub

#End Region

#Region "Census Link Data"

    ''' <summary>
    ''' Picks the stored query for the document type and Mode, builds its parameters and runs it.
    ''' Mode must be exactly "People" or "Business", and the comparison is case sensitive. An
    ''' exception follows for any other Mode, for a Business request on a type with no business
    ''' query, or for a type matched by no Case. Returns Nothing only when the type has to be looked
    ''' up and LinkFromID is not an integer.
    ''' </summary>
    Public Function CensusLinkDataGet(ByVal DocumentType As Common.v3DocTypeEnum, ByVal LinkFromID As String, Optional ByVal Mode As String = "People") As DataSet
        Dim ParamList As New ArrayList
        Dim prmAdd As System.Data.OleDb.OleDbParameter
        Dim retDS As New DataSet
        Dim strCensusSp As String = String.Empty

        ' The command is reached through the shared gclsDAFenvalix object. Parameters left on it
        ' by an earlier call are removed before this one runs.
        MCommon.gclsDAFenvalix.mcomCommand.Parameters.Clear()

        ' A type of 0 or none is read from the stored document instead, which needs LinkFromID to
        ' parse as an Integer. For example "1234" is looked up, while "" or "12a" makes the
        ' function return Nothing rather than an empty DataSet.
        If DocumentType = 0 Or DocumentType = Common.v3DocTypeEnum.none Then
            Dim clsDoc As New CBLDoc
            Dim intDocumentID As Integer

            If Integer.TryParse(LinkFromID, intDocumentID) Then
                ' If the lookup yields a type that no Case below handles, no query is chosen and
                ' the check after the Select throws.
                DocumentType = clsDoc.DocumentGetType(intDocumentID, MCommon.gclsDAFenvalix)
            Else
                Return Nothing
            End If
        End If

        ' This remap runs before the main Select. TiledSourceScanDoc is therefore served by the US
        ' 1900 branch (query C) and minuteBook by the US 1950wo branch (query A).
        Select Case DocumentType
            Case Common.v3DocTypeEnum.TiledSourceScanDoc
                DocumentType = Common.v3DocTypeEnum.Census_US_1900
            Case Common.v3DocTypeEnum.minuteBook
                DocumentType = Common.v3DocTypeEnum.Census_US_1950wo
        End Select

        Select Case DocumentType
            Case Common.v3DocTypeEnum.letter, Common.v3DocTypeEnum.minuteBook, Common.v3DocTypeEnum.TiledSourceScanDoc '3, 103, 104

                'Return data for all census or substitute record types
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ' OleDb binds parameters by position, not by name, so the order in ParamList must
                ' match the parameter order of each stored query.
                ParamList.Add(prmAdd)
                ' The all-census query takes three parameters, and on this path FileID and
                ' FenvalixRecType are always 0.
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("FileID"), 0)
                ParamList.Add(prmAdd)
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("FenvalixRecType"), 0)
                ParamList.Add(prmAdd)
                ' Only People mode has a query here; Business leaves the name empty and ends in
                ' the exception below.
                If Mode = "People" Then
                    strCensusSp = PFL_ALL_CENSUS_GET_BY_DOC_ID
                Else
                    strCensusSp = ""
                End If
            ' UK census years use the general people file link query, and in Business mode the
            ' shared business file link query.
            Case Common.v3DocTypeEnum.Census_UK_1801, Common.v3DocTypeEnum.Census_UK_1831, Common.v3DocTypeEnum.Census_UK_1841, Common.v3DocTypeEnum.Census_UK_1851, Common.v3DocTypeEnum.Census_UK_1861, Common.v3DocTypeEnum.Census_UK_1871, Common.v3DocTypeEnum.Census_UK_1881, Common.v3DocTypeEnum.Census_UK_1891, Common.v3DocTypeEnum.Census_UK_1901, Common.v3DocTypeEnum.Census_UK_1911, Common.v3DocTypeEnum.Census_UK_1939, Common.v3DocTypeEnum.Census_UK_900 '11 through 21 and 135
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = PFL_DOCUMENTS_GET_BY_DOC_ID
                ElseIf Mode = "Business" Then
                    strCensusSp = GET_SP_BUSINESS_FILE_LINK_BY_DOCUMENT_ID
                End If
            Case Common.v3DocTypeEnum.Census_UK_Carnarvon, Common.v3DocTypeEnum.Census_UK_Denbigh, Common.v3DocTypeEnum.Census_UK_Flint, Common.v3DocTypeEnum.Census_UK_Hereford, Common.v3DocTypeEnum.Census_UK_Merioneth, Common.v3DocTypeEnum.Census_UK_Montreal, Common.v3DocTypeEnum.Census_UK_WalesAbergeleYear, Common.v3DocTypeEnum.Census_UK_North_East '22 through 28 and 139
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = PFL_UK_CENSUS_GET_BY_DOC_ID
                Else
                    strCensusSp = ""
                End If
            Case Common.v3DocTypeEnum.Census_FR_Algiers, Common.v3DocTypeEnum.Census_FR_AlgiersWmn, Common.v3DocTypeEnum.Census_FR_Bourganeuf, Common.v3DocTypeEnum.Census_FR_Bourganeuf_Batellerie, Common.v3DocTypeEnum.Census_FR_Brigueil, Common.v3DocTypeEnum.Census_FR_Cernousaille, Common.v3DocTypeEnum.Census_FR_Chateauponsac, Common.v3DocTypeEnum.Census_FR_Chateauponsac_ServiceMilitaire, Common.v3DocTypeEnum.Census_FR_Curzay_Monnaie_Chernac, Common.v3DocTypeEnum.Census_FR_Droux_la_Chapelle_Neuve, Common.v3DocTypeEnum.Census_FR_Janailhac, Common.v3DocTypeEnum.Census_FR_Jouac, Common.v3DocTypeEnum.Census_FR_Lezay, Common.v3DocTypeEnum.Census_FR_Mortemart, Common.v3DocTypeEnum.Census_FR_Nieul 'document type 29 through 43
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = PFL_FR_CENSUS_GET_BY_DOC_ID
                Else
                    strCensusSp = ""
                End If
            Case Common.v3DocTypeEnum.Census_FOR_Afton '44
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                ' DocTypeIDStart and DocTypeIDEnd give the range of document types for the shared
                ' FOR query. Here both are Census_FOR_Afton, so start and end are the same type.
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("@DocTypeIDStart"), Common.v3DocTypeEnum.Census_FOR_Afton)
                ParamList.Add(prmAdd)
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("@DocTypeIDEnd"), Common.v3DocTypeEnum.Census_FOR_Afton)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = PFL_FOR_CENSUS_GET_BY_DOC_ID
                Else
                    strCensusSp = ""
                End If
            Case Common.v3DocTypeEnum.Census_FOR_CardiffFromTramfy, Common.v3DocTypeEnum.Census_FOR_Lavernham '45 and 46
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                ' The range runs from Census_FOR_CardiffFromTramfy to Census_FOR_Lavernham,
                ' whichever of the two the document is.
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("@DocTypeIDStart"), Common.v3DocTypeEnum.Census_FOR_CardiffFromTramfy)
                ParamList.Add(prmAdd)
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("@DocTypeIDEnd"), Common.v3DocTypeEnum.Census_FOR_Lavernham)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = PFL_FOR_CENSUS_GET_BY_DOC_ID
                Else
                    strCensusSp = ""
                End If

            Case Common.v3DocTypeEnum.Census_For_VitalRecord_Death_England_1901, Common.v3DocTypeEnum.Census_For_VitalRecord_Death_England_1906, Common.v3DocTypeEnum.Census_For_VitalRecord_Death_England_1862_1901, Common.v3DocTypeEnum.Census_For_VitalRecord_Birth_Marriages_Deaths_Registered_England_1837
                'document type 47 through 50
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                ' The range is written as plain numbers, not enum members. It does not follow the
                ' enum if the vital-record values change.
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("@DocTypeIDStart"), 47)
                ParamList.Add(prmAdd)
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("@DocTypeIDEnd"), 50)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = PFL_FOR_CENSUS_GET_BY_DOC_ID
                Else
                    strCensusSp = ""
                End If

            Case Common.v3DocTypeEnum.Census_CAN_1825, Common.v3DocTypeEnum.Census_CAN_1834, Common.v3DocTypeEnum.Census_CAN_1851, Common.v3DocTypeEnum.Census_CAN_1861, Common.v3DocTypeEnum.Census_CAN_1871, Common.v3DocTypeEnum.Census_CAN_1881, Common.v3DocTypeEnum.Census_CAN_1891, Common.v3DocTypeEnum.Census_CAN_1901, Common.v3DocTypeEnum.Census_CAN_1911, Common.v3DocTypeEnum.Census_CAN_Indian_1901, Common.v3DocTypeEnum.Census_CAN_1921, Common.v3DocTypeEnum.Census_CAN_1842, Common.v3DocTypeEnum.Census_CAN_1906_Prairie, Common.v3DocTypeEnum.Census_CAN_1916_Prairie, Common.v3DocTypeEnum.Census_CAN_1926_Prairie ' 51 through 60, 65, 68, 126, 138 and 141
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = PFL_CAN_CENSUS_GET_BY_DOC_ID
                Else
                    strCensusSp = ""
                End If
            ' Unlike the CAN types above, this group has a separate Business query.
            Case Common.v3DocTypeEnum.Census_CAN_1941, Common.v3DocTypeEnum.Census_CAN_1951, Common.v3DocTypeEnum.Census_CAN_1961, Common.v3DocTypeEnum.Census_CAN_1971, Common.v3DocTypeEnum.Census_CAN_Electoral_1935, Common.v3DocTypeEnum.Census_CAN_1931  '61, 62, 63, 64, 66 and 67
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = PFL_CAN_CENSUS_GET_BY_DOC_ID_A
                ElseIf Mode = "Business" Then
                    strCensusSp = PFL_CAN_CENSUS_GET_BY_DOC_ID_A_BUS
                End If

            Case Common.v3DocTypeEnum.Census_US_1776_NewYork_Tax, Common.v3DocTypeEnum.Census_US_1776_NewYork, Common.v3DocTypeEnum.Census_US_1776_NewJersey, Common.v3DocTypeEnum.Census_US_1830, Common.v3DocTypeEnum.Census_US_1850soundex, Common.v3DocTypeEnum.Census_US_1880soundex '69-71, 74, 78, 105
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = PFL_US_CENSUS_GET_BY_DOC_ID
                Else
                    strCensusSp = ""
                End If

            Case Common.v3DocTypeEnum.Census_US_1820, Common.v3DocTypeEnum.Census_US_1950wo '72 and 73
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = PFL_US_CENSUS_GET_BY_DOC_ID_A
                Else
                    strCensusSp = ""
                End If

            ' In Business mode this group uses the B business query; modes other than People and
            ' Business leave the name empty.
            Case Common.v3DocTypeEnum.Census_US_1819Revolutionary, Common.v3DocTypeEnum.Census_US_1840, Common.v3DocTypeEnum.Census_US_1850, Common.v3DocTypeEnum.Census_US_1860, Common.v3DocTypeEnum.Census_US_1870, Common.v3DocTypeEnum.Census_US_1880, Common.v3DocTypeEnum.Census_US_1880_CensusExtension, Common.v3DocTypeEnum.Census_US_1900soundex, Common.v3DocTypeEnum.Census_US_1910soundex, Common.v3DocTypeEnum.Census_US_Passenger_Lists '75-77, 79-82, 93, 106 and 107
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = PFL_US_CENSUS_GET_BY_DOC_ID_B
                ElseIf Mode = "Business" Then
                    strCensusSp = PFL_US_CENSUS_GET_BY_DOC_ID_B_BUS
                End If
            Case Common.v3DocTypeEnum.Census_US_1870Mortality, Common.v3DocTypeEnum.Census_US_1880Mortality, Common.v3DocTypeEnum.Census_US_1890Veterans, Common.v3DocTypeEnum.Census_US_1900, Common.v3DocTypeEnum.Census_US_1910, Common.v3DocTypeEnum.Census_US_1920, Common.v3DocTypeEnum.Census_US_1930, Common.v3DocTypeEnum.Census_US_1930_Agriculture, Common.v3DocTypeEnum.Census_US_1940, Common.v3DocTypeEnum.Census_Canada_1906 '85, 87-92, 108, 110 and 140
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = PFL_US_CENSUS_GET_BY_DOC_ID_C
                Else
                    strCensusSp = ""
                End If
            Case Common.v3DocTypeEnum.Census_US_1950 '84
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = PFL_US_CENSUS_GET_BY_DOC_ID_D
                Else
                    strCensusSp = ""
                End If
            Case Common.v3DocTypeEnum.Census_US_1790, Common.v3DocTypeEnum.Census_US_1800, Common.v3DocTypeEnum.Census_US_1810, Common.v3DocTypeEnum.Census_US_Draft_WWI '83,86, 109 and 111
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = PFL_US_CENSUS_GET_BY_DOC_ID_E
                ElseIf Mode = "Business" Then
                    strCensusSp = PFL_US_CENSUS_GET_BY_DOC_ID_E_BUS
                End If
            Case Common.v3DocTypeEnum.Census_US_Church, Common.v3DocTypeEnum.Census_US_WWI_Enlistment_Signups 'document type 112 and 113
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = PFL_US_CENSUS_GET_BY_DOC_ID_F
                ElseIf Mode = "Business" Then
                    strCensusSp = PFL_US_CENSUS_GET_BY_DOC_ID_F_BUS
                End If
            ' Person pictures share the census-substitute people query. In Business mode they use
            ' the general business file link query.
            Case Common.v3DocTypeEnum.Picture_PersonModern, Common.v3DocTypeEnum.Picture_GravesideService, Common.v3DocTypeEnum.Picture_PersonPaper, Common.v3DocTypeEnum.Picture_PersonAlbum, Common.v3DocTypeEnum.Picture_PersonFamilyOrGroup, Common.v3DocTypeEnum.Picture_PersonAlbum_Slide, Common.v3DocTypeEnum.Picture_PersonOnGravestonePhoto, Common.v3DocTypeEnum.Picture_PersonTintype, Common.v3DocTypeEnum.Picture_PersonDaguerreotype, Common.v3DocTypeEnum.Picture_PersonAmbrotype, Common.v3DocTypeEnum.Picture_PersonCabinetCard '6-10, 120-125
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = PFL_CENSUS_SUBST_GET_BY_DOC_ID
                ElseIf Mode = "Business" Then
                    strCensusSp = GET_SP_BUSINESS_FILE_LINK_BY_DOCUMENT_ID
                End If

            Case Common.v3DocTypeEnum.Picture_TM_StoneGravestone, Common.v3DocTypeEnum.Picture_TM_Mausoleum, Common.v3DocTypeEnum.Picture_TM_Plaque, Common.v3DocTypeEnum.Picture_TM_puc  '127-130
                ' These photo types bind LinkFromID as PhotoFileID rather than DocumentID, so the
                ' caller's ID is treated as a photo file ID here.
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("PhotoFileID"), LinkFromID)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = GET_SP_PEOPLE_PHOTO_LINK_BY_PHOTO_FILE_ID
                ElseIf Mode = "Business" Then
                    strCensusSp = GET_SP_BUSINESS_PHOTO_LINK_BY_PHOTO_FILE_ID
                End If

            ' Books and newspapers use the plain file link query for each mode, with no census
            ' detail.
            Case Common.v3DocTypeEnum.book, Common.v3DocTypeEnum.Newspaper_DateOfEvent, Common.v3DocTypeEnum.Newspaper_DateOfPublication '1, 131 and 132
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = GET_SP_PFL_BY_DOCUMENT_ID
                ElseIf Mode = "Business" Then
                    strCensusSp = GET_SP_BUSINESS_FILE_LINK_BY_DOCUMENT_ID
                End If

        End Select

        ' strCensusSp stays empty in three cases: Mode is neither value, the branch sets "" for
        ' Business, or no Case matched. The message carries both the type and the mode so the
        ' failing pair can be seen.
        If String.IsNullOrEmpty(strCensusSp) Then Throw New Exception(String.Format("Unexpected document type {0}, with {1}", DocumentType.ToString, Mode))

        ' Errors raised while running the query are not caught here and reach the caller.
        retDS = MCommon.gclsDAFenvalix.SPExecute(strCensusSp, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, ParamList)

        Return retDS

    End Function

#End Region

End Class
