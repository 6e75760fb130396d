' Converts link rows from the old database's PeopleFileLink table into the new census-substitute
' and Canadian census link tables. Both table-level functions load the old Document and
' PeopleFileLink tables into one DataSet and relate them by PersonalFileID. They then clear their
' target tables and walk each document's child link rows, converting those that qualify and
' returning the converted count as a string. The census-substitute path picks documents by type
' and sends each document/link pair to a row builder, which fills a details record and saves it
' through the census business layer. The Canadian path picks documents by the country derived from
' Extra1, and both paths stop early when the shared cancel flag is set.
Imports System.Data.OleDb
Imports Fenvalix.Common
Imports DevExpress.Mvvm

Partial Public Class clsConversion

    ''' <summary>
    ''' Returns how many link rows were converted, as a string; the counter only moves when the row
    ''' builder returns True, and that builder either returns True or throws.
    ''' </summary>
    Private Function tblPeopleFileLinkCensusSubst(ByVal st As stTablesArray, ByVal oOldFenvalixConnect As OleDbConnection, _
                                   ByVal oNewFenvalixConnect As OleDbConnection) As String

        Dim rowOld, rowOldPFL As DataRow, nGiven As Object
        Dim AddNew As Boolean
        Dim oCmd As New OleDbCommand
        Dim dbOld As New OleDbDataAdapter
        Dim DocDate As Date
        Dim sCap As String
        Dim DS1 As New DataSet
        dim DR As DataRelation
        Dim i As Integer  'Counts all instances
        Dim DocType As v3DocTypeEnum

        Dim sql As String

        'SQL statement to get everything from the Old Documents table
        sql = "select * from Document"
        dbOld.SelectCommand = New OleDbCommand(sql, oOldFenvalixConnect)
        dbOld.Fill(DS1, "Document")

        sql = "select * from PeopleFileLink"
        dbOld.SelectCommand = New OleDbCommand(sql, oOldFenvalixConnect)
        dbOld.Fill(DS1, "PeopleFileLink")

        ' The relation is added without constraints, so a duplicate PersonalFileID in Document or a
        ' link without a matching document does not stop the table's conversion.
        DR = New DataRelation("rlDocument", DS1.Tables("Document").Columns("PersonalFileID"), DS1.Tables("PeopleFileLink").Columns("PersonalFileID"), False)
        ds1.Relations.Add(dr)

        FillCountriesList()

        ' The target table is cleared once, before any row is added.
        ClearNewFenvalixTable(oNewFenvalixConnect, "tblPeopleFileLinkCensusSubst")

        ' Output comes only from documents that have child link rows; a document whose
        ' PersonalFileID matches no link row yields nothing.
        For Each rowOld In DR.ParentTable.Rows
            For Each rowOldPFL In rowold.GetChildRows("rlDocument")
                ' The type is read from the document row, so every link row of one document takes
                ' the same branch.
                DocType = DocInfoGet(rowOld, mdsEvent)
                ' Only these four document types are converted; link rows of any other type are
                ' skipped and not counted.
                If DocType = v3DocTypeEnum.dtIrishValuation Or _
              DocType = v3DocTypeEnum.dtTaxRecord Or _
              DocType = v3DocTypeEnum.dtVotersList Or _
              DocType = v3DocTypeEnum.dtDirectory Then
                    BeginRowConversion(rowOld, i)
                    ' The number of the row about to be added is passed in, e.g. after 3 converted
                    ' rows the next call gets 4.
                    If AddNewRowTo_tblPeopleFileLinkCensusSubst(rowOld, rowOldPFL, oNewFenvalixConnect, i + 1, DocType) Then
                        i = i + 1
                    End If
                    EndRowConversion(i)
                End If
            Next

            ' In this loop the cancel flag is checked once per document, after all of its links,
            ' and the partial count is returned.
            DoEvents()
            If gCancelDBUpgrade Then
                Return CStr(i)

            End If
        Next rowOld

        Return CStr(i)

    End Function

    ''' <summary>
    ''' Builds one CensusSubstDetails record from a document row and one of its link rows and saves
    ''' it through CBLCensus. If DocType is omitted, its default of -1 falls through to the Case
    ''' Else branch.
    ''' </summary>
    Private Function AddNewRowTo_tblPeopleFileLinkCensusSubst(ByVal OldRowD As DataRow, ByVal OldRowPFL As DataRow, _
    ByVal oNewFenvalixConnect As OleDbConnection, _
    ByVal i As Integer, Optional ByVal DocType As Fenvalix.Common.v3DocTypeEnum = -1) As Boolean

        Dim nGiven, nEthnic, nDay, nMonth, nYear As Object
        Dim intDocumentID As Integer
        Dim AddNew As Boolean
        Dim DocDate As Date
        Dim nID As Integer
        Dim Details As New CBLCensus.CensusSubstDetails

        ' The new document ID is looked up through the new connection by the old PersonalFileID.
        intDocumentID = GetDocumentID(OldRowPFL!PersonalFileID, oNewFenvalixConnect)

        Dim oCensusBL As New CBLCensus
        ' Add a link between the document and the person
        oCensusBL.CensusLink(docType, intDocumentID, OldRowPFL!PersonID, "People")


        With Details

            .ID = MaxIDGet("tblPeopleFileLinkCensusSubst", "ID")

            .DocumentID = intDocumentID
            .PersonID = OldRowPFL!PersonID
            .DocumentTypeID = DocType
            ' Null foreign keys become 0 instead of DBNull; the same pattern is used for every ID
            ' field below.
            .SurnameID = IIf(IsDBNull(OldRowPFL!SurnameID), 0, OldRowPFL!SurnameID)
            .GivenID = IIf(IsDBNull(OldRowPFL!GivenID), 0, OldRowPFL!GivenID)

            ' Concatenating "" turns a DBNull column into an empty string.
            .Page = OldRowPFL!Page & ""
            .Remarks = OldRowPFL!Remarks & ""

            ' Entered is read only when mblnPFLEntered is set; otherwise, and for rows not
            ' entered, the date falls back to GetDefDate with a blank user.
            If mblnPFLEntered Then
                If OldRowPFL!Entered = True Then
                    .UpdateDate = Now.Date
                    .UpdatedBy = gstrUserName
                Else
                    .UpdateDate = GetDefDate()
                    .UpdatedBy = ""
                End If
            Else
                .UpdateDate = GetDefDate()
                .UpdatedBy = ""
            End If


            ' Valuation rows take their places from the document row, Directory rows keep only
            ' street data, and every other accepted type (tax record, voters list) reads date,
            ' places, sex and age from the link row.
            Select Case DocType
                Case v3DocTypeEnum.dtIrishValuation 'added 4/18/07

                    .ImmedLessorsID = GetDictID(CBLDictionary.DictionaryModesEnum.dmName, OldRowPFL!PensionerName)
                    ' Reference and Description are copied only when their flags are set;
                    ' otherwise those fields keep their defaults.
                    If mblnPFLReference Then
                        .MapRef = OldRowPFL!Reference & ""
                    End If
                    If mblnPFLDescription Then
                        .Desc = OldRowPFL!Description & ""
                    End If
                    .ContA = OldRowPFL!Acres & ""
                    .ContR = OldRowPFL!Rods & ""
                    .ContP = OldRowPFL!Poles & ""

                    .LandJ = OldRowPFL!Landp & ""
                    .LandS = OldRowPFL!Lands & ""
                    .LandD = OldRowPFL!Landd & ""

                    .BuildJ = OldRowPFL!Buildingp & ""
                    .BuildS = OldRowPFL!Buildings & ""
                    .BuildD = OldRowPFL!Buildingd & ""

                    .RailJ = OldRowPFL!Railwaysp & ""
                    .RailS = OldRowPFL!Railwayss & ""
                    .RailD = OldRowPFL!Railwayd & ""

                    .TotalJ = OldRowPFL!Totalp & ""
                    .TotalS = OldRowPFL!Totals & ""
                    .TotalD = OldRowPFL!Totald & ""

                    .CityID = IIf(IsDBNull(OldRowD!CityID), 0, OldRowD!CityID)
                    .TownlandID = IIf(IsDBNull(OldRowD!TownShipID), 0, OldRowD!TownShipID) 'delete towns for these 
                    .CountyID = IIf(IsDBNull(OldRowD!CountyID), 0, OldRowD!CountyID)
                    .ParishID = IIf(IsDBNull(OldRowD!Place2ID), 0, OldRowD!Place2ID)
                    ' no SectionID in D
                    .DistrictID = IIf(IsDBNull(OldRowD!Place1ID), 0, OldRowD!Place1ID) ' this may need to be place 4
                    ' no HouseID in D
                    .MapNo = OldRowD!OS & ""                    'this may need to be place 3
                    ' CountryID is set to the fixed value 2 for every valuation row rather than
                    ' being read from either row.
                    .CountryID = 2

                Case v3DocTypeEnum.dtDirectory 'no location for the person 'added 4/18/07

                    .Employed = OldRowPFL!Industry & ""
                    .OccupationID = IIf(IsDBNull(OldRowPFL!OccupationID), 0, OldRowPFL!OccupationID)
                    ' Column names containing "/" or "#" must use the string indexer, because the
                    ' ! syntax cannot take them.
                    .RentsHome = OldRowPFL("O/R") & ""
                    .OwnsHome = OldRowPFL("F/H") & ""
                    .Boards = OldRowPFL!B & ""
                    .StreetID = IIf(IsDBNull(OldRowPFL!StreetID), 0, OldRowPFL!StreetID)
                    .Section = OldRowPFL("Street#") & ""
                    .WardNo = OldRowPFL("Ward#") & ""

                Case Else

                    .Day = OldRowPFL!Day & ""
                    ' The month name is turned into a number, while Day and Year stay text.
                    .Month = GetMonthNumberByName(OldRowPFL!Month)
                    .Year = OldRowPFL!Year & ""

                    .CityID = IIf(IsDBNull(OldRowPFL!CityID), 0, OldRowPFL!CityID)
                    .TownlandID = IIf(IsDBNull(OldRowPFL!TownShipID), 0, OldRowPFL!TownShipID)
                    .CountyID = IIf(IsDBNull(OldRowPFL!CountyID), 0, OldRowPFL!CountyID)
                    .CountryID = IIf(IsDBNull(OldRowPFL!CountryID), 0, OldRowPFL!CountryID)
                    .StreetID = IIf(IsDBNull(OldRowPFL!StreetID), 0, OldRowPFL!StreetID)
                    .StateID = IIf(IsDBNull(OldRowPFL!StateID), 0, OldRowPFL!StateID)
                    .Section = OldRowPFL("Street#") & ""

                    .Sex = OldRowPFL!Sex & ""
                    .Age = OldRowPFL!Age & ""

                    ' In this branch the parish comes from the link row's Place4ID, unlike the
                    ' valuation branch, which uses the document's Place2ID.
                    .ParishID = IIf(IsDBNull(OldRowPFL!Place4ID), 0, OldRowPFL!Place4ID)
                    .RoleID = IIf(IsDBNull(OldRowPFL!Place5ID), 0, OldRowPFL!Place5ID)

            End Select

            Try
                oCensusBL.CensusUpdate(DocType, Details)
            Catch ex As Exception
                ' Only the message is carried over, prefixed with the PersonalFileID; the original
                ' exception is not attached.
                Throw New Exception("  [PFL:  PersonalFileID=" & OldRowPFL!PersonalFileID & "]  " & ex.Message & "")
            End Try

            Return True


        End With
    End Function

    ''' <summary>
    ''' Converts link rows of documents whose Extra1 maps to Canada, using the same load, relate and
    ''' clear steps as the census-substitute conversion, and returns the count as a string.
    ''' </summary>
    Private Function tblPeopleFileLinkCANCensus(ByVal st As stTablesArray, ByVal oOldFenvalixConnect As OleDbConnection, _
                                                ByVal oNewFenvalixConnect As OleDbConnection) As String

        Dim rowOld, rowOldPFL As DataRow, nGiven As Object
        Dim oCmd As New OleDbCommand
        Dim dbOld As New OleDbDataAdapter
        Dim DocDate As Date
        Dim DS1 As New DataSet
        dim DR As DataRelation
        Dim i As Integer  'Counts all instances
        Dim Country As String


        Dim sql As String

        'SQL statement to get everything from the Old Documents table
        sql = "select * from Document"
        dbOld.SelectCommand = New OleDbCommand(sql, oOldFenvalixConnect)
        dbOld.Fill(DS1, "Document")

        sql = "select * from PeopleFileLink"
        dbOld.SelectCommand = New OleDbCommand(sql, oOldFenvalixConnect)
        dbOld.Fill(DS1, "PeopleFileLink")

        DR = New DataRelation("rlDocument", DS1.Tables("Document").Columns("PersonalFileID"), DS1.Tables("PeopleFileLink").Columns("PersonalFileID"), False)
        ds1.Relations.Add(dr)

        FillCountriesList()

        ClearNewFenvalixTable(oNewFenvalixConnect, "tblPeopleFileLinkCANCensus")

        ' The US census link table is cleared here too, although this function adds no rows to it.
        ClearNewFenvalixTable(oNewFenvalixConnect, "tblPeopleFileLinkUSCensus")

        For Each rowOld In DR.ParentTable.Rows
            For Each rowOldPFL In rowold.GetChildRows("rlDocument")
                ' The country is computed per link row from the document's Extra1 and compared
                ' with "Canada" as an exact, case-sensitive string.
                Country = GetCountryByExtra1(rowOld!Extra1)
                If Country = "Canada" Then
                    BeginRowConversion(rowOld, i)
                    ' No DocType is passed to this row builder.
                    If AddNewRowTo_tblPeopleFileLinkCANCensus(rowOld, rowOldPFL, oNewFenvalixConnect, i + 1) Then
                        i = i + 1
                    End If
                    EndRowConversion(i)
                End If

                ' Unlike the census-substitute loop, this one checks for cancellation after every
                ' link row.
                DoEvents()
                If gCancelDBUpgrade Then
                    Return CStr(i)

                End If

                Next rowOldPFL
        Next rowOld
        Return CStr(i)

    End Function

End Class
