Imports Fenvalix.Common
Imports Microsoft.VisualBasic.FileIO
Imports Fenvalix.Common.DocumentTemplates

Partial Public Class CBLCensus


    ''' <summary>
    ''' Get a census
    ''' </summary>
    ''' <remarks>Wrapper</remarks>
    Public Function CANCensusGet(ByVal CensusType As Common.v3DocTypeEnum,
                                 ByVal ID As Integer) As Object

        ' Delegates to the overload that takes a connection, passing gclsDAFenvalix so callers
        ' need not supply one.
        CANCensusGet = CANCensusGet(CensusType, ID, gclsDAFenvalix)

    End Function

End Class
