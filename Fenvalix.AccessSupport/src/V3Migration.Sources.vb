' Migrates legacy source records and lookup tables from an OLE DB database into in-memory
' structures. GetSources reads every row of tblSource and turns each column into text, choosing
' the conversion by the column's schema type and name. It appends one string dictionary per row to
' the shared _Sources list and reports progress in blocks through the conversion-task calls.
' Columns that hold numeric IDs for names are turned into text through _Dictionaries, so that
' field must be ready before GetSources runs. GetLookupDict separately loads a two- or
' three-column table into a map from numeric ID to XRefLookupModel, and both methods close their
' readers in Finally blocks.
Imports System.Data.OleDb
Imports Fenvalix.Common
Imports AccessSupport.DataAccess
Imports Fenvalix.Common.ResourceHelper

Partial Public Class V3Migration

#Region "Members"
#End Region

    ''' <summary>
    ''' Rebuilds _Sources from scratch on each call. Empty, null or zero values produce no key, so a
    ''' missing key means an absent value. A column whose type or name has no handling stops the
    ''' whole run with an exception, and EndConversionTask is then skipped because it follows the
    ''' Try block.
    ''' </summary>
    Public Sub GetSources()

        ' Prepare the command
        Dim cmd As OleDbCommand = gclsDAFenvalix.Connection.CreateCommand()
        ' Ordering by DocumentTypeID makes the entries in _Sources come out grouped by document
        ' type.
        cmd.CommandText = $"SELECT * FROM tblSource ORDER BY DocumentTypeID"

        ' Intialize and set the progressbar but the number of rows in the table
        Dim RowCount As Int32 = 0
        Dim cmdTotal As OleDbCommand = gclsDAFenvalix.Connection.CreateCommand()
        cmdTotal.CommandText = $"SELECT COUNT(*) FROM tblSource"
        ' This separate count query only sets the progress total; ExecuteScalar returns an Object
        ' that is converted to Integer here.
        Dim TotalRows As Integer = cmdTotal.ExecuteScalar()

        If IsDBNull(TotalRows) Then
            TotalRows = 0
        End If

        ' The / operator divides as Double and the result is rounded on conversion, so a block is
        ' about a tenth of the rows: 250 rows gives 25, and 25 rows gives 2.5, which rounds to 2.
        ' With 5 or fewer rows pcnt is 0, and progress is then reported after every row.
        Dim pcnt As Integer = TotalRows / 10
        Dim BlockCounter As Integer = pcnt
        BeginConversionTask("Preparing to process sources...", TotalRows)

        ' Retrieve the data
        Dim reader As OleDbDataReader = cmd.ExecuteReader()
        ' The Try makes sure the reader is closed even when a conversion below throws.
        Try

        ' Processing Loop
        _Sources = New List(Of Dictionary(Of String, String))
        Dim doc As Dictionary(Of String, String)
        ' Index 0 is the empty string so a month number can index the list directly: 3 maps to
        ' March, while 0 yields an empty name and no key is stored. A value below 0 or above 12
        ' raises ArgumentOutOfRangeException.
        Dim mons = New List(Of String) From {"", "January", "February", "March", "April", "May", "June", "July", "August", "September", "October", "November", "December"}

        ' Setup processing task
        Dim dt = reader.GetSchemaTable()
        ' s_cols and cols are parallel lists indexed by column ordinal, so entry i of each
        ' describes reader column i.
        Dim s_cols As New List(Of String)
        Dim cols As New List(Of DATATYPES)
        For Each row As DataRow In dt.Rows
            s_cols.Add(row("ColumnName").ToString())
            Dim ll As String = row("DataType").ToString()
            Select Case (ll)
                Case "System.Int16"
                    cols.Add(DATATYPES.dtInt16)
                Case "System.Int32"
                    cols.Add(DATATYPES.dtInt32)
                Case "System.Boolean"
                    cols.Add(DATATYPES.dtBool)
                Case "System.String"
                    cols.Add(DATATYPES.dtStr)
                Case "System.DateTime"
                    cols.Add(DATATYPES.dtDateTime)
                Case "System.Double"
                    cols.Add(DATATYPES.dtDouble)
                Case "System.Byte[]"
                    cols.Add(DATATYPES.dtBinary)
                Case Else
                    ' Any unknown column type is rejected here, before any row is read.
                    Throw New Exception(String.Format("Unexpected Data Type in document processing: {0}", ll))
            End Select
        Next
        ' Process the tables
        Dim numcols = s_cols.Count()
        Do While reader.Read()
            doc = New Dictionary(Of String, String)

            For tCounter As Integer = 0 To numcols - 1
                Select Case (cols(tCounter))
                    Case DATATYPES.dtStr
                        Select Case s_cols(tCounter)
                            ' These text columns match a case but add nothing, so they never
                            ' appear in the output dictionary.
                            Case "SourceID", "LegacyID"
                            Case "Month"
                                Dim month_id As Integer = 0
                                Dim month_idstr As String = SetToString(reader(tCounter))
                                If Not String.IsNullOrEmpty(month_idstr) Then
                                    ' Integer.Parse throws on non-numeric text, which ends the
                                    ' run.
                                    month_id = Integer.Parse(month_idstr)
                                End If
                                Dim monthstr As String = mons(month_id)
                                If Not String.IsNullOrEmpty(monthstr) Then
                                    doc.Add(s_cols(tCounter), monthstr)
                                End If
                            Case Else
                                Dim d = SetToString(reader(tCounter))
                                If Not String.IsNullOrEmpty(d) Then
                                    doc.Add(s_cols(tCounter), d)
                                End If
                        End Select

                    Case DATATYPES.dtInt16
                        ' Int16 columns have no conversion, so any such column in tblSource stops
                        ' the run on the first row.
                        Throw New Exception(String.Format("Unhandled field: {0}", s_cols(tCounter)))

                    Case DATATYPES.dtInt32
                        ' month_id holds the integer value for every Int32 column, not only
                        ' months. s stays empty unless a case fills it, and only a non-empty s is
                        ' stored after the Select.
                        Dim month_id As Integer
                        Dim s As String = ""
                        Select Case s_cols(tCounter)
                            Case "PublMonth"
                                ' A PublMonth of 3 stores both PublMonth = "March" and
                                ' PublMonthInt = "3"; null or 0 stores neither.
                                month_id = If(IsDBNull(reader(tCounter)), 0, reader.GetInt32(tCounter))
                                Dim month = mons(month_id)
                                If Not String.IsNullOrEmpty(month) Then
                                    doc.Add(s_cols(tCounter), month)
                                    doc.Add("PublMonthInt", month_id.ToString())
                                End If
                            Case "DocumentTypeID"
                                month_id = If(IsDBNull(reader(tCounter)), 0, reader.GetInt32(tCounter))
                                ' IDs of 0, including nulls, count as absent, so only positive IDs
                                ' are kept, as their decimal text.
                                If month_id > 0 Then
                                    s = month_id.ToString()
                                End If
                            Case "DocumentID"
                                month_id = If(IsDBNull(reader(tCounter)), 0, reader.GetInt32(tCounter))
                                If month_id > 0 Then
                                    s = month_id.ToString()
                                End If
                            Case "CountryID"
                                month_id = If(IsDBNull(reader(tCounter)), 0, reader.GetInt32(tCounter))
                                If month_id > 0 Then
                                    ' Foreign keys like this one are resolved to display text
                                    ' through _Dictionaries, using the mode for the referenced
                                    ' kind of record. The stored value is that text, not the ID,
                                    ' and an empty lookup result adds no key.
                                    s = _Dictionaries.GetDictString(month_id, CBLDictionary.DictionaryModesEnum.dmCountry)
                                End If
                            Case "StateID"
                                month_id = If(IsDBNull(reader(tCounter)), 0, reader.GetInt32(tCounter))
                                If month_id > 0 Then
                                    s = _Dictionaries.GetDictString(month_id, CBLDictionary.DictionaryModesEnum.dmState)
                                End If
                            Case "CityID"
                                month_id = If(IsDBNull(reader(tCounter)), 0, reader.GetInt32(tCounter))
                                If month_id > 0 Then
                                    s = _Dictionaries.GetDictString(month_id, CBLDictionary.DictionaryModesEnum.dmCities)
                                End If
                            Case "SourceID"
                                month_id = If(IsDBNull(reader(tCounter)), 0, reader.GetInt32(tCounter))
                                If month_id > 0 Then
                                    s = month_id.ToString()
                                End If
                            Case "ArticleAuthorID"
                                month_id = If(IsDBNull(reader(tCounter)), 0, reader.GetInt32(tCounter))
                                If month_id > 0 Then
                                    s = _Dictionaries.GetDictString(month_id, CBLDictionary.DictionaryModesEnum.dmName)
                                End If
                            Case "CDPublisherID"
                                month_id = If(IsDBNull(reader(tCounter)), 0, reader.GetInt32(tCounter))
                                If month_id > 0 Then
                                    s = _Dictionaries.GetDictString(month_id, CBLDictionary.DictionaryModesEnum.dmName)
                                End If
                            Case "PublisherID"
                                month_id = If(IsDBNull(reader(tCounter)), 0, reader.GetInt32(tCounter))
                                If month_id > 0 Then
                                    s = _Dictionaries.GetDictString(month_id, CBLDictionary.DictionaryModesEnum.dmName)
                                End If
                            Case "IDLR"
                                month_id = If(IsDBNull(reader(tCounter)), 0, reader.GetInt32(tCounter))
                                If month_id > 0 Then
                                    s = _Dictionaries.GetDictString(month_id, CBLDictionary.DictionaryModesEnum.dmLocation)
                                End If
                            Case "IDAR"
                                month_id = If(IsDBNull(reader(tCounter)), 0, reader.GetInt32(tCounter))
                                If month_id > 0 Then
                                    s = month_id.ToString()
                                End If
                            Case "MediaTypeID"
                                month_id = If(IsDBNull(reader(tCounter)), 0, reader.GetInt32(tCounter))
                                If month_id > 0 Then
                                    s = _Dictionaries.GetDictString(month_id, CBLDictionary.DictionaryModesEnum.dmMediaType)
                                End If
                            Case "MediaID"
                                month_id = If(IsDBNull(reader(tCounter)), 0, reader.GetInt32(tCounter))
                                If month_id > 0 Then
                                    s = month_id.ToString()
                                End If
                            ' These Int32 columns are matched and ignored.
                            Case "ItemTypeID", "IDST", "LegacyID"
                            Case Else
                                ' A new Int32 column in tblSource needs its own case above, or the
                                ' run stops here.
                                Throw New Exception(String.Format("Unhandled field: {0}", s_cols(tCounter)))
                        End Select
                        If Not String.IsNullOrEmpty(s) Then
                            doc.Add(s_cols(tCounter), s)
                        End If

                    Case DATATYPES.dtDouble
                        Dim d As String = s_cols(tCounter)
                        ' Double columns, like Int16 ones, always stop the run.
                        Throw New Exception(String.Format("Unhandled field: {0}", s_cols(tCounter)))

                    Case DATATYPES.dtBool
                        ' A null boolean counts as false. Only true values are stored, as "1", so
                        ' a missing key means false.
                        Dim b As String = If(CBool(If(IsDBNull(reader(tCounter)), 0, reader(tCounter))), "1", "0")
                        If b = "1" Then
                            doc.Add(s_cols(tCounter), b)
                        End If

                    Case DATATYPES.dtDateTime
                        Dim t As DateTime
                        Select Case s_cols(tCounter)
                            Case "UpdateDate"
                                ' Null dates are replaced by GetDefDate, so UpdateDate and
                                ' DownloadDate keys are always present.
                                t = If(IsDBNull(reader(tCounter)),
                                     GetDefDate,
                                     reader.GetDateTime(tCounter))
                            Case "DownloadDate"
                                t = If(IsDBNull(reader(tCounter)),
                                     GetDefDate,
                                     reader.GetDateTime(tCounter))
                            Case Else
                                Throw New Exception(String.Format("Unhandled field: {0}", s_cols(tCounter)))
                        End Select
                        ' The "o" round-trip format gives an ISO 8601 string that keeps full
                        ' precision and the DateTime kind. It is never empty, so the check below
                        ' always passes.
                        Dim d As String = t.ToString("o")
                        If Not String.IsNullOrEmpty(d) Then
                            doc.Add(s_cols(tCounter), d)
                        End If

                    Case DATATYPES.dtBinary
                        Select Case s_cols(tCounter)
                            ' Thumbnail image bytes are skipped; any other binary column stops the
                            ' run.
                            Case "Thumbnail"
                            Case Else
                                Throw New Exception(String.Format("Unhandled field: {0}", s_cols(tCounter)))
                        End Select

                    Case Else
                        Throw New Exception("Unexpected Data Type in document processing.")
                End Select
            Next
            _Sources.Add(doc)

            ' Block Processing
            RowCount += 1
            ' BlockCounter counts down from pcnt. When it reaches zero, the running RowCount is
            ' reported and the countdown restarts, so progress is reported about every tenth of
            ' the rows.
            BlockCounter -= 1
            If BlockCounter <= 0 Then
                EndRowConversion(RowCount)
                BlockCounter = pcnt
            End If
        Loop
        Finally
            reader.Close()
        End Try
        EndConversionTask()
    End Sub

    ''' <summary>
    ''' Fills only FieldText of each model. Only Int32 and String columns are accepted. For each
    ''' row, the last Int32 column read becomes the key and the last String column read becomes the
    ''' text.
    ''' </summary>
    Public Function GetLookupDict(tblName As String) As Dictionary(Of Long, XRefLookupModel)
        Dim cmd As OleDbCommand = gclsDAFenvalix.Connection.CreateCommand()
        ' Closing brackets in the name are doubled so that the name stays inside the
        ' bracket-quoted identifier.
        cmd.CommandText = $"SELECT * FROM [{tblName.Replace("]", "]]")}]"

        ' Retrieve the data
        Dim reader As OleDbDataReader = cmd.ExecuteReader()

        ' Processing Loop
        Dim stateDict As New Dictionary(Of Long, XRefLookupModel)
        Try

        ' Setup processing task
        Dim dt = reader.GetSchemaTable()
        Dim s_cols As New List(Of String)
        Dim cols As New List(Of DATATYPES)
        For Each row As DataRow In dt.Rows
            s_cols.Add(row("ColumnName").ToString())
            Dim ll As String = row("DataType").ToString()
            Select Case (ll)
                Case "System.Int32"
                    cols.Add(DATATYPES.dtInt32)
                Case "System.String"
                    cols.Add(DATATYPES.dtStr)
                Case Else
                    Throw New Exception(String.Format("Unexpected Data Type in document processing: {0}", ll))
            End Select
        Next

        ' Process the tables
        Dim numcols = s_cols.Count()
        ' counter is the highest column ordinal read: 0 through 2 for tblStreet and 0 through 1
        ' for other tables. Columns beyond it are ignored, and a table with fewer columns makes
        ' cols(tCounter) throw ArgumentOutOfRangeException.
        Dim counter = If(tblName = "tblStreet", 2, 1)
        Do While reader.Read()
            Dim dName As String = ""
            Dim dID As Long = 0
            ' Within a row, later columns overwrite earlier ones of the same type. If columns 0 to
            ' 2 are Int32, String and Int32, the key comes from column 2, not column 0.
            For tCounter As Integer = 0 To counter
                Select Case (cols(tCounter))
                    Case DATATYPES.dtStr
                        dName = SetToString(reader(tCounter))
                    Case DATATYPES.dtInt32
                        ' A null ID becomes key 0.
                        dID = If(IsDBNull(reader(tCounter)), 0, reader.GetInt32(tCounter))
                    Case Else
                        Throw New Exception("Unexpected Data Type in document processing.")
                End Select
            Next
            Dim xrf = New XRefLookupModel() With {
                .FieldText = dName
            }
            ' Add throws ArgumentException on a repeated key. So two rows with the same ID, or two
            ' rows with null IDs that both map to 0, stop the load.
            stateDict.Add(dID, xrf)
        Loop
        Finally
            ' The reader is closed even when a type check or Add throws; the exception then
            ' propagates and the partly filled dictionary is not returned.
            reader.Close()
        End Try

        Return stateDict
    End Function

End Class
