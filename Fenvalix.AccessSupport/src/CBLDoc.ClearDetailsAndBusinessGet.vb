' Resets a people-file-link document record to empty values, and loads a business document's
' details from the database through a stored procedure. ClearDocumentDetails works on the caller's
' record in place, setting keys to 0, text to empty strings and flags to False. The two-argument
' DocumentBusinessDetailsGet supplies the shared data-access object from MCommon and passes the
' call on to the three-argument version. That version clears the object's command parameters, runs
' the lookup by document ID and copies the first returned row into a BusinessDocumentDetail.
' Column names come partly from PFL_ constants and partly from literal strings, and all of them
' must exist in that result.
Imports Fenvalix.Common

Partial Public Class CBLDoc

#Region "Constant clases to tables and class names"
    ' People file links table
    ' Get constants

#End Region

    ''' <summary>
    ''' The record is passed ByRef and each field is assigned directly, so the caller's own variable
    ''' holds the cleared values afterwards. Keys become 0, free text such as dates, ages and prices
    ''' becomes an empty string, and yes/no flags become False. A field later added to
    ''' PeopleFileLinkDocument keeps its old value unless a line is added for it here.
    ''' </summary>
    Public Sub ClearDocumentDetails(ByRef DDetail As PeopleFileLinkDocument)
        DDetail.ID = 0
        DDetail.PersonID = 0
        DDetail.DocumentID = 0
        DDetail.DocumentTypeID = 0
        DDetail.SpouseID = 0
        DDetail.Parents_MotherID = 0
        DDetail.ParentsID = 0
        DDetail.Otherdate = ""
        DDetail.OccupationID = 0
        DDetail.Primary = False
        DDetail.RoleID = 0
        DDetail.PlaceID = 0
        DDetail.StateID = 0
        DDetail.ParishID = 0
        DDetail.CityID = 0
        DDetail.TownShipID = 0
        DDetail.CountyID = 0
        DDetail.CountryID = 0
        DDetail.StreetNo = ""
        DDetail.StreetID = 0
        ' Year, Day and Age are text, so they are emptied rather than zeroed, while MonthID is a
        ' key and is set to 0.
        DDetail.Year = ""
        DDetail.MonthID = 0
        DDetail.Day = ""
        DDetail.Age = ""
        DDetail.Sex = ""
        DDetail.Remarks = ""
        DDetail.GivenID = 0
        DDetail.SurnameID = 0
        DDetail.Surname = ""
        DDetail.GivenName = ""
        DDetail.Page = ""
        DDetail.Legitimate = False
        DDetail.Stillborn = ""
        DDetail.Dead = ""
        DDetail.MIndustry = ""
        ' Mother-related keys are spelled with _MatherID or _MotherID and father-related ones with
        ' _FatherID; these names must be used exactly as declared on the type.
        DDetail.Occupation_MotherID = 0
        DDetail.MAge = ""
        DDetail.MColor = ""
        DDetail.FColor = ""
        DDetail.State_MatherID = 0
        DDetail.Parish_MatherID = 0
        DDetail.County_MatherID = 0
        DDetail.TownShip_MatherID = 0
        DDetail.City_MatherID = 0
        DDetail.Country_MatherID = 0
        DDetail.MotherStreetNo = ""
        DDetail.Street_MatherID = 0
        DDetail.BirthOrder = ""
        DDetail.Noborn = ""
        DDetail.Time = ""
        DDetail.Industry = ""
        DDetail.Physadd = ""
        DDetail.PhysicianID = 0
        DDetail.Informantadd = ""
        DDetail.InformantID = 0
        DDetail.MBirthPlace = ""
        DDetail.FBirthPlace = ""
        DDetail.Living = ""
        DDetail.Color = ""
        DDetail.Occupation_FatherID = 0
        DDetail.State_FatherID = 0
        DDetail.Parish_FatherID = 0
        DDetail.City_FatherID = 0
        DDetail.TownShip_FatherID = 0
        DDetail.County_FatherID = 0
        DDetail.Country_FatherID = 0
        DDetail.Street_FatherID = 0
        DDetail.BurialAddress = ""
        DDetail.Cremated = False
        DDetail.Injury = ""
        DDetail.Duration = ""
        DDetail.Contributory = ""
        DDetail.SSN = ""
        DDetail.Uaddress = ""
        DDetail.UndertakerID = 0
        DDetail.BurialDate = ""
        DDetail.BurialID = 0
        DDetail.Cause = ""
        DDetail.BirthPlace = ""
        DDetail.Marital = ""
        DDetail.Birthdate = ""
        DDetail.Description = ""
        DDetail.Range = ""
        DDetail.Section = ""
        DDetail.TownshipNo = ""
        DDetail.Size = ""
        DDetail.Cost = ""
        DDetail.AKA = ""
        DDetail.Residence = ""
        DDetail.KinID = 0
        DDetail.Shipment = False
        DDetail.Grave = ""
        DDetail.LotNo = ""
        DDetail.Funeral = ""
        DDetail.Billadd = ""
        DDetail.BillPayerID = 0
        DDetail.DeathPlace = ""
        DDetail.Deathdate = ""
        DDetail.Rite = ""
        DDetail.MarriageNo = ""
        DDetail.Petition = ""
        DDetail.Certificate = ""
        DDetail.NationalityID = 0
        DDetail.Weight = ""
        DDetail.Height = ""
        DDetail.Hair = ""
        DDetail.Eye = ""
        DDetail.Complexion = ""
        DDetail.Marks = ""
        DDetail.CourtID = 0
        DDetail.Country_2ID = 0
        DDetail.M = ""
        DDetail.Baggage = ""
        DDetail.Died = ""
        DDetail.Line = ""
        DDetail.Cabin = ""
        DDetail.US = False
        DDetail.City_3ID = 0
        DDetail.Mark = ""
        DDetail.Inch = ""
        DDetail.Crippled = ""
        ' Each flag in this group is reset to False, the same as the other boolean fields.
        DDetail.PreviouslyDeported = False
        DDetail.Overthrow = False
        DDetail.Citizen = False
        DDetail.Anarchy = False
        DDetail.Poly = False
        DDetail.Prison = False
        DDetail.Joining = ""
        DDetail.City_2ID = 0
        DDetail.Language = ""
        DDetail.Complex = ""
        DDetail.FH = False
        DDetail.Feet = ""
        DDetail.Passage = ""
        DDetail.Write = False
        DDetail.Read = False
        DDetail.Ticket = False
        DDetail.Money = ""
        DDetail.Tax = ""
        DDetail.Home = False
        DDetail.Health = ""
        DDetail.Left = ""
        DDetail.Dyear = ""
        DDetail.Month_DiedID = 0
        DDetail.Dday = ""
        DDetail.Issued = ""
        DDetail.Benefit = ""
        DDetail.Place = ""
        DDetail.AptSuite = ""
        ' The property-transaction fields at the end are text, so prices and dates read back as
        ' empty strings after a reset.
        DDetail.O_R = ""
        DDetail.DatePurchased = ""
        DDetail.PurchasedInstr = ""
        DDetail.PurchasePrice = ""
        DDetail.PurchasedFrom = ""
        DDetail.DateSold = ""
        DDetail.SalePrice = ""
        DDetail.SoldTo = ""
        DDetail.Improvments = ""
    End Sub

    ''' <summary>
    ''' This overload uses the shared MCommon.gclsDAFenvalix data-access object, so every caller of
    ''' it shares that object's command and parameter state.
    ''' </summary>
    Public Function DocumentBusinessDetailsGet(ByVal iDocumentDetailType As v3DocTypeEnum, ByVal iDocumentID As Integer) As BusinessDocumentDetail
        Return DocumentBusinessDetailsGet(iDocumentDetailType, iDocumentID, MCommon.gclsDAFenvalix)
    End Function

    ''' <summary>
    ''' The result is filled from row 0 of table 0 of the stored procedure's result. If no row comes
    ''' back, Rows(0) throws, and the Catch passes that exception on to the caller.
    ''' </summary>
    Public Function DocumentBusinessDetailsGet(ByVal iDocumentDetailType As v3DocTypeEnum, ByVal iDocumentID As Integer, ByVal daFenvalix As COLEDBDataAccess) As BusinessDocumentDetail
        Try
            Dim dsData As DataSet
            Dim arParameters As ArrayList = New ArrayList
            Dim Param As OleDb.OleDbParameter
            Dim DocDetail As BusinessDocumentDetail
            ' daFenvalix.mcomCommand may still hold parameters from an earlier call on the same
            ' instance, so they are cleared before this lookup builds its own single DocumentID
            ' parameter.
            daFenvalix.mcomCommand.Parameters.Clear()

            ' The parameter name is derived from the column name by MCommon.FieldNameToParamName
            ' rather than written out, so it must match the name PFL_BUSINESS_GET_BY_ID expects.
            Param = New OleDb.OleDbParameter(MCommon.FieldNameToParamName("DocumentID"), iDocumentID)
            arParameters.Add(Param)

            ' In enmExecuteQuery mode a DataSet is returned; only its first table and first row
            ' are read below, so any extra rows are ignored.
            dsData = daFenvalix.SPExecute(PFL_BUSINESS_GET_BY_ID, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, arParameters)

            'Document - Case Level type Fields
            DocDetail.AKA = MCommon.SetToString(dsData.Tables(0).Rows(0)(PFL_DOCUMENTS_COL_AKA))
            DocDetail.Industry = MCommon.SetToString(dsData.Tables(0).Rows(0)(PFL_DOCUMENTS_COL_INDUSTRY))
            DocDetail.Range = MCommon.SetToString(dsData.Tables(0).Rows(0)(PFL_DOCUMENTS_COL_RANGE))
            DocDetail.Section = MCommon.SetToString(dsData.Tables(0).Rows(0)(PFL_DOCUMENTS_COL_SECTION))
            DocDetail.TownshipNo = MCommon.SetToString(dsData.Tables(0).Rows(0)(PFL_DOCUMENTS_COL_TOWNSHIPNO))
            DocDetail.Size = MCommon.SetToString(dsData.Tables(0).Rows(0)(PFL_DOCUMENTS_COL_SIZE))
            ' Prefixing 0 by string concatenation turns a stored 42 into "042", which becomes 42
            ' again when it is converted to a numeric field. A null column contributes nothing to
            ' the text and yields "0", so a missing key becomes 0 instead of raising a conversion
            ' error.
            DocDetail.RoleID = 0 & dsData.Tables(0).Rows(0)(PFL_DOCUMENTS_COL_ROLEID)
            DocDetail.PlaceID = 0 & dsData.Tables(0).Rows(0)(PFL_DOCUMENTS_COL_PLACEID)
            DocDetail.StateID = 0 & dsData.Tables(0).Rows(0)("StateID")
            DocDetail.ParishID = 0 & dsData.Tables(0).Rows(0)(PFL_DOCUMENTS_COL_PARISHID)
            DocDetail.CityID = 0 & dsData.Tables(0).Rows(0)("CityID")
            ' TwspID is filled from the township key column; its name differs from TownShipID on
            ' PeopleFileLinkDocument, so any code that copies between the two types must pair
            ' these fields by hand.
            DocDetail.TwspID = 0 & dsData.Tables(0).Rows(0)(PFL_DOCUMENTS_COL_TOWNSHIPID)
            DocDetail.CountyID = 0 & dsData.Tables(0).Rows(0)("CountyID")
            DocDetail.CountryID = 0 & dsData.Tables(0).Rows(0)("CountryID")
            ' Street holds the street-number text from the PFL_DOCUMENTS_COL_STREETNO2 column,
            ' while StreetID below holds the street key.
            DocDetail.Street = MCommon.SetToString(dsData.Tables(0).Rows(0)(PFL_DOCUMENTS_COL_STREETNO2))
            DocDetail.StreetID = 0 & dsData.Tables(0).Rows(0)("StreetID")
            DocDetail.Year = MCommon.SetToString(dsData.Tables(0).Rows(0)("Year"))
            DocDetail.MonthID = 0 & dsData.Tables(0).Rows(0)(PFL_DOCUMENTS_COL_MONTHID)
            DocDetail.Day = MCommon.SetToString(dsData.Tables(0).Rows(0)("Day"))
            DocDetail.Cost = MCommon.SetToString(dsData.Tables(0).Rows(0)("Cost"))
            DocDetail.Remarks = MCommon.SetToString(dsData.Tables(0).Rows(0)(PFL_DOCUMENTS_COL_REMARKS))
            ' Remarks, Page and Description are guaranteed to be an empty string rather than
            ' Nothing, whatever SetToString returns for a null column.
            If DocDetail.Remarks Is Nothing Then
                DocDetail.Remarks = ""
            End If
            DocDetail.Page = MCommon.SetToString(dsData.Tables(0).Rows(0)(PFL_DOCUMENTS_COL_PAGE))
            If DocDetail.Page Is Nothing Then
                DocDetail.Page = ""
            End If
            DocDetail.Description = MCommon.SetToString(dsData.Tables(0).Rows(0)("Description"))
            If DocDetail.Description Is Nothing Then
                DocDetail.Description = ""
            End If
            ' ID is read through SetToString and converted to ID's type on assignment, unlike the
            ' keys that use the 0 prefix. A null ID therefore follows SetToString's behaviour
            ' instead of becoming 0.
            DocDetail.ID = MCommon.SetToString(dsData.Tables(0).Rows(0)(PFL_DOCUMENTS_COL_ID))
            DocDetail.LotNo = MCommon.SetToString(dsData.Tables(0).Rows(0)(PFL_DOCUMENTS_COL_LOTNO))
            DocDetail.BlockNo = MCommon.SetToString(dsData.Tables(0).Rows(0)("BlockNo"))
            DocDetail.LotSize = MCommon.SetToString(dsData.Tables(0).Rows(0)("LotSize"))
            DocDetail.RangeNo = MCommon.SetToString(dsData.Tables(0).Rows(0)("RangeNo"))
            DocDetail.SectionNo = MCommon.SetToString(dsData.Tables(0).Rows(0)("SectionNo"))
            ' The property and tax amounts are copied as text with no arithmetic; TaxTotal is
            ' taken as stored, not summed from the other tax fields.
            DocDetail.PropRealCash = MCommon.SetToString(dsData.Tables(0).Rows(0)("PropRealCash"))
            DocDetail.PropPersCash = MCommon.SetToString(dsData.Tables(0).Rows(0)("PropPersCash"))
            DocDetail.PropReal = MCommon.SetToString(dsData.Tables(0).Rows(0)("PropReal"))
            DocDetail.PropPers = MCommon.SetToString(dsData.Tables(0).Rows(0)("PropPers"))
            DocDetail.TaxGen = MCommon.SetToString(dsData.Tables(0).Rows(0)("TaxGen"))
            DocDetail.TaxHigh = MCommon.SetToString(dsData.Tables(0).Rows(0)("TaxHigh"))
            DocDetail.TaxElec = MCommon.SetToString(dsData.Tables(0).Rows(0)("TaxElec"))
            DocDetail.TaxOther1 = MCommon.SetToString(dsData.Tables(0).Rows(0)("TaxOther1"))
            DocDetail.TaxOther2 = MCommon.SetToString(dsData.Tables(0).Rows(0)("TaxOther2"))
            DocDetail.TaxOther3 = MCommon.SetToString(dsData.Tables(0).Rows(0)("TaxOther3"))
            DocDetail.TaxTotal = MCommon.SetToString(dsData.Tables(0).Rows(0)("TaxTotal"))
            DocDetail.UpdatedBy = MCommon.SetToString(dsData.Tables(0).Rows(0)("UpdatedBy"))
            DocDetail.SurnameID = 0 & dsData.Tables(0).Rows(0)(PFL_DOCUMENTS_COL_SURNAMEID)
            DocDetail.GivenID = 0 & dsData.Tables(0).Rows(0)(PFL_DOCUMENTS_COL_GIVENID)

            DocDetail.LineNo = MCommon.SetToString(dsData.Tables(0).Rows(0)("LineNo"))

            ' These property-transaction columns have the same names as the last fields that
            ' ClearDocumentDetails empties, so a new transaction column needs handling in both
            ' methods.
            DocDetail.AptSuite = MCommon.SetToString(dsData.Tables(0).Rows(0)("AptSuite"))
            DocDetail.O_R = MCommon.SetToString(dsData.Tables(0).Rows(0)("O_R"))
            DocDetail.DatePurchased = MCommon.SetToString(dsData.Tables(0).Rows(0)("DatePurchased"))
            DocDetail.PurchasedInstr = MCommon.SetToString(dsData.Tables(0).Rows(0)("PurchasedInstr"))
            DocDetail.PurchasePrice = MCommon.SetToString(dsData.Tables(0).Rows(0)("PurchasePrice"))
            DocDetail.PurchasedFrom = MCommon.SetToString(dsData.Tables(0).Rows(0)("PurchasedFrom"))
            DocDetail.DateSold = MCommon.SetToString(dsData.Tables(0).Rows(0)("DateSold"))
            DocDetail.SalePrice = MCommon.SetToString(dsData.Tables(0).Rows(0)("SalePrice"))
            DocDetail.SoldTo = MCommon.SetToString(dsData.Tables(0).Rows(0)("SoldTo"))
            DocDetail.Improvments = MCommon.SetToString(dsData.Tables(0).Rows(0)("Improvments"))
            Return DocDetail
        Catch exError As Exception
            ' Errors reach the caller with their type unchanged; nothing is logged or swallowed
            ' here.
            Throw exError
        End Try
    End Function


End Class
