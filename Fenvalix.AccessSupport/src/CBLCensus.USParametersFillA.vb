' Copies one US census detail record into the OLE DB parameter list of the shared command held by
' gclsDAFenvalix, ready for an insert or update statement prepared elsewhere. The single method
' reads the record's fields in a fixed order and appends one parameter for each. Before appending,
' it turns an empty value into DBNull or into 0, depending on the field. The record ID goes at the
' front when adding and at the back when updating. The method neither sets the command text nor
' runs the command, so the caller owns that setup and the execution around this call.
Imports System.Data.OleDb
Imports Fenvalix.Common.XMLRecord1Nodes
Imports Fenvalix.Common.XMLPersonList1Nodes
Imports Fenvalix.Common.XMLDocumentTypeNodes
Imports Fenvalix.Common.XMLStreetNodes
Imports Fenvalix.Common.XMLPersonList1Node
Imports Fenvalix.Common.XMLDocumentTypeNode
Imports Fenvalix.Common.XMLStreetNode
Imports Fenvalix.Common.XMLSurnameNode
Imports Fenvalix.Common.XMLStreetTypeNodes
Imports Fenvalix.Common.XMLStreetPrefixNodes
Imports Fenvalix.Common.XMLStreetTypeNode
Imports Fenvalix.Common.XMLStreetPrefixNode
Imports Fenvalix.Common.XMLPlaceNodes
Imports Fenvalix.Common.XMLPlaceNode
Imports Fenvalix.Common.XMLSurnameNodes
Imports Fenvalix.Common.XMLLocationNodes
Imports Fenvalix.Common.XMLGivenNodes
Imports Fenvalix.Common.XMLDocumentNodes
Imports Fenvalix.Common.XMLGivenNode
Imports Fenvalix.Common.XMLDocumentNode
Imports Fenvalix.Common.XMLCitationFieldNodes
Imports Fenvalix.Common.XMLCitationTreeDataNodes
Imports Fenvalix.Common.XMLCitationDataNodes
Imports Fenvalix.Common.XMLCitationDataNode
Imports Fenvalix.Common.XMLCitationFieldNode
Imports Fenvalix.Common.XMLCitationTreeDataNode
Imports Fenvalix.Common.XMLRecord1Node
Imports Fenvalix.Common.XMLDocumentTypeNodes.enmDocTypeNodesType
Imports Fenvalix.Common.XMLStreetNodes.enmStreetsNodesType
Imports Fenvalix.Common.XMLStreetPrefixNodes.enmStreetPrefixNodesType
Imports Fenvalix.Common.XMLStreetTypeNodes.enmStreetTypeNodesType
Imports Fenvalix.Common.XMLRecord1Nodes.enmRecordType
Imports Fenvalix.Common.XMLPersonList1Nodes.enmPersonListNodeType
Imports Fenvalix.Common.XMLPlaceNodes.enmCountryNodesType
Imports Fenvalix.Common.XMLLocationNodes.enmLocationType
Imports Fenvalix.Common.XMLSurnameNodes.enmSurnameNodesType
Imports Fenvalix.Common.XMLGivenNodes.enmGivenNodesType
Imports Fenvalix.Common.XMLCitationTypeNodes
Imports Fenvalix.Common.XMLCitationTypeNodes.enmCitationTypeNodesType
Imports Fenvalix.Common.XMLCitationTypeNode
Imports Fenvalix.Common.XMLCitationFieldNodes.enmCitationFieldType
Imports Fenvalix.Common.XMLCitationTreeDataNodes.enmCitationTreeDataNodesType
Imports Fenvalix.Common.XMLCitationDocumentNodes
Imports Fenvalix.Common.XMLCitationDocumentNode
Imports Fenvalix.Common.XMLSourceInstitutionNodes
Imports Fenvalix.Common.XMLSourceInstitutionNode
Imports Fenvalix.Common.XMLDocumentNodesNode
Imports DevExpress.Mvvm.Native
Imports System.Diagnostics.CodeAnalysis

