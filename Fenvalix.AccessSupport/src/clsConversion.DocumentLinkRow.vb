' Converts one row of an older people-file-link table into a new PeopleFileLinkDocument record and
' saves it. The document ID is found from the row's PersonalFileID and a census link is recorded.
' Then the fields all types share are filled, DocType picks a branch that copies the type-specific
' columns, and the object is handed to CBLDoc.DocumentUpdate. The code reads class-level state
' (mblnPFLEntered, mblnPFLColor, gstrUserName and oOldFenvalixConnect), so those must be set
' before this is called. Location text is read from the old database, while the document lookup
' uses the connection passed in.
Imports System.Data.OleDb
Imports Microsoft.VisualBasic.FileIO
Imports Fenvalix.Common
Partial Public Class clsConversion

    ''' <summary>
    ''' Returns True once the record is saved, and False when DocType has no branch below. A failed
    ''' save is rethrown with the PersonalFileID added to the message. Callers must pass a DocType,
    ''' because the branches only cover named enum members.
    ''' </summary>
    Private Function AddNewRowTo_tblPeopleFileLinkDocument(ByVal OldRowD As DataRow, ByVal OldRowPFL As DataRow, _
     ByVal oNewFenvalixConnect As OleDbConnection, ByVal i As Integer, Optional ByVal DocType As v3DocTypeEnum = -1) As Boolean

        Dim DocumentID As Integer
        ' PersonalFileID is passed to GetDocumentID as a string, and the lookup runs on the new
        ' connection.
        DocumentID = GetDocumentID(CStr(OldRowPFL("PersonalFileID")), oNewFenvalixConnect)
        Dim oCBLCensus As New CBLCensus

        ' The census link is written before the type check. For a DocType that falls to Case Else,
        ' the link already exists when the function returns False.
        oCBLCensus.CensusLink(DocType, DocumentID, OldRowPFL("PersonID"), "People")
        Dim oPFL As New CBLDoc.PeopleFileLinkDocument
        With oPFL
            .ID = MaxIDGet("tblPeopleFileLinkDocument", "ID")
            .DocumentID = DocumentID
            .PersonID = CInt(OldRowPFL("PersonID"))
            .DocumentTypeID = DocType
            ' A null ID column becomes 0, and the same IIf pattern is used for every ID below. IIf
            ' evaluates both arms, so the column is read twice; only the chosen value is kept.
            .SurnameID = IIf(IsDBNull(OldRowPFL("SurnameID")), 0, OldRowPFL("SurnameID"))
            .GivenID = IIf(IsDBNull(OldRowPFL("GivenID")), 0, OldRowPFL("GivenID"))
            ' Appending "" turns a null text column into an empty string, so free-text fields are
            ' never null.
            .Page = OldRowPFL("Page") & ""
            .Remarks = OldRowPFL("Remarks") & ""
            ' Only when mblnPFLEntered is set and the old row's Entered is True does the record
            ' get today's date and the current user. Otherwise it gets GetDefDate() and an empty
            ' user.
            If mblnPFLEntered Then
                If OldRowPFL("Entered") = True Then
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
            ' Fill in specific fields
            Select Case DocType
                ' Generic documents take only sex and age beyond the shared fields.
                Case v3DocTypeEnum.dtGenericDocument
                    .Sex = OldRowPFL("Sex") & ""
                    .Age = OldRowPFL("Age") & ""
                ' Funeral records reuse old columns under new meanings: PensionerName becomes the
                ' informant, Veteran's Widow the spouse, FTongue and MTongue the parents'
                ' birthplaces, and Disability the cause.
                Case v3DocTypeEnum.dtFuneralRecord
                    .Day = OldRowPFL("Day") & ""
                    ' The old month is stored by name and converted to a number with
                    ' GetMonthNumberByName.
                    .MonthID = GetMonthNumberByName(OldRowPFL("Month"))
                    .Year = OldRowPFL("Year") & ""
                    .CityID = IIf(IsDBNull(OldRowPFL("CityID")), 0, OldRowPFL("CityID"))
                    .TownShipID = IIf(IsDBNull(OldRowPFL("TownShipID")), 0, OldRowPFL("TownShipID"))
                    .CountyID = IIf(IsDBNull(OldRowPFL("CountyID")), 0, OldRowPFL("CountyID"))
                    .CountryID = IIf(IsDBNull(OldRowPFL("CountryID")), 0, OldRowPFL("CountryID"))
                    .StreetID = IIf(IsDBNull(OldRowPFL("StreetID")), 0, OldRowPFL("StreetID"))
                    .StateID = IIf(IsDBNull(OldRowPFL("StateID")), 0, OldRowPFL("StateID"))
                    .StreetNo = OldRowPFL("Street#") & ""
                    ' Color is copied only when mblnPFLColor is set. Otherwise the column is not
                    ' read and the property keeps its initial value.
                    If mblnPFLColor Then .Color = OldRowPFL("Color") & ""
                    .Sex = OldRowPFL("Sex") & ""
                    .Age = OldRowPFL("Age") & ""
                    .Marital = OldRowPFL("M/S/Wd") & ""
                    ' Names are stored as dictionary IDs, looked up in name mode from the old
                    ' text.
                    .ParentsID = GetDictID(CBLDictionary.DictionaryModesEnum.dmName, OldRowPFL("Father"))
                    .Parents_MotherID = GetDictID(CBLDictionary.DictionaryModesEnum.dmName, OldRowPFL("Mother"))
                    .BirthPlace = OldRowPFL("BirthPlace") & ""
                    .FBirthPlace = OldRowPFL("FTongue") & ""
                    .MBirthPlace = OldRowPFL("MTongue") & ""
                    .InformantID = GetDictID(CBLDictionary.DictionaryModesEnum.dmName, OldRowPFL("PensionerName"))
                    .SpouseID = GetDictID(CBLDictionary.DictionaryModesEnum.dmName, OldRowPFL("Veteran'sWidow"))
                    .Cause = OldRowPFL("Disability") & ""
                    .OccupationID = IIf(IsDBNull(OldRowPFL("OccupationID")), 0, OldRowPFL("OccupationID"))
                    ' Extras
                    .ParishID = IIf(IsDBNull(OldRowPFL("Place4ID")), 0, OldRowPFL("Place4ID"))
                    .RoleID = IIf(IsDBNull(OldRowPFL("Place5ID")), 0, OldRowPFL("Place5ID"))
                    ' AndAlso makes sure the <> 0 test never runs on a null. Both null and 0 leave
                    ' BurialID at 0 without querying.
                    If Not IsDBNull(OldRowPFL("LocationID")) AndAlso OldRowPFL("LocationID") <> 0 Then
                        Dim oThing As Object
                        ' The location text is read through the old connection, oOldFenvalixConnect,
                        ' not through the connection passed in. It is then mapped to a place entry
                        ' in the new dictionary by its text.
                        Dim oCmd As New OleDb.OleDbCommand("Select Location from tblLocation Where LocationID=?", oOldFenvalixConnect)
                        ' OleDb binds ? placeholders by position, so the parameter name here is
                        ' only a label.
                        oCmd.Parameters.AddWithValue("LocationID", OldRowPFL("LocationID"))
                        oThing = oCmd.ExecuteScalar
                        Dim PlaceOfBurial As String
                        ' A null Location becomes "" before the place-mode dictionary lookup.
                        If IsDBNull(oThing) Then PlaceOfBurial = "" Else PlaceOfBurial = oThing
                        .BurialID = GetDictID(CBLDictionary.DictionaryModesEnum.dmPlace, PlaceOfBurial)
                    Else
                        .BurialID = 0
                    End If
                    ' Extra11 to Extra18 map by position onto the funeral fields, with Extra13 and
                    ' Extra16 turned into name IDs.
                    .Birthdate = OldRowPFL("Extra11") & ""
                    .Informantadd = OldRowPFL("Extra12") & ""
                    .PhysicianID = GetDictID(CBLDictionary.DictionaryModesEnum.dmName, OldRowPFL("Extra13"))
                    .Physadd = OldRowPFL("Extra14") & ""
                    .BurialDate = OldRowPFL("Extra15") & ""
                    .UndertakerID = GetDictID(CBLDictionary.DictionaryModesEnum.dmName, OldRowPFL("Extra16"))
                    .Uaddress = OldRowPFL("Extra17") & ""
                    .SSN = OldRowPFL("Extra18") & ""
                    ' Extra20 holds the primary flag, and a null becomes False.
                    .Primary = IIf(IsDBNull(OldRowPFL("Extra20")), False, OldRowPFL("Extra20"))

                ' Death records have no street fields. The old BirthPlace column becomes
                ' DeathPlace, Read becomes Shipment, and Rank, Company and Reg/Vess become lot,
                ' section and grave.
                Case v3DocTypeEnum.dtDeathRecord
                    .Day = OldRowPFL("Day") & ""
                    .MonthID = GetMonthNumberByName(OldRowPFL("Month"))
                    .Year = OldRowPFL("Year") & ""
                    .CityID = IIf(IsDBNull(OldRowPFL("CityID")), 0, OldRowPFL("CityID"))
                    .TownShipID = IIf(IsDBNull(OldRowPFL("TownShipID")), 0, OldRowPFL("TownShipID"))
                    .CountyID = IIf(IsDBNull(OldRowPFL("CountyID")), 0, OldRowPFL("CountyID"))
                    .CountryID = IIf(IsDBNull(OldRowPFL("CountryID")), 0, OldRowPFL("CountryID"))
                    .StateID = IIf(IsDBNull(OldRowPFL("StateID")), 0, OldRowPFL("StateID"))
                    .Sex = OldRowPFL("Sex") & ""
                    .Age = OldRowPFL("Age") & ""
                    .DeathPlace = OldRowPFL("BirthPlace") & ""
                    .Shipment = IIf(IsDBNull(OldRowPFL("Read")), False, OldRowPFL("Read"))
                    .BillPayerID = GetDictID(CBLDictionary.DictionaryModesEnum.dmName, OldRowPFL("PensionerName"))
                    .KinID = GetDictID(CBLDictionary.DictionaryModesEnum.dmName, OldRowPFL("Veteran'sWidow"))
                    .Cause = OldRowPFL("Disability") & ""
                    .LotNo = OldRowPFL("Rank") & ""
                    .Section = OldRowPFL("Company") & ""
                    .Grave = OldRowPFL("Reg/Vess") & ""
                    ' Extras
                    .ParishID = IIf(IsDBNull(OldRowPFL("Place4ID")), 0, OldRowPFL("Place4ID"))
                    .RoleID = IIf(IsDBNull(OldRowPFL("Place5ID")), 0, OldRowPFL("Place5ID"))
                    .Billadd = OldRowPFL("Extra12") & ""
                    .PhysicianID = GetDictID(CBLDictionary.DictionaryModesEnum.dmName, OldRowPFL("Extra13"))
                    .Physadd = OldRowPFL("Extra14") & ""
                    .Deathdate = OldRowPFL("Extra15") & ""
                    .Residence = OldRowPFL("Extra16") & ""
                    .Funeral = OldRowPFL("Extra17") & ""
                    .Primary = IIf(IsDBNull(OldRowPFL("Extra20")), False, OldRowPFL("Extra20"))
                    ' The same location lookup as for funerals, and again the result goes to
                    ' BurialID.
                    If Not IsDBNull(OldRowPFL("LocationID")) AndAlso OldRowPFL("LocationID") <> 0 Then
                        Dim oThing As Object
                        Dim oCmd As New OleDb.OleDbCommand("Select Location from tblLocation Where LocationID=?", oOldFenvalixConnect)
                        oCmd.Parameters.AddWithValue("LocationID", OldRowPFL("LocationID"))
                        oThing = oCmd.ExecuteScalar
                        Dim PlaceOfBurial As String
                        If IsDBNull(oThing) Then PlaceOfBurial = "" Else PlaceOfBurial = oThing
                        .BurialID = GetDictID(CBLDictionary.DictionaryModesEnum.dmPlace, PlaceOfBurial)
                    Else
                        .BurialID = 0
                    End If

                ' Six record types share one mapping. Here the location text fills PlaceID rather
                ' than BurialID.
                Case v3DocTypeEnum.dtBirthRecord, v3DocTypeEnum.dtMarriageRecord, v3DocTypeEnum.dtNaturalization, _
                    v3DocTypeEnum.dtPassengerListEarly, v3DocTypeEnum.dtPassengerListLater, v3DocTypeEnum.dtDeed
                    .Day = OldRowPFL("Day") & ""
                    .MonthID = GetMonthNumberByName(OldRowPFL("Month"))
                    .Year = OldRowPFL("Year") & ""
                    .CityID = IIf(IsDBNull(OldRowPFL("CityID")), 0, OldRowPFL("CityID"))
                    .TownShipID = IIf(IsDBNull(OldRowPFL("TownShipID")), 0, OldRowPFL("TownShipID"))
                    .CountyID = IIf(IsDBNull(OldRowPFL("CountyID")), 0, OldRowPFL("CountyID"))
                    .CountryID = IIf(IsDBNull(OldRowPFL("CountryID")), 0, OldRowPFL("CountryID"))
                    .StreetID = IIf(IsDBNull(OldRowPFL("StreetID")), 0, OldRowPFL("StreetID"))
                    .StateID = IIf(IsDBNull(OldRowPFL("StateID")), 0, OldRowPFL("StateID"))
                    .StreetNo = OldRowPFL("Street#") & ""
                    .Sex = OldRowPFL("Sex") & ""
                    .Age = OldRowPFL("Age") & ""
                    .ParentsID = GetDictID(CBLDictionary.DictionaryModesEnum.dmName, OldRowPFL("Father"))
                    .Parents_MotherID = GetDictID(CBLDictionary.DictionaryModesEnum.dmName, OldRowPFL("Mother"))
                    .SpouseID = GetDictID(CBLDictionary.DictionaryModesEnum.dmName, OldRowPFL("Veteran'sWidow"))
                    ' Extras
                    .ParishID = IIf(IsDBNull(OldRowPFL("Place4ID")), 0, OldRowPFL("Place4ID"))
                    .RoleID = IIf(IsDBNull(OldRowPFL("Place5ID")), 0, OldRowPFL("Place5ID"))
                    If Not IsDBNull(OldRowPFL("LocationID")) AndAlso OldRowPFL("LocationID") <> 0 Then
                        Dim oThing As Object
                        Dim oCmd As New OleDb.OleDbCommand("Select Location from tblLocation Where LocationID=?", oOldFenvalixConnect)
                        oCmd.Parameters.AddWithValue("LocationID", OldRowPFL("LocationID"))
                        oThing = oCmd.ExecuteScalar
                        Dim p As String
                        If IsDBNull(oThing) Then p = "" Else p = oThing
                        .PlaceID = GetDictID(CBLDictionary.DictionaryModesEnum.dmPlace, p)
                    Else
                        .PlaceID = 0
                    End If
                    .Primary = IIf(IsDBNull(OldRowPFL("Extra20")), False, OldRowPFL("Extra20"))

                ' SSDI writes the date to Dday, Month_DiedID and Dyear. p is declared outside the
                ' location test so its text is still available for the remarks step below.
                Case v3DocTypeEnum.dtSSDI
                    Dim p As String = ""
                    .Dday = OldRowPFL("Day") & ""
                    .Month_DiedID = GetMonthNumberByName(OldRowPFL("Month"))
                    .Dyear = OldRowPFL("Year") & ""
                    .CityID = IIf(IsDBNull(OldRowPFL("CityID")), 0, OldRowPFL("CityID"))
                    .TownShipID = IIf(IsDBNull(OldRowPFL("TownShipID")), 0, OldRowPFL("TownShipID"))
                    .CountyID = IIf(IsDBNull(OldRowPFL("CountyID")), 0, OldRowPFL("CountyID"))
                    .CountryID = IIf(IsDBNull(OldRowPFL("CountryID")), 0, OldRowPFL("CountryID"))
                    .StreetID = IIf(IsDBNull(OldRowPFL("StreetID")), 0, OldRowPFL("StreetID"))
                    .StateID = IIf(IsDBNull(OldRowPFL("StateID")), 0, OldRowPFL("StateID"))
                    .Sex = OldRowPFL("Sex") & ""
                    .Age = OldRowPFL("Age") & ""
                    .ParentsID = GetDictID(CBLDictionary.DictionaryModesEnum.dmName, OldRowPFL("Father"))
                    .Parents_MotherID = GetDictID(CBLDictionary.DictionaryModesEnum.dmName, OldRowPFL("Mother"))
                    .SpouseID = GetDictID(CBLDictionary.DictionaryModesEnum.dmName, OldRowPFL("Veteran'sWidow"))
                    ' Extras
                    .ParishID = IIf(IsDBNull(OldRowPFL("Place4ID")), 0, OldRowPFL("Place4ID"))
                    .RoleID = IIf(IsDBNull(OldRowPFL("Place5ID")), 0, OldRowPFL("Place5ID"))
                    If Not IsDBNull(OldRowPFL("LocationID")) AndAlso OldRowPFL("LocationID") <> 0 Then
                        Dim oThing As Object
                        Dim oCmd As New OleDb.OleDbCommand("Select Location from tblLocation Where LocationID=?", oOldFenvalixConnect)
                        oCmd.Parameters.AddWithValue("LocationID", OldRowPFL("LocationID"))
                        oThing = oCmd.ExecuteScalar
                        If IsDBNull(oThing) Then p = "" Else p = oThing
                        .PlaceID = GetDictID(CBLDictionary.DictionaryModesEnum.dmPlace, p)
                    Else
                        .PlaceID = 0
                    End If
                    ' The location text goes on its own line ahead of the old remarks. With
                    ' location "X" and remarks "Y" this gives "X" & vbCrLf & "Y". With no
                    ' location, p stays "", and the remarks are kept as they are.
                    If p <> "" Then .Remarks = p & vbCrLf & .Remarks
                    .Primary = IIf(IsDBNull(OldRowPFL("Extra20")), False, OldRowPFL("Extra20"))
                ' An unhandled type returns here, so nothing is saved.
                Case Else
                    Return False
            End Select

            Try
                Dim oNewPFLDoc As New CBLDoc
                ' The save is always of type dtGenericDocument (11, the document link branch). The record's own type travels in
                ' DocumentTypeID.
                oNewPFLDoc.DocumentUpdate(v3DocTypeEnum.dtGenericDocument, oPFL)
            Catch ex As Exception
                ' Only the message text of the caught error is carried on. For PersonalFileID 42
                ' and message "x", the new message is "  [PFL:  PersonalFileID=42]  x".
                Throw New Exception("  [PFL:  PersonalFileID=" & OldRowPFL("PersonalFileID") & "]  " & ex.Message & "")
            End Try

            ' Reached only after DocumentUpdate returns without throwing.
            Return True
        End With
    End Function

End Class
