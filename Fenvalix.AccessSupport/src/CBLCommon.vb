' Provides shared support code: a builder for a one-table DataSet that pairs each dictionary list
' mode with a display name, a shared lookup of the largest value in an ID column through the
' data-access object held on MCommon, a left-padding helper for text, and the numbering of view
' kinds. The pieces keep no state between calls; each method works only on its arguments or on the
' database. The constructor does nothing, so an instance exists only to reach the instance
' methods.
Imports Microsoft.VisualBasic.CompilerServices
Imports System.Data.OleDb

Public Class CBLCommon

    Private Const MODULE_NAME As String = "CBLCommon."

#Region "Structures and Classes"

#End Region

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns a DataSet with one table of two columns: the integer value of a CBLDictionary mode
    ''' and its name with "dm" removed. Rows appear in the exact order of the Add calls below, not
    ''' sorted by enum value, so anything that depends on that order breaks if rows are reordered.
    ''' For example, dmCities becomes ID equal to its enum value and List "Cities".
    ''' </summary>
    Private Function FillListTable() As DataSet

        ' create a listing of all the possible lists in the DB
        ' needed to the the same order

        Dim ds As New DataSet
        Dim dt As DataTable

        dt = New DataTable
        ' Each row stores the enum member itself in ID, and the column's Integer type converts it
        ' to its underlying number.
        dt.Columns.Add(New DataColumn("ID", GetType(Integer)))
        dt.Columns.Add(New DataColumn("List", GetType(String)))

        Dim dr As DataRow = dt.NewRow
        dr("ID") = CBLDictionary.DictionaryModesEnum.dmCities
        dr("List") = CBLDictionary.DictionaryModesEnum.dmCities.ToString.Replace("dm", "")
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("ID") = CBLDictionary.DictionaryModesEnum.dmCountry
        dr("List") = CBLDictionary.DictionaryModesEnum.dmCountry.ToString.Replace("dm", "")
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("ID") = CBLDictionary.DictionaryModesEnum.dmCounty
        dr("List") = CBLDictionary.DictionaryModesEnum.dmCounty.ToString.Replace("dm", "")
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("ID") = CBLDictionary.DictionaryModesEnum.dmDistrict
        dr("List") = CBLDictionary.DictionaryModesEnum.dmDistrict.ToString.Replace("dm", "")
        dt.Rows.Add(dr)


        dr = dt.NewRow
        dr("ID") = CBLDictionary.DictionaryModesEnum.dmEstablishment
        dr("List") = CBLDictionary.DictionaryModesEnum.dmEstablishment.ToString.Replace("dm", "")
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("ID") = CBLDictionary.DictionaryModesEnum.dmEvent
        dr("List") = CBLDictionary.DictionaryModesEnum.dmEvent.ToString.Replace("dm", "")
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("ID") = CBLDictionary.DictionaryModesEnum.dmFarm
        dr("List") = CBLDictionary.DictionaryModesEnum.dmFarm.ToString.Replace("dm", "")
        dt.Rows.Add(dr)


        dr = dt.NewRow
        dr("ID") = CBLDictionary.DictionaryModesEnum.dmGiven
        dr("List") = CBLDictionary.DictionaryModesEnum.dmGiven.ToString.Replace("dm", "")
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("ID") = CBLDictionary.DictionaryModesEnum.dmLocation
        dr("List") = CBLDictionary.DictionaryModesEnum.dmLocation.ToString.Replace("dm", "")
        dt.Rows.Add(dr)


        dr = dt.NewRow
        dr("ID") = CBLDictionary.DictionaryModesEnum.dmName
        dr("List") = CBLDictionary.DictionaryModesEnum.dmName.ToString.Replace("dm", "")
        dt.Rows.Add(dr)


        dr = dt.NewRow
        dr("ID") = CBLDictionary.DictionaryModesEnum.dmNationality
        dr("List") = CBLDictionary.DictionaryModesEnum.dmNationality.ToString.Replace("dm", "")
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("ID") = CBLDictionary.DictionaryModesEnum.dmOccupation
        dr("List") = CBLDictionary.DictionaryModesEnum.dmOccupation.ToString.Replace("dm", "")
        dt.Rows.Add(dr)


        dr = dt.NewRow
        dr("ID") = CBLDictionary.DictionaryModesEnum.dmParish
        dr("List") = CBLDictionary.DictionaryModesEnum.dmParish.ToString.Replace("dm", "")
        dt.Rows.Add(dr)


        dr = dt.NewRow
        dr("ID") = CBLDictionary.DictionaryModesEnum.dmPlace
        dr("List") = CBLDictionary.DictionaryModesEnum.dmPlace.ToString.Replace("dm", "")
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("ID") = CBLDictionary.DictionaryModesEnum.dmReligion
        dr("List") = CBLDictionary.DictionaryModesEnum.dmReligion.ToString.Replace("dm", "")
        dt.Rows.Add(dr)


        dr = dt.NewRow
        dr("ID") = CBLDictionary.DictionaryModesEnum.dmRelationship
        dr("List") = CBLDictionary.DictionaryModesEnum.dmRelationship.ToString.Replace("dm", "")
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("ID") = CBLDictionary.DictionaryModesEnum.dmRole
        dr("List") = CBLDictionary.DictionaryModesEnum.dmRole.ToString.Replace("dm", "")
        dt.Rows.Add(dr)


        dr = dt.NewRow
        dr("ID") = CBLDictionary.DictionaryModesEnum.dmState
        dr("List") = CBLDictionary.DictionaryModesEnum.dmState.ToString.Replace("dm", "")
        dt.Rows.Add(dr)


        dr = dt.NewRow
        dr("ID") = CBLDictionary.DictionaryModesEnum.dmStreet
        dr("List") = CBLDictionary.DictionaryModesEnum.dmStreet.ToString.Replace("dm", "")
        dt.Rows.Add(dr)


        dr = dt.NewRow
        dr("ID") = CBLDictionary.DictionaryModesEnum.dmSubject
        dr("List") = CBLDictionary.DictionaryModesEnum.dmSubject.ToString.Replace("dm", "")
        dt.Rows.Add(dr)


        dr = dt.NewRow
        dr("ID") = CBLDictionary.DictionaryModesEnum.dmSurname
        dr("List") = CBLDictionary.DictionaryModesEnum.dmSurname.ToString.Replace("dm", "")
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("ID") = CBLDictionary.DictionaryModesEnum.dmTownship
        dr("List") = CBLDictionary.DictionaryModesEnum.dmTownship.ToString.Replace("dm", "")
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("ID") = CBLDictionary.DictionaryModesEnum.dmType
        dr("List") = CBLDictionary.DictionaryModesEnum.dmType.ToString.Replace("dm", "")
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("ID") = CBLDictionary.DictionaryModesEnum.dmVillage
        dr("List") = CBLDictionary.DictionaryModesEnum.dmVillage.ToString.Replace("dm", "")
        dt.Rows.Add(dr)

        ' ItemType and MediaType come after Village, so the list is not alphabetical at the end; a
        ' new mode should be appended with its own row, in the position callers expect.
        dr = dt.NewRow
        dr("ID") = CBLDictionary.DictionaryModesEnum.dmItemType
        dr("List") = CBLDictionary.DictionaryModesEnum.dmItemType.ToString.Replace("dm", "")
        dt.Rows.Add(dr)

        dr = dt.NewRow
        dr("ID") = CBLDictionary.DictionaryModesEnum.dmMediaType
        dr("List") = CBLDictionary.DictionaryModesEnum.dmMediaType.ToString.Replace("dm", "")
        dt.Rows.Add(dr)

        ' The table is added without a TableName, so the collection gives it a default name and
        ' callers should reach it as Tables(0).
        ds.Tables.Add(dt)


        Return ds

    End Function

    ''' <summary>
    ''' Builds "Select max(col) as MaxID from table" by joining the given names into the text as-is,
    ''' with no quoting or brackets, runs it through MCommon.gclsDAFenvalix.SQLExecute, and returns
    ''' the single value. An aggregate with no GROUP BY always gives exactly one row, so Rows(0)
    ''' exists, and on an empty table MAX is NULL, which is returned as 0. For example, IDs 3, 7 and
    ''' 12 return 12, and no rows returns 0.
    ''' </summary>
    Public Shared Function MaxIDGet(ByVal TableName As String, ByVal IDColumnName As String) As Integer

        Dim strSQL As String
        Dim ds As DataSet
        Dim maxID As Integer

        strSQL = "Select max(" & IDColumnName & ") as MaxID from " & TableName

        ds = MCommon.gclsDAFenvalix.SQLExecute(strSQL)
        ' The DBNull check has to run before the CType conversion, because converting DBNull to
        ' Integer throws.
        If (IsDBNull(ds.Tables(0).Rows(0).Item(0))) Then
            maxID = 0
        Else
            maxID = CType(ds.Tables(0).Rows(0).Item(0), Integer)
        End If

        Return maxID

    End Function


    ''' <summary>
    ''' pads an input string with spaces; the width or "padding" can also be specified
    ''' </summary>
    ''' <param name="aStr"></param>
    ''' <param name="maxwidth"></param>
    ''' <returns></returns>
    ''' <remarks>defaults to width of 5</remarks>
    Public Function PaddedStr(ByVal aStr As String, Optional ByVal maxwidth As Integer = 5) As String
        ' Null or empty input returns an empty string, not a field of spaces, so blank values do
        ' not take up the column width.
        If (String.IsNullOrEmpty(aStr)) Then Return ""
        ' PadLeft adds spaces on the left up to maxwidth: "42" with the default width of 5 gives
        ' three spaces then "42", a string already 5 or more characters long comes back unchanged,
        ' and a negative width throws ArgumentOutOfRangeException.
        Return aStr.PadLeft(maxwidth)
    End Function


    ''' <summary>
    ''' Numbering starts at 1 and each later member is one more, so vtExternalLinks is 27 and 0
    ''' belongs to no member; a variable of this type that was never assigned is 0. Inserting a
    ''' member anywhere but the end changes the numbers of every member after it.
    ''' </summary>
    Public Enum enmViewTypes
        vtPeople = 1
        vtBusinesses
        vtBuildings
        vtDirectories
        vtDocuments
        vtImages
        vtCensusSubst
        vtAllCensuses
        vtUKCensuses
        vtFRCensuses
        vtGRCensuses
        vtIRCensuses
        vtNRWCensuses
        vtCANCensuses
        vtUSCensuses
        vtSources
        vtResearch
        vtList
        vtEntireDatabase
        vtRepository
        vtPeopleLink
        vtBusinessLink
        vtCensusSubstPeople
        vtCensusSubstBusiness
        vtTaxRecords
        vtGENCensuses
        vtExternalLinks
    End Enum

    Private Sub test()
    End Sub

End Class
