' Loads one document-detail record by its ID through a stored procedure and copies the returned
' row into a new PeopleFileLinkDocument. The method builds a single ID parameter and runs the
' query through the caller's COLEDBDataAccess. It then reads only the first row of the first
' returned table. Identifier columns go through an IIf test that turns DBNull into 0, and
' text-like columns go through SetToString. The caller owns the data-access object and its shared
' command, which this method clears and then fills for its own call.
Imports System.Data.OleDb

Imports Fenvalix.Common

Partial Public Class CBLDoc
#Region "DOCUMENTS_DETAILS"

    ''' <summary>
    ''' Returns a fully populated document for iDocumentID or throws. It never returns Nothing or a
    ''' half-filled object, because every failure leaves through the Catch block before the Return.
    ''' </summary>
    Public Function DocumentDetailsGet(ByVal iDocumentDetailType As v3DocTypeEnum,
                                  ByVal iDocumentID As Integer,
                                  ByVal daFenvalix As COLEDBDataAccess) As PeopleFileLinkDocument
        Try
            ' SPExecute takes its parameters as an ArrayList. This call adds exactly one entry, so
            ' the stored procedure is expected to take the document ID as its only input.
            Dim colParam As New ArrayList
            ' The command object belongs to daFenvalix and is reused between calls. Clearing it
            ' first keeps parameters left by an earlier call from being sent with this one.
            daFenvalix.mcomCommand.Parameters.Clear()
            ' The parameter name comes from the ID column constant through FieldNameToParamName,
            ' so a change to that column constant also changes the parameter name sent to the
            ' procedure. The value is the boxed Integer iDocumentID, and OleDbParameter infers the
            ' parameter's type from it.
            Dim olePrevID As New OleDbParameter(FieldNameToParamName(PFL_DOCUMENTS_COL_ID), iDocumentID)
            colParam.Add(olePrevID)
            ' enmExecuteQuery makes SPExecute return a DataSet, and the code below reads it by
            ' index and column name. DOCUMENT_DETAIL_SP_GET_BY_ID therefore has to return at least
            ' one table whose first row carries every column named in the assignments that follow.
            Dim ds As DataSet = daFenvalix.SPExecute(DOCUMENT_DETAIL_SP_GET_BY_ID, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, colParam)
            ' The object is created before any column is read. A property that none of the
            ' assignments below sets keeps whatever default PeopleFileLinkDocument gives it.
            Dim iDocument As New PeopleFileLinkDocument

            ' An unknown ID that returns no rows makes Rows(0) throw IndexOutOfRangeException, and
            ' a result with no tables fails at Tables(0). Either error reaches the Catch block. If
            ' the procedure returns several rows, only the first is used and the rest are ignored.
            Dim drw As DataRow = ds.Tables(0).Rows(0)

            ' This is the pattern for every identifier field: a DBNull column becomes 0, and any
            ' other value is kept. For example, a row with ParentsID = 17 gives 17 and a NULL
            ' gives 0, so callers cannot tell a NULL from a stored 0. IIf evaluates both branches,
            ' so the column is always read. A column missing from the result set throws
            ' ArgumentException whether or not it is null. IIf returns Object, so the value is
            ' converted to the property's type on assignment.
            iDocument.ID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_ID)), 0, drw(PFL_DOCUMENTS_COL_ID))
            iDocument.PersonID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_PERSONID)), 0, drw(PFL_DOCUMENTS_COL_PERSONID))
            ' Some columns are looked up by literal name instead of a PFL_DOCUMENTS_COL_ constant.
            ' These strings must match the procedure's output column names, although DataRow name
            ' lookup ignores case when the name is unambiguous.
            iDocument.DocumentID =
                        IIf(IsDBNull(drw("DocumentID")), 0, drw("DocumentID"))
            iDocument.DocumentTypeID =
                        IIf(IsDBNull(drw("DocumentTypeID")), 0, drw("DocumentTypeID"))
            iDocument.SpouseID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_SPOUSEID)), 0, drw(PFL_DOCUMENTS_COL_SPOUSEID))
            iDocument.Parents_MotherID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_PARENTS_MOTHERID)), 0, drw(PFL_DOCUMENTS_COL_PARENTS_MOTHERID))
            iDocument.ParentsID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_PARENTSID)), 0, drw(PFL_DOCUMENTS_COL_PARENTSID))
            ' Text, date-like and flag-like columns go through SetToString instead of the IIf null
            ' test. What such a field holds when the column is NULL is therefore decided by
            ' SetToString, not by this method.
            iDocument.Otherdate =
                        SetToString(drw(PFL_DOCUMENTS_COL_OTHERDATE))
            iDocument.OccupationID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_OCCUPATIONID)), 0, drw(PFL_DOCUMENTS_COL_OCCUPATIONID))
            iDocument.Primary =
                        SetToString(drw(PFL_DOCUMENTS_COL_PRIMARY))
            iDocument.RoleID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_ROLEID)), 0, drw(PFL_DOCUMENTS_COL_ROLEID))
            iDocument.PlaceID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_PLACEID)), 0, drw(PFL_DOCUMENTS_COL_PLACEID))
            ' StateID, CityID, CountyID, CountryID and StreetID are read by literal name, while
            ' ParishID, TownShipID and PlaceID use constants. A rename in the procedure's output
            ' has to be matched in whichever form each line uses.
            iDocument.StateID =
                        IIf(IsDBNull(drw("StateID")), 0, drw("StateID"))
            iDocument.ParishID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_PARISHID)), 0, drw(PFL_DOCUMENTS_COL_PARISHID))
            iDocument.CityID =
                        IIf(IsDBNull(drw("CityID")), 0, drw("CityID"))
            iDocument.TownShipID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_TOWNSHIPID)), 0, drw(PFL_DOCUMENTS_COL_TOWNSHIPID))
            iDocument.CountyID =
                        IIf(IsDBNull(drw("CountyID")), 0, drw("CountyID"))
            iDocument.CountryID =
                        IIf(IsDBNull(drw("CountryID")), 0, drw("CountryID"))
            iDocument.StreetNo =
                        SetToString(drw(PFL_DOCUMENTS_COL_STREETNO))
            iDocument.StreetID =
                        IIf(IsDBNull(drw("StreetID")), 0, drw("StreetID"))
            ' A date is split across three fields here: Year and Day are kept as strings and
            ' MonthID as a numeric identifier. A row with Year "1890", MonthID 3 and Day "12"
            ' keeps that shape, and a NULL month becomes 0 rather than an empty string.
            iDocument.Year =
                        SetToString(drw("Year"))
            iDocument.MonthID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_MONTHID)), 0, drw(PFL_DOCUMENTS_COL_MONTHID))
            iDocument.Day =
                        SetToString(drw("Day"))
            iDocument.Age =
                        SetToString(drw(PFL_DOCUMENTS_COL_AGE))
            iDocument.Sex =
                        SetToString(drw(PFL_DOCUMENTS_COL_SEX))
            iDocument.Remarks =
                        SetToString(drw(PFL_DOCUMENTS_COL_REMARKS))
            iDocument.GivenID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_GIVENID)), 0, drw(PFL_DOCUMENTS_COL_GIVENID))
            iDocument.SurnameID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_SURNAMEID)), 0, drw(PFL_DOCUMENTS_COL_SURNAMEID))
            iDocument.Page =
                        SetToString(drw(PFL_DOCUMENTS_COL_PAGE))
            iDocument.Legitimate =
                        SetToString(drw(PFL_DOCUMENTS_COL_LEGITIMATE))
            iDocument.Stillborn =
                        SetToString(drw(PFL_DOCUMENTS_COL_STILLBORN))
            iDocument.Dead =
                        SetToString(drw(PFL_DOCUMENTS_COL_DEAD))
            iDocument.MIndustry =
                        SetToString(drw(PFL_DOCUMENTS_COL_MINDUSTRY))
            ' The block from here to Street_MatherID reads the *_MatherID place columns. It
            ' follows the same ID-or-0 rule as the main place fields above, while the age, color
            ' and street-number columns among them stay strings.
            iDocument.Occupation_MotherID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_OCCUPATION_MOTHERID)), 0, drw(PFL_DOCUMENTS_COL_OCCUPATION_MOTHERID))
            iDocument.MAge =
                        SetToString(drw(PFL_DOCUMENTS_COL_MAGE))
            iDocument.MColor =
                        SetToString(drw(PFL_DOCUMENTS_COL_MCOLOR))
            iDocument.FColor =
                        SetToString(drw(PFL_DOCUMENTS_COL_FCOLOR))
            iDocument.State_MatherID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_STATE_MATHERID)), 0, drw(PFL_DOCUMENTS_COL_STATE_MATHERID))
            iDocument.Parish_MatherID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_PARISH_MATHERID)), 0, drw(PFL_DOCUMENTS_COL_PARISH_MATHERID))
            iDocument.County_MatherID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_COUNTY_MATHERID)), 0, drw(PFL_DOCUMENTS_COL_COUNTY_MATHERID))
            iDocument.TownShip_MatherID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_TOWNSHIP_MATHERID)), 0, drw(PFL_DOCUMENTS_COL_TOWNSHIP_MATHERID))
            iDocument.City_MatherID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_CITY_MATHERID)), 0, drw(PFL_DOCUMENTS_COL_CITY_MATHERID))
            iDocument.Country_MatherID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_COUNTRY_MATHERID)), 0, drw(PFL_DOCUMENTS_COL_COUNTRY_MATHERID))
            iDocument.MotherStreetNo =
                        SetToString(drw(PFL_DOCUMENTS_COL_MOTHERSTREETNO))
            iDocument.Street_MatherID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_STREET_MATHERID)), 0, drw(PFL_DOCUMENTS_COL_STREET_MATHERID))
            ' BirthOrder, Noborn and Time are stored as strings even though they may hold numbers.
            ' Any arithmetic or comparison on them must parse the text first.
            iDocument.BirthOrder =
                        SetToString(drw(PFL_DOCUMENTS_COL_BIRTHORDER))
            iDocument.Noborn =
                        SetToString(drw(PFL_DOCUMENTS_COL_NOBORN))
            iDocument.Time =
                        SetToString(drw(PFL_DOCUMENTS_COL_TIME))
            iDocument.Industry =
                        SetToString(drw(PFL_DOCUMENTS_COL_INDUSTRY))
            iDocument.Physadd =
                        SetToString(drw(PFL_DOCUMENTS_COL_PHYSADD))
            ' Each name-like reference such as PhysicianID or InformantID is a numeric ID read
            ' with the ID-or-0 rule. Its matching address column, Physadd or Informantadd, is
            ' plain text, so the two are loaded independently and may disagree about being empty.
            iDocument.PhysicianID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_PHYSICIANID)), 0, drw(PFL_DOCUMENTS_COL_PHYSICIANID))
            iDocument.Informantadd =
                        SetToString(drw(PFL_DOCUMENTS_COL_INFORMANTADD))
            iDocument.InformantID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_INFORMANTID)), 0, drw(PFL_DOCUMENTS_COL_INFORMANTID))
            iDocument.MBirthPlace =
                        SetToString(drw(PFL_DOCUMENTS_COL_MBIRTHPLACE))
            iDocument.FBirthPlace =
                        SetToString(drw(PFL_DOCUMENTS_COL_FBIRTHPLACE))
            iDocument.Living =
                        SetToString(drw(PFL_DOCUMENTS_COL_LIVING))
            iDocument.Color =
                        SetToString(drw(PFL_DOCUMENTS_COL_COLOR))
            ' The father-side place block mirrors the *_MatherID block, with one ID-or-0 read per
            ' column. The assignment order differs between the two blocks, but each line reads its
            ' own column by name, so order has no effect on the result.
            iDocument.Occupation_FatherID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_OCCUPATION_FATHERID)), 0, drw(PFL_DOCUMENTS_COL_OCCUPATION_FATHERID))
            iDocument.State_FatherID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_STATE_FATHERID)), 0, drw(PFL_DOCUMENTS_COL_STATE_FATHERID))
            iDocument.Parish_FatherID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_PARISH_FATHERID)), 0, drw(PFL_DOCUMENTS_COL_PARISH_FATHERID))
            iDocument.City_FatherID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_CITY_FATHERID)), 0, drw(PFL_DOCUMENTS_COL_CITY_FATHERID))
            iDocument.TownShip_FatherID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_TOWNSHIP_FATHERID)), 0, drw(PFL_DOCUMENTS_COL_TOWNSHIP_FATHERID))
            iDocument.County_FatherID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_COUNTY_FATHERID)), 0, drw(PFL_DOCUMENTS_COL_COUNTY_FATHERID))
            iDocument.Country_FatherID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_COUNTRY_FATHERID)), 0, drw(PFL_DOCUMENTS_COL_COUNTRY_FATHERID))
            iDocument.Street_FatherID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_STREET_FATHERID)), 0, drw(PFL_DOCUMENTS_COL_STREET_FATHERID))
            iDocument.BurialAddress =
                        SetToString(drw(PFL_DOCUMENTS_COL_BURIALADDRESS))
            iDocument.Cremated =
                        SetToString(drw(PFL_DOCUMENTS_COL_CREMATED))
            iDocument.Injury =
                        SetToString(drw(PFL_DOCUMENTS_COL_INJURY))
            iDocument.Duration =
                        SetToString(drw(PFL_DOCUMENTS_COL_DURATION))
            iDocument.Contributory =
                        SetToString(drw(PFL_DOCUMENTS_COL_CONTRIBUTORY))
            iDocument.SSN =
                        SetToString(drw(PFL_DOCUMENTS_COL_SSN))
            iDocument.Uaddress =
                        SetToString(drw(PFL_DOCUMENTS_COL_UADDRESS))
            ' UndertakerID, BurialID, KinID and BillPayerID in this part of the record are IDs and
            ' become 0 when NULL. BurialDate, BurialAddress and the other burial columns are text.
            iDocument.UndertakerID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_UNDERTAKERID)), 0, drw(PFL_DOCUMENTS_COL_UNDERTAKERID))
            iDocument.BurialDate =
                        SetToString(drw(PFL_DOCUMENTS_COL_BURIALDATE))
            iDocument.BurialID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_BURIALID)), 0, drw(PFL_DOCUMENTS_COL_BURIALID))
            iDocument.Cause =
                        SetToString(drw(PFL_DOCUMENTS_COL_CAUSE))
            iDocument.BirthPlace =
                        SetToString(drw(PFL_DOCUMENTS_COL_BIRTHPLACE))
            iDocument.Marital =
                        SetToString(drw(PFL_DOCUMENTS_COL_MARITAL))
            iDocument.Birthdate =
                        SetToString(drw(PFL_DOCUMENTS_COL_BIRTHDATE))
            ' Description is read by literal name like the columns further up, so the procedure
            ' has to return a column with exactly this name, up to case.
            iDocument.Description =
                        SetToString(drw("Description"))
            iDocument.Range =
                        SetToString(drw(PFL_DOCUMENTS_COL_RANGE))
            iDocument.Section =
                        SetToString(drw(PFL_DOCUMENTS_COL_SECTION))
            iDocument.TownshipNo =
                        SetToString(drw(PFL_DOCUMENTS_COL_TOWNSHIPNO))
            iDocument.Size =
                        SetToString(drw(PFL_DOCUMENTS_COL_SIZE))
            iDocument.Cost =
                        SetToString(drw("Cost"))
            iDocument.AKA =
                        SetToString(drw(PFL_DOCUMENTS_COL_AKA))
            iDocument.Residence =
                        SetToString(drw(PFL_DOCUMENTS_COL_RESIDENCE))
            iDocument.KinID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_KINID)), 0, drw(PFL_DOCUMENTS_COL_KINID))
            iDocument.Shipment =
                        SetToString(drw(PFL_DOCUMENTS_COL_SHIPMENT))
            iDocument.Grave =
                        SetToString(drw(PFL_DOCUMENTS_COL_GRAVE))
            iDocument.LotNo =
                        SetToString(drw(PFL_DOCUMENTS_COL_LOTNO))
            iDocument.Funeral =
                        SetToString(drw(PFL_DOCUMENTS_COL_FUNERAL))
            iDocument.Billadd =
                        SetToString(drw(PFL_DOCUMENTS_COL_BILLADD))
            iDocument.BillPayerID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_BILLPAYERID)), 0, drw(PFL_DOCUMENTS_COL_BILLPAYERID))
            iDocument.DeathPlace =
                        SetToString(drw(PFL_DOCUMENTS_COL_DEATHPLACE))
            iDocument.Deathdate =
                        SetToString(drw(PFL_DOCUMENTS_COL_DEATHDATE))
            iDocument.Rite =
                        SetToString(drw(PFL_DOCUMENTS_COL_RITE))
            iDocument.MarriageNo =
                        SetToString(drw(PFL_DOCUMENTS_COL_MARRIAGENO))
            iDocument.Petition =
                        SetToString(drw(PFL_DOCUMENTS_COL_PETITION))
            iDocument.Certificate =
                        SetToString(drw(PFL_DOCUMENTS_COL_CERTIFICATE))
            ' The property is NationalityID but the column constant is
            ' PFL_DOCUMENTS_COL_NATIONALITY. Renaming either side means checking this line by
            ' hand, since the names do not line up.
            iDocument.NationalityID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_NATIONALITY)), 0, drw(PFL_DOCUMENTS_COL_NATIONALITY))
            iDocument.Weight =
                        SetToString(drw(PFL_DOCUMENTS_COL_WEIGHT))
            iDocument.Height =
                        SetToString(drw(PFL_DOCUMENTS_COL_HEIGHT))
            iDocument.Hair =
                        SetToString(drw(PFL_DOCUMENTS_COL_HAIR))
            iDocument.Eye =
                        SetToString(drw(PFL_DOCUMENTS_COL_EYE))
            iDocument.Complexion =
                        SetToString(drw(PFL_DOCUMENTS_COL_COMPLEXION))
            iDocument.Marks =
                        SetToString(drw(PFL_DOCUMENTS_COL_MARKS))
            iDocument.CourtID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_COURTID)), 0, drw(PFL_DOCUMENTS_COL_COURTID))
            ' Country_2ID, City_3ID and City_2ID are separate columns, each read on its own with
            ' the ID-or-0 rule. A NULL in one does not affect the others.
            iDocument.Country_2ID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_COUNTRY_2ID)), 0, drw(PFL_DOCUMENTS_COL_COUNTRY_2ID))
            ' M is read by the literal column name "M", and its value goes through SetToString
            ' like the other text fields.
            iDocument.M =
                        SetToString(drw("M"))
            iDocument.Baggage =
                        SetToString(drw(PFL_DOCUMENTS_COL_BAGGAGE))
            iDocument.Died =
                        SetToString(drw(PFL_DOCUMENTS_COL_DIED))
            iDocument.Line =
                        SetToString(drw(PFL_DOCUMENTS_COL_LINE))
            iDocument.Cabin =
                        SetToString(drw(PFL_DOCUMENTS_COL_CABIN))
            iDocument.US =
                        SetToString(drw(PFL_DOCUMENTS_COL_US))
            iDocument.City_3ID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_CITY_3ID)), 0, drw(PFL_DOCUMENTS_COL_CITY_3ID))
            iDocument.Mark =
                        SetToString(drw(PFL_DOCUMENTS_COL_MARK))
            iDocument.Inch =
                        SetToString(drw(PFL_DOCUMENTS_COL_INCH))
            iDocument.Crippled =
                        SetToString(drw(PFL_DOCUMENTS_COL_CRIPPLED))
            iDocument.PreviouslyDeported =
                        SetToString(drw(PFL_DOCUMENTS_COL_PREVIOUSLYDEPORTED))
            iDocument.Overthrow =
                        SetToString(drw(PFL_DOCUMENTS_COL_OVERTHROW))
            iDocument.Citizen =
                        SetToString(drw(PFL_DOCUMENTS_COL_CITIZEN))
            iDocument.Anarchy =
                        SetToString(drw(PFL_DOCUMENTS_COL_ANARCHY))
            iDocument.Poly =
                        SetToString(drw(PFL_DOCUMENTS_COL_POLY))
            iDocument.Prison =
                        SetToString(drw(PFL_DOCUMENTS_COL_PRISON))
            iDocument.Joining =
                        SetToString(drw(PFL_DOCUMENTS_COL_JOINING))
            iDocument.City_2ID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_CITY_2ID)), 0, drw(PFL_DOCUMENTS_COL_CITY_2ID))
            iDocument.Language =
                        SetToString(drw(PFL_DOCUMENTS_COL_LANGUAGE))
            iDocument.Complex =
                        SetToString(drw(PFL_DOCUMENTS_COL_COMPLEX))
            iDocument.FH =
                        SetToString(drw(PFL_DOCUMENTS_COL_FH))
            iDocument.Feet =
                        SetToString(drw(PFL_DOCUMENTS_COL_FEET))
            iDocument.Passage =
                        SetToString(drw(PFL_DOCUMENTS_COL_PASSAGE))
            ' Write and Read are document properties filled from their own columns. They are
            ' assigned like the other text fields and do no input or output here.
            iDocument.Write =
                        SetToString(drw(PFL_DOCUMENTS_COL_WRITE))
            iDocument.Read =
                        SetToString(drw(PFL_DOCUMENTS_COL_READ))
            iDocument.Ticket =
                        SetToString(drw(PFL_DOCUMENTS_COL_TICKET))
            iDocument.Money =
                        SetToString(drw(PFL_DOCUMENTS_COL_MONEY))
            iDocument.Tax =
                        SetToString(drw(PFL_DOCUMENTS_COL_TAX))
            iDocument.Home =
                        SetToString(drw(PFL_DOCUMENTS_COL_HOME))
            iDocument.Health =
                        SetToString(drw(PFL_DOCUMENTS_COL_HEALTH))
            iDocument.Left =
                        SetToString(drw(PFL_DOCUMENTS_COL_LEFT))
            ' Dyear, Month_DiedID and Dday repeat the Year/MonthID/Day split. The year and day are
            ' strings, while the month is an ID that becomes 0 when NULL.
            iDocument.Dyear =
                        SetToString(drw(PFL_DOCUMENTS_COL_DYEAR))
            iDocument.Month_DiedID =
                        IIf(IsDBNull(drw(PFL_DOCUMENTS_COL_MONTH_DIEDID)), 0, drw(PFL_DOCUMENTS_COL_MONTH_DIEDID))
            iDocument.Dday =
                        SetToString(drw(PFL_DOCUMENTS_COL_DDAY))
            iDocument.Issued =
                        SetToString(drw(PFL_DOCUMENTS_COL_ISSUED))
            iDocument.Benefit =
                        SetToString(drw(PFL_DOCUMENTS_COL_BENEFIT))
            ' UpdatedBy and Place are the last two literal-name lookups, and both go through
            ' SetToString. Their column names must appear in the procedure's output like every
            ' other column read above.
            iDocument.UpdatedBy =
                        SetToString(drw("UpdatedBy"))
            iDocument.Place =
                        SetToString(drw("Place"))

            ' The object is returned only after every assignment has succeeded. One missing column
            ' or failed conversion anywhere above sends control to the Catch block instead.
            Return iDocument
        Catch ex As Exception
            ' Every failure, whether from the query, an empty result, a missing column or a
            ' conversion, reaches the caller as an exception. The method itself does no logging
            ' and returns no fallback value.
            Throw ex
        End Try
    End Function

#End Region
End Class
