''' <summary>
''' Dim fields in a Structure are Public, and as a value type each assignment or argument copy
''' duplicates the whole record.
''' </summary>
Public Structure v3Repository
    Dim RepositoryID As Long
    Dim RepositoryName As String
    Dim Address1 As String
    Dim Address2 As String
    Dim City As String
    Dim State As String
    Dim PostalCode As String
    Dim Country As String
    Dim Phone1 As String
    Dim Phone2 As String
    Dim Email As String
    Dim HomePageURL As String
    Dim AddrNotes As String
End Structure

''' <summary>
''' With no constructor, unset fields stay 0, Nothing or DateTime.MinValue.
''' </summary>
Public Structure v3SyncFile
    Dim FileID As Integer
    Dim SyncFilePath As String
    Dim SyncFileType As Integer
    Dim UpdateDate As DateTime
    Dim UpdatedBy As String
    Dim SyncIDType As Integer
End Structure

''' <summary>
''' Any of SyncID through SyncID4 that is never assigned stays Nothing, not an empty string, so
''' readers must allow for both.
''' </summary>
Public Structure v3SyncLink
    Dim ID As Integer
    Dim SyncFileID As Integer
    Dim SyncUniqueID As String
    Dim SyncID As String
    Dim FenvalixID As Integer
    Dim FenvalixRecType As Integer
    Dim SyncID2 As String
    Dim SyncID3 As String
    Dim SyncID4 As String
    Dim UpdateDate As DateTime
    Dim UpdatedBy As String
End Structure
