Imports System.Data.SqlClient

Partial Public Class CBLCensus

    Public Function USCensusGet(CensusType As Fenvalix.Common.v3DocTypeEnum, ID As Integer, CountryType As Integer) As Object
        ' Delegates to the overload, passing the shared MCommon.gclsDAFenvalix connection.
        Return USCensusGet(CensusType, ID, CountryType, MCommon.gclsDAFenvalix)
    End Function


End Class
