' Loads a single UK census entry by its record ID and turns the first returned row into a
' UKCensusDetails object. UKCensusGet builds one ID parameter, runs the PFL_UK_CENSUS_GET_BY_ID
' stored procedure through the supplied COLEDBDataAccess, then copies each column into the object,
' swapping database nulls for fixed defaults. A shorter French census overload fills in the shared
' gclsDAFenvalix connection for callers. Any failure in the query or the mapping reaches the
' caller as an exception rather than a partly filled object.
#Region " Imports "

Imports System.Data
Imports System.Data.OleDb
Imports System.Windows.Forms


Imports Fenvalix.Common
Imports Fenvalix.Common.MCommon
Imports Fenvalix.Common.MConstants
Imports System.Drawing.Printing

#End Region
Partial Public Class CBLCensus

#Region " Constants "

#Region "UK Census specific"
#End Region

#End Region

#Region "Interface Implementation"

#Region "Census methods"

    Public Function UKCensusGet(ByVal CensusType As v3DocTypeEnum, _
                    ByVal ID As Integer, _
                    ByVal daFenvalix As COLEDBDataAccess) _
                    As UKCensusDetails
        ' The whole read sits in one Try block. An error in building parameters, running the query
        ' or converting any column ends the call, and no object is returned.
        Try
            'retrieve census record

            daFenvalix.mcomCommand.Parameters.Clear()

            ' The command's parameter collection was cleared just above because the command object
            ' lives on daFenvalix and can be reused between calls. Without the clear, parameters
            ' from an earlier call would be sent along with this single ID parameter.
            Dim alParam As New ArrayList
            Dim parID As New OleDb.OleDbParameter(FieldNameToParamName("ID"), ID)
            alParam.Add(parID)

            Dim dsCensus As New DataSet
            ' The DataSet created above is replaced at once by the query result. enmExecuteQuery
            ' is the mode that returns rows. CType fails with an InvalidCastException if SPExecute
            ' returns something other than a DataSet.
            dsCensus = CType(daFenvalix.SPExecute(PFL_UK_CENSUS_GET_BY_ID, COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery, alParam), DataSet)

            'get first row only - qryPeopleFileLinkUKCensusGetByID
            Dim objCen As New UKCensusDetails
            ' Only the first row of the first table is read, and any extra rows are ignored. If
            ' the ID matches nothing, Rows(0) throws on the empty table. That exception goes to
            ' the catch below, so a missing record is reported as an error, not as an empty
            ' object.
            With dsCensus.Tables(0).Rows(0)
                ' Every field follows the same pattern. IIf returns Object and evaluates both
                ' branches, so .Item is read even when the value is null. A misspelled or missing
                ' column name therefore throws an ArgumentException. Null numeric IDs and counts
                ' become 0, and a row with a null ID yields ID = 0.
                objCen.ID = IIf(IsDBNull(.Item("ID")), 0, .Item("ID"))
                objCen.PersonID = IIf(IsDBNull(.Item("PersonID")), 0, .Item("PersonID"))
                objCen.DocumentID = IIf(IsDBNull(.Item("DocumentID")), 0, .Item("DocumentID"))
                objCen.DocumentTypeID = IIf(IsDBNull(.Item("DocumentTypeID")), 0, .Item("DocumentTypeID"))
                ' Text fields, including ones that hold numbers such as Page, Age and the child
                ' totals, default to an empty string. Callers must treat "" as "not recorded"
                ' rather than as a value.
                objCen.Page = IIf(IsDBNull(.Item("Page")), "", .Item("Page"))
                objCen.Order = IIf(IsDBNull(.Item(PFL_UK_CENSUS_ORDER)), "", .Item(PFL_UK_CENSUS_ORDER))
                objCen.LocationID = IIf(IsDBNull(.Item(PFL_UK_CENSUS_LOCATIONID)), 0, .Item(PFL_UK_CENSUS_LOCATIONID))
                objCen.HouseInh = IIf(IsDBNull(.Item(PFL_UK_CENSUS_HOUSEINH)), "", .Item(PFL_UK_CENSUS_HOUSEINH)) ' String
                objCen.HouseUnInh = IIf(IsDBNull(.Item(PFL_UK_CENSUS_HOUSEUNINH)), "", .Item(PFL_UK_CENSUS_HOUSEUNINH)) ' String
                objCen.SurnameID = IIf(IsDBNull(.Item("SurnameID")), 0, .Item("SurnameID"))
                objCen.GivenID = IIf(IsDBNull(.Item("GivenID")), 0, .Item("GivenID"))
                objCen.Age = IIf(IsDBNull(.Item("Age")), "", .Item("Age")) ' String
                objCen.AgeF = IIf(IsDBNull(.Item(PFL_UK_CENSUS_AGEF)), "", .Item(PFL_UK_CENSUS_AGEF)) ' String
                objCen.AgeM = IIf(IsDBNull(.Item(PFL_UK_CENSUS_AGEM)), "", .Item(PFL_UK_CENSUS_AGEM)) ' String
                objCen.Sex = IIf(IsDBNull(.Item("Sex")), "", .Item("Sex")) ' String
                objCen.OccupationID = IIf(IsDBNull(.Item("OccupationID")), 0, .Item("OccupationID"))
                ' Flag columns default to False, so a null in the database reads the same as an
                ' unticked box and the two cannot be told apart afterwards.
                objCen.BornInSameCountry = IIf(IsDBNull(.Item(PFL_UK_CENSUS_BORNINSAMECOUNTRY)), False, .Item(PFL_UK_CENSUS_BORNINSAMECOUNTRY)) ' Boolean
                objCen.BornPlace = IIf(IsDBNull(.Item(PFL_UK_CENSUS_BORNPLACE)), "", .Item(PFL_UK_CENSUS_BORNPLACE)) ' String
                objCen.Remarks = IIf(IsDBNull(.Item("Remarks")), "", .Item("Remarks"))
                objCen.SheduleNo = IIf(IsDBNull(.Item(PFL_UK_CENSUS_SHEDULENO)), "", .Item(PFL_UK_CENSUS_SHEDULENO)) ' String
                objCen.Relation = IIf(IsDBNull(.Item("Relation")), "", .Item("Relation")) ' String
                objCen.RelationID = IIf(IsDBNull(.Item("RelationID")), 0, .Item("RelationID"))
                objCen.Condition = IIf(IsDBNull(.Item(PFL_UK_CENSUS_CONDITION)), "", .Item(PFL_UK_CENSUS_CONDITION)) ' String
                objCen.Blind = IIf(IsDBNull(.Item("Blind")), False, .Item("Blind")) ' Boolean
                objCen.Status = IIf(IsDBNull(.Item("Status")), "", .Item("Status")) ' String
                objCen.LineNo = IIf(IsDBNull(.Item("LineNo")), 0, .Item("LineNo"))
                objCen.BeingBuilt = IIf(IsDBNull(.Item(PFL_UK_CENSUS_BEINGBUILT)), "", .Item(PFL_UK_CENSUS_BEINGBUILT)) ' String
                objCen.Employer = IIf(IsDBNull(.Item(PFL_UK_CENSUS_EMPLOYER)), False, .Item(PFL_UK_CENSUS_EMPLOYER)) ' Boolean
                objCen.Employee = IIf(IsDBNull(.Item("Employee")), False, .Item("Employee")) ' Boolean
                objCen.AtHome = IIf(IsDBNull(.Item(PFL_UK_CENSUS_ATHOME)), False, .Item(PFL_UK_CENSUS_ATHOME)) ' Boolean
                objCen.NeitherChk = IIf(IsDBNull(.Item(PFL_UK_CENSUS_NEITHERCHK)), False, .Item(PFL_UK_CENSUS_NEITHERCHK)) ' Boolean
                objCen.Rooms = IIf(IsDBNull(.Item("Rooms")), "", .Item("Rooms")) ' String
                objCen.UnOcc = IIf(IsDBNull(.Item(PFL_UK_CENSUS_UNOCC)), "", .Item(PFL_UK_CENSUS_UNOCC)) ' String
                objCen.UnNotOcc = IIf(IsDBNull(.Item(PFL_UK_CENSUS_UNNOTOCC)), "", .Item(PFL_UK_CENSUS_UNNOTOCC)) ' String
                objCen.EmployerTxt = IIf(IsDBNull(.Item(PFL_UK_CENSUS_EMPLOYERTXT)), "", .Item(PFL_UK_CENSUS_EMPLOYERTXT)) 'String
                objCen.AtHomeTxt = IIf(IsDBNull(.Item(PFL_UK_CENSUS_ATHOMETXT)), "", .Item(PFL_UK_CENSUS_ATHOMETXT)) 'String
                objCen.YearsMarried = IIf(IsDBNull(.Item("YearsMarried")), "", .Item("YearsMarried")) ' String
                objCen.TotalChildBorn = IIf(IsDBNull(.Item(PFL_UK_CENSUS_TOTALCHILDBORN)), "", .Item(PFL_UK_CENSUS_TOTALCHILDBORN)) ' String
                objCen.TotalStillAlive = IIf(IsDBNull(.Item(PFL_UK_CENSUS_TOTALSTILLALIVE)), "", .Item(PFL_UK_CENSUS_TOTALSTILLALIVE)) ' String
                objCen.TotalDied = IIf(IsDBNull(.Item(PFL_UK_CENSUS_TOTALDIED)), "", .Item(PFL_UK_CENSUS_TOTALDIED)) ' String
                objCen.Industry = IIf(IsDBNull(.Item("Industry")), "", .Item("Industry"))
                objCen.Nationality = IIf(IsDBNull(.Item("Nationality")), "", .Item("Nationality"))
                objCen.NumMales = IIf(IsDBNull(.Item(PFL_UK_CENSUS_NUMMALES)), "", .Item(PFL_UK_CENSUS_NUMMALES))
                objCen.NumFemales = IIf(IsDBNull(.Item(PFL_UK_CENSUS_NUMFEMALES)), "", .Item(PFL_UK_CENSUS_NUMFEMALES))
                objCen.TotalPersons = IIf(IsDBNull(.Item(PFL_UK_CENSUS_TOTALPERSONS)), "", .Item(PFL_UK_CENSUS_TOTALPERSONS))
                objCen.PostalAddress = IIf(IsDBNull(.Item(PFL_UK_CENSUS_POSTALADDRESS)), "", .Item(PFL_UK_CENSUS_POSTALADDRESS))
                objCen.Signature = IIf(IsDBNull(.Item(PFL_UK_CENSUS_SIGNATURE)), "", .Item(PFL_UK_CENSUS_SIGNATURE))
                objCen.Language = IIf(IsDBNull(.Item("Language")), "", .Item("Language"))
                objCen.Folio = IIf(IsDBNull(.Item(PFL_UK_CENSUS_FOLIO)), "", .Item(PFL_UK_CENSUS_FOLIO))
                ' A null UpdateDate is replaced by the value from GetDefDate(). Code that checks
                ' whether a record was ever updated should compare against that same value, not
                ' against Nothing.
                objCen.UpdateDate = IIf(IsDBNull(.Item("UpdateDate")), GetDefDate(), .Item("UpdateDate"))
                objCen.UpdatedBy = IIf(IsDBNull(.Item("UpdatedBy")), "", .Item("UpdatedBy"))
            End With
            Return objCen
        Catch ex As Exception
            ' Whatever was caught is thrown again unchanged in type, so callers see the original
            ' exception from the data layer or from the column mapping.
            Throw ex
        End Try
    End Function

#Region "Methods for class"

#Region "Overloads"

    ''' <summary>
    ''' Shortcut that reads a French census entry through the shared gclsDAFenvalix connection, so
    ''' callers do not need to pass one.
    ''' </summary>
    Public Function FRCensusGet(ByVal CensusType As v3DocTypeEnum, _
                                ByVal ID As Integer) _
                                As CBLCensus.FRCensusDetails
        ' Passes the shared gclsDAFenvalix into the three-argument FRCensusGet, so the result and
        ' any errors are whatever that overload produces for the same type and ID.
        Return FRCensusGet(CensusType, ID, gclsDAFenvalix)
    End Function

#End Region

#End Region

#End Region

#End Region

End Class