Partial Public Class CBLCensus

    'puts US Census detail parameter values in OlDb parameters 
    Public Sub USCensusDetailParametersFill_A(ByVal Actiontype As enmActionTypes, ByVal USCensus As USCensusDetails)

        ' Appends one parameter per census field to the shared command of gclsDAFenvalix. Nothing is
        ' cleared here, so the caller must empty mcomCommand.Parameters first. Any parameters left
        ' over would sit ahead of these and shift every position by one or more. The command text
        ' must already hold its placeholders in the same order as the calls below.
        With gclsDAFenvalix.mcomCommand.Parameters


            ' On add, the ID is the first parameter, so the insert's first placeholder must be the
            ' ID. For any action type other than add or update, no ID is appended at all, and the
            ' list holds 112 parameters instead of 113.
            If Actiontype = enmActionTypes.atAdd Then
                ' The ID is passed as it is, with no empty check. If the caller left it at its
                ' default, that default value is what gets inserted.
                .AddWithValue(FieldNameToParamName("ID"), USCensus.ID)
            End If
            ' PersonID and DocumentID skip the Nothing test that most fields below get. A default
            ' value is therefore sent as itself and never as DBNull.
            .AddWithValue(FieldNameToParamName("PersonID"), USCensus.PersonID)
            .AddWithValue(FieldNameToParamName("DocumentID"), USCensus.DocumentID)
            ' IIf is an ordinary function, so both the field value and the fallback are evaluated
            ' and the result comes back as Object. AddWithValue infers the OLE DB type from
            ' whichever boxed value wins. Comparing with Nothing tests for the field type's
            ' default value. For a numeric field, a real 0 matches, so a value of 0 is stored as
            ' DBNull. For a String, an empty string also matches Nothing, so "" is stored as
            ' DBNull too.
            .AddWithValue(FieldNameToParamName("DocumentTypeID"), IIf(USCensus.DocumentTypeID = Nothing, DBNull.Value, USCensus.DocumentTypeID))
            .AddWithValue(FieldNameToParamName("Page"), IIf(USCensus.Page = Nothing, DBNull.Value, USCensus.Page))
            .AddWithValue(FieldNameToParamName("Line"), IIf(USCensus.Line = Nothing, DBNull.Value, USCensus.Line))
            ' Day and Year fall back to DBNull, but Month in between falls back to 0. A record
            ' with no date parts therefore sends DBNull, 0 and DBNull for these three.
            .AddWithValue(FieldNameToParamName("Day"), IIf(USCensus.Day = Nothing, DBNull.Value, USCensus.Day))
            ' An empty Month is written as 0 instead of DBNull. So a Month of 0 goes out as 0
            ' whether or not it passed through the fallback, and the column always receives a
            ' value.
            .AddWithValue(FieldNameToParamName("Month"), IIf(USCensus.Month = Nothing, 0, USCensus.Month))
            .AddWithValue(FieldNameToParamName("Year"), IIf(USCensus.Year = Nothing, DBNull.Value, USCensus.Year))
            ' StreetID, SurnameID, OccupationID, CityID and ReligionID all fall back to 0.
            ' DocumentTypeID and GivenID fall back to DBNull instead. Any code that reads these
            ' columns back has to expect both conventions.
            .AddWithValue(FieldNameToParamName("StreetID"), IIf(USCensus.StreetID = Nothing, 0, USCensus.StreetID))
            .AddWithValue(FieldNameToParamName("DwellingNo"), IIf(USCensus.DwellingNo = Nothing, DBNull.Value, USCensus.DwellingNo))
            .AddWithValue(FieldNameToParamName("FamilyNo"), IIf(USCensus.FamilyNo = Nothing, DBNull.Value, USCensus.FamilyNo))
            ' SurnameID falls back to 0, while GivenID on the next line falls back to DBNull. An
            ' empty name therefore arrives as the pair 0 and DBNull.
            .AddWithValue(FieldNameToParamName("SurnameID"), IIf(USCensus.SurnameID = Nothing, 0, USCensus.SurnameID))
            .AddWithValue(FieldNameToParamName("GivenID"), IIf(USCensus.GivenID = Nothing, DBNull.Value, USCensus.GivenID))
            .AddWithValue(FieldNameToParamName("Age"), IIf(USCensus.Age = Nothing, DBNull.Value, USCensus.Age))
            ' This name is built from the field string exactly as written here. Any lookup of this
            ' parameter by name in the collection must use the same spelling.
            .AddWithValue(FieldNameToParamName("MartialStatus"), IIf(USCensus.MartialStatus = Nothing, DBNull.Value, USCensus.MartialStatus))
            .AddWithValue(FieldNameToParamName("OccupationID"), IIf(USCensus.OccupationID = Nothing, 0, USCensus.OccupationID))
            .AddWithValue(FieldNameToParamName("CityID"), IIf(USCensus.CityID = Nothing, 0, USCensus.CityID))
            ' Remarks, Nationality, Disability, BirthPlace, Relationship and EmplType follow the
            ' DBNull rule. If any of them is a String, an empty entry is sent as DBNull rather
            ' than as a zero-length string.
            .AddWithValue(FieldNameToParamName("Remarks"), IIf(USCensus.Remarks = Nothing, DBNull.Value, USCensus.Remarks))
            .AddWithValue(FieldNameToParamName("Nationality"), IIf(USCensus.Nationality = Nothing, DBNull.Value, USCensus.Nationality))

            ' ReligionID starts a second block but keeps the 0 fallback used by the other lookup
            ' IDs above. A missing religion is sent as 0, not DBNull.
            .AddWithValue(FieldNameToParamName("ReligionID"), IIf(USCensus.ReligionID = Nothing, 0, USCensus.ReligionID))
            .AddWithValue(FieldNameToParamName("Disability"), IIf(USCensus.Disability = Nothing, DBNull.Value, USCensus.Disability))
            .AddWithValue(FieldNameToParamName("BirthPlace"), IIf(USCensus.BirthPlace = Nothing, DBNull.Value, USCensus.BirthPlace))
            .AddWithValue(FieldNameToParamName("Relationship"), IIf(USCensus.Relationship = Nothing, DBNull.Value, USCensus.Relationship))
            .AddWithValue(FieldNameToParamName("EmplType"), IIf(USCensus.EmplType = Nothing, DBNull.Value, USCensus.EmplType))

            ' UpdateDate and UpdatedBy are sent without any empty-to-DBNull mapping. Whatever the
            ' caller put in them, including a type default, reaches the command unchanged.
            .AddWithValue(FieldNameToParamName("UpdateDate"), USCensus.UpdateDate)
            .AddWithValue(FieldNameToParamName("UpdatedBy"), USCensus.UpdatedBy)

            ' From here on, most names come from PFL_US_CENSUS_ constants rather than string
            ' literals. Each one still goes through FieldNameToParamName, exactly like the literal
            ' names above. Every tally in these groups uses the DBNull fallback, so a numeric
            ' count of 0 is stored as DBNull, the same as a blank count.
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEMALES_UNDER5), IIf(USCensus.FreeWhiteMales_Under5 = Nothing, DBNull.Value, USCensus.FreeWhiteMales_Under5))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEMALES_5102), IIf(USCensus.FreeWhiteMales_5102 = Nothing, DBNull.Value, USCensus.FreeWhiteMales_5102))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEMALES_1015), IIf(USCensus.FreeWhiteMales_1015 = Nothing, DBNull.Value, USCensus.FreeWhiteMales_1015))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEMALES_1520), IIf(USCensus.FreeWhiteMales_1520 = Nothing, DBNull.Value, USCensus.FreeWhiteMales_1520))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEMALES_2030), IIf(USCensus.FreeWhiteMales_2030 = Nothing, DBNull.Value, USCensus.FreeWhiteMales_2030))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEMALES_3040), IIf(USCensus.FreeWhiteMales_3040 = Nothing, DBNull.Value, USCensus.FreeWhiteMales_3040))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEMALES_4050), IIf(USCensus.FreeWhiteMales_4050 = Nothing, DBNull.Value, USCensus.FreeWhiteMales_4050))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEMALES_5060), IIf(USCensus.FreeWhiteMales_5060 = Nothing, DBNull.Value, USCensus.FreeWhiteMales_5060))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEMALES_6070), IIf(USCensus.FreeWhiteMales_6070 = Nothing, DBNull.Value, USCensus.FreeWhiteMales_6070))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEMALES_7080), IIf(USCensus.FreeWhiteMales_7080 = Nothing, DBNull.Value, USCensus.FreeWhiteMales_7080))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEMALES_8090), IIf(USCensus.FreeWhiteMales_8090 = Nothing, DBNull.Value, USCensus.FreeWhiteMales_8090))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEMALES_90100), IIf(USCensus.FreeWhiteMales_90100 = Nothing, DBNull.Value, USCensus.FreeWhiteMales_90100))
            ' The male brackets end here and the female brackets that follow use the same thirteen
            ' names in the same order. A bracket added to one group must be added at the matching
            ' spot in the command text as well as here, or every later parameter shifts.
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEMALES_100), IIf(USCensus.FreeWhiteMales_100 = Nothing, DBNull.Value, USCensus.FreeWhiteMales_100))

            ' The female brackets mirror the male ones one for one. With 39 parameters ahead of
            ' this group on update (40 on add), this line fills position 53 on update and 54 on
            ' add.
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEFEMALES_UNDER5), IIf(USCensus.FreeWhiteFemales_Under5 = Nothing, DBNull.Value, USCensus.FreeWhiteFemales_Under5))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEFEMALES_5102), IIf(USCensus.FreeWhiteFemales_5102 = Nothing, DBNull.Value, USCensus.FreeWhiteFemales_5102))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEFEMALES_1015), IIf(USCensus.FreeWhiteFemales_1015 = Nothing, DBNull.Value, USCensus.FreeWhiteFemales_1015))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEFEMALES_1520), IIf(USCensus.FreeWhiteFemales_1520 = Nothing, DBNull.Value, USCensus.FreeWhiteFemales_1520))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEFEMALES_2030), IIf(USCensus.FreeWhiteFemales_2030 = Nothing, DBNull.Value, USCensus.FreeWhiteFemales_2030))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEFEMALES_3040), IIf(USCensus.FreeWhiteFemales_3040 = Nothing, DBNull.Value, USCensus.FreeWhiteFemales_3040))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEFEMALES_4050), IIf(USCensus.FreeWhiteFemales_4050 = Nothing, DBNull.Value, USCensus.FreeWhiteFemales_4050))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEFEMALES_5060), IIf(USCensus.FreeWhiteFemales_5060 = Nothing, DBNull.Value, USCensus.FreeWhiteFemales_5060))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEFEMALES_6070), IIf(USCensus.FreeWhiteFemales_6070 = Nothing, DBNull.Value, USCensus.FreeWhiteFemales_6070))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEFEMALES_7080), IIf(USCensus.FreeWhiteFemales_7080 = Nothing, DBNull.Value, USCensus.FreeWhiteFemales_7080))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEFEMALES_8090), IIf(USCensus.FreeWhiteFemales_8090 = Nothing, DBNull.Value, USCensus.FreeWhiteFemales_8090))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEFEMALES_90100), IIf(USCensus.FreeWhiteFemales_90100 = Nothing, DBNull.Value, USCensus.FreeWhiteFemales_90100))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREEWHITEFEMALES_100), IIf(USCensus.FreeWhiteFemales_100 = Nothing, DBNull.Value, USCensus.FreeWhiteFemales_100))

            ' The slave and free colored groups each use a six-bracket scale, and all four groups
            ' below list the brackets in the same order. Reordering one group means reordering its
            ' placeholders in the command text too.
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MALESLAVES_UNDER10), IIf(USCensus.MaleSlaves_Under10 = Nothing, DBNull.Value, USCensus.MaleSlaves_Under10))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MALESLAVES_1024), IIf(USCensus.MaleSlaves_1024 = Nothing, DBNull.Value, USCensus.MaleSlaves_1024))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MALESLAVES_2436), IIf(USCensus.MaleSlaves_2436 = Nothing, DBNull.Value, USCensus.MaleSlaves_2436))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MALESLAVES_3655), IIf(USCensus.MaleSlaves_3655 = Nothing, DBNull.Value, USCensus.MaleSlaves_3655))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MALESLAVES_55100), IIf(USCensus.MaleSlaves_55100 = Nothing, DBNull.Value, USCensus.MaleSlaves_55100))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MALESLAVES_100P), IIf(USCensus.MaleSlaves_100P = Nothing, DBNull.Value, USCensus.MaleSlaves_100P))

            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FEMALESLAVES_UNDER10), IIf(USCensus.FemaleSlaves_Under10 = Nothing, DBNull.Value, USCensus.FemaleSlaves_Under10))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FEMALESLAVES_1024), IIf(USCensus.FemaleSlaves_1024 = Nothing, DBNull.Value, USCensus.FemaleSlaves_1024))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FEMALESLAVES_2436), IIf(USCensus.FemaleSlaves_2436 = Nothing, DBNull.Value, USCensus.FemaleSlaves_2436))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FEMALESLAVES_3655), IIf(USCensus.FemaleSlaves_3655 = Nothing, DBNull.Value, USCensus.FemaleSlaves_3655))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FEMALESLAVES_55100), IIf(USCensus.FemaleSlaves_55100 = Nothing, DBNull.Value, USCensus.FemaleSlaves_55100))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FEMALESLAVES_100P), IIf(USCensus.FemaleSlaves_100P = Nothing, DBNull.Value, USCensus.FemaleSlaves_100P))

            ' The free colored males group repeats the six-bracket order of the slave groups above
            ' it, with the same DBNull fallback for each bracket.
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREECOLOREDMALES_UNDER10), IIf(USCensus.FreeColoredMales_Under10 = Nothing, DBNull.Value, USCensus.FreeColoredMales_Under10))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREECOLOREDMALES_1024), IIf(USCensus.FreeColoredMales_1024 = Nothing, DBNull.Value, USCensus.FreeColoredMales_1024))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREECOLOREDMALES_2436), IIf(USCensus.FreeColoredMales_2436 = Nothing, DBNull.Value, USCensus.FreeColoredMales_2436))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREECOLOREDMALES_3655), IIf(USCensus.FreeColoredMales_3655 = Nothing, DBNull.Value, USCensus.FreeColoredMales_3655))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREECOLOREDMALES_55100), IIf(USCensus.FreeColoredMales_55100 = Nothing, DBNull.Value, USCensus.FreeColoredMales_55100))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREECOLOREDMALES_100P), IIf(USCensus.FreeColoredMales_100P = Nothing, DBNull.Value, USCensus.FreeColoredMales_100P))

            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREECOLOREDFEMALES_UNDER10), IIf(USCensus.FreeColoredFemales_Under10 = Nothing, DBNull.Value, USCensus.FreeColoredFemales_Under10))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREECOLOREDFEMALES_1024), IIf(USCensus.FreeColoredFemales_1024 = Nothing, DBNull.Value, USCensus.FreeColoredFemales_1024))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREECOLOREDFEMALES_2436), IIf(USCensus.FreeColoredFemales_2436 = Nothing, DBNull.Value, USCensus.FreeColoredFemales_2436))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREECOLOREDFEMALES_3655), IIf(USCensus.FreeColoredFemales_3655 = Nothing, DBNull.Value, USCensus.FreeColoredFemales_3655))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREECOLOREDFEMALES_55100), IIf(USCensus.FreeColoredFemales_55100 = Nothing, DBNull.Value, USCensus.FreeColoredFemales_55100))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FREECOLOREDFEMALES_100P), IIf(USCensus.FreeColoredFemales_100P = Nothing, DBNull.Value, USCensus.FreeColoredFemales_100P))

            ' These five WhitePerson_ fields are separate from the seven WhitePersons_ fields
            ' further down. Each one takes its own parameter position, so the command text needs a
            ' placeholder for both sets.
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_WHITEPERSON_UNDER14), IIf(USCensus.WhitePerson_Under14 = Nothing, DBNull.Value, USCensus.WhitePerson_Under14))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_WHITEPERSON_1425), IIf(USCensus.WhitePerson_1425 = Nothing, DBNull.Value, USCensus.WhitePerson_1425))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_WHITEPERSON25), IIf(USCensus.WhitePerson25 = Nothing, DBNull.Value, USCensus.WhitePerson25))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_WHITEPERSON_BLIND), IIf(USCensus.WhitePerson_Blind = Nothing, DBNull.Value, USCensus.WhitePerson_Blind))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_WHITEPERSON_ALIENS), IIf(USCensus.WhitePerson_Aliens = Nothing, DBNull.Value, USCensus.WhitePerson_Aliens))

            ' Slaves_Under1425 and Slaves_Under25 are bound under their own constants, in the
            ' order given here. Nothing checks that the constant names line up with the property
            ' names beside them.
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_SLAVES_UNDER14), IIf(USCensus.Slaves_Under14 = Nothing, DBNull.Value, USCensus.Slaves_Under14))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_SLAVES_UNDER1425), IIf(USCensus.Slaves_Under1425 = Nothing, DBNull.Value, USCensus.Slaves_Under1425))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_SLAVES_UNDER25), IIf(USCensus.Slaves_Under25 = Nothing, DBNull.Value, USCensus.Slaves_Under25))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_SLAVES_BLIND), IIf(USCensus.Slaves_Blind = Nothing, DBNull.Value, USCensus.Slaves_Blind))

            ' Total is bound as its own parameter. Nothing here computes it from the tallies
            ' above, so whatever value the caller stored is what is written.
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_TOTAL), IIf(USCensus.Total = Nothing, DBNull.Value, USCensus.Total))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MINING), IIf(USCensus.Mining = Nothing, DBNull.Value, USCensus.Mining))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_MANUFACTURED), IIf(USCensus.Manufactured = Nothing, DBNull.Value, USCensus.Manufactured))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_OCEANNAVIGATION), IIf(USCensus.OceanNavigation = Nothing, DBNull.Value, USCensus.OceanNavigation))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_OTHERNAVIGATION), IIf(USCensus.OtherNavigation = Nothing, DBNull.Value, USCensus.OtherNavigation))

            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_ENGINEERS), IIf(USCensus.Engineers = Nothing, DBNull.Value, USCensus.Engineers))
            ' If PensionersName is a String, an empty name becomes DBNull here, the same as a
            ' missing one.
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PENSIONERSNAME), IIf(USCensus.PensionersName = Nothing, DBNull.Value, USCensus.PensionersName))
            ' Ages is the only name in this part of the list given as a literal instead of a
            ' PFL_US_CENSUS_ constant. It still passes through FieldNameToParamName, like every
            ' other name.
            .AddWithValue(FieldNameToParamName("Ages"), IIf(USCensus.Ages = Nothing, DBNull.Value, USCensus.Ages))

            ' The seven WhitePersons_ fields here are independent of the WhitePerson_ fields
            ' above. Both sets are always appended, so the two sets of columns can hold different
            ' values for the same record.
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_WHITEPERSONS_UNDER14), IIf(USCensus.WhitePersons_Under14 = Nothing, DBNull.Value, USCensus.WhitePersons_Under14))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_WHITEPERSONS_1425), IIf(USCensus.WhitePersons_1425 = Nothing, DBNull.Value, USCensus.WhitePersons_1425))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_WHITEPERSONS_25), IIf(USCensus.WhitePersons_25 = Nothing, DBNull.Value, USCensus.WhitePersons_25))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_WHITEPERSONS_BLIND), IIf(USCensus.WhitePersons_Blind = Nothing, DBNull.Value, USCensus.WhitePersons_Blind))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_WHITEPERSONS_INSANEPUBLIC), IIf(USCensus.WhitePersons_Insanepublic = Nothing, DBNull.Value, USCensus.WhitePersons_Insanepublic))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_WHITEPERSONS_INSANEPRIVATE), IIf(USCensus.WhitePersons_Insaneprivate = Nothing, DBNull.Value, USCensus.WhitePersons_Insaneprivate))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_WHITEPERSONS_DEAFDUMB), IIf(USCensus.WhitePersons_Deafdumb = Nothing, DBNull.Value, USCensus.WhitePersons_Deafdumb))

            ' The colored persons group has only three fields, with no under-14, 14–25 or
            ' 25-and-over counts like the white persons group above. The placeholders must follow
            ' this shorter sequence.
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_COLOREDPERSONS_BLIND), IIf(USCensus.ColoredPersons_Blind = Nothing, DBNull.Value, USCensus.ColoredPersons_Blind))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_COLOREDPERSONS_INSANEPUBLIC), IIf(USCensus.ColoredPersons_Insanepublic = Nothing, DBNull.Value, USCensus.ColoredPersons_Insanepublic))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_COLOREDPERSONS_INSANEPRIVATE), IIf(USCensus.ColoredPersons_Insaneprivate = Nothing, DBNull.Value, USCensus.ColoredPersons_Insaneprivate))

            ' The schools fields occupy positions 101 to 107 on update and 102 to 108 on add. This
            ' assumes the 100 parameters before them on update (101 on add) stay in their current
            ' order.
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_SCHOOLS_COLLEGES), IIf(USCensus.Schools_Colleges = Nothing, DBNull.Value, USCensus.Schools_Colleges))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_SCHOOLS_STUDENTS), IIf(USCensus.Schools_Students = Nothing, DBNull.Value, USCensus.Schools_Students))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_SCHOOLS_ACADEMIES), IIf(USCensus.Schools_Academies = Nothing, DBNull.Value, USCensus.Schools_Academies))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_SCHOOLS_SCHOLARS), IIf(USCensus.Schools_Scholars = Nothing, DBNull.Value, USCensus.Schools_Scholars))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_SCHOOLS_PRIMARYSCHOOL), IIf(USCensus.Schools_PrimarySchool = Nothing, DBNull.Value, USCensus.Schools_PrimarySchool))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_SCHOOLS_NUMBERSCHOOL), IIf(USCensus.Schools_NumberSchool = Nothing, DBNull.Value, USCensus.Schools_NumberSchool))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_SCHOOLS_NUMBEROVER20), IIf(USCensus.Schools_NumberOver20 = Nothing, DBNull.Value, USCensus.Schools_NumberOver20))

            ' Commerce is the last census field, at position 112 on update and 113 on add. On add
            ' it closes the list; on update the ID follows it.
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_AGRICULTURAL), IIf(USCensus.Agricultural = Nothing, DBNull.Value, USCensus.Agricultural))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_COMMERCE), IIf(USCensus.Commerce = Nothing, DBNull.Value, USCensus.Commerce))


            ' On update, the ID is appended after all 112 field parameters, making it the 113th.
            ' The statement's key placeholder must therefore be its final one, after every SET
            ' placeholder.
            If Actiontype = enmActionTypes.atUpdate Then
                ' As on add, the ID gets no empty check. A default ID is sent as that value, and
                ' the update then matches whatever row carries it.
                .AddWithValue(FieldNameToParamName("ID"), USCensus.ID)
            End If
        End With

    End Sub

End Class
