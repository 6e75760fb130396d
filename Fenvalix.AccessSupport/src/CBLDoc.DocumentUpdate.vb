' Builds and runs the parameterised updates for a person-to-document link record, using the one
' OleDb command held by gclsDAFenvalix. DocumentsDetailParametersFill copies the fields of a
' PeopleFileLinkDocument into that command's parameter collection in two groups, because the
' record is saved by two separate queries. DocumentUpdate clears the collection, fills the first
' group and runs the first update query, then clears it again, fills the second group and runs the
' second. Both methods share that single command, so each fill must come after a Clear and be
' executed before the next fill. OleDb binds parameters by position rather than by name, so the
' order of the AddWithValue calls has to match the parameter order of the target query.
Imports System.Data.OleDb

Imports Fenvalix.Common
Imports MCommon

Partial Public Class CBLDoc

    ''' <summary>
    ''' Appends parameters to the shared command and never clears it first, so clearing is the
    ''' caller's job. iTypeDataSaved picks the group: ldtPFLDocuments_All is the large first group
    ''' and ldtPFLDocuments_All_2 is the second; any other value adds no field parameters at all.
    ''' iActiontype decides where the key goes. On atAdd the ID, PersonID and DocumentID lead the
    ''' first group. On atUpdate the ID is appended after whichever group was filled, so it always
    ''' comes last.
    ''' </summary>
    Public Sub DocumentsDetailParametersFill(ByVal iActiontype As enmActionTypes, ByVal iPeopleFileLinkDocument As PeopleFileLinkDocument, ByVal iTypeDataSaved As Integer)
        ' Every parameter added below lands in gclsDAFenvalix's single command, which is shared
        ' state; the values stay there until some caller clears the collection.
        With gclsDAFenvalix.mcomCommand.Parameters
            Select Case iTypeDataSaved

                ' First group. On add it opens with the three key columns, then lists the
                ' document's descriptive fields in a fixed order that the receiving query's
                ' parameter list must mirror.
                Case enmLinkDocumentsType.ldtPFLDocuments_All
                    ' Only inserts pass ID, PersonID and DocumentID up front. The ID goes through
                    ' IIf, so an ID of 0 is sent as DBNull.Value; for example, ID 0 becomes DBNull
                    ' while ID 57 is sent as 57. An update never rewrites PersonID or DocumentID.
                    If iActiontype = enmActionTypes.atAdd Then

                        'FK
                        .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_ID), IIf(iPeopleFileLinkDocument.ID = 0, DBNull.Value, iPeopleFileLinkDocument.ID))
                        .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_PERSONID), iPeopleFileLinkDocument.PersonID)
                        .AddWithValue(FieldNameToParamName("DocumentID"), iPeopleFileLinkDocument.DocumentID)
                    End If

                    ' From here on, add and update send the same parameters. Each value is passed
                    ' as the property holds it, with no mapping from Nothing to DBNull, so
                    ' AddWithValue infers each parameter's type from the runtime value it
                    ' receives.
                    .AddWithValue(FieldNameToParamName("DocumentTypeID"), iPeopleFileLinkDocument.DocumentTypeID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_SPOUSEID), iPeopleFileLinkDocument.SpouseID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_PARENTS_MOTHERID), iPeopleFileLinkDocument.Parents_MotherID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_PARENTSID), iPeopleFileLinkDocument.ParentsID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_OTHERDATE), iPeopleFileLinkDocument.Otherdate)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_OCCUPATIONID), iPeopleFileLinkDocument.OccupationID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_PRIMARY), iPeopleFileLinkDocument.Primary)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_ROLEID), iPeopleFileLinkDocument.RoleID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_PLACEID), iPeopleFileLinkDocument.PlaceID)
                    .AddWithValue(FieldNameToParamName("StateID"), iPeopleFileLinkDocument.StateID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_PARISHID), iPeopleFileLinkDocument.ParishID)
                    .AddWithValue(FieldNameToParamName("CityID"), iPeopleFileLinkDocument.CityID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_TOWNSHIPID), iPeopleFileLinkDocument.TownShipID)
                    .AddWithValue(FieldNameToParamName("CountyID"), iPeopleFileLinkDocument.CountyID)
                    .AddWithValue(FieldNameToParamName("CountryID"), iPeopleFileLinkDocument.CountryID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_STREETNO), iPeopleFileLinkDocument.StreetNo)
                    .AddWithValue(FieldNameToParamName("StreetID"), iPeopleFileLinkDocument.StreetID)
                    .AddWithValue(FieldNameToParamName("Year"), iPeopleFileLinkDocument.Year)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_MONTHID), iPeopleFileLinkDocument.MonthID)
                    .AddWithValue(FieldNameToParamName("Day"), iPeopleFileLinkDocument.Day)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_AGE), iPeopleFileLinkDocument.Age)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_SEX), iPeopleFileLinkDocument.Sex)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_REMARKS), iPeopleFileLinkDocument.Remarks)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_GIVENID), iPeopleFileLinkDocument.GivenID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_SURNAMEID), iPeopleFileLinkDocument.SurnameID)

                    ' Inserting, removing or moving any line in this list shifts every later
                    ' position, so the matching query's parameter order has to change in step.
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_PAGE), iPeopleFileLinkDocument.Page)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_LEGITIMATE), iPeopleFileLinkDocument.Legitimate)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_STILLBORN), iPeopleFileLinkDocument.Stillborn)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_DEAD), iPeopleFileLinkDocument.Dead)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_MINDUSTRY), iPeopleFileLinkDocument.MIndustry)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_OCCUPATION_MOTHERID), iPeopleFileLinkDocument.Occupation_MotherID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_MAGE), iPeopleFileLinkDocument.MAge)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_MCOLOR), iPeopleFileLinkDocument.MColor)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_FCOLOR), iPeopleFileLinkDocument.FColor)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_STATE_MATHERID), iPeopleFileLinkDocument.State_MatherID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_PARISH_MATHERID), iPeopleFileLinkDocument.Parish_MatherID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_COUNTY_MATHERID), iPeopleFileLinkDocument.County_MatherID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_TOWNSHIP_MATHERID), iPeopleFileLinkDocument.TownShip_MatherID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_CITY_MATHERID), iPeopleFileLinkDocument.City_MatherID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_COUNTRY_MATHERID), iPeopleFileLinkDocument.Country_MatherID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_MOTHERSTREETNO), iPeopleFileLinkDocument.MotherStreetNo)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_STREET_MATHERID), iPeopleFileLinkDocument.Street_MatherID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_BIRTHORDER), iPeopleFileLinkDocument.BirthOrder)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_NOBORN), iPeopleFileLinkDocument.Noborn)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_TIME), iPeopleFileLinkDocument.Time)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_INDUSTRY), iPeopleFileLinkDocument.Industry)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_PHYSADD), iPeopleFileLinkDocument.Physadd)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_PHYSICIANID), iPeopleFileLinkDocument.PhysicianID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_INFORMANTADD), iPeopleFileLinkDocument.Informantadd)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_INFORMANTID), iPeopleFileLinkDocument.InformantID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_MBIRTHPLACE), iPeopleFileLinkDocument.MBirthPlace)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_FBIRTHPLACE), iPeopleFileLinkDocument.FBirthPlace)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_LIVING), iPeopleFileLinkDocument.Living)

                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_COLOR), iPeopleFileLinkDocument.Color)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_OCCUPATION_FATHERID), iPeopleFileLinkDocument.Occupation_FatherID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_STATE_FATHERID), iPeopleFileLinkDocument.State_FatherID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_PARISH_FATHERID), iPeopleFileLinkDocument.Parish_FatherID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_CITY_FATHERID), iPeopleFileLinkDocument.City_FatherID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_TOWNSHIP_FATHERID), iPeopleFileLinkDocument.TownShip_FatherID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_COUNTY_FATHERID), iPeopleFileLinkDocument.County_FatherID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_COUNTRY_FATHERID), iPeopleFileLinkDocument.Country_FatherID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_STREET_FATHERID), iPeopleFileLinkDocument.Street_FatherID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_BURIALADDRESS), iPeopleFileLinkDocument.BurialAddress)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_CREMATED), iPeopleFileLinkDocument.Cremated)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_INJURY), iPeopleFileLinkDocument.Injury)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_DURATION), iPeopleFileLinkDocument.Duration)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_CONTRIBUTORY), iPeopleFileLinkDocument.Contributory)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_SSN), iPeopleFileLinkDocument.SSN)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_UADDRESS), iPeopleFileLinkDocument.Uaddress)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_UNDERTAKERID), iPeopleFileLinkDocument.UndertakerID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_BURIALDATE), iPeopleFileLinkDocument.BurialDate)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_BURIALID), iPeopleFileLinkDocument.BurialID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_CAUSE), iPeopleFileLinkDocument.Cause)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_BIRTHPLACE), iPeopleFileLinkDocument.BirthPlace)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_MARITAL), iPeopleFileLinkDocument.Marital)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_BIRTHDATE), iPeopleFileLinkDocument.Birthdate)
                    .AddWithValue(FieldNameToParamName("Description"), iPeopleFileLinkDocument.Description)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_RANGE), iPeopleFileLinkDocument.Range)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_SECTION), iPeopleFileLinkDocument.Section)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_TOWNSHIPNO), iPeopleFileLinkDocument.TownshipNo)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_SIZE), iPeopleFileLinkDocument.Size)
                    .AddWithValue(FieldNameToParamName("Cost"), iPeopleFileLinkDocument.Cost)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_AKA), iPeopleFileLinkDocument.AKA)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_RESIDENCE), iPeopleFileLinkDocument.Residence)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_KINID), iPeopleFileLinkDocument.KinID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_SHIPMENT), iPeopleFileLinkDocument.Shipment)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_GRAVE), iPeopleFileLinkDocument.Grave)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_LOTNO), iPeopleFileLinkDocument.LotNo)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_FUNERAL), iPeopleFileLinkDocument.Funeral)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_BILLADD), iPeopleFileLinkDocument.Billadd)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_BILLPAYERID), iPeopleFileLinkDocument.BillPayerID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_DEATHPLACE), iPeopleFileLinkDocument.DeathPlace)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_DEATHDATE), iPeopleFileLinkDocument.Deathdate)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_RITE), iPeopleFileLinkDocument.Rite)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_MARRIAGENO), iPeopleFileLinkDocument.MarriageNo)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_PETITION), iPeopleFileLinkDocument.Petition)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_CERTIFICATE), iPeopleFileLinkDocument.Certificate)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_NATIONALITY), iPeopleFileLinkDocument.NationalityID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_WEIGHT), iPeopleFileLinkDocument.Weight)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_HEIGHT), iPeopleFileLinkDocument.Height)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_HAIR), iPeopleFileLinkDocument.Hair)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_EYE), iPeopleFileLinkDocument.Eye)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_COMPLEXION), iPeopleFileLinkDocument.Complexion)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_MARKS), iPeopleFileLinkDocument.Marks)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_COURTID), iPeopleFileLinkDocument.CourtID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_COUNTRY_2ID), iPeopleFileLinkDocument.Country_2ID)
                    .AddWithValue(FieldNameToParamName("M"), iPeopleFileLinkDocument.M)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_BAGGAGE), iPeopleFileLinkDocument.Baggage)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_DIED), iPeopleFileLinkDocument.Died)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_LINE), iPeopleFileLinkDocument.Line)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_CABIN), iPeopleFileLinkDocument.Cabin)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_US), iPeopleFileLinkDocument.US)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_CITY_3ID), iPeopleFileLinkDocument.City_3ID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_MARK), iPeopleFileLinkDocument.Mark)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_INCH), iPeopleFileLinkDocument.Inch)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_CRIPPLED), iPeopleFileLinkDocument.Crippled)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_PREVIOUSLYDEPORTED), iPeopleFileLinkDocument.PreviouslyDeported)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_OVERTHROW), iPeopleFileLinkDocument.Overthrow)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_CITIZEN), iPeopleFileLinkDocument.Citizen)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_ANARCHY), iPeopleFileLinkDocument.Anarchy)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_POLY), iPeopleFileLinkDocument.Poly)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_PRISON), iPeopleFileLinkDocument.Prison)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_JOINING), iPeopleFileLinkDocument.Joining)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_CITY_2ID), iPeopleFileLinkDocument.City_2ID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_LANGUAGE), iPeopleFileLinkDocument.Language)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_COMPLEX), iPeopleFileLinkDocument.Complex)
                    ' FH is the last field parameter of the first group; on update the ID is
                    ' appended right after it.
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_FH), iPeopleFileLinkDocument.FH)
                ' Second group, which is sent to the second update query. It carries no key
                ' columns of its own, even on add, so on update its only key is the ID appended
                ' after the Select.
                Case enmLinkDocumentsType.ldtPFLDocuments_All_2
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_FEET), iPeopleFileLinkDocument.Feet)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_PASSAGE), iPeopleFileLinkDocument.Passage)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_WRITE), iPeopleFileLinkDocument.Write)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_READ), iPeopleFileLinkDocument.Read)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_TICKET), iPeopleFileLinkDocument.Ticket)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_MONEY), iPeopleFileLinkDocument.Money)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_TAX), iPeopleFileLinkDocument.Tax)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_HOME), iPeopleFileLinkDocument.Home)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_HEALTH), iPeopleFileLinkDocument.Health)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_LEFT), iPeopleFileLinkDocument.Left)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_DYEAR), iPeopleFileLinkDocument.Dyear)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_MONTH_DIEDID), iPeopleFileLinkDocument.Month_DiedID)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_DDAY), iPeopleFileLinkDocument.Dday)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_ISSUED), iPeopleFileLinkDocument.Issued)
                    .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_BENEFIT), iPeopleFileLinkDocument.Benefit)

                    ' If(Place, "") replaces a Nothing Place with an empty string, so this
                    ' parameter always carries a value; a document with no place sends "" rather
                    ' than Nothing.
                    .AddWithValue(FieldNameToParamName("Place"), If(iPeopleFileLinkDocument.Place, ""))
                    ' The audit fields close the second group, so they are written only when the
                    ' query for this group runs.
                    .AddWithValue(FieldNameToParamName("UpdateDate"), iPeopleFileLinkDocument.UpdateDate)
                    .AddWithValue(FieldNameToParamName("UpdatedBy"), iPeopleFileLinkDocument.UpdatedBy)

            End Select

            ' Appending the ID after either group makes it the final positional parameter of both
            ' update queries, with 0 again mapped to DBNull.Value. IIf evaluates both of its
            ' branches, which has no effect here because neither branch has side effects.
            If iActiontype = enmActionTypes.atUpdate Then
                'FK
                .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_ID), IIf(iPeopleFileLinkDocument.ID = 0, DBNull.Value, iPeopleFileLinkDocument.ID))
            End If
        End With
    End Sub
