''' <summary>
''' PhotoLink holds one photo or file link record as plain properties that accept any value, and
''' PhotoLinkCollection keeps these records in a typed list built on CollectionBase. Callers add,
''' insert, remove or look up records through the collection, either by position or by ID through a
''' linear scan.
''' </summary>
Public Class PhotoLink
    Private mID As Integer
    Private mmRefType As Integer
    Private mYear As String
    Private mFile As String
    Private mFileType As String
    Private mDescription As String
    Private mSplitOut As Boolean

    Public Property ID() As Integer
        Get
            ID = mID
        End Get
        Set(ByVal Value As Integer)
            mID = Value
        End Set
    End Property

    Public Property RefType() As Integer
        Get
            RefType = mmRefType
        End Get
        Set(ByVal Value As Integer)
            mmRefType = Value
        End Set
    End Property

    Public Property File() As String
        Get
            File = mFile
        End Get
        Set(ByVal Value As String)
            mFile = Value
        End Set
    End Property

    Public Property FileType() As String
        Get
            FileType = mFileType
        End Get
        Set(ByVal Value As String)
            mFileType = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Description = mDescription
        End Get
        Set(ByVal Value As String)
            mDescription = Value
        End Set
    End Property

    Public Property Year() As String
        Get
            Year = mYear
        End Get
        Set(ByVal Value As String)
            mYear = Value
        End Set
    End Property

    Public Property SplitOut() As Boolean
        Get
            SplitOut = mSplitOut
        End Get
        Set(ByVal Value As Boolean)
            mSplitOut = Value
        End Set
    End Property
End Class
''' <summary>
''' Wraps CollectionBase's inner List so that its members take and return PhotoLink.
''' </summary>
Public Class PhotoLinkCollection
    Inherits CollectionBase

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' An index at or past Count returns Nothing instead of throwing, but a negative index passes
    ''' the check and List.Item throws: with 3 items, index 3 gives Nothing and index -1 throws.
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As PhotoLink
        Get
            If List IsNot Nothing Then
                If List.Count > index Then
                    Item = CType(List.Item(index), PhotoLink)
                Else
                    Item = Nothing
                End If
            End If
        End Get
        Set(ByVal Value As PhotoLink)
            ' Unlike Get, the setter has no range check, so an index at or past Count throws.
            List.Item(index) = CType(Value, PhotoLink)
        End Set
    End Property

    Public Function Add(ByVal Value As PhotoLink) As Integer
        ' Return the index that the item was added at
        Return List.Add(Value)
    End Function

    ''' <summary>
    ''' Returns -1 when absent. The match is by reference, because PhotoLink does not override
    ''' Equals.
    ''' </summary>
    Public Function IndexOf(ByVal Value As PhotoLink)
        Return List.IndexOf(Value)
    End Function

    Public Sub Insert(ByVal Index As Integer, ByVal Value As PhotoLink)
        List.Insert(Index, Value)
    End Sub

    ''' <summary>
    ''' CollectionBase throws ArgumentException when the value is not in the list, so callers should
    ''' check Contains first.
    ''' </summary>
    Public Sub Remove(ByVal Value As PhotoLink)
        List.Remove(Value)
    End Sub

    Public Function Contains(ByVal Value As PhotoLink) As Boolean
        ' If value is not of type PhotoLink, this will return false
        Return List.Contains(Value)
    End Function

    ''' <summary>
    ''' Returns the first record in list order whose ID matches, so duplicates after it are never
    ''' found; it returns Nothing when none match.
    ''' </summary>
    Public Function FindByID(ByVal value As Integer) As PhotoLink
        ' Iterate through list and return the item that matches
        Dim Item As PhotoLink
        For Each Item In List
            If Item.ID = value Then
                Return Item
            End If
        Next
        Return Nothing
    End Function
End Class
