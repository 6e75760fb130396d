' Helpers for converting data from the old database into the new one over OleDb. PR and
' FormatString turn values into SQL literal text for building statements. GetMonthNumberByName
' reads the literal "Null" that PR emits back as no month. GetYearFromPFLByPersonalFileID opens
' its own connection from oOldFenvalixConnect. ClearNewFenvalixTable and GetRows need a connection
' the caller has already opened.
Imports system.IO
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports DevExpress.Mvvm
Imports Fenvalix.Common

Partial Public Class clsConversion
#Region "Declarations"

#Region "Structures"
    Public Structure stTablesArray
        Public InputTableName As String
        Public OutputTableName As String
        Public TypeOperation As eTypeOperation

        Public Sub New(ByVal _InputTableName As String, _
                       ByVal _OutputTableName As String, _
                       ByVal _TypeOperation As clsConversion.eTypeOperation)

            InputTableName = _InputTableName
            OutputTableName = _OutputTableName
            TypeOperation = _TypeOperation

        End Sub
    End Structure
#End Region

#Region "Enums"
    ''' <summary>
    ''' Numbering starts at 1, so a zero-initialised TypeOperation field in a new stTablesArray
    ''' matches neither member.
    ''' </summary>
    Public Enum eTypeOperation
        Automatic = 1
        Custom = 2
    End Enum

    ''' <summary>
    ''' Selects the branch in the two-argument PR; IsOriginal takes its Case Else path.
    ''' </summary>
    Public Enum eEnumTypeData
        IsOriginal
        IsString
        IsBoolen
    End Enum

#End Region

#Region "DataServices"
#End Region
#End Region

#Region "Functions"
    ''' <summary>
    ''' Matching is case-insensitive through ToLower and accepts full or three-letter names, so
    ''' "FEB" gives "2". Nothing, DBNull or the text "Null" give "0". Any other text, such as
    ''' "Sept", logs a warning and also gives "0", so callers cannot tell a bad name from a missing
    ''' one.
    ''' </summary>
    Private Function GetMonthNumberByName(ByVal MonthName As Object) As String
        If MonthName Is DBNull.Value OrElse MonthName Is Nothing OrElse MonthName = "Null" Then
            Return "0"
        Else
            Select Case MonthName.ToLower
                Case "january", "jan"
                    Return "1"
                Case "february", "feb"
                    Return "2"
                Case "march", "mar"
                    Return "3"
                Case "april", "apr"
                    Return "4"
                Case "may"
                    Return "5"
                Case "june", "jun"
                    Return "6"
                Case "july", "jul"
                    Return "7"
                Case "august", "aug"
                    Return "8"
                Case "september", "sep"
                    Return "9"
                Case "october", "oct"
                    Return "10"
                Case "november", "nov"
                    Return "11"
                Case "december", "dec"
                    Return "12"
                Case Else
                    WriteToLog("Value '" & MonthName & "' cannot be directly converted to month information.", "", ELogPriority.Warning, False)
                    Return "0"
            End Select
        End If
    End Function

    ''' <summary>
    ''' The OleDb "?" placeholder is positional, so the parameter name is only a label, and a
    ''' Nothing ID is sent as an empty string. The first matching row's Year is returned as text,
    ''' and appending "" turns a DBNull year into an empty string. If no row matches, the result is
    ''' Nothing.
    ''' </summary>
    Private Function GetYearFromPFLByPersonalFileID(ByVal PersonalFileID As String) As Object
        Using oConnect As New OleDbConnection(oOldFenvalixConnect.ConnectionString)
        Dim sYear As Object = Nothing
        oConnect.Open()
        Dim oCommand As New OleDbCommand("select Year from PeopleFileLink where PersonalFileID=?", oConnect)
        oCommand.Parameters.AddWithValue("@PersonalFileID", If(PersonalFileID, ""))
        ' CloseConnection makes closing the reader also close oConnect, and the Using block
        ' disposes it on every return path.
        Dim oReader As OleDbDataReader = oCommand.ExecuteReader(CommandBehavior.CloseConnection)
        While oReader.Read()
            sYear = oReader("Year") & ""
            oReader.Close()
            Return sYear
        End While
        oReader.Close()
        Return sYear
        End Using
    End Function

    ''' <summary>
    ''' A linear scan that returns at the first column whose name equals ColumnName under VB's =
    ''' comparison.
    ''' </summary>
    Private Function IsFieldExists(ByVal Table As DataTable, ByVal ColumnName As String) As Boolean
        For Each oColumn As DataColumn In Table.Columns
            If oColumn.ColumnName = ColumnName Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Removes every row from the table. The name is joined straight into the SQL text, so it must
    ''' be a valid table name.
    ''' </summary>
    Private Sub ClearNewFenvalixTable(ByVal oConnect As OleDbConnection, ByVal TableName As String)
        Dim oCommand As New OleDbCommand("delete from " & TableName, oConnect)
        oCommand.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Only the first table of the DataSet is searched, and the first row with a matching EventID
    ''' wins. A DBNull Event value and a missing EventID both give "".
    ''' </summary>
    Private Function GetEventName(ByVal EventDS As DataSet, ByVal EventID As Integer) As String
        For Each oRow As DataRow In EventDS.Tables(0).Rows
            If oRow("EventID") = EventID Then
                Return IIf(IsDBNull(oRow("Event")), "", oRow("Event"))
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Builds SQL literal text. Strings are quoted with their apostrophes doubled, so O'Brien
    ''' becomes 'O''Brien'. Dates are wrapped in # in a fixed month/day/year 24-hour form. Other
    ''' values use invariant culture, so 1.5 stays "1.5" on any locale.
    ''' </summary>
    Public Function PR(ByVal value As Object) As String
        Try
            If value Is DBNull.Value OrElse value Is Nothing Then
                Return "Null"
            End If
            If TypeOf value Is String Then
                Return "'" & FormatString(value) & "'"
            End If
            If TypeOf value Is DateTime Then
                Return String.Format("#{0}#", CType(value, DateTime).ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture))
            End If
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' With IsString, even Nothing becomes '' because FormatString maps it to an empty string. With
    ''' IsBoolen, null gives "False", 1 gives "True", and text that CBool rejects, such as "abc",
    ''' gives "Null".
    ''' </summary>
    Public Function PR(ByVal value As Object, ByVal TypeData As clsConversion.eEnumTypeData) As String
        Select Case TypeData
            Case eEnumTypeData.IsString
                Return String.Format("'{0}'", FormatString(value))
            Case eEnumTypeData.IsBoolen
                Try
                    If IsDBNull(value) Then
                        Return "False"
                    End If
                    If value Is Nothing Then
                        Return "False"
                    End If
                    value = CBool(value)
                    Return value.ToString()
                Catch ex As Exception
                    Return "Null"
                End Try
            Case Else
                Try
                    If IsDBNull(value) Then
                        Return "Null"
                    End If
                    If value Is Nothing Then
                        Return "Null"
                    End If
                    Return Convert.ToString(value, CultureInfo.InvariantCulture)
                Catch ex As Exception
                    Throw ex
                End Try
        End Select
    End Function

    ''' <summary>
    ''' Nothing and DBNull become an empty string before CStr. Each apostrophe is doubled so the
    ''' result can sit inside a single-quoted literal.
    ''' </summary>
    Private Function FormatString(ByVal val As Object) As String
        Try
            If val Is Nothing Then
                val = String.Empty
            End If
            If IsDBNull(val) Then
                val = String.Empty
            End If
            Dim sValue As String = CStr(val)
            If sValue.IndexOf("'") > -1 Then
                Return sValue.Replace("'", "''")
            End If
            Return sValue
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' ExecuteScalar returns the Count(*) value, which CInt narrows to Integer. The table name is
    ''' joined into the SQL, and the connection must already be open.
    ''' </summary>
    Private Function GetRows(ByVal TableName As String, ByVal Connection As OleDbConnection) As Integer
        Dim sSQL As String = "Select Count(*) from " & TableName
        Return CInt(New OleDbCommand(sSQL, Connection).ExecuteScalar())
    End Function
#End Region
End Class