#Region "02/01/18"

    ''' <summary>
    ''' Saves an edited document link. Only document types 11 through 21 are handled, and all of
    ''' them as a PeopleFileLinkDocument; any other type skips the Select body and returns 0.
    ''' iDocumentDetail is declared ByRef Object but is only read. The return value is the result of
    ''' the second execute only, converted to Integer.
    ''' </summary>
    Public Function DocumentUpdate(ByVal iDocumentType As v3DocTypeEnum, ByRef iDocumentDetail As Object) As Integer
        Dim mcolSelectedIDs As New ArrayList
        Dim mudtOleDbParameter As New OleDbParameter
        Dim mlngResult As Long

        Try
            ' Starts from an empty parameter collection so that nothing left on the shared command
            ' by an earlier call leaks into this one.
            gclsDAFenvalix.mcomCommand.Parameters.Clear()

            Dim strSPName As String
            Select Case iDocumentType

                ' Case 11 To 21 tests the enum's numeric value as a range, so all eleven types
                ' take this same two-query path.
                Case 11 To 21
                    ' CType throws InvalidCastException if the object is not a
                    ' PeopleFileLinkDocument. That is not an OleDbException, so it passes through
                    ' the Catch below unchanged.
                    Dim p As PeopleFileLinkDocument = CType(iDocumentDetail, PeopleFileLinkDocument)

                    ' The fill writes into the shared gclsDAFenvalix command, so the parameters it
                    ' adds are the ones SPExecute sends below, whichever CBLDoc instance makes the
                    ' call.
                    Dim clsBLDoc As New CBLDoc

                    ' Cleared again just before the fill, because the first group plus the
                    ' trailing ID must be the only parameters present when the first query runs.
                    gclsDAFenvalix.mcomCommand.Parameters.Clear()
                    clsBLDoc.DocumentsDetailParametersFill(enmActionTypes.atUpdate, p, enmLinkDocumentsType.ldtPFLDocuments_All)

                    strSPName = "qryPeopleFileLinkDocumentUpdate1"
                    ' Runs as a non-query. Its result is overwritten by the second execute, so the
                    ' function's return value does not reflect this call.
                    mlngResult = gclsDAFenvalix.SPExecute(strSPName, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, Nothing)

                    ' Clearing between the two executes is required. Without it the second query
                    ' would receive the first group's parameters ahead of its own, and every value
                    ' would bind to the wrong position.
                    gclsDAFenvalix.mcomCommand.Parameters.Clear()
                    clsBLDoc.DocumentsDetailParametersFill(enmActionTypes.atUpdate, p, enmLinkDocumentsType.ldtPFLDocuments_All_2)

                    strSPName = "qryPeopleFileLinkDocumentUpdate2"
                    ' After this, mlngResult holds only the second query's result, and that is
                    ' what the function returns. Once both queries have run, alternate surnames
                    ' are refreshed for the person unless PersonID is -1.
                    mlngResult = gclsDAFenvalix.SPExecute(strSPName, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, Nothing)

                    'Update Alt surnames
                    If p.PersonID <> -1 Then UpdateAltSurnames(p.PersonID)


            End Select

        Catch ex As OleDbException
            ' Rethrows as a plain Exception carrying only the OleDb message, so callers receive an
            ' Exception with the same text rather than the OleDbException itself. Exceptions of
            ' other types are not caught here and propagate as they are.
            Throw New Exception(ex.Message)

        End Try

        ' mlngResult is a Long, and CInt throws OverflowException if it falls outside Integer
        ' range. When no case matched, mlngResult is still its default of 0, so the function
        ' returns 0.
        Return CInt(mlngResult)
    End Function

#End Region

End Class
