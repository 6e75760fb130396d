' Resets census and substitute detail records to empty defaults, and fetches the people or
' business links attached to a document. CensusLinkDataGet first settles the document type,
' looking it up from the ID when the caller gives none. It then maps that type to one stored query
' name and a matching parameter list, and runs the query through the shared MCommon.gclsDAFenvalix
' data-access object, returning its DataSet. The Mode argument chooses between the people and
' business variants of a query, and many types have only a people query. When no query fits the
' type and mode, an exception is raised and nothing is executed.
Imports System.Data.OleDb
Imports MCommon.ComparisonOperatorEnum
Imports MCommon.FilterValueTypeEnum
Imports Fenvalix.view
Imports Fenvalix.CBLBusinessFile
Imports MCommon

Partial Public Class CBLCensus

#Region "Clear Public Details"

    ''' <summary>
    ''' Resets every field of a census detail record so the record can be refilled for a new entry.
    ''' Text fields become empty strings, ID, month and date fields become Nothing (the default
    ''' value of their type), RoleIsRelation becomes False, and each list field gets a new empty
    ''' ArrayList. When a field is added to CommonCensusDetails it must be added here as well, or it
    ''' keeps its previous value after a clear.
    ''' </summary>
    Public Sub ClearCommonCensusDetails(ByRef details As CommonCensusDetails)
        details.ID = Nothing
        details.PersonID = Nothing
        details.DocumentID = Nothing
        details.DocumentTypeID = Nothing
        ' Text fields get an empty string rather than Nothing, so code reading them after a clear
        ' can call string members on them without a null check.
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
		' New ArrayList instances replace the old lists rather than emptying them. Any other
		' variable that still points at an old list keeps its entries and no longer shares that
		' list with details.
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
    ''' Performs the same reset for substitute-record details, which carry a smaller field set. This
    ''' type has no Line, FamilyNo, name text, marital status, birthplace, death, immigration or
    ''' parent fields, and adds Description and YearInSchool. Keep this list in step with the type's
    ''' fields, for the same reason as in the census version.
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
		' As in the census clear, the residence lists are replaced with new objects rather than
		' emptied.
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
    ''' Returns the link rows for one document, or for one photo or map file, by picking a stored
    ''' query from DocumentType and Mode. LinkFromID is sent as the query's ID parameter, and Mode
    ''' defaults to "People". The result is Nothing when the type is unknown and LinkFromID is not
    ''' an integer. An exception is thrown when no query matches the type and mode.
    ''' </summary>
    Public Function CensusLinkDataGet(ByVal DocumentType As Common.v3DocTypeEnum, ByVal LinkFromID As String, Optional ByVal Mode As String = "People") As DataSet
        ' OleDb binds parameters by position, not by name, so the order in which each branch adds
        ' entries must match the parameter order of the stored query it selects.
        Dim ParamList As New ArrayList
        Dim prmAdd As System.Data.OleDb.OleDbParameter
        ' Stays empty when no branch matches, or when a branch has no query for the given Mode.
        ' The check before execution turns that empty value into an exception.
        Dim strCensusSp As String = String.Empty

        ' The command is reached through the shared gclsDAFenvalix object. Parameters left on it
        ' by an earlier call are removed before this one runs.
        MCommon.gclsDAFenvalix.mcomCommand.Parameters.Clear()

        ' A type of 0 or dtNothing means the caller did not know the type, so LinkFromID is read
        ' as a document ID and its type is fetched. For example, "1234" leads to
        ' DocumentGetType(1234, ...), while "abc" returns Nothing at once without running any
        ' query.
        If DocumentType = 0 Or DocumentType = Common.v3DocTypeEnum.dtNothing Then
            Dim clsDoc As New CBLDoc
            Dim intDocumentID As Integer

            If Integer.TryParse(LinkFromID, intDocumentID) Then
                ' The lookup uses the same shared data-access object whose parameters were cleared
                ' just above.
                DocumentType = clsDoc.DocumentGetType(intDocumentID, MCommon.gclsDAFenvalix)
            Else
                ' Callers must handle Nothing here, which is separate from the exception raised
                ' further down for unmatched types.
                Return Nothing
            End If
        End If

        ' This remap runs before the main Select. dtAllCensusesEveryMember is therefore served by
        ' the US branch of query C and dtAllCensusesHeadOfHousehold by the branch of query A, the
        ' tables their entries are kept in.
        Select Case DocumentType
            Case Common.v3DocTypeEnum.dtAllCensusesEveryMember
                DocumentType = Common.v3DocTypeEnum.dtUS1900Census
            Case Common.v3DocTypeEnum.dtAllCensusesHeadOfHousehold
                DocumentType = Common.v3DocTypeEnum.dtUS1840Census
        End Select

        ' Each branch adds the ID parameter, plus a type range for the GR, IR and NRW censuses,
        ' and then chooses the query name from Mode.
        Select Case DocumentType
            Case Common.v3DocTypeEnum.dtAllCensuses, Common.v3DocTypeEnum.dtAllCensusesHeadOfHousehold, Common.v3DocTypeEnum.dtAllCensusesEveryMember '3, 103, 104

                'Return data for all census or substitute record types
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                ' The all-census query takes three parameters, and on this path FileID and
                ' FenvalixRecType are always 0.
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("FileID"), 0)
                ParamList.Add(prmAdd)
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("FenvalixRecType"), 0)
                ParamList.Add(prmAdd)
                ' Mode is compared with "People" exactly. Any other value on this path, including
                ' "Business", leaves the query name empty and ends in the exception below.
                If Mode = "People" Then
                    strCensusSp = PFL_ALL_CENSUS_GET_BY_DOC_ID
                Else
                    strCensusSp = ""
                End If
            ' For general documents in Business mode, this branch uses the same business-file link
            ' query as the directory and building branches.
            Case Common.v3DocTypeEnum.dtGenericDocument, Common.v3DocTypeEnum.dtBirthRecord, Common.v3DocTypeEnum.dtCorrespondence, Common.v3DocTypeEnum.dtDeathRecord, Common.v3DocTypeEnum.dtDeed, Common.v3DocTypeEnum.dtFuneralRecord, Common.v3DocTypeEnum.dtMarriageRecord, Common.v3DocTypeEnum.dtNaturalization, Common.v3DocTypeEnum.dtPassengerListEarly, Common.v3DocTypeEnum.dtPassengerListLater, Common.v3DocTypeEnum.dtSSDI, Common.v3DocTypeEnum.dtResearch '11 through 21 and 135
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = PFL_DOCUMENTS_GET_BY_DOC_ID
                ElseIf Mode = "Business" Then
                    strCensusSp = GET_SP_BUSINESS_FILE_LINK_BY_DOCUMENT_ID
                End If
            Case Common.v3DocTypeEnum.dtUK1841Census, Common.v3DocTypeEnum.dtUK1851Census, Common.v3DocTypeEnum.dtUK1861Census, Common.v3DocTypeEnum.dtUK1871Census, Common.v3DocTypeEnum.dtUK1881Census, Common.v3DocTypeEnum.dtUK1891Census, Common.v3DocTypeEnum.dtUK1901Census, Common.v3DocTypeEnum.dtUK1911Census '22 through 28 and 139
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = PFL_UK_CENSUS_GET_BY_DOC_ID
                Else
                    strCensusSp = ""
                End If
            Case Common.v3DocTypeEnum.dtFR1831Census, Common.v3DocTypeEnum.dtFR1836Census, Common.v3DocTypeEnum.dtFR1841Census, Common.v3DocTypeEnum.dtFR1846Census, Common.v3DocTypeEnum.dtFR1851Census, Common.v3DocTypeEnum.dtFR1856Census, Common.v3DocTypeEnum.dtFR1861Census, Common.v3DocTypeEnum.dtFR1866Census, Common.v3DocTypeEnum.dtFR1872Census, Common.v3DocTypeEnum.dtFR1876Census, Common.v3DocTypeEnum.dtFR1881Census, Common.v3DocTypeEnum.dtFR1886Census, Common.v3DocTypeEnum.dtFR1891Census, Common.v3DocTypeEnum.dtFR1896Census, Common.v3DocTypeEnum.dtFR1901Census 'document type 29 through 43
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = PFL_FR_CENSUS_GET_BY_DOC_ID
                Else
                    strCensusSp = ""
                End If
            Case Common.v3DocTypeEnum.dtGR1819Census '44
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                ' The GR, IR and NRW censuses share one query, which is narrowed by a start and
                ' end document type. Here both bounds are dtGR1819Census, so only that single type
                ' is covered.
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("@DocTypeIDStart"), Common.v3DocTypeEnum.dtGR1819Census)
                ParamList.Add(prmAdd)
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("@DocTypeIDEnd"), Common.v3DocTypeEnum.dtGR1819Census)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = PFL_FOR_CENSUS_GET_BY_DOC_ID
                Else
                    strCensusSp = ""
                End If
            Case Common.v3DocTypeEnum.dtIR1901Census, Common.v3DocTypeEnum.dtIR1911Census '45 and 46
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                ' The Irish range runs from the 1901 type to the 1911 type, so one call covers
                ' both Irish censuses.
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("@DocTypeIDStart"), Common.v3DocTypeEnum.dtIR1901Census)
                ParamList.Add(prmAdd)
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("@DocTypeIDEnd"), Common.v3DocTypeEnum.dtIR1911Census)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = PFL_FOR_CENSUS_GET_BY_DOC_ID
                Else
                    strCensusSp = ""
                End If

            Case Common.v3DocTypeEnum.dtNRW1801Census, Common.v3DocTypeEnum.dtNRW1865Census, Common.v3DocTypeEnum.dtNRW1875Census, Common.v3DocTypeEnum.dtNRW1900Census
                'document type 47 through 50
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                ' These bounds are plain integers, unlike the enum members used in the GR and IR
                ' branches. If the enum numbering ever changes, these two values will not follow
                ' it.
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("@DocTypeIDStart"), 47)
                ParamList.Add(prmAdd)
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("@DocTypeIDEnd"), 50)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = PFL_FOR_CENSUS_GET_BY_DOC_ID
                Else
                    strCensusSp = ""
                End If

            ' The Canadian population censuses share one people-only query. The agricultural,
            ' building, industrial and manufacturing Canadian censuses in the next branch use a
            ' separate query that also has a business variant.
            Case Common.v3DocTypeEnum.dtCAN1836Census, Common.v3DocTypeEnum.dtCAN1851Census, Common.v3DocTypeEnum.dtCAN1861Census, Common.v3DocTypeEnum.dtCAN1871Census, Common.v3DocTypeEnum.dtCAN1881Census, Common.v3DocTypeEnum.dtCAN1891Census, Common.v3DocTypeEnum.dtCAN1901Census, Common.v3DocTypeEnum.dtCAN1921CensusNL, Common.v3DocTypeEnum.dtCAN1935CensusNL, Common.v3DocTypeEnum.dtCAN1945CensusNL, Common.v3DocTypeEnum.dtCAN1871MortCensus, Common.v3DocTypeEnum.dtCAN1906Census, Common.v3DocTypeEnum.dtCAN1911Census, Common.v3DocTypeEnum.dtCAN1916Census, Common.v3DocTypeEnum.dtCAN1921Census ' 51 through 60, 65, 68, 126, 138 and 141
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = PFL_CAN_CENSUS_GET_BY_DOC_ID
                Else
                    strCensusSp = ""
                End If
            ' These are the Canadian types that can be linked to business files as well as to
            ' people, so both Mode values resolve to a query here.
            Case Common.v3DocTypeEnum.dtCAN1871AgCensus, Common.v3DocTypeEnum.dtCAN1871BldgCensus, Common.v3DocTypeEnum.dtCAN1901BldgCensus, Common.v3DocTypeEnum.dtCAN1871IndustrialCensus, Common.v3DocTypeEnum.dtCAN1861AgCensus, Common.v3DocTypeEnum.dtCAN1871ManCensus  '61, 62, 63, 64, 66 and 67
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = PFL_CAN_CENSUS_GET_BY_DOC_ID_A
                ElseIf Mode = "Business" Then
                    strCensusSp = PFL_CAN_CENSUS_GET_BY_DOC_ID_A_BUS
                End If

            ' The US censuses are split across several query variants. Keep each type in the
            ' branch whose query reads the table holding its entries.
            Case Common.v3DocTypeEnum.dtUS1790Census, Common.v3DocTypeEnum.dtUS1800Census, Common.v3DocTypeEnum.dtUS1820Census, Common.v3DocTypeEnum.dtUS1850Census, Common.v3DocTypeEnum.dtUS1860Census, Common.v3DocTypeEnum.dtUS1810Census '69-71, 74, 78, 105
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = PFL_US_CENSUS_GET_BY_DOC_ID
                Else
                    strCensusSp = ""
                End If

            ' dtUS1840Census is also where the head-of-household remap above sends its requests.
            ' Moving this type to another branch changes that path too.
            Case Common.v3DocTypeEnum.dtUS1830Census, Common.v3DocTypeEnum.dtUS1840Census '72 and 73
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = PFL_US_CENSUS_GET_BY_DOC_ID_A
                Else
                    strCensusSp = ""
                End If

            ' The US manufacturing, mortality and agricultural types in this group have a business
            ' variant of query B, alongside the people query.
            Case Common.v3DocTypeEnum.dtUS1850ManCensus, Common.v3DocTypeEnum.dtUS1850MortCensus, Common.v3DocTypeEnum.dtUS1860AgCensus, Common.v3DocTypeEnum.dtUS1870AgCensus, Common.v3DocTypeEnum.dtUS1870Census, Common.v3DocTypeEnum.dtUS1870ManCensus, Common.v3DocTypeEnum.dtUS1870MortCensus, Common.v3DocTypeEnum.dtUS1850AgCensus, Common.v3DocTypeEnum.dtUS1860ManCensus, Common.v3DocTypeEnum.dtUS1860MortCensus '75-77, 79-82, 93, 106 and 107
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = PFL_US_CENSUS_GET_BY_DOC_ID_B
                ElseIf Mode = "Business" Then
                    strCensusSp = PFL_US_CENSUS_GET_BY_DOC_ID_B_BUS
                End If
            ' dtUS1900Census is also the target of the every-member remap above, so this branch
            ' serves that request as well.
            Case Common.v3DocTypeEnum.dtUS1880Census, Common.v3DocTypeEnum.dtUS1880MortCensus, Common.v3DocTypeEnum.dtUS1890Census, Common.v3DocTypeEnum.dtUS1900Census, Common.v3DocTypeEnum.dtUS1910Census, Common.v3DocTypeEnum.dtUS1920Census, Common.v3DocTypeEnum.dtUS1930Census, Common.v3DocTypeEnum.dtUS1885Census, Common.v3DocTypeEnum.dtUS1885MortCensus, Common.v3DocTypeEnum.dtUS1940Census '85, 87-92, 108, 110 and 140
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = PFL_US_CENSUS_GET_BY_DOC_ID_C
                Else
                    strCensusSp = ""
                End If
            ' Only the 1880 DDD census uses query D, and it has no business variant.
            Case Common.v3DocTypeEnum.dtUS1880DDDCensus '84
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = PFL_US_CENSUS_GET_BY_DOC_ID_D
                Else
                    strCensusSp = ""
                End If
            ' The 1880 and 1885 agricultural censuses and the first manufacturing schedule use
            ' query E, with a business variant.
            Case Common.v3DocTypeEnum.dtUS1880AgCensus, Common.v3DocTypeEnum.dtUS1880ManCensus1, Common.v3DocTypeEnum.dtUS1885ManCensus1, Common.v3DocTypeEnum.dtUS1885AgCensus '83,86, 109 and 111
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = PFL_US_CENSUS_GET_BY_DOC_ID_E
                ElseIf Mode = "Business" Then
                    strCensusSp = PFL_US_CENSUS_GET_BY_DOC_ID_E_BUS
                End If
            ' The second 1880 and 1885 manufacturing schedules use query F, with a business
            ' variant.
            Case Common.v3DocTypeEnum.dtUS1880ManCensus2, Common.v3DocTypeEnum.dtUS1885ManCensus2 'document type 112 and 113
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = PFL_US_CENSUS_GET_BY_DOC_ID_F
                ElseIf Mode = "Business" Then
                    strCensusSp = PFL_US_CENSUS_GET_BY_DOC_ID_F_BUS
                End If
            ' Directories, valuations, tax, tithe and voter records use the census-substitute
            ' query for people. For Business they use the shared business-file link query.
            Case Common.v3DocTypeEnum.dtDirectory, Common.v3DocTypeEnum.dtIrishValuation, Common.v3DocTypeEnum.dtTaxRecord, Common.v3DocTypeEnum.dtIrishTithe, Common.v3DocTypeEnum.dtVotersList, Common.v3DocTypeEnum.dtDirReligious, Common.v3DocTypeEnum.dtDirSchool, Common.v3DocTypeEnum.dtDirPopulation, Common.v3DocTypeEnum.dtDirFarm, Common.v3DocTypeEnum.dtDirBusPopulation, Common.v3DocTypeEnum.dtDirBusFarm '6-10, 120-125
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = PFL_CENSUS_SUBST_GET_BY_DOC_ID
                ElseIf Mode = "Business" Then
                    strCensusSp = GET_SP_BUSINESS_FILE_LINK_BY_DOCUMENT_ID
                End If

            Case Common.v3DocTypeEnum.dtPhoto, Common.v3DocTypeEnum.dtPhotoBus, Common.v3DocTypeEnum.dtMap, Common.v3DocTypeEnum.dtMapBus  '127-130
                ' For photos and maps, LinkFromID is bound as PhotoFileID, so the caller passes a
                ' photo file ID here rather than a document ID.
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("PhotoFileID"), LinkFromID)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = GET_SP_PEOPLE_PHOTO_LINK_BY_PHOTO_FILE_ID
                ElseIf Mode = "Business" Then
                    strCensusSp = GET_SP_BUSINESS_PHOTO_LINK_BY_PHOTO_FILE_ID
                End If

            ' Buildings follow the document pattern: a DocumentID parameter, with a people or
            ' business link query chosen by Mode.
            Case Common.v3DocTypeEnum.dtBuilding, Common.v3DocTypeEnum.dtBuildingPeople, Common.v3DocTypeEnum.dtBuildingBusiness '1, 131 and 132
                prmAdd = New System.Data.OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), LinkFromID)
                ParamList.Add(prmAdd)
                If Mode = "People" Then
                    strCensusSp = GET_SP_PFL_BY_DOCUMENT_ID
                ElseIf Mode = "Business" Then
                    strCensusSp = GET_SP_BUSINESS_FILE_LINK_BY_DOCUMENT_ID
                End If

        End Select

        ' The message names the type and mode that failed. For example, dtUK1851Census with
        ' "Business" produces "Unexpected document type dtUK1851Census, with Business", and no
        ' command is executed.
        If String.IsNullOrEmpty(strCensusSp) Then Throw New Exception(String.Format("Unexpected document type {0}, with {1}", DocumentType.ToString, Mode))

        ' The query runs through the shared data-access object with the collected parameters, and
        ' its DataSet is handed straight back to the caller.
        Return MCommon.gclsDAFenvalix.SPExecute(strCensusSp, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, ParamList)

    End Function

#End Region

End Class
