' Adds a CensusSubstGet overload that passes the shared MCommon.gclsDAFenvalix object as the third
' argument, so callers only supply the census type and ID.
Option Explicit On

Imports Fenvalix.Common

Partial Public Class CBLCensus

#Region "Substitution table Get/Update"

    Public Function CensusSubstGet(CensusType As v3DocTypeEnum, ID As Integer) As CBLCensus.CensusSubstDetails
        Return CensusSubstGet(CensusType, ID, MCommon.gclsDAFenvalix)
    End Function

#End Region

End Class
