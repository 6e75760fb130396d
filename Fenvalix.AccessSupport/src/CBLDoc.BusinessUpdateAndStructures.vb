' Updates deeds, tax records, funeral records and death records through a shared OleDb command,
' counts documents by personal file ID, and declares the value structures that carry document,
' person-link, repository and source data. An update goes through DocumentBusinessUpdate, which
' picks a branch by document type and clears the shared command's parameters.
' DocumentsBusinessDetailParametersFill then loads them from a BusinessDocumentDetail in a fixed
' order, and the named stored query runs as a non-query. The GetPFNCount overloads read through
' their own command on the same connection, so they leave the shared command's parameter list
' alone. The structures hold no behavior.
Imports Fenvalix.Common.FamilyTreeCommon
Imports Fenvalix.Common
Imports System.Data.OleDb
Imports Fenvalix.Common.Interface
Imports System.IO

Partial Public Class CBLDoc

#Region "Documents"

#Region "Fill command paramaters"
    ''' <summary>
    ''' Loads the shared command with one parameter per business-document column, turning empty
    ''' strings and zero IDs into DBNull so the database stores NULL rather than "" or 0. It binds
    ''' 44 parameters, and 45 when updating, because the record ID is added last.
    ''' </summary>
    Public Overloads Sub DocumentsBusinessDetailParametersFill(ByVal iActiontype As enmActionTypes, ByVal PFLDoc As BusinessDocumentDetail)

        ' This writes to the command held by gclsDAFenvalix, not to this instance. The caller
        ' must clear the command's parameters first, or old entries sit in front of these and
        ' shift every position.
        With MCommon.gclsDAFenvalix.mcomCommand.Parameters
            ' OleDb binds parameters by position, not by name, so the order of these calls must
            ' match the order of the placeholders in the stored query. Moving or inserting a line
            ' shifts every later value into the wrong column.
            .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_AKA), IIf(PFLDoc.AKA = "", System.DBNull.Value, PFLDoc.AKA))
            .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_INDUSTRY), IIf(PFLDoc.Industry = "", System.DBNull.Value, PFLDoc.Industry))
            .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_RANGE), IIf(PFLDoc.Range = "", System.DBNull.Value, PFLDoc.Range))
            .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_SECTION), IIf(PFLDoc.Section = "", System.DBNull.Value, PFLDoc.Section))
            .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_TOWNSHIPNO), IIf(PFLDoc.TownshipNo = "", System.DBNull.Value, PFLDoc.TownshipNo))
            .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_SIZE), IIf(PFLDoc.Size = "", System.DBNull.Value, PFLDoc.Size))
            ' Integer IDs use 0 to mean "not set". For example, RoleID 0 is sent as NULL and
            ' RoleID 7 is sent as 7, so a real ID of 0 can never be stored through this path.
            .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_ROLEID), IIf(PFLDoc.RoleID = 0, System.DBNull.Value, PFLDoc.RoleID))
            .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_PLACEID), IIf(PFLDoc.PlaceID = 0, System.DBNull.Value, PFLDoc.PlaceID))
            ' These names are passed as literals instead of column constants. FieldNameToParamName
            ' only supplies the parameter's name, so this does not affect which position the value
            ' binds to.
            .AddWithValue(FieldNameToParamName("StateID"), IIf(PFLDoc.StateID = 0, System.DBNull.Value, PFLDoc.StateID))
            .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_PARISHID), IIf(PFLDoc.ParishID = 0, System.DBNull.Value, PFLDoc.ParishID))
            .AddWithValue(FieldNameToParamName("CityID"), IIf(PFLDoc.CityID = 0, System.DBNull.Value, PFLDoc.CityID))
            .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_TWSPID), IIf(PFLDoc.TwspID = 0, System.DBNull.Value, PFLDoc.TwspID))
            .AddWithValue(FieldNameToParamName("CountyID"), IIf(PFLDoc.CountyID = 0, System.DBNull.Value, PFLDoc.CountyID))
            .AddWithValue(FieldNameToParamName("CountryID"), IIf(PFLDoc.CountryID = 0, System.DBNull.Value, PFLDoc.CountryID))
            ' The free-text Street value is bound under the STREETNO2 column's parameter name,
            ' while the separate StreetID below carries the lookup key.
            .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_STREETNO2), IIf(PFLDoc.Street = "", System.DBNull.Value, PFLDoc.Street))
            .AddWithValue(FieldNameToParamName("StreetID"), IIf(PFLDoc.StreetID = 0, System.DBNull.Value, PFLDoc.StreetID))
            ' Year and Day are kept as strings, so a partial date such as Year "1890" with Day ""
            ' is sent as the text "1890" and a NULL day, with no date parsing.
            .AddWithValue(FieldNameToParamName("Year"), IIf(PFLDoc.Year = "", System.DBNull.Value, PFLDoc.Year))
            .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_MONTHID), IIf(PFLDoc.MonthID = 0, System.DBNull.Value, PFLDoc.MonthID))
            .AddWithValue(FieldNameToParamName("Day"), IIf(PFLDoc.Day = "", System.DBNull.Value, PFLDoc.Day))
            .AddWithValue(FieldNameToParamName("Cost"), IIf(PFLDoc.Cost = "", System.DBNull.Value, PFLDoc.Cost))
            .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_REMARKS), IIf(PFLDoc.Remarks = "", System.DBNull.Value, PFLDoc.Remarks))
            .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_PAGE), IIf(PFLDoc.Page = "", System.DBNull.Value, PFLDoc.Page))
            .AddWithValue(FieldNameToParamName("Description"), IIf(PFLDoc.Description = "", System.DBNull.Value, PFLDoc.Description))

            ' UpdateDate and UpdatedBy get no NULL mapping. An unset DateTime goes to the database
            ' as its default value, and an unset UpdatedBy goes as whatever the field holds.
            .AddWithValue(FieldNameToParamName("UpdateDate"), PFLDoc.UpdateDate)
            .AddWithValue(FieldNameToParamName("UpdatedBy"), PFLDoc.UpdatedBy)
            .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_LOTNO), IIf(PFLDoc.LotNo = "", System.DBNull.Value, PFLDoc.LotNo))
            .AddWithValue(FieldNameToParamName("BlockNo"), IIf(PFLDoc.BlockNo = "", System.DBNull.Value, PFLDoc.BlockNo))
            .AddWithValue(FieldNameToParamName("LotSize"), IIf(PFLDoc.LotSize = "", System.DBNull.Value, PFLDoc.LotSize))
            .AddWithValue(FieldNameToParamName("RangeNo"), IIf(PFLDoc.RangeNo = "", System.DBNull.Value, PFLDoc.RangeNo))
            .AddWithValue(FieldNameToParamName("SectionNo"), IIf(PFLDoc.SectionNo = "", System.DBNull.Value, PFLDoc.SectionNo))
            ' The property and tax amounts are sent as raw strings. Any numeric meaning or
            ' conversion is left to the stored query and column types, and an empty amount becomes
            ' NULL instead of zero.
            .AddWithValue(FieldNameToParamName("PropRealCash"), IIf(PFLDoc.PropRealCash = "", System.DBNull.Value, PFLDoc.PropRealCash))
            .AddWithValue(FieldNameToParamName("PropPersCash"), IIf(PFLDoc.PropPersCash = "", System.DBNull.Value, PFLDoc.PropPersCash))
            .AddWithValue(FieldNameToParamName("PropReal"), IIf(PFLDoc.PropReal = "", System.DBNull.Value, PFLDoc.PropReal))
            .AddWithValue(FieldNameToParamName("PropPers"), IIf(PFLDoc.PropPers = "", System.DBNull.Value, PFLDoc.PropPers))
            .AddWithValue(FieldNameToParamName("TaxGen"), IIf(PFLDoc.TaxGen = "", System.DBNull.Value, PFLDoc.TaxGen))
            .AddWithValue(FieldNameToParamName("TaxHigh"), IIf(PFLDoc.TaxHigh = "", System.DBNull.Value, PFLDoc.TaxHigh))
            .AddWithValue(FieldNameToParamName("TaxElec"), IIf(PFLDoc.TaxElec = "", System.DBNull.Value, PFLDoc.TaxElec))
            .AddWithValue(FieldNameToParamName("TaxOther1"), IIf(PFLDoc.TaxOther1 = "", System.DBNull.Value, PFLDoc.TaxOther1))
            .AddWithValue(FieldNameToParamName("TaxOther2"), IIf(PFLDoc.TaxOther2 = "", System.DBNull.Value, PFLDoc.TaxOther2))
            .AddWithValue(FieldNameToParamName("TaxOther3"), IIf(PFLDoc.TaxOther3 = "", System.DBNull.Value, PFLDoc.TaxOther3))
            .AddWithValue(FieldNameToParamName("TaxTotal"), IIf(PFLDoc.TaxTotal = "", System.DBNull.Value, PFLDoc.TaxTotal))

            ' SurnameID and GivenID follow the same rule as the other IDs, with 0 sent as NULL, so
            ' a detail with no name linked clears both columns.
            .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_SURNAMEID), IIf(PFLDoc.SurnameID = 0, System.DBNull.Value, PFLDoc.SurnameID))
            .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_GIVENID), IIf(PFLDoc.GivenID = 0, System.DBNull.Value, PFLDoc.GivenID))
            .AddWithValue(FieldNameToParamName("LineNo"), IIf(PFLDoc.LineNo = "", System.DBNull.Value, PFLDoc.LineNo))

            ' The record ID is appended only for atUpdate and always comes last, which matches a
            ' query whose WHERE placeholder follows all the SET values. Any other action type
            ' binds the 44 column values with no ID.
            If iActiontype = enmActionTypes.atUpdate Then
                .AddWithValue(FieldNameToParamName(PFL_DOCUMENTS_COL_ID), PFLDoc.ID)
            End If
        End With

    End Sub

#End Region

#Region "Update  Business Document  Persistance layer"
    ''' <summary>
    ''' Saves a business document detail for the four supported document types and returns the value
    ''' from the query execution. Any other document type skips the database and returns 0.
    ''' </summary>
    Public Function DocumentBusinessUpdate(ByVal iDocumentType As v3DocTypeEnum, ByRef iBusinessDocumentDetail As Object) As Integer

        Dim args As New ArrayList ' arguments for sp in execution order
        Dim param As New OleDbParameter
        ' Stays 0 unless one of the branches below runs, and is narrowed to Integer on return.
        Dim RetVal As Long
        Dim SPName As String

        Try

            ' Only deeds, tax records, funeral records and death records are handled. Every other
            ' v3DocTypeEnum value falls through without executing anything.
            Select Case iDocumentType

                Case v3DocTypeEnum.dtDeed, v3DocTypeEnum.dtTaxRecord
                    ' The argument is passed ByRef but never reassigned, so the caller's variable
                    ' is unchanged. A value that is not a BusinessDocumentDetail throws
                    ' InvalidCastException here, which the OleDbException handler below does not
                    ' catch.
                    Dim biPFLDoc As BusinessDocumentDetail = CType(iBusinessDocumentDetail, BusinessDocumentDetail)
                    ' The fill method writes to the shared command in gclsDAFenvalix, so this new
                    ' instance holds no state that the update relies on.
                    Dim clsBLLI As New CBLDoc
                    SPName = PFL_BUSINESS_UPDATE
                    ' Clearing must come before the fill. Otherwise parameters left from an
                    ' earlier call would precede these and shift every positional binding.
                    gclsDAFenvalix.mcomCommand.Parameters.Clear()
                    clsBLLI.DocumentsBusinessDetailParametersFill(enmActionTypes.atUpdate, biPFLDoc)
                    ' Runs the stored update as a non-query with no extra argument. Its return
                    ' value becomes this function's result.
                    RetVal = gclsDAFenvalix.SPExecute(SPName, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, Nothing)

                ' Funeral and death records use exactly the same query and parameter list as deeds and tax
                ' records. A change to one branch has to be made in both.
                Case v3DocTypeEnum.dtFuneralRecord, v3DocTypeEnum.dtDeathRecord
                    Dim biPFLDoc As BusinessDocumentDetail = CType(iBusinessDocumentDetail, BusinessDocumentDetail)
                    Dim clsBLLI As New CBLDoc
                    SPName = PFL_BUSINESS_UPDATE
                    gclsDAFenvalix.mcomCommand.Parameters.Clear()
                    clsBLLI.DocumentsBusinessDetailParametersFill(enmActionTypes.atUpdate, biPFLDoc)
                    RetVal = gclsDAFenvalix.SPExecute(SPName, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, Nothing)
            End Select

        Catch excep As OleDbException
            ' Only the message is kept. Callers receive a plain System.Exception instead of an
            ' OleDbException, and the original error details are lost. Non-OleDb exceptions pass
            ' through unchanged.
            Throw New Exception(excep.Message)
        End Try

        Return RetVal
    End Function

#End Region

#End Region

    'RETURN the count of documents with the same PFN
    Friend Function GetPFNCount(ByVal pfn As String) As Integer
        ' Uses a fresh command on the shared connection instead of mcomCommand, so counting does
        ' not disturb parameters being built for an update. The Using block disposes the command
        ' on every path, including the early return.
        Using cmd As OleDb.OleDbCommand = gclsDAFenvalix.Connection.CreateCommand
        ' A null or empty PFN returns 0 without querying, so a blank ID is never counted against
        ' rows whose PersonalFileID is empty or NULL.
        If String.IsNullOrEmpty(pfn) Then
            Return 0
        End If
        ' The "?" placeholder is positional in OleDb. The "@PersonalFileID" name below is only a
        ' label, and the single value binds to this one marker.
        cmd.CommandText = "SELECT COUNT(*) FROM tblDocuments WHERE PersonalFileID = ?"
        cmd.Parameters.AddWithValue("@PersonalFileID", pfn)
        ' COUNT(*) yields a single number even when no rows match, so the scalar is converted to
        ' Integer and a PFN with no documents gives 0.
        Dim cnt As Integer = cmd.ExecuteScalar
        If IsDBNull(cnt) Then
            cnt = 0
        End If
        Return cnt
        End Using
    End Function

    'OrigPfn is the name of the Original PFN used as the PFLink when  the SFN is changed
    Friend Function GetPFNCount(ByVal pfn As String, ByVal OrigPfn As String) As Integer
        ' The base count is taken first and is the result whenever OrigPfn is empty, so callers
        ' with no original PFN get the plain count.
        Dim pcnt As Integer = GetPFNCount(pfn)
        If Not String.IsNullOrEmpty(OrigPfn) Then
            If String.IsNullOrEmpty(pfn) Then
                Return 0
            End If
            ' The comparison is case-insensitive through ToLower. For example, pfn "AB12" with
            ' OrigPfn "ab12" and 3 matching rows gives 3 - 1 = 2, while OrigPfn "AB13" leaves the
            ' result at 3.
            If OrigPfn.ToLower = pfn.ToLower Then
                pcnt -= 1
            End If
        End If
        Return pcnt
    End Function

    ''' <summary>
    ''' Carries the values for one business document row. DocumentsBusinessDetailParametersFill
    ''' reads it with empty strings and zero integers treated as NULL, and ID must be set for an
    ''' update because it binds as the final parameter.
    ''' </summary>
    Public Structure BusinessDocumentDetail
        ''' <summary>
        ''' Held as a String even though the other structures use Integer keys. It is passed to the
        ''' update as-is, with no conversion and no NULL mapping.
        ''' </summary>
        Public ID As String
        Public AKA As String
        Public CityID As Integer
        Public TwspID As Integer
        Public CountyID As Integer
        Public CountryID As Integer
        Public StreetID As Integer
        Public StateID As Integer
        Public Industry As String
        Public Range As String
        Public Section As String
        Public TownshipNo As String
        Public Size As String
        Public RoleID As Integer
        Public PlaceID As Integer
        Public ParishID As Integer
        Public Street As String
        Public Year As String
        Public MonthID As Integer
        Public Day As String
        Public Cost As String
        Public Remarks As String
        Public Page As String
        Public Description As String
        Public UpdateDate As DateTime
        Public UpdatedBy As String
        Public SurnameID As Integer
        Public GivenID As Integer
        Public LineNo As String
        Public LotNo As String
        Public BlockNo As String
        Public LotSize As String
        Public RangeNo As String
        Public SectionNo As String
        Public PropRealCash As String
        Public PropPersCash As String
        Public PropReal As String
        Public PropPers As String
        Public TaxGen As String
        Public TaxHigh As String
        Public TaxElec As String
        Public TaxOther1 As String
        Public TaxOther2 As String
        Public TaxOther3 As String
        Public TaxTotal As String
        ''' <summary>
        ''' AptSuite through Improvments are not read by DocumentsBusinessDetailParametersFill, so
        ''' setting them here has no effect on the business update.
        ''' </summary>
        Public AptSuite As String
        Public O_R As String
        Public DatePurchased As String
        Public PurchasedInstr As String
        Public PurchasePrice As String
        Public PurchasedFrom As String
        Public DateSold As String
        Public SalePrice As String
        Public SoldTo As String
        Public Improvments As String
    End Structure

    ''' <summary>
    ''' A plain value record for a general document row. Being a structure, assigning it copies
    ''' every field, but the Thumbnail array is shared by reference between copies.
    ''' </summary>
    Public Structure Document
        Public ID As Integer
        Public PersonalFileID As String
        Public Roll As String
        Public MPub As String
        Public Year As String
        Public Month As Integer
        Public Day As String
        Public YearPub As String
        Public RepositoryID As Integer
        Public StreetID As Integer
        Public CityID As Integer
        Public TownshipID As Integer
        Public CountyID As Integer
        Public StateID As Integer
        Public CountryID As Integer
        Public TypeID As Integer
        Public TitleID As Integer
        Public EventID As Integer
        ''' <summary>
        ''' Typed as v3DocTypeEnum, the same enum DocumentBusinessUpdate switches on, so its value
        ''' selects which update branch applies to a document.
        ''' </summary>
        Public DocumentTypeID As v3DocTypeEnum
        Public CallNo As String
        Public ED As String
        Public SD As String
        Public OS As String
        Public OnFormB As String
        Public Head As Boolean
        Public All As Boolean
        Public Place1ID As Integer
        Public Place2ID As Integer
        Public Place3ID As Integer
        Public Place4ID As Integer
        Public Place5ID As Integer
        Public Extra1 As String
        Public Extra2 As String
        Public Extra3 As String
        Public Extra4 As String
        Public Extra5 As String
        Public Extra6 As String
        Public Extra7 As String
        Public Extra8 As String
        Public Extra9 As String
        Public Extra10 As String
        Public FHL As String
        Public Item As String
        Public Description As String
        Public File As String
        Public FileType As String
        Public HistoricName As String
        Public OtherName As String
        Public HistoricFunction As String
        Public CurrentFunction As String
        Public Ownership As String
        Public Foundation As String
        Public Walls As String
        Public Roof As String
        Public Other As String
        Public OtherBuildingsFeatures As String
        Public History As String
        Public Maps As String
        Public TitleSearch As String
        Public OriginalOwner As String
        Public HistoricalSignificance As String
        Public SignificanceStatement As String
        Public SearchObjective As String
        Public TimePeriod As String
        Public Results As String
        Public ParishID As Integer
        Public ParishSubID As Integer
        Public FarmID As Integer
        Public DistrictID As Integer
        Public VillageID As Integer
        ''' <summary>
        ''' Holds raw image bytes. A Nothing array means no thumbnail has been loaded.
        ''' </summary>
        Public Thumbnail() As Byte
        Public ShipName As String
        Public DepPort As String
        Public ArPort As String
        ''' <summary>
        ''' A DateTime cannot be Nothing, so an unset value is DateTime.MinValue rather than an
        ''' empty value.
        ''' </summary>
        Public UpdateDate As DateTime
        Public UpdatedBy As String
        Public RegDID As Integer
        Public RegDNo As String
        Public SubRDID As Integer
        Public SubRDNo As String
        Public ED2 As String
    End Structure

    ''' <summary>
    ''' Inside a Structure, "Dim" declares Public fields, so every member here is as accessible as
    ''' the Public fields of the structures above.
    ''' </summary>
    Public Structure PeopleFileLinkDocument
        Dim ID As Integer ' Primary KEY
        Dim PersonID As Integer ' Related to tblPerson
        Dim DocumentID As Integer ' Related to tblDocument
        Dim DocumentTypeID As Integer ' Related to tblDocumentType
        Dim SpouseID As Integer ' Related to tblPerson (Document only)
        Dim Parents_MotherID As Integer ' Related to tblPerson (Document only)
        Dim ParentsID As Integer ' Related to tblPerson
        ''' <summary>
        ''' Otherdate, Year, Day and the other date parts are free-text strings, so partial or
        ''' approximate dates can be held without parsing.
        ''' </summary>
        Dim Otherdate As String
        Dim OccupationID As Integer ' Related to tblOccupation
        Dim Primary As Boolean
        Dim RoleID As Integer ' Related to tblRole
        Dim PlaceID As Integer ' Related to tblPlace
        Dim StateID As Integer ' Related to tblPlace
        Dim ParishID As Integer ' Related to tblPlace
        Dim CityID As Integer ' Related to tblPlace
        Dim TownShipID As Integer ' Related to tblPlace
        Dim CountyID As Integer ' Related to tblPlace
        Dim CountryID As Integer ' Related to tblPlace
        Dim StreetNo As String
        Dim StreetID As Integer ' Related to tblStreet
        Dim Year As String
        Dim MonthID As Integer ' Related to tblMonths
        Dim Day As String
        Dim Age As String
        Dim Sex As String
        Dim Remarks As String
        Dim GivenID As Integer ' Related to tblGiven
        Dim SurnameID As Integer ' Related to tblSurnames
        Dim Surname As String
        Dim GivenName As String
        Dim Page As String
        Dim Legitimate As Boolean
        Dim Stillborn As String
        Dim Dead As String
        Dim MIndustry As String
        ''' <summary>
        ''' The mother-side fields from Occupation_MotherID to Street_MatherID mirror the person's
        ''' own place and occupation IDs, and the father-side fields further down follow the same
        ''' pattern.
        ''' </summary>
        Dim Occupation_MotherID As Integer
        Dim MAge As String
        Dim MColor As String
        Dim FColor As String
        Dim State_MatherID As Integer
        Dim Parish_MatherID As Integer
        Dim County_MatherID As Integer
        Dim TownShip_MatherID As Integer
        Dim City_MatherID As Integer
        Dim Country_MatherID As Integer
        Dim MotherStreetNo As String
        Dim Street_MatherID As Integer
        Dim BirthOrder As String
        Dim Noborn As String
        Dim Time As String
        Dim Industry As String
        Dim Physadd As String
        Dim PhysicianID As Integer
        Dim Informantadd As String
        Dim InformantID As Integer
        Dim MBirthPlace As String
        Dim FBirthPlace As String
        Dim Living As String
        Dim Color As String
        Dim Occupation_FatherID As Integer
        Dim State_FatherID As Integer
        Dim Parish_FatherID As Integer
        Dim City_FatherID As Integer
        Dim TownShip_FatherID As Integer
        Dim County_FatherID As Integer
        Dim Country_FatherID As Integer
        Dim Street_FatherID As Integer
        Dim BurialAddress As String
        Dim Cremated As Boolean
        Dim Injury As String
        Dim Duration As String
        Dim Contributory As String
        Dim SSN As String ' Deprecated
        Dim Uaddress As String
        Dim UndertakerID As Integer ' Related to tblSpouses
        Dim BurialDate As String
        Dim BurialID As Integer ' Related to tblBurialSite
        Dim Cause As String
        Dim BirthPlace As String
        Dim Marital As String
        Dim Birthdate As String
        Dim Description As String
        Dim Range As String
        Dim Section As String
        Dim TownshipNo As String
        Dim Size As String
        Dim Cost As String
        Dim AKA As String
        Dim Residence As String
        Dim KinID As Integer ' Related to tblSpouses
        Dim Shipment As Boolean
        Dim Grave As String
        Dim LotNo As String
        Dim Funeral As String
        Dim Billadd As String
        Dim BillPayerID As Integer
        Dim DeathPlace As String
        Dim Deathdate As String
        Dim Rite As String
        Dim MarriageNo As String
        Dim Petition As String
        Dim Certificate As String
        Dim NationalityID As Integer ' Related to tblNationality
        Dim Weight As String
        Dim Height As String
        Dim Hair As String
        Dim Eye As String
        Dim Complexion As String
        Dim Marks As String
        Dim CourtID As Integer
        Dim Country_2ID As Integer
        Dim M As String
        Dim Baggage As String
        Dim Died As String
        Dim Line As String
        Dim Cabin As String
        Dim US As Boolean
        Dim City_3ID As Integer
        Dim Mark As String
        Dim Inch As String
        Dim Crippled As String
        Dim PreviouslyDeported As Boolean
        Dim Overthrow As Boolean
        Dim Citizen As Boolean
        Dim Anarchy As Boolean
        Dim Poly As Boolean
        Dim Prison As Boolean
        Dim Joining As String
        Dim City_2ID As Integer
        Dim Language As String
        Dim Complex As String
        Dim FH As Boolean
        Dim Feet As String
        Dim Passage As String
        Dim Write As Boolean
        Dim Read As Boolean
        Dim Ticket As Boolean
        Dim Money As String
        Dim Tax As String
        Dim Home As Boolean
        Dim Health As String
        Dim Left As String
        Dim Dyear As String
        Dim Month_DiedID As Integer
        Dim Dday As String
        Dim Issued As String
        Dim Benefit As String
        Dim Place As String
        Dim UpdateDate As DateTime
        Dim UpdatedBy As String
        ''' <summary>
        ''' The trailing property fields mirror the same-named fields of BusinessDocumentDetail, so
        ''' code moving data between the two can copy them one to one.
        ''' </summary>
        Dim AptSuite As String
        Dim O_R As String
        Dim DatePurchased As String
        Dim PurchasedInstr As String
        Dim PurchasePrice As String
        Dim PurchasedFrom As String
        Dim DateSold As String
        Dim SalePrice As String
        Dim SoldTo As String
        Dim Improvments As String
    End Structure

    ''' <summary>
    ''' Describes a repository address record. IDAR is the key that Source.IDAR refers to.
    ''' </summary>
    Public Structure Repository
        Dim IDAR As Integer
        Dim AddrName As String
        Dim Address1 As String
        Dim Address2 As String
        Dim City As String
        Dim State As String
        Dim ZipCode As String
        Dim Country As String
        Dim Phone1 As String
        Dim Phone2 As String
        Dim Email As String
        Dim HomePage As String
        Dim AddrNotes As String
        ''' <summary>
        ''' An integer key carried alongside IDAR. Its use is not shown in the code here.
        ''' </summary>
        Dim ExtID As Integer
    End Structure

    ''' <summary>
    ''' A value record for a source. It has current fields, key fields from IDST to MediaTypeID, and
    ''' a block of Legacy-prefixed fields kept beside the current ones.
    ''' </summary>
    Public Structure Source
        Dim SourceID As Integer
        Dim LegacyID As Integer
        Dim SourceTitle As String
        Dim DocumentTypeID As v3DocTypeEnum
        Dim Year As String
        Dim EditionNumber As String
        Dim VolumeNumber As String
        Dim NumberOfVolumes As String
        Dim ReprintYear As String
        Dim Cost As String
        Dim DigitalFile As String
        Dim URL As String
        Dim SourceLabel As String
        Dim SourceLocation As String
        Dim CDPublisherID As Integer
        Dim CDCallNumber As String
        Dim CDItemNumber As String
        Dim PersonName As String
        Dim CertificateNumber As String
        Dim Location As String
        Dim ArticleTitle As String
        Dim AuthorID As Integer
        Dim PublMonth As Integer
        Dim PublDay As String
        Dim ItemNumber As String
        Dim FileNumber As String
        Dim CollectionNumber As String
        Dim FileOrCollectionName As String
        ''' <summary>
        ''' As a DateTime this can't be empty, so a source with no download date carries
        ''' DateTime.MinValue.
        ''' </summary>
        Dim DownloadDate As DateTime
        Dim CityID As Integer
        Dim StateID As Integer
        Dim CountryID As Integer
        Dim PublisherID As Integer
        Dim FileType As String
        Dim Thumbnail() As Byte
        Dim UpdateDate As DateTime
        Dim UpdatedBy As String
        Dim BulkCapture As String
        Dim SrcNote As String
        Dim SrcMPub As String
        Dim SrcRollNum As String
        Dim IDST As Integer ' Primary KEY
        Dim IDAR As Integer ' Related to tblAddr_Repos
        Dim IDLR As Integer ' Related to tblLU_RefType
        Dim FilingRef As String
        Dim SrcCallNum As String
        Dim CreditLine As String
        Dim ItemTypeID As Integer ' Related to tblItemType
        Dim MediaTypeID As Integer ' Related to tblMediaType
        Dim CDPublYear As String
        ''' <summary>
        ''' The Legacy-prefixed fields from here on form a second set of values alongside the
        ''' current source fields. Several are Integer where the current counterpart is a String, so
        ''' the two sets are not directly interchangeable.
        ''' </summary>
        Dim LegacyIDSR As Integer
        Dim LegacySrcName As String
        Dim LegacySrcTitle As String
        Dim LegacySrcAuthor As String
        Dim LegacySrcPubl As String
        Dim LegacySrcText As String
        Dim LegacySrcNote As String
        Dim LegacySrcTag As Integer
        Dim LegacySrcMPub As String
        Dim LegacySrcRollNum As String
        Dim LegacySrcExclude As Integer
        Dim LegacyIDST As Integer
        Dim LegacyUsed As Integer
        Dim LegacypSrcNote As Integer
        Dim LegacyfSrcNote As Integer
        Dim LegacytSrcNote As Integer
        Dim LegacypSrcText As Integer
        Dim LegacyfSrcText As Integer
        Dim LegacytSrcText As Integer
        Dim LegacyIDAR As Integer
        Dim LegacyEnteredSD As Integer
        Dim LegacyEnteredD As String
        Dim LegacyFilingRef As String
        Dim LegacySrcCallNum As String
        Dim LegacyVerified As Integer
        Dim LegacyPublished As Integer
        Dim LegacyIDLR As Integer
        Dim LegacyqsTag As Integer
        Dim LegacySrcOverride As String
        Dim LegacySrcSubsequent As String
        Dim LegacySrcBibliography As String
        Dim LegacySrcType As String
        ''' <summary>
        ''' The t-prefixed strings hold author, repository and publisher as plain text, alongside
        ''' the integer ID fields AuthorID, IDAR and PublisherID.
        ''' </summary>
        Dim tAuthor As String
        Dim tRepository As String
        Dim tPublisher As String
    End Structure

End Class
