Imports Fenvalix.Common
Imports MCommon
Imports System.Data.OleDb


Partial Public Class CBLCensus

    ''' <summary>
    ''' Saves one census record through the update query that belongs to its census type.
    ''' CensusDetail must be the details class the branch expects, or CType throws
    ''' InvalidCastException. Returns the affected row count of the last statement run.
    ''' </summary>
    Public Function CensusUpdate(ByVal DocumentType As v3DocTypeEnum, ByVal CensusDetail As Object) As Integer
        Dim intAffected As Long
        Dim colParams As New ArrayList
        Dim paramx As New OleDbParameter
        Dim strSQL As String = String.Empty
        Dim intPersonID As Integer = -1

        ' The command is shared and reused from call to call. Clearing it first keeps parameters
        ' from an earlier call off this one.
        gclsDAFenvalix.mcomCommand.Parameters.Clear()

        ' These type groups mirror the groups in CensusUnLink. A type that is moved to a different
        ' update query needs its delete and get queries checked there as well.
        Select Case DocumentType

            Case v3DocTypeEnum.cenNewYorkState,
               v3DocTypeEnum.cenNewYorkCity,
               v3DocTypeEnum.cenUnitedStates,
               v3DocTypeEnum.cenMassachusetts,
               v3DocTypeEnum.cenPennsylvania,
               v3DocTypeEnum.cenRhodeIsland,
               v3DocTypeEnum.cenMaine,
               v3DocTypeEnum.cenNewHampshire,
               v3DocTypeEnum.cenNewJersey,
               v3DocTypeEnum.cenWyoming,
               v3DocTypeEnum.cenNewYorkState_1900

                Dim docDetail As DocumentsDetails = CType(CensusDetail, DocumentsDetails)
                gclsDAFenvalix.mcomCommand.Parameters.Clear()
                DocumentsDetailParametersFill(enmActionTypes.atUpdate, docDetail)
                strSQL = PFL_DOCUMENTS_UPDATE
                intPersonID = docDetail.PersonID

            Case v3DocTypeEnum.cenEngEWScotNI,
                 v3DocTypeEnum.cenIreland,
                 v3DocTypeEnum.cenEngland,
                 v3DocTypeEnum.cenSCOTLAND,
                 v3DocTypeEnum.cenWales,
                 v3DocTypeEnum.cenNorthernIreland,
                 v3DocTypeEnum.cenTasmania,
                 v3DocTypeEnum.cenUKMilitary

                Dim ukDetail As UKCensusDetails = CType(CensusDetail, UKCensusDetails)
                gclsDAFenvalix.mcomCommand.Parameters.Clear()
                UKCensusDetailParametersFill(enmActionTypes.atUpdate, ukDetail)
                strSQL = PFL_UK_CENSUS_UPDATE
                intPersonID = ukDetail.PersonID

            Case v3DocTypeEnum.cenFRMetropole,
                 v3DocTypeEnum.cenFRMilitary,
                 v3DocTypeEnum.cenFRIsraelites,
                   v3DocTypeEnum.cenFRMaritime,
                   v3DocTypeEnum.cenFRAlgiers,
                   v3DocTypeEnum.cenFRColsAmerique,
                   v3DocTypeEnum.cenFRTunis,
                   v3DocTypeEnum.cenFRMayotte,
                   v3DocTypeEnum.cenFRMadagascar,
                   v3DocTypeEnum.cenFRIndochinois,
                   v3DocTypeEnum.cenFRAllierPostWWI,
                   v3DocTypeEnum.cenFRAllierPostWWII,
                   v3DocTypeEnum.cenFRColClerksPostWWII,
                   v3DocTypeEnum.cenFRMaritimeCasualties

                Dim frDetail As FRCensusDetails = CType(CensusDetail, FRCensusDetails)
                gclsDAFenvalix.mcomCommand.Parameters.Clear()
                FRCensusDetailParametersFill(enmActionTypes.atUpdate, frDetail)
                strSQL = PFL_FR_CENSUS_UPDATE
                intPersonID = frDetail.PersonID

            Case v3DocTypeEnum.cenFORFrankfurt,
                 v3DocTypeEnum.cenFORHeidelberg,
                 v3DocTypeEnum.cenFORSchillerhohe,
                 v3DocTypeEnum.cenFORWildflecken,
                 v3DocTypeEnum.cenFORRemagen,
                 v3DocTypeEnum.cenFORMunich,
                 v3DocTypeEnum.cenFORMeerbeck

                Dim forDetail As FORCensusDetails = CType(CensusDetail, FORCensusDetails)
                gclsDAFenvalix.mcomCommand.Parameters.Clear()
                FORCensusDetailParametersFill(enmActionTypes.atUpdate, forDetail)
                strSQL = PFL_FOR_CENSUS_UPDATE
                intPersonID = forDetail.PersonID

            Case v3DocTypeEnum.cenCAN1901,
                 v3DocTypeEnum.cenCAN1906,
                 v3DocTypeEnum.cenCAN1911,
                 v3DocTypeEnum.cenCAN1916,
                 v3DocTypeEnum.cenCAN1921,
                 v3DocTypeEnum.cenCAN1926,
                 v3DocTypeEnum.cenCAN1931,
                 v3DocTypeEnum.cenCanadianHomeFarms

                Dim cnDetail As CANCensusDetails = CType(CensusDetail, CANCensusDetails)
                gclsDAFenvalix.mcomCommand.Parameters.Clear()
                CANCensusDetailParametersFill(enmActionTypes.atUpdate, cnDetail)
                strSQL = PFL_CAN_CENSUS_UPDATE_1
                intPersonID = cnDetail.PersonID


            ' These types share CANCensusDetails with the Canadian types but use the _2 fill and
            ' query. CensusUnLink deletes them through PFL_CAN_CENSUS_DELETE, the same query used
            ' for the Canadian types.
            Case v3DocTypeEnum.cenGerOHL,
                 v3DocTypeEnum.cenGerHeuerhof,
                 v3DocTypeEnum.cenGerOredein,
                 v3DocTypeEnum.cenGerV44,
                 v3DocTypeEnum.cenNZ1945
                Dim cnDetail As CANCensusDetails = CType(CensusDetail, CANCensusDetails)
                gclsDAFenvalix.mcomCommand.Parameters.Clear()
                CANCensusDetailParametersFill_2(enmActionTypes.atUpdate, cnDetail)
                strSQL = PFL_CAN_CENSUS_UPDATE_2
                intPersonID = cnDetail.PersonID

            Case v3DocTypeEnum.cenCANMaritimeCasualties
                Dim cnDetail As CANCensusDetails = CType(CensusDetail, CANCensusDetails)
                gclsDAFenvalix.mcomCommand.Parameters.Clear()
                CANCensusDetailParametersFill_3(enmActionTypes.atUpdate, cnDetail)
                strSQL = PFL_CAN_CENSUS_UPDATE_3
                intPersonID = cnDetail.PersonID

            Case v3DocTypeEnum.cenAT, v3DocTypeEnum.cenPlacesofWorship, v3DocTypeEnum.cenVoterRegistration
                Dim cafDetail As CANCensusDetails_A = CType(CensusDetail, CANCensusDetails_A)
                gclsDAFenvalix.mcomCommand.Parameters.Clear()
                CANCensusDetailParametersFill_A1(enmActionTypes.atUpdate, cafDetail)
                strSQL = PFL_CAN_CENSUS_UPDATE_A1
                intPersonID = cafDetail.PersonID

            Case v3DocTypeEnum.cenAudD, v3DocTypeEnum.cenMilitary, v3DocTypeEnum.cenYukon
                Dim cafDetail As CANCensusDetails_A = CType(CensusDetail, CANCensusDetails_A)
                gclsDAFenvalix.mcomCommand.Parameters.Clear()
                CANCensusDetailParametersFill_A2(enmActionTypes.atUpdate, cafDetail)
                strSQL = PFL_CAN_CENSUS_UPDATE_A2
                intPersonID = cafDetail.PersonID

            ' All US groups below take USCensusDetails, USCensusDetails_E or USCensusDetails_F.
            ' Each group has its own fill routine and query, and they must stay paired: _A fill
            ' with UPDATE_A, and so on.
            Case v3DocTypeEnum.cenUS1790, v3DocTypeEnum.cenUS1800, v3DocTypeEnum.cenUS1810, v3DocTypeEnum.cenUS1820, v3DocTypeEnum.cenUS1850, v3DocTypeEnum.cenUS1880, v3DocTypeEnum.cenUSIndex

                Dim usDetail As USCensusDetails = CType(CensusDetail, USCensusDetails)
                gclsDAFenvalix.mcomCommand.Parameters.Clear()
                USCensusDetailParametersFill(enmActionTypes.atUpdate, usDetail)
                strSQL = PFL_US_CENSUS_UPDATE
                intPersonID = usDetail.PersonID

            Case v3DocTypeEnum.cenUS1830, v3DocTypeEnum.cenUS1840
                Dim usDetail As USCensusDetails = CType(CensusDetail, USCensusDetails)
                gclsDAFenvalix.mcomCommand.Parameters.Clear()
                USCensusDetailParametersFill_A(enmActionTypes.atUpdate, usDetail)
                strSQL = PFL_US_CENSUS_UPDATE_A
                intPersonID = usDetail.PersonID

            Case v3DocTypeEnum.cenRevolutionaryWar,
                 v3DocTypeEnum.cenWar1812,
                 v3DocTypeEnum.cenUSMindexusa,
                 v3DocTypeEnum.cenCherokeeRoll,
                 v3DocTypeEnum.cenUS1930,
                 v3DocTypeEnum.cenUS1940
                Dim usDetail As USCensusDetails = CType(CensusDetail, USCensusDetails)
                gclsDAFenvalix.mcomCommand.Parameters.Clear()
                USCensusDetailParametersFill_B(enmActionTypes.atUpdate, usDetail)
                strSQL = PFL_US_CENSUS_UPDATE_B
                intPersonID = usDetail.PersonID

            Case v3DocTypeEnum.cenMississippiSchedules1860,
                 v3DocTypeEnum.cenMississippiSchedules1870,
                 v3DocTypeEnum.cenALSchedules1850,
                 v3DocTypeEnum.cenSouthAmComputed,
                 v3DocTypeEnum.cenUS1791,
                 v3DocTypeEnum.cenUS1792,
                 v3DocTypeEnum.cenUS1793,
                 v3DocTypeEnum.cenPension1828,
                 v3DocTypeEnum.cenUS1838,
                 v3DocTypeEnum.cenUSPrison,
                 v3DocTypeEnum.cenAr1900
                Dim usDetail As USCensusDetails = CType(CensusDetail, USCensusDetails)
                gclsDAFenvalix.mcomCommand.Parameters.Clear()
                USCensusDetailParametersFill_C(enmActionTypes.atUpdate, usDetail)
                strSQL = PFL_US_CENSUS_UPDATE_C
                intPersonID = usDetail.PersonID

            Case v3DocTypeEnum.cenALSchedules1860
                Dim usDetail As USCensusDetails = CType(CensusDetail, USCensusDetails)
                gclsDAFenvalix.mcomCommand.Parameters.Clear()
                USCensusDetailParametersFill_D(enmActionTypes.atUpdate, usDetail)
                strSQL = PFL_US_CENSUS_UPDATE_D
                intPersonID = usDetail.PersonID

            Case v3DocTypeEnum.censtPH, v3DocTypeEnum.cenUSPH
                Dim usDetail As USCensusDetails_E = CType(CensusDetail, USCensusDetails_E)
                gclsDAFenvalix.mcomCommand.Parameters.Clear()
                USCensusDetailParametersFill_E1(enmActionTypes.atUpdate, usDetail)
                strSQL = PFL_US_CENSUS_UPDATE_E1
                intPersonID = usDetail.PersonID

            ' For these two types two statements run. The primary update executes right here,
            ' outside the Try below, so an OleDbException from it is not reported as a duplicate
            ' record. The second update is only filled here and is executed by the shared call
            ' after End Select.
            Case v3DocTypeEnum.cenUS1860, v3DocTypeEnum.cenUS
                With gclsDAFenvalix
                    Dim usDetail As USCensusDetails_E = CType(CensusDetail, USCensusDetails_E)
                    'update primary census data

                    gclsDAFenvalix.mcomCommand.Parameters.Clear()
                    strSQL = PFL_US_CENSUS_UPDATE_E2
                    USCensusDetailParametersFill_E2(enmActionTypes.atUpdate, usDetail)
                    ' This count is overwritten by the second statement, so CensusUpdate returns
                    ' the rows changed by the E3 update only.
                    intAffected = gclsDAFenvalix.SPExecute(strSQL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery)

                    'update pension data
                    gclsDAFenvalix.mcomCommand.Parameters.Clear()
                    strSQL = PFL_US_CENSUS_UPDATE_E3
                    USCensusDetailParametersFill_E3(enmActionTypes.atUpdate, usDetail)
                    intPersonID = usDetail.PersonID
                End With
            ' This case works like the cenUS1860 case above. F1 runs here outside the Try, and the
            ' count that is returned comes from F2.
            Case v3DocTypeEnum.cenNYCMA, v3DocTypeEnum.cenPA
                With gclsDAFenvalix
                    Dim usDetail As USCensusDetails_F = CType(CensusDetail, USCensusDetails_F)
                    'update primary census data

                    gclsDAFenvalix.mcomCommand.Parameters.Clear()
                    strSQL = PFL_US_CENSUS_UPDATE_F1
                    USCensusDetailParametersFill_F1(enmActionTypes.atUpdate, usDetail)
                    intAffected = gclsDAFenvalix.SPExecute(strSQL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery)

                    'update pension data
                    gclsDAFenvalix.mcomCommand.Parameters.Clear()
                    strSQL = PFL_US_CENSUS_UPDATE_F2
                    USCensusDetailParametersFill_F2(enmActionTypes.atUpdate, usDetail)
                    intPersonID = usDetail.PersonID
                End With

            Case v3DocTypeEnum.cenNewSweden, v3DocTypeEnum.cenNorway, v3DocTypeEnum.cenDenmark, v3DocTypeEnum.cenIceland, v3DocTypeEnum.cenGreenland, v3DocTypeEnum.cenFaroeIslands, v3DocTypeEnum.cenFinland, v3DocTypeEnum.cenISW, v3DocTypeEnum.cenNLDE, v3DocTypeEnum.cenNLNH, v3DocTypeEnum.cenNLGR, v3DocTypeEnum.cenNLDR

                Dim csDetail As CensusSubstDetails = CType(CensusDetail, CensusSubstDetails)
                gclsDAFenvalix.mcomCommand.Parameters.Clear()
                CensusSubstDetailParametersFill(enmActionTypes.atUpdate, csDetail)
                strSQL = PFL_CENSUS_SUBST_UPDATE
                intPersonID = csDetail.PersonID

        End Select

        Try
            intAffected = gclsDAFenvalix.SPExecute(strSQL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery)
            ' -1 means no branch matched, so the surnames are refreshed only for a person a branch
            ' set. The refresh happens only after the update has succeeded.
            If intPersonID <> -1 Then UpdateAltSurnames(intPersonID)
        Catch e As OleDbException
            ' This error code is reported as an existing record. Any other OleDb error is rethrown
            ' with the original as inner exception, while the duplicate message keeps only the
            ' text. UpdateAltSurnames runs inside the same Try, so an OleDbException raised there
            ' is translated the same way.
            If e.ErrorCode = -2147467259 Then
                Throw New Exception("Record already exists!" & vbCrLf & "System: " & e.Message)
            Else
                Throw New Exception(e.Message, e)
            End If
        End Try
        CensusUpdate = intAffected

    End Function

    ''' <summary>
    ''' Deletes one census record by ID and returns the rows deleted. The record's PersonID is read
    ''' before the delete, because it cannot be read afterwards. It is needed to refresh that
    ''' person's alternate surnames.
    ''' </summary>
    Public Function CensusUnLink(ByVal DocumentType As v3DocTypeEnum, ByVal ID As Integer) As Integer
        Dim strDelSQL As String = String.Empty, strGetSQL As String = String.Empty
        Dim intAffected As Long
        Dim colParams As New ArrayList
        Dim paramx As New OleDbParameter

        gclsDAFenvalix.mcomCommand.Parameters.Clear()

        ' When the caller does not know the type, it is read from the stored document with this
        ' ID. That lookup happens before the type picks the queries below.
        If DocumentType = v3DocTypeEnum.None OrElse DocumentType = v3DocTypeEnum.None Then

            DocumentType = New CBLDoc().DocumentGetType(ID, gclsDAFenvalix)

        End If

        Dim intPersonID As Integer = -1


        paramx = New OleDbParameter(FieldNameToParamName("ID"), ID)
        colParams.Add(paramx)

        Select Case DocumentType

            ' cenJefferson and cenMadison are handled only here, since CensusUpdate has no branch
            ' for them. They reuse the US _A and _C delete and get queries.
            Case v3DocTypeEnum.cenJefferson
                strDelSQL = PFL_US_CENSUS_DELETE_A
                strGetSQL = PFL_US_CENSUS_GET_BY_ID_A

            Case v3DocTypeEnum.cenMadison
                strDelSQL = PFL_US_CENSUS_DELETE_C
                strGetSQL = PFL_US_CENSUS_GET_BY_ID_C

            Case v3DocTypeEnum.cenNewYorkState,
               v3DocTypeEnum.cenNewYorkCity,
               v3DocTypeEnum.cenUnitedStates,
               v3DocTypeEnum.cenMassachusetts,
               v3DocTypeEnum.cenPennsylvania,
               v3DocTypeEnum.cenRhodeIsland,
               v3DocTypeEnum.cenMaine,
               v3DocTypeEnum.cenNewJersey,
               v3DocTypeEnum.cenNewHampshire,
               v3DocTypeEnum.cenWyoming,
               v3DocTypeEnum.cenNewYorkState_1900
                strDelSQL = PFL_DOCUMENTS_DELETE
                strGetSQL = PFL_DOCUMENTS_GET_BY_ID

            Case v3DocTypeEnum.cenEngEWScotNI,
                 v3DocTypeEnum.cenIreland,
                 v3DocTypeEnum.cenEngland,
                 v3DocTypeEnum.cenSCOTLAND,
                 v3DocTypeEnum.cenWales,
                 v3DocTypeEnum.cenNorthernIreland,
                 v3DocTypeEnum.cenTasmania,
                 v3DocTypeEnum.cenUKMilitary
                strDelSQL = PFL_UK_CENSUS_DELETE
                strGetSQL = PFL_UK_CENSUS_GET_BY_ID

            Case v3DocTypeEnum.cenFRMetropole,
                 v3DocTypeEnum.cenFRMilitary,
                 v3DocTypeEnum.cenFRIsraelites,
                   v3DocTypeEnum.cenFRMaritime,
                   v3DocTypeEnum.cenFRAlgiers,
                   v3DocTypeEnum.cenFRColsAmerique,
                   v3DocTypeEnum.cenFRTunis,
                   v3DocTypeEnum.cenFRMayotte,
                   v3DocTypeEnum.cenFRMadagascar,
                   v3DocTypeEnum.cenFRIndochinois,
                   v3DocTypeEnum.cenFRAllierPostWWI,
                   v3DocTypeEnum.cenFRAllierPostWWII,
                   v3DocTypeEnum.cenFRColClerksPostWWII,
                   v3DocTypeEnum.cenFRMaritimeCasualties

                strDelSQL = PFL_FR_CENSUS_DELETE
                strGetSQL = PFL_FR_CENSUS_GET_BY_ID

            Case v3DocTypeEnum.cenFORFrankfurt,
                 v3DocTypeEnum.cenFORHeidelberg,
                 v3DocTypeEnum.cenFORSchillerhohe,
                 v3DocTypeEnum.cenFORWildflecken,
                 v3DocTypeEnum.cenFORRemagen,
                 v3DocTypeEnum.cenFORMunich,
                 v3DocTypeEnum.cenFORMeerbeck

                strDelSQL = PFL_FOR_CENSUS_DELETE
                strGetSQL = PFL_FOR_CENSUS_GET_BY_ID

            ' Canadian, German, NZ and Canadian maritime types all share one delete. In
            ' CensusUpdate, however, they are split across three fill routines and update queries.
            Case v3DocTypeEnum.cenCAN1901,
                 v3DocTypeEnum.cenCAN1906,
                 v3DocTypeEnum.cenCAN1911,
                 v3DocTypeEnum.cenCAN1916,
                 v3DocTypeEnum.cenCAN1921,
                 v3DocTypeEnum.cenCAN1926,
                 v3DocTypeEnum.cenCAN1931,
                 v3DocTypeEnum.cenCanadianHomeFarms,
                 v3DocTypeEnum.cenGerOHL,
                 v3DocTypeEnum.cenGerHeuerhof,
                 v3DocTypeEnum.cenGerOredein,
                 v3DocTypeEnum.cenGerV44,
                 v3DocTypeEnum.cenCANMaritimeCasualties,
                 v3DocTypeEnum.cenNZ1945
                strDelSQL = PFL_CAN_CENSUS_DELETE
                strGetSQL = PFL_CAN_CENSUS_GET_BY_ID

            Case v3DocTypeEnum.cenAT, v3DocTypeEnum.cenAudD, v3DocTypeEnum.cenMilitary, v3DocTypeEnum.cenYukon, v3DocTypeEnum.cenPlacesofWorship, v3DocTypeEnum.cenVoterRegistration
                strDelSQL = PFL_CAN_CENSUS_DELETE_A
                strGetSQL = PFL_CAN_CENSUS_GET_BY_ID_A

            Case v3DocTypeEnum.cenUS1790, v3DocTypeEnum.cenUS1800, v3DocTypeEnum.cenUS1810, v3DocTypeEnum.cenUS1820, v3DocTypeEnum.cenUS1850, v3DocTypeEnum.cenUS1880, v3DocTypeEnum.cenUSIndex
                strDelSQL = PFL_US_CENSUS_DELETE
                strGetSQL = PFL_US_CENSUS_GET_BY_ID

            Case v3DocTypeEnum.cenUS1830, v3DocTypeEnum.cenUS1840
                strDelSQL = PFL_US_CENSUS_DELETE_A
                strGetSQL = PFL_US_CENSUS_GET_BY_ID_A

            Case v3DocTypeEnum.cenRevolutionaryWar,
                 v3DocTypeEnum.cenWar1812,
                 v3DocTypeEnum.cenUSMindexusa,
                 v3DocTypeEnum.cenCherokeeRoll,
                 v3DocTypeEnum.cenUS1930,
                 v3DocTypeEnum.cenUS1940
                strDelSQL = PFL_US_CENSUS_DELETE_B
                strGetSQL = PFL_US_CENSUS_GET_BY_ID_B

            Case v3DocTypeEnum.cenMississippiSchedules1860,
                 v3DocTypeEnum.cenMississippiSchedules1870,
                 v3DocTypeEnum.cenALSchedules1850,
                 v3DocTypeEnum.cenSouthAmComputed,
                 v3DocTypeEnum.cenUS1791,
                 v3DocTypeEnum.cenUS1792,
                 v3DocTypeEnum.cenUS1793,
                 v3DocTypeEnum.cenPension1828,
                 v3DocTypeEnum.cenUS1838,
                 v3DocTypeEnum.cenUSPrison,
                 v3DocTypeEnum.cenAr1900
                strDelSQL = PFL_US_CENSUS_DELETE_C
                strGetSQL = PFL_US_CENSUS_GET_BY_ID_C

            Case v3DocTypeEnum.cenALSchedules1860
                strDelSQL = PFL_US_CENSUS_DELETE_D
                strGetSQL = PFL_US_CENSUS_GET_BY_ID_D

            ' One delete covers all four E types. In CensusUpdate, censtPH and cenUSPH use E1,
            ' while cenUS1860 and cenUS use E2 followed by E3.
            Case v3DocTypeEnum.censtPH, v3DocTypeEnum.cenUSPH, v3DocTypeEnum.cenUS1860, v3DocTypeEnum.cenUS
                strDelSQL = PFL_US_CENSUS_DELETE_E
                strGetSQL = PFL_US_CENSUS_GET_BY_ID_E

            Case v3DocTypeEnum.cenNYCMA, v3DocTypeEnum.cenPA
                strDelSQL = PFL_US_CENSUS_DELETE_F
                strGetSQL = PFL_US_CENSUS_GET_BY_ID_F

            Case v3DocTypeEnum.cenNewSweden, v3DocTypeEnum.cenNorway, v3DocTypeEnum.cenDenmark, v3DocTypeEnum.cenIceland, v3DocTypeEnum.cenGreenland, v3DocTypeEnum.cenFaroeIslands, v3DocTypeEnum.cenFinland, v3DocTypeEnum.cenISW, v3DocTypeEnum.cenNLDE, v3DocTypeEnum.cenNLNH, v3DocTypeEnum.cenNLGR, v3DocTypeEnum.cenNLDR
                strDelSQL = PFL_CENSUS_SUBST_DELETE
                strGetSQL = PFL_CENSUS_SUBST_GET_BY_ID

        End Select

        ' The lookup must run before the delete. It uses the ID parameter already added to
        ' colParams.
        Dim dsPerson As DataSet = gclsDAFenvalix.SPExecute(strGetSQL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, colParams)
        ' When no row matches, intPersonID stays -1 and the surname refresh below is skipped.
        If dsPerson.Tables(0).Rows.Count > 0 Then intPersonID = dsPerson.Tables(0).Rows(0).Item("PersonID")

        gclsDAFenvalix.mcomCommand.Parameters.Clear()
        paramx = New OleDbParameter(FieldNameToParamName("ID"), ID)
        colParams.Add(paramx)
        intAffected = gclsDAFenvalix.SPExecute(strDelSQL, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, colParams)
        ' This runs after the delete, using the PersonID read before it, so the refresh happens
        ' once the record is gone.
        If intPersonID > -1 Then UpdateAltSurnames(intPersonID)
        CensusUnLink = intAffected

    End Function

    ''' <summary>
    ''' Shortcut that passes the shared gclsDAFenvalix to the three-argument overload and casts the
    ''' result to UKCensusDetails.
    ''' </summary>
    Public Function UKCensusGet(ByVal CensusType As Fenvalix.Common.v3DocTypeEnum, ByVal ID As Integer) As UKCensusDetails

        UKCensusGet = CType(UKCensusGet(CensusType, ID, gclsDAFenvalix), UKCensusDetails)

    End Function



End Class
