' Writes changes to document and census records of many kinds, and unlinks them, choosing for each
' document type which detail class, parameter-fill routine and stored query to use. CensusUpdate
' casts the passed detail object to the class its type group needs, fills the parameters for the
' update, runs it, and then refreshes alternate surnames for the record's person. CensusUnLink
' picks a matching get-by-ID and delete query pair, reads the PersonID before the delete runs, and
' refreshes alternate surnames afterwards. Both methods work through the one shared gclsDAFenvalix
' command, so its parameter collection is cleared before each query is prepared. UKCensusGet
' forwards to its overload with that same shared object.
Imports Fenvalix.Common
Imports MCommon
Imports System.Data.OleDb


Partial Public Class CBLCensus

    ''' <summary>
    ''' Returns the affected count of the last query run. DocumentType decides both which class
    ''' CensusDetail must be and which update query is used. For example, dtCAN1906Census takes a
    ''' CANCensusDetails through the _3 fill and PFL_CAN_CENSUS_UPDATE_3, while dtCAN1911Census
    ''' takes the same class through the _2 fill and update.
    ''' </summary>
    Public Function CensusUpdate(ByVal DocumentType As v3DocTypeEnum, ByVal CensusDetail As Object) As Integer
        ' In the two-step US manufacturing branches this is first set by the primary-data update
        ' and then overwritten by the update run inside the Try.
        Dim intAffected As Long
        Dim colParams As New ArrayList
        Dim paramx As New OleDbParameter
        Dim strSQL As String = String.Empty
        ' Stays -1 when no branch sets a person, and UpdateAltSurnames is skipped while it is -1.
        ' A type that matches no Case leaves this at -1 and strSQL empty.
        Dim intPersonID As Integer = -1

        ' Removes whatever an earlier call through the shared gclsDAFenvalix left on its command
        ' before this method prepares its own parameters.
        gclsDAFenvalix.mcomCommand.Parameters.Clear()

        ' Each branch casts, clears, fills with enmActionTypes.atUpdate, then records the update
        ' query and PersonID. The update itself runs once, after End Select, apart from the extra
        ' first query in the two manufacturing branches.
        Select Case DocumentType

            Case v3DocTypeEnum.dtGenericDocument,
               v3DocTypeEnum.dtBirthRecord,
               v3DocTypeEnum.dtCorrespondence,
               v3DocTypeEnum.dtDeathRecord,
               v3DocTypeEnum.dtDeed,
               v3DocTypeEnum.dtFuneralRecord,
               v3DocTypeEnum.dtMarriageRecord,
               v3DocTypeEnum.dtNaturalization,
               v3DocTypeEnum.dtPassengerListEarly,
               v3DocTypeEnum.dtPassengerListLater,
               v3DocTypeEnum.dtSSDI, v3DocTypeEnum.dtResearch

                ' CType on an Object throws InvalidCastException if CensusDetail is not of the
                ' class the branch expects, before anything is written. The same holds for every
                ' branch below.
                Dim docDetail As DocumentsDetails = CType(CensusDetail, DocumentsDetails)
                gclsDAFenvalix.mcomCommand.Parameters.Clear()
                DocumentsDetailParametersFill(enmActionTypes.atUpdate, docDetail)
                strSQL = PFL_DOCUMENTS_UPDATE
                intPersonID = docDetail.PersonID

            Case v3DocTypeEnum.dtUK1841Census,
                 v3DocTypeEnum.dtUK1851Census,
                 v3DocTypeEnum.dtUK1861Census,
                 v3DocTypeEnum.dtUK1871Census,
                 v3DocTypeEnum.dtUK1881Census,
                 v3DocTypeEnum.dtUK1891Census,
                 v3DocTypeEnum.dtUK1901Census,
                 v3DocTypeEnum.dtUK1911Census

                Dim ukDetail As UKCensusDetails = CType(CensusDetail, UKCensusDetails)
                gclsDAFenvalix.mcomCommand.Parameters.Clear()
                UKCensusDetailParametersFill(enmActionTypes.atUpdate, ukDetail)
                strSQL = PFL_UK_CENSUS_UPDATE
                intPersonID = ukDetail.PersonID

            Case v3DocTypeEnum.dtFR1831Census,
                 v3DocTypeEnum.dtFR1836Census,
                 v3DocTypeEnum.dtFR1841Census,
                   v3DocTypeEnum.dtFR1846Census,
                   v3DocTypeEnum.dtFR1851Census,
                   v3DocTypeEnum.dtFR1856Census,
                   v3DocTypeEnum.dtFR1861Census,
                   v3DocTypeEnum.dtFR1866Census,
                   v3DocTypeEnum.dtFR1872Census,
                   v3DocTypeEnum.dtFR1876Census,
                   v3DocTypeEnum.dtFR1881Census,
                   v3DocTypeEnum.dtFR1886Census,
                   v3DocTypeEnum.dtFR1891Census,
                   v3DocTypeEnum.dtFR1896Census, v3DocTypeEnum.dtFR1901Census

                Dim frDetail As FRCensusDetails = CType(CensusDetail, FRCensusDetails)
                gclsDAFenvalix.mcomCommand.Parameters.Clear()
                FRCensusDetailParametersFill(enmActionTypes.atUpdate, frDetail)
                strSQL = PFL_FR_CENSUS_UPDATE
                intPersonID = frDetail.PersonID

            Case v3DocTypeEnum.dtGR1819Census,
                 v3DocTypeEnum.dtIR1901Census,
                 v3DocTypeEnum.dtIR1911Census,
                 v3DocTypeEnum.dtNRW1801Census,
                 v3DocTypeEnum.dtNRW1865Census,
                 v3DocTypeEnum.dtNRW1875Census,
                 v3DocTypeEnum.dtNRW1900Census

                Dim forDetail As FORCensusDetails = CType(CensusDetail, FORCensusDetails)
                gclsDAFenvalix.mcomCommand.Parameters.Clear()
                FORCensusDetailParametersFill(enmActionTypes.atUpdate, forDetail)
                strSQL = PFL_FOR_CENSUS_UPDATE
                intPersonID = forDetail.PersonID

            Case v3DocTypeEnum.dtCAN1836Census,
                 v3DocTypeEnum.dtCAN1851Census,
                 v3DocTypeEnum.dtCAN1861Census,
                 v3DocTypeEnum.dtCAN1871Census,
                 v3DocTypeEnum.dtCAN1881Census,
                 v3DocTypeEnum.dtCAN1891Census,
                 v3DocTypeEnum.dtCAN1901Census,
                 v3DocTypeEnum.dtCAN1871MortCensus

                ' Three Canadian groups share CANCensusDetails but use different fill routines and
                ' update queries. Moving a type between these groups therefore changes which fill
                ' and query write its record.
                Dim cnDetail As CANCensusDetails = CType(CensusDetail, CANCensusDetails)
                gclsDAFenvalix.mcomCommand.Parameters.Clear()
                CANCensusDetailParametersFill(enmActionTypes.atUpdate, cnDetail)
                strSQL = PFL_CAN_CENSUS_UPDATE_1
                intPersonID = cnDetail.PersonID


            Case v3DocTypeEnum.dtCAN1921CensusNL,
                 v3DocTypeEnum.dtCAN1935CensusNL,
                 v3DocTypeEnum.dtCAN1911Census,
                 v3DocTypeEnum.dtCAN1921Census,
                 v3DocTypeEnum.dtCAN1945CensusNL
                Dim cnDetail As CANCensusDetails = CType(CensusDetail, CANCensusDetails)
                gclsDAFenvalix.mcomCommand.Parameters.Clear()
                CANCensusDetailParametersFill_2(enmActionTypes.atUpdate, cnDetail)
                strSQL = PFL_CAN_CENSUS_UPDATE_2
                intPersonID = cnDetail.PersonID

            Case v3DocTypeEnum.dtCAN1906Census, v3DocTypeEnum.dtCAN1916Census
                Dim cnDetail As CANCensusDetails = CType(CensusDetail, CANCensusDetails)
                gclsDAFenvalix.mcomCommand.Parameters.Clear()
                CANCensusDetailParametersFill_3(enmActionTypes.atUpdate, cnDetail)
                strSQL = PFL_CAN_CENSUS_UPDATE_3
                intPersonID = cnDetail.PersonID

            Case v3DocTypeEnum.dtCAN1871AgCensus, v3DocTypeEnum.dtCAN1871IndustrialCensus, v3DocTypeEnum.dtCAN1861AgCensus
                ' The agricultural, industrial, building and manufacturing Canadian types need the
                ' separate CANCensusDetails_A class. They are split between the A1 and A2 fill and
                ' update pairs.
                Dim cafDetail As CANCensusDetails_A = CType(CensusDetail, CANCensusDetails_A)
                gclsDAFenvalix.mcomCommand.Parameters.Clear()
                CANCensusDetailParametersFill_A1(enmActionTypes.atUpdate, cafDetail)
                strSQL = PFL_CAN_CENSUS_UPDATE_A1
                intPersonID = cafDetail.PersonID

            Case v3DocTypeEnum.dtCAN1871BldgCensus, v3DocTypeEnum.dtCAN1901BldgCensus, v3DocTypeEnum.dtCAN1871ManCensus
                Dim cafDetail As CANCensusDetails_A = CType(CensusDetail, CANCensusDetails_A)
                gclsDAFenvalix.mcomCommand.Parameters.Clear()
                CANCensusDetailParametersFill_A2(enmActionTypes.atUpdate, cafDetail)
                strSQL = PFL_CAN_CENSUS_UPDATE_A2
                intPersonID = cafDetail.PersonID

            Case v3DocTypeEnum.dtUS1790Census, v3DocTypeEnum.dtUS1800Census, v3DocTypeEnum.dtUS1810Census, v3DocTypeEnum.dtUS1820Census, v3DocTypeEnum.dtUS1850Census, v3DocTypeEnum.dtUS1860Census, v3DocTypeEnum.dtUS1860Census

                ' The plain, _A, _B, _C and _D US branches all cast to USCensusDetails. Only the
                ' fill routine and update query differ between them, so a type's group alone
                ' decides which of those is used.
                Dim usDetail As USCensusDetails = CType(CensusDetail, USCensusDetails)
                gclsDAFenvalix.mcomCommand.Parameters.Clear()
                USCensusDetailParametersFill(enmActionTypes.atUpdate, usDetail)
                strSQL = PFL_US_CENSUS_UPDATE
                intPersonID = usDetail.PersonID

            ' dtAllCensusesHeadOfHousehold is updated like the 1830 and 1840 censuses, while
            ' dtAllCensusesEveryMember goes through the _C fill and query below.
            Case v3DocTypeEnum.dtUS1830Census, v3DocTypeEnum.dtUS1840Census, v3DocTypeEnum.dtAllCensusesHeadOfHousehold
                Dim usDetail As USCensusDetails = CType(CensusDetail, USCensusDetails)
                gclsDAFenvalix.mcomCommand.Parameters.Clear()
                USCensusDetailParametersFill_A(enmActionTypes.atUpdate, usDetail)
                strSQL = PFL_US_CENSUS_UPDATE_A
                intPersonID = usDetail.PersonID

            Case v3DocTypeEnum.dtUS1850ManCensus,
                 v3DocTypeEnum.dtUS1850MortCensus,
                 v3DocTypeEnum.dtUS1860AgCensus,
                 v3DocTypeEnum.dtUS1870AgCensus,
                 v3DocTypeEnum.dtUS1870Census,
                 v3DocTypeEnum.dtUS1870ManCensus, v3DocTypeEnum.dtUS1870MortCensus, v3DocTypeEnum.dtUS1850AgCensus, v3DocTypeEnum.dtUS1860ManCensus, v3DocTypeEnum.dtUS1860MortCensus
                Dim usDetail As USCensusDetails = CType(CensusDetail, USCensusDetails)
                gclsDAFenvalix.mcomCommand.Parameters.Clear()
                USCensusDetailParametersFill_B(enmActionTypes.atUpdate, usDetail)
                strSQL = PFL_US_CENSUS_UPDATE_B
                intPersonID = usDetail.PersonID

            Case v3DocTypeEnum.dtUS1880Census,
                 v3DocTypeEnum.dtUS1880MortCensus,
                 v3DocTypeEnum.dtUS1890Census,
                 v3DocTypeEnum.dtUS1900Census,
                 v3DocTypeEnum.dtUS1910Census,
                 v3DocTypeEnum.dtUS1920Census,
                 v3DocTypeEnum.dtUS1930Census,
                 v3DocTypeEnum.dtUS1885Census,
                 v3DocTypeEnum.dtUS1885MortCensus,
                 v3DocTypeEnum.dtUS1940Census,
                 v3DocTypeEnum.dtUS1940Census, v3DocTypeEnum.dtAllCensusesEveryMember
                Dim usDetail As USCensusDetails = CType(CensusDetail, USCensusDetails)
                gclsDAFenvalix.mcomCommand.Parameters.Clear()
                USCensusDetailParametersFill_C(enmActionTypes.atUpdate, usDetail)
                strSQL = PFL_US_CENSUS_UPDATE_C
                intPersonID = usDetail.PersonID

            Case v3DocTypeEnum.dtUS1880DDDCensus
                Dim usDetail As USCensusDetails = CType(CensusDetail, USCensusDetails)
                gclsDAFenvalix.mcomCommand.Parameters.Clear()
                USCensusDetailParametersFill_D(enmActionTypes.atUpdate, usDetail)
                strSQL = PFL_US_CENSUS_UPDATE_D
                intPersonID = usDetail.PersonID

            Case v3DocTypeEnum.dtUS1880AgCensus, v3DocTypeEnum.dtUS1885AgCensus
                ' The E and F branches need USCensusDetails_E or USCensusDetails_F rather than
                ' USCensusDetails. The agriculture types here run a single update, E1.
                Dim usDetail As USCensusDetails_E = CType(CensusDetail, USCensusDetails_E)
                gclsDAFenvalix.mcomCommand.Parameters.Clear()
                USCensusDetailParametersFill_E1(enmActionTypes.atUpdate, usDetail)
                strSQL = PFL_US_CENSUS_UPDATE_E1
                intPersonID = usDetail.PersonID

            Case v3DocTypeEnum.dtUS1880ManCensus1, v3DocTypeEnum.dtUS1885ManCensus1
                With gclsDAFenvalix
                    ' Two updates run for these types. E2, for the primary census data, executes
                    ' here, outside the Try, so an OleDbException from it is not converted into
                    ' the messages below. E3's query and parameters are only prepared here and run
                    ' in the Try, so the returned count is E3's. Alternate surnames are refreshed
                    ' only after both queries succeed.
                    Dim usDetail As USCensusDetails_E = CType(CensusDetail, USCensusDetails_E)
                    'update primary census data

                    gclsDAFenvalix.mcomCommand.Parameters.Clear()
                    strSQL = PFL_US_CENSUS_UPDATE_E2
                    USCensusDetailParametersFill_E2(enmActionTypes.atUpdate, usDetail)
                    ' This count is overwritten when E3 runs in the Try, so it never reaches the
                    ' caller.
                    intAffected = gclsDAFenvalix.SPExecute(strSQL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery)

                    'update pension data
                    gclsDAFenvalix.mcomCommand.Parameters.Clear()
                    strSQL = PFL_US_CENSUS_UPDATE_E3
                    USCensusDetailParametersFill_E3(enmActionTypes.atUpdate, usDetail)
                    intPersonID = usDetail.PersonID
                End With
            ' This case works like the dtUS1880ManCensus1 case above. F1 runs here outside the Try, and the
            ' count that is returned comes from F2.
            Case v3DocTypeEnum.dtUS1880ManCensus2, v3DocTypeEnum.dtUS1885ManCensus2
                With gclsDAFenvalix
                    Dim usDetail As USCensusDetails_F = CType(CensusDetail, USCensusDetails_F)
                    'update primary census data

                    gclsDAFenvalix.mcomCommand.Parameters.Clear()
                    strSQL = PFL_US_CENSUS_UPDATE_F1
                    ' F1 and F2 both read the one USCensusDetails_F object, so it must carry the
                    ' values for both updates.
                    USCensusDetailParametersFill_F1(enmActionTypes.atUpdate, usDetail)
                    intAffected = gclsDAFenvalix.SPExecute(strSQL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery)

                    'update pension data
                    gclsDAFenvalix.mcomCommand.Parameters.Clear()
                    strSQL = PFL_US_CENSUS_UPDATE_F2
                    USCensusDetailParametersFill_F2(enmActionTypes.atUpdate, usDetail)
                    intPersonID = usDetail.PersonID
                End With

            Case v3DocTypeEnum.dtDirectory, v3DocTypeEnum.dtIrishValuation, v3DocTypeEnum.dtTaxRecord, v3DocTypeEnum.dtIrishTithe, v3DocTypeEnum.dtVotersList, v3DocTypeEnum.dtDirReligious, v3DocTypeEnum.dtDirSchool, v3DocTypeEnum.dtDirPopulation, v3DocTypeEnum.dtDirFarm, v3DocTypeEnum.dtDirBusPopulation, v3DocTypeEnum.dtDirBusFarm, v3DocTypeEnum.dtDirBusFarm

                ' The directory, valuation, tax, tithe, voter-list and other directory types share
                ' CensusSubstDetails and one update query.
                Dim csDetail As CensusSubstDetails = CType(CensusDetail, CensusSubstDetails)
                gclsDAFenvalix.mcomCommand.Parameters.Clear()
                CensusSubstDetailParametersFill(enmActionTypes.atUpdate, csDetail)
                strSQL = PFL_CENSUS_SUBST_UPDATE
                intPersonID = csDetail.PersonID

        End Select

        ' Only the update execution and the surname refresh are inside the Try. The casts, the
        ' fills and the first query of the two-step branches throw without conversion.
        Try
            intAffected = gclsDAFenvalix.SPExecute(strSQL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery)
            ' Runs only after the update returns without an exception. An OleDbException raised by
            ' the refresh itself is also caught and converted below.
            If intPersonID <> -1 Then UpdateAltSurnames(intPersonID)
        Catch e As OleDbException
            ' This one ErrorCode is reported to the caller as an existing record, with the
            ' provider message appended after a line break. In this path the original exception is
            ' not attached as InnerException.
            If e.ErrorCode = -2147467259 Then
                Throw New Exception("Record already exists!" & vbCrLf & "System: " & e.Message)
            Else
                ' Any other OleDbException is rewrapped as a plain Exception that keeps the
                ' provider message and holds the original as InnerException. As a result, callers
                ' catching OleDbException do not see it.
                Throw New Exception(e.Message, e)
            End If
        End Try
        ' intAffected is a Long, and assigning it to the Integer function result narrows it.
        CensusUpdate = intAffected

    End Function

    ''' <summary>
    ''' Unlinks the record with the given ID from the table for its document type and returns the
    ''' delete's affected count. The PersonID is read before the delete, and alternate surnames are
    ''' refreshed for that person afterwards. Passing dtNothing makes the method look the type up
    ''' from the ID first.
    ''' </summary>
    Public Function CensusUnLink(ByVal DocumentType As v3DocTypeEnum, ByVal ID As Integer) As Integer
        Dim strDelSQL As String = String.Empty, strGetSQL As String = String.Empty
        Dim intAffected As Long
        Dim colParams As New ArrayList
        Dim paramx As New OleDbParameter

        gclsDAFenvalix.mcomCommand.Parameters.Clear()

        If DocumentType = v3DocTypeEnum.dtNothing OrElse DocumentType = v3DocTypeEnum.dtNothing Then

            ' A new CBLDoc resolves the type from the stored record using the shared data-access
            ' object. A returned type that matches none of the Cases below leaves both query
            ' strings empty.
            DocumentType = New CBLDoc().DocumentGetType(ID, gclsDAFenvalix)

        End If

        ' Only values above -1 trigger the surname refresh here. CensusUpdate differs: it
        ' refreshes for any value other than -1.
        Dim intPersonID As Integer = -1


        ' The parameter name comes from FieldNameToParamName. This list is passed to the get query
        ' and, with a second ID parameter added, to the delete.
        paramx = New OleDbParameter(FieldNameToParamName("ID"), ID)
        colParams.Add(paramx)

        ' Only query names are chosen here and nothing runs inside the Select. VB takes the first
        ' Case whose list holds the value, so a later list that repeats a type is never reached
        ' for it.
        Select Case DocumentType

            ' These two types are matched here first; they take the same US _A and _C delete and
            ' get queries as their groups below.
            Case v3DocTypeEnum.dtUS1830Census
                strDelSQL = PFL_US_CENSUS_DELETE_A
                strGetSQL = PFL_US_CENSUS_GET_BY_ID_A

            Case v3DocTypeEnum.dtUS1880Census
                strDelSQL = PFL_US_CENSUS_DELETE_C
                strGetSQL = PFL_US_CENSUS_GET_BY_ID_C

            Case v3DocTypeEnum.dtGenericDocument,
               v3DocTypeEnum.dtBirthRecord,
               v3DocTypeEnum.dtCorrespondence,
               v3DocTypeEnum.dtDeathRecord,
               v3DocTypeEnum.dtDeed,
               v3DocTypeEnum.dtFuneralRecord,
               v3DocTypeEnum.dtMarriageRecord,
               v3DocTypeEnum.dtPassengerListEarly,
               v3DocTypeEnum.dtNaturalization,
               v3DocTypeEnum.dtPassengerListLater,
               v3DocTypeEnum.dtSSDI, v3DocTypeEnum.dtResearch
                strDelSQL = PFL_DOCUMENTS_DELETE
                strGetSQL = PFL_DOCUMENTS_GET_BY_ID

            Case v3DocTypeEnum.dtUK1841Census,
                 v3DocTypeEnum.dtUK1851Census,
                 v3DocTypeEnum.dtUK1861Census,
                 v3DocTypeEnum.dtUK1871Census,
                 v3DocTypeEnum.dtUK1881Census,
                 v3DocTypeEnum.dtUK1891Census,
                 v3DocTypeEnum.dtUK1901Census,
                 v3DocTypeEnum.dtUK1911Census
                strDelSQL = PFL_UK_CENSUS_DELETE
                strGetSQL = PFL_UK_CENSUS_GET_BY_ID

            Case v3DocTypeEnum.dtFR1831Census,
                 v3DocTypeEnum.dtFR1836Census,
                 v3DocTypeEnum.dtFR1841Census,
                   v3DocTypeEnum.dtFR1846Census,
                   v3DocTypeEnum.dtFR1851Census,
                   v3DocTypeEnum.dtFR1856Census,
                   v3DocTypeEnum.dtFR1861Census,
                   v3DocTypeEnum.dtFR1866Census,
                   v3DocTypeEnum.dtFR1872Census,
                   v3DocTypeEnum.dtFR1876Census,
                   v3DocTypeEnum.dtFR1881Census,
                   v3DocTypeEnum.dtFR1886Census,
                   v3DocTypeEnum.dtFR1891Census,
                   v3DocTypeEnum.dtFR1896Census, v3DocTypeEnum.dtFR1901Census

                strDelSQL = PFL_FR_CENSUS_DELETE
                strGetSQL = PFL_FR_CENSUS_GET_BY_ID

            Case v3DocTypeEnum.dtGR1819Census,
                 v3DocTypeEnum.dtIR1901Census,
                 v3DocTypeEnum.dtIR1911Census,
                 v3DocTypeEnum.dtNRW1801Census,
                 v3DocTypeEnum.dtNRW1865Census,
                 v3DocTypeEnum.dtNRW1875Census,
                 v3DocTypeEnum.dtNRW1900Census

                strDelSQL = PFL_FOR_CENSUS_DELETE
                strGetSQL = PFL_FOR_CENSUS_GET_BY_ID

            Case v3DocTypeEnum.dtCAN1836Census,
                 v3DocTypeEnum.dtCAN1851Census,
                 v3DocTypeEnum.dtCAN1861Census,
                 v3DocTypeEnum.dtCAN1871Census,
                 v3DocTypeEnum.dtCAN1881Census,
                 v3DocTypeEnum.dtCAN1891Census,
                 v3DocTypeEnum.dtCAN1901Census,
                 v3DocTypeEnum.dtCAN1871MortCensus,
                 v3DocTypeEnum.dtCAN1921CensusNL,
                 v3DocTypeEnum.dtCAN1935CensusNL,
                 v3DocTypeEnum.dtCAN1911Census,
                 v3DocTypeEnum.dtCAN1921Census,
                 v3DocTypeEnum.dtCAN1906Census, v3DocTypeEnum.dtCAN1916Census,
                 v3DocTypeEnum.dtCAN1945CensusNL
                ' All fifteen ordinary Canadian types share one delete and get pair, although
                ' CensusUpdate splits them across three update queries.
                strDelSQL = PFL_CAN_CENSUS_DELETE
                strGetSQL = PFL_CAN_CENSUS_GET_BY_ID

            Case v3DocTypeEnum.dtCAN1871AgCensus, v3DocTypeEnum.dtCAN1871BldgCensus, v3DocTypeEnum.dtCAN1901BldgCensus, v3DocTypeEnum.dtCAN1871ManCensus, v3DocTypeEnum.dtCAN1871IndustrialCensus, v3DocTypeEnum.dtCAN1861AgCensus
                ' The six _A Canadian types likewise share one delete here, while CensusUpdate
                ' sends three to A1 and three to A2.
                strDelSQL = PFL_CAN_CENSUS_DELETE_A
                strGetSQL = PFL_CAN_CENSUS_GET_BY_ID_A

            Case v3DocTypeEnum.dtUS1790Census, v3DocTypeEnum.dtUS1800Census, v3DocTypeEnum.dtUS1810Census, v3DocTypeEnum.dtUS1820Census, v3DocTypeEnum.dtUS1850Census, v3DocTypeEnum.dtUS1860Census, v3DocTypeEnum.dtUS1860Census
                strDelSQL = PFL_US_CENSUS_DELETE
                strGetSQL = PFL_US_CENSUS_GET_BY_ID

            Case v3DocTypeEnum.dtUS1830Census, v3DocTypeEnum.dtUS1840Census, v3DocTypeEnum.dtAllCensusesHeadOfHousehold
                strDelSQL = PFL_US_CENSUS_DELETE_A
                strGetSQL = PFL_US_CENSUS_GET_BY_ID_A

            Case v3DocTypeEnum.dtUS1850ManCensus,
                 v3DocTypeEnum.dtUS1850MortCensus,
                 v3DocTypeEnum.dtUS1860AgCensus,
                 v3DocTypeEnum.dtUS1870AgCensus,
                 v3DocTypeEnum.dtUS1870Census,
                 v3DocTypeEnum.dtUS1870ManCensus, v3DocTypeEnum.dtUS1870MortCensus, v3DocTypeEnum.dtUS1850AgCensus, v3DocTypeEnum.dtUS1860ManCensus, v3DocTypeEnum.dtUS1860MortCensus
                strDelSQL = PFL_US_CENSUS_DELETE_B
                strGetSQL = PFL_US_CENSUS_GET_BY_ID_B

            Case v3DocTypeEnum.dtUS1880Census,
                 v3DocTypeEnum.dtUS1880MortCensus,
                 v3DocTypeEnum.dtUS1890Census,
                 v3DocTypeEnum.dtUS1900Census,
                 v3DocTypeEnum.dtUS1910Census,
                 v3DocTypeEnum.dtUS1920Census,
                 v3DocTypeEnum.dtUS1930Census,
                 v3DocTypeEnum.dtUS1885Census,
                 v3DocTypeEnum.dtUS1885MortCensus,
                 v3DocTypeEnum.dtUS1940Census,
                 v3DocTypeEnum.dtUS1940Census, v3DocTypeEnum.dtAllCensusesEveryMember
                strDelSQL = PFL_US_CENSUS_DELETE_C
                strGetSQL = PFL_US_CENSUS_GET_BY_ID_C

            Case v3DocTypeEnum.dtUS1880DDDCensus
                strDelSQL = PFL_US_CENSUS_DELETE_D
                strGetSQL = PFL_US_CENSUS_GET_BY_ID_D

            ' One delete covers all four E types. In CensusUpdate, the agriculture types use E1,
            ' while the first manufacturing types use E2 followed by E3.
            Case v3DocTypeEnum.dtUS1880AgCensus, v3DocTypeEnum.dtUS1885AgCensus, v3DocTypeEnum.dtUS1880ManCensus1, v3DocTypeEnum.dtUS1885ManCensus1
                ' The four E types share one delete here, but in CensusUpdate the agriculture
                ' types use E1, while the first manufacturing types use E2 followed by E3.
                strDelSQL = PFL_US_CENSUS_DELETE_E
                strGetSQL = PFL_US_CENSUS_GET_BY_ID_E

            Case v3DocTypeEnum.dtUS1880ManCensus2, v3DocTypeEnum.dtUS1885ManCensus2
                strDelSQL = PFL_US_CENSUS_DELETE_F
                strGetSQL = PFL_US_CENSUS_GET_BY_ID_F

            Case v3DocTypeEnum.dtDirectory, v3DocTypeEnum.dtIrishValuation, v3DocTypeEnum.dtTaxRecord, v3DocTypeEnum.dtIrishTithe, v3DocTypeEnum.dtVotersList, v3DocTypeEnum.dtDirReligious, v3DocTypeEnum.dtDirSchool, v3DocTypeEnum.dtDirPopulation, v3DocTypeEnum.dtDirFarm, v3DocTypeEnum.dtDirBusPopulation, v3DocTypeEnum.dtDirBusFarm, v3DocTypeEnum.dtDirBusFarm
                strDelSQL = PFL_CENSUS_SUBST_DELETE
                strGetSQL = PFL_CENSUS_SUBST_GET_BY_ID

        End Select

        ' The get query runs before the delete so the PersonID can still be read from the stored
        ' row. Tables(0) is indexed directly, so the query must return at least one table.
        Dim dsPerson As DataSet = gclsDAFenvalix.SPExecute(strGetSQL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, colParams)
        ' Only the first row's PersonID is used, converted implicitly to Integer. With no rows,
        ' intPersonID stays -1 and no surname refresh happens.
        If dsPerson.Tables(0).Rows.Count > 0 Then intPersonID = dsPerson.Tables(0).Rows(0).Item("PersonID")

        ' Cleared again so the delete starts without any parameters the get query left on the
        ' shared command.
        gclsDAFenvalix.mcomCommand.Parameters.Clear()
        paramx = New OleDbParameter(FieldNameToParamName("ID"), ID)
        colParams.Add(paramx)
        ' This count is what the method returns. Unlike CensusUpdate, this method has no Try, so
        ' an OleDbException from the lookup, the delete or the refresh reaches the caller
        ' unconverted.
        intAffected = gclsDAFenvalix.SPExecute(strDelSQL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, colParams)
        ' Uses the PersonID captured before the delete ran.
        If intPersonID > -1 Then UpdateAltSurnames(intPersonID)
        CensusUnLink = intAffected

    End Function

    ''' <summary>
    ''' Shortcut that passes the shared gclsDAFenvalix to the three-argument overload.
    ''' </summary>
    Public Function UKCensusGet(ByVal CensusType As Fenvalix.Common.v3DocTypeEnum, ByVal ID As Integer) As UKCensusDetails

        ' The third argument makes the compiler pick the three-argument overload, so this is not a
        ' call to itself. Assigning to the function name returns that overload's result unchanged.
        UKCensusGet = UKCensusGet(CensusType, ID, gclsDAFenvalix)

    End Function



End Class
