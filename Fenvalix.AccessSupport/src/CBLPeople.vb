' Maps rows of the people table to and from the Person structure. PersonGet runs a by-ID query and
' fills a Person, including inclusion flags derived from the loaded values. PersonAdd and
' PersonUpdate flatten a Person into an ordered list of OleDb parameters for the insert and update
' queries. PersonGet, PersonAdd and PersonUpdate each clear the parameters on the shared command
' before building their own, so they depend on not running at the same time against it. The name
' helpers are paired: GivenNameAddTitles writes "Prefix Given, Suffix" and GivenNameSansTitles
' strips that shape back to the bare given name.
Imports System.Data.OleDb
Imports Fenvalix.Common

''' <summary>
''' Field and query names for tblPeople, the Person record, and helpers to read, add and update
''' people and to format their names and life years. All database calls except UpdatePersonAltID go
''' through the shared command of gclsDAFenvalix.
''' </summary>
Public Class CBLPeople



    Public Const MODULE_NAME As String = "CBLPeople."

    ''' <summary>
    ''' Column names below are also turned into parameter names through FieldNameToParamName, so
    ''' renaming one changes the parameter it produces for the stored queries.
    ''' </summary>
    Public Const PEOPLE_TABLE_NAME As String = "tblPeople"
    Public Const PEOPLE_COL_PERSONID As String = "PersonID"
    Public Const PEOPLE_COL_LINKEDID As String = "LinkedID"
    Public Const PEOPLE_COL_UNIQUEID As String = "UniqueID"
    Public Const PEOPLE_COL_ALT_PERSONID As String = "AlternatePersonID"
    Public Const PEOPLE_COL_SURNAME As String = "Surname"
    Public Const PEOPLE_COL_GIVEN As String = "Given"
    Public Const PEOPLE_COL_PREFIX As String = "Prefix"
    Public Const PEOPLE_COL_SUFFIX As String = "Suffix"
    Public Const PEOPLE_COL_MARRIEDNAMES As String = "MarriedNames"
    Public Const PEOPLE_COL_ALT_SURNAMES As String = "AltSurnames"
    Public Const PEOPLE_COL_BIRTH_YEAR As String = "BirthYear"
    Public Const PEOPLE_COL_MAR_YEAR As String = "MarriageYear"
    Public Const PEOPLE_COL_SORT_BIRTH As String = "SortBirth"
    Public Const PEOPLE_COL_SORT_MARR As String = "SortMarriage"
    Public Const PEOPLE_COL_SORT_DEATH As String = "SortDeath"
    Public Const PEOPLE_COL_DEATH_YEAR As String = "DeathYear"
    Public Const PEOPLE_COL_REMARKS As String = "Remarks"
    Public Const PEOPLE_COL_UPDATE_DATE As String = "UpdateDate"
    Public Const PEOPLE_COL_UPDATED_BY As String = "UpdatedBy"


    ''' <summary>
    ''' Saved query names passed to SPExecute; the parameter lists built below must match each
    ''' query's parameters in count and order, since OleDb binds parameters by position.
    ''' </summary>
    Public Const PEOPLE_SP_INSERT As String = "qryPeopleInsert"
    Public Const PEOPLE_SP_DELETE As String = "qryPeopleDeleteByID"
    Public Const PEOPLE_SP_UPDATE As String = "qryPeopleUpdate"
    Public Const PEOPLE_SP_GET_ALL As String = "qryPeopleGetAll"
    Public Const PEOPLE_SP_GET_ALL_SYNC As String = "qryPeopleGetAllwithSync"
    Public Const PEOPLE_SP_GET_BY_ID As String = "qryPeopleGetByID"
    Public Const PEOPLE_SP_GET_MAX_ID As String = "qryPeopleGetMaxID"

    ''' <summary>
    ''' In-memory record for one person: the first group of fields mirrors tblPeople columns, and
    ''' PersonAdd and PersonUpdate do not write the Inc flags or the later fields. String members
    ''' start as Nothing in a new instance, so run PersonClear before passing it to the name or BMD
    ''' helpers, which call Trim or Length on them.
    ''' </summary>
    Structure Person
        Dim PersonID As String
        Dim LinkedID As String
        Dim UniqueID As String
        Dim AlternatePersonID As String
        Dim Surname As String
        Dim Given As String
        Dim Prefix As String
        Dim Suffix As String
        Dim MarriedNames As String
        Dim AltSurnames As String
        Dim BirthYear As String
        Dim MarriageYear As String
        Dim DeathYear As String
        Dim SortBirth As String
        Dim SortMarriage As String
        Dim SortDeath As String
        Dim Remarks As String
        Dim UpdateDate As DateTime
        Dim UpdatedBy As String
        Dim IDIR As Integer
        Dim AFN As String
        Dim RefNo As String
        Dim FSID As String
        Dim Sex As String
        Dim Include As Boolean
        Dim IncGiven As Boolean
        Dim IncSurname As Boolean
        Dim IncPrefix As Boolean
        Dim IncSuffix As Boolean
        Dim IncSex As Boolean
        Dim IncBirth As Boolean
        Dim IncMarriage As Boolean
        Dim IncDeath As Boolean
        Dim IncBuried As Boolean
        Dim IncChris As Boolean
        Dim IncCiteName As Boolean
        Dim IncCiteUnspecified As Boolean
        Dim IncFamily As Boolean
        Dim Role As String
        Dim FamilyPsn As String
        Dim citename As String
        Dim citeunspecifiedcomment As String
        Dim IncRefNo As Boolean
        Dim IncAFN As Boolean
        Dim TempLinkedID As String
        Dim TempUniqueID As String
        Dim IsLiving As Boolean
    End Structure

    ''' <summary>
    ''' Resets each member to an empty string, False or 0, except UpdateDate, which becomes the
    ''' current time.
    ''' </summary>
    Public Sub PersonClear(ByRef aperson As Person)

        aperson.PersonID = ""
        aperson.LinkedID = ""
        aperson.UniqueID = ""
        aperson.AlternatePersonID = ""
        aperson.Surname = ""
        aperson.Given = ""
        aperson.Prefix = ""
        aperson.Suffix = ""
        aperson.MarriedNames = ""
        aperson.AltSurnames = ""
        aperson.BirthYear = ""
        aperson.MarriageYear = ""
        aperson.DeathYear = ""
        aperson.SortBirth = ""
        aperson.SortMarriage = ""
        aperson.SortDeath = ""
        aperson.Remarks = ""
        aperson.UpdateDate = Now
        aperson.UpdatedBy = ""
        aperson.IDIR = 0
        aperson.AFN = ""
        aperson.RefNo = ""
        aperson.FSID = ""
        aperson.Sex = ""
        aperson.Include = False
        aperson.IncGiven = False
        aperson.IncSurname = False
        aperson.IncPrefix = False
        aperson.IncSuffix = False
        aperson.IncSex = False
        aperson.IncBirth = False
        aperson.IncMarriage = False
        aperson.IncDeath = False
        aperson.IncBuried = False
        aperson.IncChris = False
        aperson.IncCiteName = False
        aperson.IncCiteUnspecified = False
        aperson.IncFamily = False
        aperson.Role = ""
        aperson.FamilyPsn = ""
        aperson.citename = ""
        aperson.citeunspecifiedcomment = ""
        aperson.IncRefNo = False
        aperson.IncAFN = False
        aperson.TempLinkedID = ""
        aperson.TempUniqueID = ""
        aperson.IsLiving = False
    End Sub

    ''' <summary>
    ''' Returns a Person whose PersonID is "-1" when the query yields no table or no row, so callers
    ''' can test that value to detect a missing person. Only the first row is read, and database
    ''' errors are rethrown.
    ''' </summary>
    Public Function PersonGet(ByVal PersonID As Integer) As Person

        Try

            ' The command is shared with other methods, so parameters left from an earlier call
            ' are removed before this query's list is built.
            gclsDAFenvalix.mcomCommand.Parameters.Clear()
            Dim arParams As New ArrayList
            Dim prmTemp As New OleDbParameter(FieldNameToParamName(PEOPLE_COL_PERSONID), PersonID)
            arParams.Add(prmTemp)

            Dim dsTemp As New DataSet

            dsTemp = DirectCast(gclsDAFenvalix.SPExecute(PEOPLE_SP_GET_BY_ID,
                                                      COLEDBDataAccess.CommandExecuteEnum.enmExecuteQuery,
                                                      arParams), DataSet)

            Dim tmpPerson As New Person

            ' PersonID is a String, so the integer sentinel is stored as the text "-1"; it is
            ' overwritten only when a row is found.
            tmpPerson.PersonID = -1

            ' With no table or zero rows, every field except PersonID keeps its default, which is
            ' Nothing for the strings.
            If dsTemp.Tables.Count > 0 AndAlso dsTemp.Tables(0).Rows.Count > 0 Then

                tmpPerson.PersonID = dsTemp.Tables(0).Rows(0).Item(PEOPLE_COL_PERSONID)

                ' IIf evaluates both branches, so the column is read twice; DBNull becomes an
                ' empty string.
                tmpPerson.UniqueID = IIf((IsDBNull(dsTemp.Tables(0).Rows(0).Item(PEOPLE_COL_UNIQUEID))), "", dsTemp.Tables(0).Rows(0).Item(PEOPLE_COL_UNIQUEID))
                tmpPerson.LinkedID = IIf((IsDBNull(dsTemp.Tables(0).Rows(0).Item(PEOPLE_COL_LINKEDID))), "", dsTemp.Tables(0).Rows(0).Item(PEOPLE_COL_LINKEDID))
                tmpPerson.AlternatePersonID = IIf((IsDBNull(dsTemp.Tables(0).Rows(0).Item(PEOPLE_COL_ALT_PERSONID))), "", dsTemp.Tables(0).Rows(0).Item(PEOPLE_COL_ALT_PERSONID))
                tmpPerson.Surname = SetToString(dsTemp.Tables(0).Rows(0).Item(PEOPLE_COL_SURNAME))
                tmpPerson.Given = SetToString(dsTemp.Tables(0).Rows(0).Item(PEOPLE_COL_GIVEN))
                tmpPerson.Prefix = SetToString(dsTemp.Tables(0).Rows(0).Item(PEOPLE_COL_PREFIX))
                tmpPerson.Suffix = SetToString(dsTemp.Tables(0).Rows(0).Item(PEOPLE_COL_SUFFIX))
                tmpPerson.MarriedNames = SetToString(dsTemp.Tables(0).Rows(0).Item(PEOPLE_COL_MARRIEDNAMES))
                tmpPerson.AltSurnames = SetToString(dsTemp.Tables(0).Rows(0).Item(PEOPLE_COL_ALT_SURNAMES))
                tmpPerson.BirthYear = SetToString(dsTemp.Tables(0).Rows(0).Item(PEOPLE_COL_BIRTH_YEAR))
                tmpPerson.MarriageYear = SetToString(dsTemp.Tables(0).Rows(0).Item(PEOPLE_COL_MAR_YEAR))
                tmpPerson.DeathYear = SetToString(dsTemp.Tables(0).Rows(0).Item(PEOPLE_COL_DEATH_YEAR))
                tmpPerson.SortBirth = SetToString(dsTemp.Tables(0).Rows(0).Item(PEOPLE_COL_SORT_BIRTH))
                tmpPerson.SortMarriage = SetToString(dsTemp.Tables(0).Rows(0).Item(PEOPLE_COL_SORT_MARR))
                tmpPerson.SortDeath = SetToString(dsTemp.Tables(0).Rows(0).Item(PEOPLE_COL_SORT_DEATH))
                tmpPerson.Remarks = SetToString(dsTemp.Tables(0).Rows(0).Item(PEOPLE_COL_REMARKS))
                ' A null update date falls back to GetDefDate, since a DateTime field cannot hold
                ' DBNull.
                tmpPerson.UpdateDate = IIf((IsDBNull(dsTemp.Tables(0).Rows(0).Item(PEOPLE_COL_UPDATE_DATE))), GetDefDate, dsTemp.Tables(0).Rows(0).Item(PEOPLE_COL_UPDATE_DATE))
                tmpPerson.UpdatedBy = SetToString(dsTemp.Tables(0).Rows(0).Item(PEOPLE_COL_UPDATED_BY))
                'sex  is added in cblcomposite

                tmpPerson.Sex = ""
                ' The Inc flags are derived from what was loaded: name parts, birth and death are
                ' flagged only when a value is present, sex is always flagged, and the remaining
                ' event and citation flags start off.
                tmpPerson.Include = True
                tmpPerson.IncGiven = Not String.IsNullOrEmpty(tmpPerson.Given)
                tmpPerson.IncSurname = Not String.IsNullOrEmpty(tmpPerson.Surname)
                tmpPerson.IncPrefix = Not String.IsNullOrEmpty(tmpPerson.Prefix)
                tmpPerson.IncSuffix = Not String.IsNullOrEmpty(tmpPerson.Suffix)
                tmpPerson.IncSex = True
                tmpPerson.IncBirth = Not String.IsNullOrEmpty(tmpPerson.BirthYear)
                tmpPerson.IncMarriage = False
                tmpPerson.IncDeath = Not String.IsNullOrEmpty(tmpPerson.DeathYear)
                tmpPerson.IncBuried = False
                tmpPerson.IncChris = False
                tmpPerson.IncCiteName = False
                tmpPerson.IncCiteUnspecified = False
                tmpPerson.IncFamily = False

                tmpPerson.Role = ""
                tmpPerson.FamilyPsn = ""
                tmpPerson.citename = ""
                tmpPerson.citeunspecifiedcomment = ""
            End If

            Return (tmpPerson)

        Catch ex As Exception
            Throw ex
        End Try

    End Function


    'Extract the given name without titles
    Public Function GivenNameSansTitles(ByVal person As Person) As String

        ' Reverses GivenNameAddTitles: for Prefix "Dr", Suffix "Jr" and Given "Dr John, Jr",
        ' removing the prefix gives "John, Jr", and removing the suffix with its two-character
        ' separator then gives "John". Prefix, Suffix and Given must not be Nothing, since Trim is
        ' called on each.
        Dim strTitle As String = person.Prefix.Trim
        Dim strSuffix As String = person.Suffix.Trim
        Dim strGiven As String = person.Given.Trim

        If strTitle <> String.Empty AndAlso strGiven.StartsWith(strTitle) Then
            ' After the prefix text is removed, the following Trim drops the space that separated
            ' it from the name.
            strGiven = strGiven.Replace(strTitle, "")
            strGiven = strGiven.Trim
        End If

        If strSuffix <> String.Empty AndAlso strGiven.EndsWith(strSuffix) Then
            ' The extra 2 assumes the suffix was joined by ", " as GivenNameAddTitles does: "John,
            ' Jr" has length 8, and subtracting 2 for "Jr" and 2 for the separator gives 4, which
            ' keeps "John".
            Dim len As Integer = strGiven.Length - strSuffix.Length - 2
            ' When the given name is no longer than the suffix plus separator, as with just "Jr",
            ' the length goes negative and the name is returned with only the prefix removed.
            If len < 0 Then Return strGiven
            strGiven = strGiven.Substring(0, len)
        End If

        Return strGiven

    End Function

    ''' <summary>
    ''' Builds "Prefix Given, Suffix", skipping any prefix or suffix that is Nothing, empty or
    ''' blank; "John", "Dr", "Jr" gives "Dr John, Jr". Only the given name is trimmed, and prefix
    ''' and suffix are inserted as passed. A Nothing given name with prefix "Dr" gives "Dr ",
    ''' because string concatenation treats Nothing as empty.
    ''' </summary>
    Public Function GivenNameAddTitles(ByVal strGiven As String, ByVal strPrefix As String, ByVal strSuffix As String) As String

        Dim sTitledName As String = strGiven

        If Not String.IsNullOrEmpty(sTitledName) Then sTitledName = sTitledName.Trim

        If Not String.IsNullOrEmpty(strPrefix) AndAlso (strPrefix.Trim <> String.Empty) Then
            sTitledName = strPrefix + " " + sTitledName
        End If

        If Not String.IsNullOrEmpty(strSuffix) AndAlso Not (strSuffix.Trim = String.Empty) Then
            sTitledName = sTitledName + ", " + strSuffix
        End If

        Return sTitledName

    End Function


    ''' <summary>
    ''' Inserts a person only when the shared connection is open. Otherwise it returns 0, the
    ''' default of an Integer function that reaches no Return. On success it returns SPExecute's
    ''' result for the non-query and rethrows any error.
    ''' </summary>
    Public Function PersonAdd(ByVal NewPerson As Person) As Integer
        If (gclsDAFenvalix.ConnectionStateGet = ConnectionState.Open) Then

            gclsDAFenvalix.mcomCommand.Parameters.Clear()

            Try
                Dim arParams As New ArrayList
                Dim prmTemp As New OleDbParameter


                'format appropriately
                prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_PERSONID), NewPerson.PersonID)
                arParams.Add(prmTemp)
                prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_UNIQUEID), NewPerson.UniqueID)
                arParams.Add(prmTemp)
                prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_LINKEDID), NewPerson.LinkedID)
                arParams.Add(prmTemp)
                prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_ALT_PERSONID), NewPerson.AlternatePersonID)
                arParams.Add(prmTemp)
                prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_SURNAME), NewPerson.Surname)
                arParams.Add(prmTemp)
                prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_GIVEN), NewPerson.Given)
                arParams.Add(prmTemp)
                prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_PREFIX), NewPerson.Prefix)
                arParams.Add(prmTemp)
                prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_SUFFIX), NewPerson.Suffix)
                arParams.Add(prmTemp)
                ' AltSurnames is added before MarriedNames here, the reverse of PersonUpdate; each
                ' list must follow its own query's parameter order, so check the queries before
                ' reordering either one.
                prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_ALT_SURNAMES), NewPerson.AltSurnames)
                arParams.Add(prmTemp)
                prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_MARRIEDNAMES), NewPerson.MarriedNames)
                arParams.Add(prmTemp)
                prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_BIRTH_YEAR), NewPerson.BirthYear)
                arParams.Add(prmTemp)
                prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_MAR_YEAR), NewPerson.MarriageYear)
                arParams.Add(prmTemp)
                prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_DEATH_YEAR), NewPerson.DeathYear)
                arParams.Add(prmTemp)
                prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_SORT_BIRTH), NewPerson.SortBirth)
                arParams.Add(prmTemp)
                prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_SORT_MARR), NewPerson.SortMarriage)
                arParams.Add(prmTemp)
                prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_SORT_DEATH), NewPerson.SortDeath)
                arParams.Add(prmTemp)
                prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_REMARKS), NewPerson.Remarks)
                arParams.Add(prmTemp)
                prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_UPDATE_DATE), NewPerson.UpdateDate)
                arParams.Add(prmTemp)
                prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_UPDATED_BY), NewPerson.UpdatedBy)
                arParams.Add(prmTemp)

                'execute the query
                Return (gclsDAFenvalix.SPExecute(PEOPLE_SP_INSERT,
                                                COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery,
                                                arParams))
            Catch ex As Exception

                Throw (ex)
            End Try
        Else
            ' The message box blocks until dismissed, and the caller then receives 0 rather than
            ' an exception.
            MsgBox("Connection to DB is not open", MsgBoxStyle.Exclamation, "Error")
        End If
    End Function

    ''' <summary>
    ''' Writes all stored columns for the record identified by PersonID and returns the rows
    ''' affected. Any failure is rethrown as a new exception whose text adds project and module
    ''' lines to the original message.
    ''' </summary>
    Public Function PersonUpdate(ByVal Person As Person) As Integer
        Try
            'clear parameters
            gclsDAFenvalix.mcomCommand.Parameters.Clear()

            Dim arParams As New ArrayList

            Dim prmTemp As New OleDbParameter

            'format appropriately
            prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_UNIQUEID), Person.UniqueID)
            arParams.Add(prmTemp)
            prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_LINKEDID), Person.LinkedID)
            arParams.Add(prmTemp)
            prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_ALT_PERSONID), Person.AlternatePersonID)
            arParams.Add(prmTemp)
            prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_SURNAME), Person.Surname)
            arParams.Add(prmTemp)
            prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_GIVEN), Person.Given)
            arParams.Add(prmTemp)
            prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_PREFIX), Person.Prefix)
            arParams.Add(prmTemp)
            prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_SUFFIX), Person.Suffix)
            arParams.Add(prmTemp)
            prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_MARRIEDNAMES), Person.MarriedNames)
            arParams.Add(prmTemp)
            prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_ALT_SURNAMES), Person.AltSurnames)
            arParams.Add(prmTemp)
            prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_BIRTH_YEAR), Person.BirthYear)
            arParams.Add(prmTemp)
            prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_MAR_YEAR), Person.MarriageYear)
            arParams.Add(prmTemp)
            prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_DEATH_YEAR), Person.DeathYear)
            arParams.Add(prmTemp)
            prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_SORT_BIRTH), Person.SortBirth)
            arParams.Add(prmTemp)
            prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_SORT_MARR), Person.SortMarriage)
            arParams.Add(prmTemp)
            prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_SORT_DEATH), Person.SortDeath)
            arParams.Add(prmTemp)
            prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_REMARKS), Person.Remarks)
            arParams.Add(prmTemp)
            prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_UPDATE_DATE), Person.UpdateDate)
            arParams.Add(prmTemp)
            prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_UPDATED_BY), Person.UpdatedBy)
            arParams.Add(prmTemp)

            ' PersonID goes last; with positional binding, it must line up with the final
            ' parameter of the update query.
            prmTemp = New OleDbParameter(FieldNameToParamName(PEOPLE_COL_PERSONID), Person.PersonID)
            arParams.Add(prmTemp)

            Dim rowsAffected As Integer =
                gclsDAFenvalix.SPExecute(PEOPLE_SP_UPDATE,
                                      COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery,
                                      arParams)

            Dim tint As Integer
            ' UpdateAltSurnames runs only after the row update and only for a numeric PersonID of
            ' 0 or more, so the "-1" sentinel from PersonGet and a blank ID both skip it. TryParse
            ' with AndAlso guards the second test, which converts the string to a number and would
            ' throw on non-numeric text.
            If Integer.TryParse(Person.PersonID, tint) AndAlso (Person.PersonID > -1) Then
                UpdateAltSurnames(Person.PersonID)
            End If

            Return rowsAffected

        Catch ex As Exception
            Throw New Exception( _
                "Project Name: FENVALIX." + ControlChars.NewLine + _
                "Module Name: CBLPeople." + ControlChars.NewLine + _
                "Description: Could not execute DB query." + ControlChars.NewLine + _
                "System: " + ex.Message() + ".")
        End Try
    End Function


    ''' <summary>
    ''' Updates only the alternate ID, using a new command from the connection, so the shared
    ''' command's parameter list is left untouched. The ? placeholders are positional, so the two
    ''' values must be added in this order. A Nothing altid is stored as an empty string, and CInt
    ''' throws when personid is not numeric.
    ''' </summary>
    Public Sub UpdatePersonAltID(ByVal personid As String, ByVal altid As String)
        Dim cmd As OleDbCommand = gclsDAFenvalix.Connection.CreateCommand
        cmd.CommandText = "UPDATE tblPeople SET [AlternatePersonID] = ? WHERE PersonID = ?"
        cmd.Parameters.AddWithValue("AlternatePersonID", If(altid, ""))
        cmd.Parameters.AddWithValue("PersonID", CInt(personid))

        cmd.ExecuteNonQuery()

    End Sub


    ''' <summary>
    ''' Returns the largest person ID from a scalar query, or 0 when the query yields DBNull; errors
    ''' are rewrapped as in PersonUpdate.
    ''' </summary>
    Public Function MaxIDGet() As Integer
        Try
            ' Unlike the other query methods, this one does not clear the shared command's
            ' parameters first.
            Dim temp = gclsDAFenvalix.SPExecute(PEOPLE_SP_GET_MAX_ID,
                                                      COLEDBDataAccess.CommandExecuteEnum.enmExecuteScalar,
                                                      Nothing)

            Return (IIf(IsDBNull(temp), 0, temp))

        Catch ex As Exception
            Throw New Exception( _
                "Project Name: FENVALIX." + ControlChars.NewLine + _
                "Module Name: CBLPeople." + ControlChars.NewLine + _
                "Description: Could not execute DB query." + ControlChars.NewLine + _
                "System: " + ex.Message() + ".")
        End Try
    End Function

    ''' <summary>
    ''' Joins the non-empty years as "b: ", "m: " and "d: " entries separated by ", ". BirthYear
    ''' "1850", an empty MarriageYear and DeathYear "1910" give "b: 1850, d: 1910", and all three
    ''' empty give an empty string. The result is a String returned as Object, and aperson is not
    ''' modified despite being ByRef.
    ''' </summary>
    Public Function GetBMDString(ByRef aperson As CBLPeople.Person) As Object
        ' firstentry becomes True once any entry has been written, so a separator is placed only
        ' between entries.
        Dim firstentry As Boolean = False
        Dim retsb As New System.Text.StringBuilder
        If aperson.BirthYear.Length > 0 Then
            retsb.Append(String.Format("b: {0}", aperson.BirthYear))
            firstentry = True
        End If
        If aperson.MarriageYear.Length > 0 Then
            If firstentry Then retsb.Append(", ")
            retsb.Append(String.Format("m: {0}", aperson.MarriageYear))
            firstentry = True
        End If
        If aperson.DeathYear.Length > 0 Then
            If firstentry Then retsb.Append(", ")
            retsb.Append(String.Format("d: {0}", aperson.DeathYear))
        End If
        Return retsb.ToString

    End Function

End Class
