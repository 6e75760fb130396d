' Loads a single census record by its ID and country type and returns it as a FORCensusDetails
' object. The method puts the two key values into an ArrayList of OLE DB parameters and runs a
' stored procedure through the supplied COLEDBDataAccess. It then copies the first row of the
' first result table into the object, column by column. The command inside daFenvalix is shared,
' so its parameter list is cleared before each call.
Imports System.Data.OleDb
Imports Fenvalix.Common

Partial Public Class CBLCensus


#Region "FOR Census"

    ''' <summary>
    ''' The caller supplies the data access object, so its connection and command are shared with
    ''' other calls made through it. The result is one new FORCensusDetails, or an exception if no
    ''' row comes back.
    ''' </summary>
    Function FORCensusGet(ByVal CensusType As Common.v3DocTypeEnum, ByVal ID As Integer, ByVal CountryType As Integer, ByVal daFenvalix As COLEDBDataAccess) As FORCensusDetails
        Try
            ' The command belongs to daFenvalix and is reused, so parameters left from an earlier
            ' call are removed before new ones are added.
            daFenvalix.mcomCommand.Parameters.Clear()
            ' SPExecute takes its parameters as this untyped list, so each OleDbParameter is added
            ' here instead of directly to the command.
            Dim ArrRet As New ArrayList


            ' FieldNameToParamName turns a column name into the procedure's parameter name. The
            ' list holds ID first, then CountryType. OleDb binds parameters by position rather
            ' than by name, so this order has to match the procedure's parameter order.
            Dim parID As New OleDbParameter(FieldNameToParamName("ID"), ID)
            ArrRet.Add(parID)
            Dim parCountryType As New OleDbParameter(FieldNameToParamName(PFL_FOR_CENSUS_COUNTRYTYPE), CountryType)
            ArrRet.Add(parCountryType)

            Dim datset As New DataSet
            ' The procedure is run in query mode, which returns a DataSet. Only Tables(0) is read
            ' below, so any further result tables are ignored.
            datset = daFenvalix.SPExecute(PFL_FOR_CENSUS_GET_BY_ID, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, ArrRet)

            Dim objCensus As New FORCensusDetails

            ' Rows(0) assumes at least one row. If the ID and country type match nothing, indexing
            ' the empty row collection throws, and that exception goes to the caller through the
            ' Catch block. When several rows match, only the first is mapped.
            With datset.Tables(0).Rows(0)
                ' IIf is a function, so both branches are always evaluated and each column is read
                ' twice. Each assignment swaps a database NULL for a type-appropriate default: 0
                ' for ID and numeric columns, "" for text columns. For example, a NULL PersonID
                ' becomes 0, and a stored PersonID of 42 is copied unchanged. IIf returns Object,
                ' so the value is converted to the property's type on assignment.
                objCensus.ID = IIf(IsDBNull(.Item("ID")), 0, .Item("ID"))
                objCensus.PersonID = IIf(IsDBNull(.Item("PersonID")), 0, .Item("PersonID"))
                objCensus.DocumentID = IIf(IsDBNull(.Item("DocumentID")), 0, .Item("DocumentID"))
                objCensus.DocumentTypeID = IIf(IsDBNull(.Item("DocumentTypeID")), 0, .Item("DocumentTypeID"))
                ' Page, Line, Day and Year fall back to "" rather than 0, so these fields are
                ' handled as text even where the stored data is numeric.
                objCensus.Page = IIf(IsDBNull(.Item("Page")), "", .Item("Page"))
                objCensus.Line = IIf(IsDBNull(.Item("Line")), "", .Item("Line"))
                objCensus.Day = IIf(IsDBNull(.Item("Day")), "", .Item("Day"))
                ' Month is the one date part that defaults to 0 instead of "". Code that rebuilds
                ' a date from Day, Month and Year has to handle both kinds of empty value.
                objCensus.Month = IIf(IsDBNull(.Item("Month")), 0, .Item("Month"))
                objCensus.Year = IIf(IsDBNull(.Item("Year")), "", .Item("Year"))
                objCensus.StreetID = IIf(IsDBNull(.Item("StreetID")), 0, .Item("StreetID"))
                objCensus.DwellingNo = IIf(IsDBNull(.Item("DwellingNo")), "", .Item("DwellingNo"))
                objCensus.FamilyNo = IIf(IsDBNull(.Item("FamilyNo")), "", .Item("FamilyNo"))
                objCensus.SurnameID = IIf(IsDBNull(.Item("SurnameID")), 0, .Item("SurnameID"))
                objCensus.GivenID = IIf(IsDBNull(.Item("GivenID")), 0, .Item("GivenID"))
                objCensus.Age = IIf(IsDBNull(.Item("Age")), "", .Item("Age"))
                objCensus.MartialStatus = IIf(IsDBNull(.Item("MartialStatus")), "", .Item("MartialStatus"))
                objCensus.OccupationID = IIf(IsDBNull(.Item("OccupationID")), 0, .Item("OccupationID"))
                objCensus.CityID = IIf(IsDBNull(.Item("CityID")), 0, .Item("CityID"))
                objCensus.Remarks = IIf(IsDBNull(.Item("Remarks")), "", .Item("Remarks"))
                objCensus.Nationality = IIf(IsDBNull(.Item("Nationality")), 0, .Item("Nationality"))
                objCensus.ReligionID = IIf(IsDBNull(.Item("ReligionID")), 0, .Item("ReligionID"))
                objCensus.Disability = IIf(IsDBNull(.Item("Disability")), "", .Item("Disability"))
                objCensus.BirthPlace = IIf(IsDBNull(.Item("BirthPlace")), "", .Item("BirthPlace"))
                objCensus.Relationship = IIf(IsDBNull(.Item("Relationship")), "", .Item("Relationship"))
                objCensus.RelationID = IIf(IsDBNull(.Item("RelationID")), 0, .Item("RelationID"))
                objCensus.EmplType = IIf(IsDBNull(.Item("EmplType")), "", .Item("EmplType"))
                ' A NULL UpdateDate is replaced by whatever GetDefDate returns rather than by a
                ' blank, so this property always receives a value.
                objCensus.UpdateDate = IIf(IsDBNull(.Item("UpdateDate")), GetDefDate(), .Item("UpdateDate"))
                objCensus.UpdatedBy = IIf(IsDBNull(.Item("UpdatedBy")), "", .Item("UpdatedBy"))
                objCensus.Sex = IIf(IsDBNull(.Item("Sex")), "", .Item("Sex"))
                objCensus.RealEstate = IIf(IsDBNull(.Item("RealEstate")), "", .Item("RealEstate"))
                ' Some columns are looked up through PFL_FOR_CENSUS_* constants and others by
                ' literal names. Both must match the column names in the procedure's result set
                ' exactly, or Item throws for an unknown column.
                objCensus.DateBirth = IIf(IsDBNull(.Item(PFL_FOR_CENSUS_BIRTHDATE)), "", .Item(PFL_FOR_CENSUS_BIRTHDATE))
                objCensus.Relation = IIf(IsDBNull(.Item("Relation")), "", .Item("Relation"))
                objCensus.Marriage = IIf(IsDBNull(.Item(PFL_FOR_CENSUS_MARRIAGE)), "", .Item(PFL_FOR_CENSUS_MARRIAGE))
                objCensus.IrishLanguage = IIf(IsDBNull(.Item(PFL_FOR_CENSUS_IRISHLANGUAGE)), "", .Item(PFL_FOR_CENSUS_IRISHLANGUAGE))
                objCensus.Infirmities = IIf(IsDBNull(.Item("Infirmities")), "", .Item("Infirmities"))
                objCensus.YearsMarried = IIf(IsDBNull(.Item("YearsMarried")), "", .Item("YearsMarried"))
                objCensus.ChildrenBorn = IIf(IsDBNull(.Item("ChildrenBorn")), "", .Item("ChildrenBorn"))
                objCensus.ChildrenLiving = IIf(IsDBNull(.Item(PFL_FOR_CENSUS_CHILDRENLIVING)), "", .Item(PFL_FOR_CENSUS_CHILDRENLIVING))
                objCensus.HouseNumber = IIf(IsDBNull(.Item(PFL_FOR_CENSUS_HOUSENUMBER)), "", .Item(PFL_FOR_CENSUS_HOUSENUMBER))
                objCensus.Horse = IIf(IsDBNull(.Item(PFL_FOR_CENSUS_HORSE)), "", .Item(PFL_FOR_CENSUS_HORSE))
                objCensus.Cattle = IIf(IsDBNull(.Item("Cattle")), "", .Item("Cattle"))
                objCensus.Sheep = IIf(IsDBNull(.Item("Sheep")), "", .Item("Sheep"))
                objCensus.Pig = IIf(IsDBNull(.Item(PFL_FOR_CENSUS_PIG)), "", .Item(PFL_FOR_CENSUS_PIG))
                objCensus.Oats = IIf(IsDBNull(.Item(PFL_FOR_CENSUS_OATS)), "", .Item(PFL_FOR_CENSUS_OATS))
                objCensus.Potatoes = IIf(IsDBNull(.Item(PFL_FOR_CENSUS_POTATOES)), "", .Item(PFL_FOR_CENSUS_POTATOES))
                objCensus.LivingStatus = IIf(IsDBNull(.Item(PFL_FOR_CENSUS_LIVINGSTATUS)), "", .Item(PFL_FOR_CENSUS_LIVINGSTATUS))
                objCensus.Residence = IIf(IsDBNull(.Item(PFL_FOR_CENSUS_RESIDENCE)), "", .Item(PFL_FOR_CENSUS_RESIDENCE))
                objCensus.Rye = IIf(IsDBNull(.Item(PFL_FOR_CENSUS_RYE)), "", .Item(PFL_FOR_CENSUS_RYE))
                objCensus.Barley = IIf(IsDBNull(.Item(PFL_FOR_CENSUS_BARLEY)), "", .Item(PFL_FOR_CENSUS_BARLEY))
                objCensus.Outbuilding = IIf(IsDBNull(.Item(PFL_FOR_CENSUS_OUTBUILDING)), "", .Item(PFL_FOR_CENSUS_OUTBUILDING))
                objCensus.Outbuildings = IIf(IsDBNull(.Item(PFL_FOR_CENSUS_OUTBUILDINGS)), "", .Item(PFL_FOR_CENSUS_OUTBUILDINGS))
                objCensus.Type = IIf(IsDBNull(.Item(PFL_FOR_CENSUS_TYPE)), "", .Item(PFL_FOR_CENSUS_TYPE))
                objCensus.PersonsNumber = IIf(IsDBNull(.Item(PFL_FOR_CENSUS_PERSONSNUMBER)), "", .Item(PFL_FOR_CENSUS_PERSONSNUMBER))
                objCensus.PersonsPresent = IIf(IsDBNull(.Item(PFL_FOR_CENSUS_PERSONSPRESENT)), "", .Item(PFL_FOR_CENSUS_PERSONSPRESENT))
                objCensus.PersonsPresent = IIf(IsDBNull(.Item(PFL_FOR_CENSUS_PERSONSPRESENT)), "", .Item(PFL_FOR_CENSUS_PERSONSPRESENT))
                objCensus.PersonsResiding = IIf(IsDBNull(.Item(PFL_FOR_CENSUS_PERSONSRESIDING)), "", .Item(PFL_FOR_CENSUS_PERSONSRESIDING))
                objCensus.Poultry = IIf(IsDBNull(.Item(PFL_FOR_CENSUS_POULTRY)), "", .Item(PFL_FOR_CENSUS_POULTRY))
                objCensus.Beehive = IIf(IsDBNull(.Item(PFL_FOR_CENSUS_BEEHIVE)), "", .Item(PFL_FOR_CENSUS_BEEHIVE))
                objCensus.KitchenGarden = IIf(IsDBNull(.Item(PFL_FOR_CENSUS_KITCHENGARDEN)), "", .Item(PFL_FOR_CENSUS_KITCHENGARDEN))
                objCensus.Orchard = IIf(IsDBNull(.Item(PFL_FOR_CENSUS_ORCHARD)), "", .Item(PFL_FOR_CENSUS_ORCHARD))
                objCensus.Citizenship = IIf(IsDBNull(.Item(PFL_FOR_CENSUS_CITIZENSHIP)), "", .Item(PFL_FOR_CENSUS_CITIZENSHIP))
                ' Read and Write are copied directly, without the IsDBNull fallback the other
                ' fields use. The property therefore receives whatever object the column holds,
                ' including DBNull.
                objCensus.Read = .Item("Read")
                objCensus.Write = .Item("Write")
                ' MaidenNameID, ParishID and NationalityID are key columns, so they follow the ID
                ' pattern and default to 0.
                objCensus.MaidenNameID = IIf(IsDBNull(.Item(PFL_FOR_CENSUS_MAIDEN_NAME_ID)), 0, .Item(PFL_FOR_CENSUS_MAIDEN_NAME_ID))
                objCensus.ParishID = IIf(IsDBNull(.Item("ParishID")), 0, .Item("ParishID"))
                objCensus.NationalityID = IIf(IsDBNull(.Item("NationalityID")), 0, .Item("NationalityID"))
                objCensus.HouseInhabited = IIf(IsDBNull(.Item("HouseInhabited")), "", .Item("HouseInhabited"))
                ' The fields from here on are mostly free-text or count columns, and all of them
                ' default to "" when NULL.
                objCensus.PlaceName = IIf(IsDBNull(.Item("PlaceName")), "", .Item("PlaceName"))
                objCensus.Matrikul = IIf(IsDBNull(.Item("Matrikul")), "", .Item("Matrikul"))
                objCensus.MentallyIll = IIf(IsDBNull(.Item("MentallyIll")), "", .Item("MentallyIll"))
                objCensus.TotalPeople = IIf(IsDBNull(.Item("TotalPeople")), "", .Item("TotalPeople"))
                objCensus.Goats = IIf(IsDBNull(.Item("Goats")), "", .Item("Goats"))
                objCensus.Reindeer = IIf(IsDBNull(.Item("Reindeer")), "", .Item("Reindeer"))
                objCensus.Wheat = IIf(IsDBNull(.Item("Wheat")), "", .Item("Wheat"))
                objCensus.Mixture = IIf(IsDBNull(.Item("Mixture")), "", .Item("Mixture"))
                objCensus.Peas = IIf(IsDBNull(.Item("Peas")), "", .Item("Peas"))
                objCensus.Floor = IIf(IsDBNull(.Item("Floor")), "", .Item("Floor"))
                objCensus.BeforeAge = IIf(IsDBNull(.Item("BeforeAge")), "", .Item("BeforeAge"))
                objCensus.OwnerName = IIf(IsDBNull(.Item("OwnerName")), "", .Item("OwnerName"))
                objCensus.Foals = IIf(IsDBNull(.Item("Foals")), "", .Item("Foals"))
                objCensus.Oxes = IIf(IsDBNull(.Item("Oxes")), "", .Item("Oxes"))
                objCensus.Cows = IIf(IsDBNull(.Item("Cows")), "", .Item("Cows"))
                objCensus.Calves = IIf(IsDBNull(.Item("Calves")), "", .Item("Calves"))
                ' OatsAnimal is a separate column from the Oats value mapped earlier through
                ' PFL_FOR_CENSUS_OATS, and each is stored in its own property.
                objCensus.OatsAnimal = IIf(IsDBNull(.Item("OatsAnimal")), "", .Item("OatsAnimal"))
                objCensus.Vetch = IIf(IsDBNull(.Item("Vetch")), "", .Item("Vetch"))
                objCensus.Grass = IIf(IsDBNull(.Item("Grass")), "", .Item("Grass"))
                objCensus.Roots = IIf(IsDBNull(.Item("Roots")), "", .Item("Roots"))
                objCensus.AbsentResidence = IIf(IsDBNull(.Item("AbsentResidence")), "", .Item("AbsentResidence"))

            End With

            ' The object is returned only after every column has been mapped. If any lookup or
            ' conversion fails, the caller gets no partly filled record.
            Return objCensus
        Catch ex As Exception
            ' Errors are not handled here. Every exception raised by the parameter setup, the
            ' procedure call or the row mapping is passed to the caller.
            Throw ex
        End Try
    End Function

#End Region

End Class
