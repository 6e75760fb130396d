''' <summary>
''' Holds one link record as plain properties with no validation: its own ID, a document type, a
''' person, a document, descriptive type, event, year and location text, and a split-out flag. A
''' typed list of such links wraps CollectionBase's inner list and casts each item on read, and
''' FindByID scans that list in order.
''' </summary>
Public Class DocumentLink
    Private mID As Integer
    Private mDocTypeID As Integer
    Private mPersonID As Integer
    Private mDocumentID As Integer   'set to zero for not applicable
    Private mType As String
    Private mYear As String
    Private mLocation As String
    Private mEvent As String
    Private mSplitOut As Boolean

    Public Property ID() As Integer
        Get
            Return mID
        End Get
        Set(ByVal value As Integer)
            mID = value
        End Set
    End Property

    Public Property DocTypeID() As Integer
        Get
            Return mDocTypeID
        End Get
        Set(ByVal value As Integer)
            mDocTypeID = value
        End Set
    End Property

    Public Property PersonID() As Integer
        Get
            Return mPersonID
        End Get
        Set(ByVal value As Integer)
            mPersonID = value
        End Set
    End Property

    Public Property DocumentID() As Integer
        Get
            Return mDocumentID
        End Get
        Set(ByVal value As Integer)
            mDocumentID = value
        End Set
    End Property

    Public Property TypeText() As String
        Get
            Return mType
        End Get
        Set(ByVal value As String)
            mType = value
        End Set
    End Property

    Public Property EventText() As String
        Get
            Return mEvent
        End Get
        Set(ByVal value As String)
            mEvent = value
        End Set
    End Property

    Public Property Year() As String
        Get
            Return mYear
        End Get
        Set(ByVal value As String)
            mYear = value
        End Set
    End Property

    Public Property Location() As String
        Get
            Return mLocation
        End Get
        Set(ByVal value As String)
            mLocation = value
        End Set
    End Property

    Public Property SplitOut() As Boolean
        Get
            Return mSplitOut
        End Get
        Set(ByVal value As Boolean)
            mSplitOut = value
        End Set
    End Property

End Class

''' <summary>
''' Each member forwards to the base List, so indexes are zero-based and an out-of-range index
''' throws.
''' </summary>
Public Class DocumentLinksCollection
    Inherits System.Collections.CollectionBase

    Default Public Property Item(ByVal index As Integer) As DocumentLink
        Get
            Return CType(List(index), DocumentLink)
        End Get
        Set(ByVal Value As DocumentLink)
            List(index) = Value
        End Set
    End Property

    Public Function Add(ByVal value As DocumentLink) As Integer
        Return (List.Add(value))
    End Function

    ''' <summary>
    ''' Declared without a return type, so it returns an Object holding the index, or -1 when the
    ''' link is absent. Matching uses Equals, which for DocumentLink is reference equality.
    ''' </summary>
    Public Function IndexOf(ByVal value As DocumentLink)
        Return (List.IndexOf(value))
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal value As DocumentLink)
        List.Insert(index, value)
    End Sub

    Public Sub Remove(ByVal value As DocumentLink)
        List.Remove(value)
    End Sub

    Public Function Contains(ByVal value As DocumentLink) As Boolean
        Return (List.Contains(value))
    End Function

    ''' <summary>
    ''' Linear scan that returns the first link whose ID equals value, or Nothing when none does.
    ''' Duplicate IDs are not prevented, so a later link with the same ID is never returned.
    ''' </summary>
    Public Overloads Function FindByID(ByVal value As Integer) As DocumentLink
        Dim mylink As DocumentLink
        For Each mylink In List
            If mylink.ID = value Then
                Return (mylink)
            End If
        Next
        Return (Nothing)
    End Function

End Class
