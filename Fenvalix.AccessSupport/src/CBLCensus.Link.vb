' Creates link records that tie a document to a person or, for the document types whose branch
' consults Mode, to a business, as part of the partial CBLCensus class. CensusLink resolves the
' document type, picks the link table and insert command for that type, and sets the new ID to the
' table's current maximum plus one. It then loads the values onto the parameter list of the shared
' command on gclsDAFenvalix and runs the insert through SPExecute. The class-level mintID carries
' an ID between calls. The US _E branch stores the ID it assigns there, the US _F branch reuses
' it, and the three-argument CensusUpdate overwrites it before delegating to the two-argument
' overload.
Option Explicit On

Imports Fenvalix.Common
Partial Public Class CBLCensus

#Region " Constants "

#End Region

#Region " Type Definitions "

#End Region

#Region " Class Level Variables "

#End Region

#Region " Class Properties "

#End Region

#Region " General Procedures "

    ''' <summary>
    ''' Links a document to a person or business and returns the number of records inserted
    ''' </summary>
    Public Function CensusLink(ByVal DocumentType As v3DocTypeEnum, ByVal LinkFromID As String, ByVal LinkToID As String, Optional ByVal Mode As String = "People", Optional ByRef NewID As Integer = -1) As Integer
        ' Each Select Case branch fills only its own structure from this set. It then copies ID,
        ' PersonID, DocumentID and either the document type or a business ID from that structure
        ' into command parameters. Only those parameter values reach the insert.
        Dim udtPeopleFileLinkAllCensus As ALLCensusDetails
        Dim udtPeopleFileLinkDocuments As DocumentsDetails
        Dim udtPeopleFileLinkUKCensus As UKCensusDetails
        Dim udtPeopleFileLinkFRCensus As FRCensusDetails
        Dim udtPeopleFileLinkFORCensus As FORCensusDetails, udtPeopleFileLinkFORCensus_A As FORCensusDetails, udtPeopleFileLinkFORCensus_B As FORCensusDetails
        Dim udtPeopleFileLinkCANCensus As CANCensusDetails
        Dim udtPeopleFileLinkCANCensus_A As CANCensusDetails_A
        Dim udtPeopleFileLinkUSCensus As USCensusDetails, udtPeopleFileLinkUSCensus_A As USCensusDetails, udtPeopleFileLinkUSCensus_B As USCensusDetails, udtPeopleFileLinkUSCensus_C As USCensusDetails, udtPeopleFileLinkUSCensus_D As USCensusDetails
        Dim udtPeopleFileLinkUSCensus_E As USCensusDetails_E
        Dim udtPeopleFileLinkUSCensus_F As USCensusDetails_F
        Dim udtPeopleFileLinkCensusSubs As CensusSubstDetails

        ' Starts at 0 and changes only when SPExecute returns, so a caught OleDb error reports no
        ' rows inserted. It is a Long while the function returns Integer, so the count is narrowed
        ' on return.
        Dim lngRecordsAffected As Long = 0
        ' clsParm is passed to SPExecute empty. The insert values are placed on
        ' gclsDAFenvalix.mcomCommand.Parameters instead.
        Dim clsParm As New System.Collections.ArrayList()
        Dim objPARM As New System.Data.OleDb.OleDbParameter()

        ' If not supplied, lookup the document type
        Dim strCmd As String = String.Empty
        ' A type of 0 or dtNothing means the caller did not supply it, so it is read from the
        ' document record named by LinkFromID. A LinkFromID that is not an integer ends the call
        ' here with 0, before any parameter is touched.
        If DocumentType = 0 OrElse DocumentType = v3DocTypeEnum.dtNothing Then
            Dim clsDoc As New CBLDoc()
            Dim lngDocID As Integer
            If Integer.TryParse(LinkFromID, lngDocID) Then
                ' Only this path parses LinkFromID. When the caller supplies a type, LinkFromID is
                ' copied into the link record without any check in this method.
                DocumentType = clsDoc.DocumentGetType(lngDocID, gclsDAFenvalix)
            Else
                Return 0
            End If
        End If


        ' The command object is shared through gclsDAFenvalix, so parameters left by an earlier
        ' call are removed first. If no Case below matches, strCmd stays empty and nothing is
        ' added, yet both still go to SPExecute, and NewID keeps the caller's value (-1 when
        ' omitted).
        gclsDAFenvalix.mcomCommand.Parameters.Clear()
        ' Every branch follows one pattern: take the highest ID in its link table plus one, report
        ' it through NewID, fill its structure, reload the parameters and pick the matching insert
        ' command. Branches differ in the table, the command, and whether the fourth parameter is
        ' @DocumentTypeID or a business ID.
        Select Case DocumentType

            Case v3DocTypeEnum.dtAllCensuses, v3DocTypeEnum.dtAllCensusesHeadOfHousehold, v3DocTypeEnum.dtAllCensusesEveryMember
                ' Example: if MaxIDGet returns 41 for the all-census link table, the new link gets
                ' ID 42.
                udtPeopleFileLinkAllCensus.ID = MaxIDGet(PFL_ALL_CENSUS_TABLE_NAME, "ID") + 1
                ' NewID is written here, before the insert runs. If the insert then fails and the
                ' function returns 0, NewID still holds the computed ID, so callers should check
                ' the return value before using NewID.
                NewID = udtPeopleFileLinkAllCensus.ID

                udtPeopleFileLinkAllCensus.DocumentID = LinkFromID
                udtPeopleFileLinkAllCensus.PersonID = LinkToID
                udtPeopleFileLinkAllCensus.DocumentTypeID = CInt(DocumentType)
                udtPeopleFileLinkAllCensus.UpdateDate = GetDefDate()
                udtPeopleFileLinkAllCensus.UpdatedBy = ""

                ' OleDb matches parameters by position rather than by name, so the order of these
                ' calls must follow the order the insert command expects: ID, person, document,
                ' then type. The same order is kept in every branch below.
                With gclsDAFenvalix.mcomCommand.Parameters
                    .Clear()
                    .AddWithValue("@ID", udtPeopleFileLinkAllCensus.ID)
                    .AddWithValue("@PersonID", udtPeopleFileLinkAllCensus.PersonID)
                    .AddWithValue("@DocumentID", udtPeopleFileLinkAllCensus.DocumentID)
                    .AddWithValue("@DocumentTypeID", DocumentType)
                End With
                strCmd = PFL_ALL_CENSUS_INSERT

            ' Non-census records of all these kinds share one documents link table and send the
            ' same four parameters as the all-census branch.
            Case v3DocTypeEnum.dtGenericDocument, v3DocTypeEnum.dtBirthRecord, v3DocTypeEnum.dtCorrespondence, v3DocTypeEnum.dtDeathRecord, _
                 v3DocTypeEnum.dtDeed, v3DocTypeEnum.dtFuneralRecord, v3DocTypeEnum.dtMarriageRecord, v3DocTypeEnum.dtNaturalization, v3DocTypeEnum.dtPassengerListEarly, v3DocTypeEnum.dtPassengerListLater, v3DocTypeEnum.dtSSDI, v3DocTypeEnum.dtResearch
                udtPeopleFileLinkDocuments.ID = MaxIDGet(PFL_DOCUMENTS_TABLE_NAME, "ID") + 1
                NewID = udtPeopleFileLinkDocuments.ID

                udtPeopleFileLinkDocuments.DocumentID = LinkFromID
                udtPeopleFileLinkDocuments.PersonID = LinkToID
                udtPeopleFileLinkDocuments.DocumentTypeID = CInt(DocumentType)

                With gclsDAFenvalix.mcomCommand.Parameters
                    .Clear()
                    .AddWithValue("@ID", udtPeopleFileLinkDocuments.ID)
                    .AddWithValue("@PersonID", udtPeopleFileLinkDocuments.PersonID)
                    .AddWithValue("@DocumentID", udtPeopleFileLinkDocuments.DocumentID)
                    .AddWithValue("@DocumentTypeID", DocumentType)
                End With
                strCmd = PFL_DOCUMENTS_INSERT

            ' All eight UK census years go to one table, and the specific year survives only
            ' through the @DocumentTypeID parameter.
            Case v3DocTypeEnum.dtUK1841Census, v3DocTypeEnum.dtUK1851Census, v3DocTypeEnum.dtUK1861Census, v3DocTypeEnum.dtUK1871Census, v3DocTypeEnum.dtUK1881Census, v3DocTypeEnum.dtUK1891Census, v3DocTypeEnum.dtUK1901Census, v3DocTypeEnum.dtUK1911Census
                udtPeopleFileLinkUKCensus.ID = MaxIDGet(PFL_UK_CENSUS_TABLE_NAME, "ID") + 1
                NewID = udtPeopleFileLinkUKCensus.ID

                udtPeopleFileLinkUKCensus.DocumentID = LinkFromID
                udtPeopleFileLinkUKCensus.PersonID = LinkToID
                udtPeopleFileLinkUKCensus.DocumentTypeID = CInt(DocumentType)
                udtPeopleFileLinkUKCensus.UpdateDate = GetDefDate()
                udtPeopleFileLinkUKCensus.UpdatedBy = ""

                With gclsDAFenvalix.mcomCommand.Parameters
                    .Clear()
                    .AddWithValue("@ID", udtPeopleFileLinkUKCensus.ID)
                    .AddWithValue("@PersonID", udtPeopleFileLinkUKCensus.PersonID)
                    .AddWithValue("@DocumentID", udtPeopleFileLinkUKCensus.DocumentID)
                    .AddWithValue("@DocumentTypeID", DocumentType)
                End With
                strCmd = PFL_UK_CENSUS_INSERT

            ' Likewise, the fifteen French census years share one table and are told apart by
            ' @DocumentTypeID.
            Case v3DocTypeEnum.dtFR1831Census, v3DocTypeEnum.dtFR1836Census, v3DocTypeEnum.dtFR1841Census, v3DocTypeEnum.dtFR1846Census, v3DocTypeEnum.dtFR1851Census, v3DocTypeEnum.dtFR1856Census, v3DocTypeEnum.dtFR1861Census, v3DocTypeEnum.dtFR1866Census, _
                 v3DocTypeEnum.dtFR1872Census, v3DocTypeEnum.dtFR1876Census, v3DocTypeEnum.dtFR1881Census, v3DocTypeEnum.dtFR1886Census, v3DocTypeEnum.dtFR1891Census, v3DocTypeEnum.dtFR1896Census, v3DocTypeEnum.dtFR1901Census
                udtPeopleFileLinkFRCensus.ID = MaxIDGet(PFL_FR_CENSUS_TABLE_NAME, "ID") + 1
                NewID = udtPeopleFileLinkFRCensus.ID

                udtPeopleFileLinkFRCensus.DocumentID = LinkFromID
                udtPeopleFileLinkFRCensus.PersonID = LinkToID
                udtPeopleFileLinkFRCensus.DocumentTypeID = CInt(DocumentType)
                udtPeopleFileLinkFRCensus.UpdateDate = GetDefDate()
                udtPeopleFileLinkFRCensus.UpdatedBy = ""

                With gclsDAFenvalix.mcomCommand.Parameters
                    .Clear()
                    .AddWithValue("@ID", udtPeopleFileLinkFRCensus.ID)
                    .AddWithValue("@PersonID", udtPeopleFileLinkFRCensus.PersonID)
                    .AddWithValue("@DocumentID", udtPeopleFileLinkFRCensus.DocumentID)
                    .AddWithValue("@DocumentTypeID", DocumentType)
                End With
                strCmd = PFL_FR_CENSUS_INSERT

            ' This branch and the next two write to the same table with the same insert command.
            ' Each draws its ID from that table's maximum, so their IDs form one sequence, and the
            ' rows are distinguished by @DocumentTypeID.
            Case v3DocTypeEnum.dtGR1819Census
                udtPeopleFileLinkFORCensus.ID = MaxIDGet(PFL_FOR_CENSUS_TABLE_NAME, "ID") + 1
                NewID = udtPeopleFileLinkFORCensus.ID

                udtPeopleFileLinkFORCensus.DocumentID = LinkFromID
                udtPeopleFileLinkFORCensus.PersonID = LinkToID
                udtPeopleFileLinkFORCensus.DocumentTypeID = CInt(DocumentType)
                udtPeopleFileLinkFORCensus.UpdateDate = GetDefDate()
                udtPeopleFileLinkFORCensus.UpdatedBy = ""
                udtPeopleFileLinkFORCensus.CountryType = 11

                With gclsDAFenvalix.mcomCommand.Parameters
                    .Clear()
                    .AddWithValue("@ID", udtPeopleFileLinkFORCensus.ID)
                    .AddWithValue("@PersonID", udtPeopleFileLinkFORCensus.PersonID)
                    .AddWithValue("@DocumentID", udtPeopleFileLinkFORCensus.DocumentID)
                    .AddWithValue("@DocumentTypeID", DocumentType)
                End With
                strCmd = PFL_FOR_CENSUS_INSERT

            Case v3DocTypeEnum.dtIR1901Census, v3DocTypeEnum.dtIR1911Census
                udtPeopleFileLinkFORCensus_A.ID = MaxIDGet(PFL_FOR_CENSUS_TABLE_NAME, "ID") + 1
                NewID = udtPeopleFileLinkFORCensus_A.ID

                udtPeopleFileLinkFORCensus_A.DocumentID = LinkFromID
                udtPeopleFileLinkFORCensus_A.PersonID = LinkToID
                udtPeopleFileLinkFORCensus_A.DocumentTypeID = CInt(DocumentType)
                udtPeopleFileLinkFORCensus_A.UpdateDate = GetDefDate()
                udtPeopleFileLinkFORCensus_A.UpdatedBy = ""
                udtPeopleFileLinkFORCensus_A.CountryType = 12

                With gclsDAFenvalix.mcomCommand.Parameters
                    .Clear()
                    .AddWithValue("@ID", udtPeopleFileLinkFORCensus_A.ID)
                    .AddWithValue("@PersonID", udtPeopleFileLinkFORCensus_A.PersonID)
                    .AddWithValue("@DocumentID", udtPeopleFileLinkFORCensus_A.DocumentID)
                    .AddWithValue("@DocumentTypeID", DocumentType)
                End With
                strCmd = PFL_FOR_CENSUS_INSERT

            Case v3DocTypeEnum.dtNRW1801Census, v3DocTypeEnum.dtNRW1865Census, v3DocTypeEnum.dtNRW1875Census, v3DocTypeEnum.dtNRW1900Census
                udtPeopleFileLinkFORCensus_B.ID = MaxIDGet(PFL_FOR_CENSUS_TABLE_NAME, "ID") + 1
                NewID = udtPeopleFileLinkFORCensus_B.ID

                udtPeopleFileLinkFORCensus_B.DocumentID = LinkFromID
                udtPeopleFileLinkFORCensus_B.PersonID = LinkToID
                udtPeopleFileLinkFORCensus_B.UpdateDate = Now.Date
                udtPeopleFileLinkFORCensus_B.UpdatedBy = gstrUserName

                With gclsDAFenvalix.mcomCommand.Parameters
                    .Clear()
                    .AddWithValue("@ID", udtPeopleFileLinkFORCensus_B.ID)
                    .AddWithValue("@PersonID", udtPeopleFileLinkFORCensus_B.PersonID)
                    .AddWithValue("@DocumentID", udtPeopleFileLinkFORCensus_B.DocumentID)
                    .AddWithValue("@DocumentTypeID", DocumentType)
                End With
                strCmd = PFL_FOR_CENSUS_INSERT


            ' These schedules go to the main Canadian table. The types listed in the next branch
            ' use a separate table whose rows can point at a business instead of a person.
            Case v3DocTypeEnum.dtCAN1836Census, v3DocTypeEnum.dtCAN1851Census, v3DocTypeEnum.dtCAN1861Census, v3DocTypeEnum.dtCAN1871Census, _
                v3DocTypeEnum.dtCAN1881Census, v3DocTypeEnum.dtCAN1891Census, v3DocTypeEnum.dtCAN1901Census, v3DocTypeEnum.dtCAN1921CensusNL, v3DocTypeEnum.dtCAN1935CensusNL, v3DocTypeEnum.dtCAN1945CensusNL, v3DocTypeEnum.dtCAN1871MortCensus, v3DocTypeEnum.dtCAN1906Census, v3DocTypeEnum.dtCAN1911Census, _
                v3DocTypeEnum.dtCAN1916Census, v3DocTypeEnum.dtCAN1921Census
                udtPeopleFileLinkCANCensus.ID = MaxIDGet(PFL_CAN_CENSUS_TABLE_NAME, "ID") + 1
                NewID = udtPeopleFileLinkCANCensus.ID

                udtPeopleFileLinkCANCensus.DocumentID = LinkFromID
                udtPeopleFileLinkCANCensus.PersonID = LinkToID
                udtPeopleFileLinkCANCensus.UpdateDate = Now.Date
                udtPeopleFileLinkCANCensus.UpdatedBy = gstrUserName

                With gclsDAFenvalix.mcomCommand.Parameters
                    .Clear()
                    .AddWithValue("@ID", udtPeopleFileLinkCANCensus.ID)
                    .AddWithValue("@PersonID", udtPeopleFileLinkCANCensus.PersonID)
                    .AddWithValue("@DocumentID", udtPeopleFileLinkCANCensus.DocumentID)
                    .AddWithValue("@DocumentTypeID", DocumentType)
                End With
                strCmd = PFL_CAN_CENSUS_INSERT

            Case v3DocTypeEnum.dtCAN1871AgCensus, v3DocTypeEnum.dtCAN1871BldgCensus, v3DocTypeEnum.dtCAN1901BldgCensus, v3DocTypeEnum.dtCAN1871IndustrialCensus, v3DocTypeEnum.dtCAN1861AgCensus, v3DocTypeEnum.dtCAN1871ManCensus
                udtPeopleFileLinkCANCensus_A.ID = MaxIDGet(PFL_CAN_CENSUS_TABLE_NAME_A, "ID") + 1
                NewID = udtPeopleFileLinkCANCensus_A.ID

                udtPeopleFileLinkCANCensus_A.DocumentID = LinkFromID
                ' Mode decides which column receives LinkToID, and the other is set to -1. A Mode
                ' other than "People" or "Business" assigns neither, so both keep the default
                ' values of the freshly declared structure.
                If Mode = "People" Then
                    udtPeopleFileLinkCANCensus_A.PersonID = LinkToID
                    udtPeopleFileLinkCANCensus_A.BusinessID = -1
                ElseIf Mode = "Business" Then
                    udtPeopleFileLinkCANCensus_A.BusinessID = LinkToID
                    udtPeopleFileLinkCANCensus_A.PersonID = -1
                End If
                udtPeopleFileLinkCANCensus_A.UpdateDate = Now.Date
                udtPeopleFileLinkCANCensus_A.UpdatedBy = gstrUserName

                With gclsDAFenvalix.mcomCommand.Parameters
                    .Clear()
                    .AddWithValue("@ID", udtPeopleFileLinkCANCensus_A.ID)
                    .AddWithValue("@PersonID", udtPeopleFileLinkCANCensus_A.PersonID)
                    .AddWithValue("@DocumentID", udtPeopleFileLinkCANCensus_A.DocumentID)
                    ' The fourth parameter here is the business ID rather than the type, so this
                    ' insert carries no document type at all.
                    .AddWithValue("@BusinessID", udtPeopleFileLinkCANCensus_A.BusinessID)
                End With
                strCmd = PFL_CAN_CENSUS_INSERT_A

            ' The US census years are split across several tables. These six use the base table,
            ' 1830 and 1840 use table A, and the later schedules are spread over tables B to F
            ' below.
            Case v3DocTypeEnum.dtUS1790Census, v3DocTypeEnum.dtUS1800Census, v3DocTypeEnum.dtUS1820Census, v3DocTypeEnum.dtUS1850Census, v3DocTypeEnum.dtUS1860Census, v3DocTypeEnum.dtUS1810Census
                udtPeopleFileLinkUSCensus.ID = MaxIDGet(PFL_US_CENSUS_TABLE_NAME, "ID") + 1
                NewID = udtPeopleFileLinkUSCensus.ID

                udtPeopleFileLinkUSCensus.DocumentID = LinkFromID
                udtPeopleFileLinkUSCensus.PersonID = LinkToID
                udtPeopleFileLinkUSCensus.DocumentTypeID = CInt(DocumentType)
                udtPeopleFileLinkUSCensus.UpdateDate = GetDefDate()
                udtPeopleFileLinkUSCensus.UpdatedBy = ""

                With gclsDAFenvalix.mcomCommand.Parameters
                    .Clear()
                    .AddWithValue("@ID", udtPeopleFileLinkUSCensus.ID)
                    .AddWithValue("@PersonID", udtPeopleFileLinkUSCensus.PersonID)
                    .AddWithValue("@DocumentID", udtPeopleFileLinkUSCensus.DocumentID)
                    .AddWithValue("@DocumentTypeID", DocumentType)
                End With
                strCmd = PFL_US_CENSUS_INSERT

            Case v3DocTypeEnum.dtUS1830Census, v3DocTypeEnum.dtUS1840Census
                udtPeopleFileLinkUSCensus_A.ID = MaxIDGet(PFL_US_CENSUS_TABLE_NAME_A, "ID") + 1
                NewID = udtPeopleFileLinkUSCensus_A.ID

                udtPeopleFileLinkUSCensus_A.DocumentID = LinkFromID
                udtPeopleFileLinkUSCensus_A.PersonID = LinkToID
                udtPeopleFileLinkUSCensus_A.DocumentTypeID = CInt(DocumentType)
                udtPeopleFileLinkUSCensus_A.UpdateDate = GetDefDate()
                udtPeopleFileLinkUSCensus_A.UpdatedBy = ""

                With gclsDAFenvalix.mcomCommand.Parameters
                    .Clear()
                    .AddWithValue("@ID", udtPeopleFileLinkUSCensus_A.ID)
                    .AddWithValue("@PersonID", udtPeopleFileLinkUSCensus_A.PersonID)
                    .AddWithValue("@DocumentID", udtPeopleFileLinkUSCensus_A.DocumentID)
                    .AddWithValue("@DocumentTypeID", DocumentType)
                End With
                strCmd = PFL_US_CENSUS_INSERT_A

            ' This list includes the 1870 population schedule alongside the agricultural,
            ' manufacturing and mortality ones, so that schedule can also be linked in Business
            ' mode.
            Case v3DocTypeEnum.dtUS1850ManCensus, v3DocTypeEnum.dtUS1850MortCensus, v3DocTypeEnum.dtUS1860AgCensus, v3DocTypeEnum.dtUS1870AgCensus, v3DocTypeEnum.dtUS1870Census, _
                                v3DocTypeEnum.dtUS1870ManCensus, v3DocTypeEnum.dtUS1870MortCensus, v3DocTypeEnum.dtUS1850AgCensus, v3DocTypeEnum.dtUS1860ManCensus, v3DocTypeEnum.dtUS1860MortCensus
                udtPeopleFileLinkUSCensus_B.ID = MaxIDGet(PFL_US_CENSUS_TABLE_NAME_B, "ID") + 1
                NewID = udtPeopleFileLinkUSCensus_B.ID

                udtPeopleFileLinkUSCensus_B.DocumentID = LinkFromID
                ' The same People/Business rule applies as in the Canadian branch: the unused side
                ' is set to -1, and any other Mode leaves both at their defaults.
                If Mode = "People" Then
                    udtPeopleFileLinkUSCensus_B.PersonID = LinkToID
                    udtPeopleFileLinkUSCensus_B.BusinessLinkedID = -1
                ElseIf Mode = "Business" Then
                    udtPeopleFileLinkUSCensus_B.PersonID = -1
                    udtPeopleFileLinkUSCensus_B.BusinessLinkedID = LinkToID
                End If

                udtPeopleFileLinkUSCensus_B.DocumentTypeID = CInt(DocumentType)
                udtPeopleFileLinkUSCensus_B.UpdateDate = GetDefDate()
                udtPeopleFileLinkUSCensus_B.UpdatedBy = ""
                With gclsDAFenvalix.mcomCommand.Parameters
                    .Clear()
                    .AddWithValue("@ID", udtPeopleFileLinkUSCensus_B.ID)
                    .AddWithValue("@PersonID", udtPeopleFileLinkUSCensus_B.PersonID)
                    .AddWithValue("@DocumentID", udtPeopleFileLinkUSCensus_B.DocumentID)
                    ' As with the Canadian business table, the fourth parameter is
                    ' @BusinessLinkedID and no document type is sent.
                    .AddWithValue("@BusinessLinkedID", udtPeopleFileLinkUSCensus_B.BusinessLinkedID)
                End With
                strCmd = PFL_US_CENSUS_INSERT_B

            ' The remaining population and mortality schedules from 1880 to 1940, including the
            ' 1885 ones, share table C.
            Case v3DocTypeEnum.dtUS1880Census, v3DocTypeEnum.dtUS1880MortCensus, v3DocTypeEnum.dtUS1890Census, v3DocTypeEnum.dtUS1900Census, _
                v3DocTypeEnum.dtUS1910Census, v3DocTypeEnum.dtUS1920Census, v3DocTypeEnum.dtUS1930Census, v3DocTypeEnum.dtUS1885Census, v3DocTypeEnum.dtUS1885MortCensus, v3DocTypeEnum.dtUS1940Census
                udtPeopleFileLinkUSCensus_C.ID = MaxIDGet(PFL_US_CENSUS_TABLE_NAME_C, "ID") + 1
                NewID = udtPeopleFileLinkUSCensus_C.ID

                udtPeopleFileLinkUSCensus_C.DocumentID = LinkFromID
                udtPeopleFileLinkUSCensus_C.PersonID = LinkToID
                udtPeopleFileLinkUSCensus_C.DocumentTypeID = CInt(DocumentType)
                udtPeopleFileLinkUSCensus_C.UpdateDate = GetDefDate()
                udtPeopleFileLinkUSCensus_C.UpdatedBy = ""

                With gclsDAFenvalix.mcomCommand.Parameters
                    .Clear()
                    .AddWithValue("@ID", udtPeopleFileLinkUSCensus_C.ID)
                    .AddWithValue("@PersonID", udtPeopleFileLinkUSCensus_C.PersonID)
                    .AddWithValue("@DocumentID", udtPeopleFileLinkUSCensus_C.DocumentID)
                    .AddWithValue("@DocumentTypeID", DocumentType)
                End With
                strCmd = PFL_US_CENSUS_INSERT_C

            ' Only the 1880 DDD schedule uses table D.
            Case v3DocTypeEnum.dtUS1880DDDCensus
                udtPeopleFileLinkUSCensus_D.ID = MaxIDGet(PFL_US_CENSUS_TABLE_NAME_D, "ID") + 1
                NewID = udtPeopleFileLinkUSCensus_D.ID

                udtPeopleFileLinkUSCensus_D.DocumentID = LinkFromID
                udtPeopleFileLinkUSCensus_D.PersonID = LinkToID
                udtPeopleFileLinkUSCensus_D.DocumentTypeID = CInt(DocumentType)
                udtPeopleFileLinkUSCensus_D.UpdateDate = GetDefDate()
                udtPeopleFileLinkUSCensus_D.UpdatedBy = ""

                With gclsDAFenvalix.mcomCommand.Parameters
                    .Clear()
                    .AddWithValue("@ID", udtPeopleFileLinkUSCensus_D.ID)
                    .AddWithValue("@PersonID", udtPeopleFileLinkUSCensus_D.PersonID)
                    .AddWithValue("@DocumentID", udtPeopleFileLinkUSCensus_D.DocumentID)
                    .AddWithValue("@DocumentTypeID", DocumentType)
                End With
                strCmd = PFL_US_CENSUS_INSERT_D

            Case v3DocTypeEnum.dtUS1880AgCensus, v3DocTypeEnum.dtUS1880ManCensus1, v3DocTypeEnum.dtUS1885ManCensus1, v3DocTypeEnum.dtUS1885AgCensus
                udtPeopleFileLinkUSCensus_E.ID = MaxIDGet(PFL_US_CENSUS_TABLE_NAME_E, "ID") + 1
                NewID = udtPeopleFileLinkUSCensus_E.ID

                ' The ID is also kept in the class-level mintID so that a following _F link made
                ' through this same instance can give its row the same ID.
                mintID = udtPeopleFileLinkUSCensus_E.ID
                udtPeopleFileLinkUSCensus_E.DocumentID = LinkFromID
                If Mode = "People" Then
                    udtPeopleFileLinkUSCensus_E.PersonID = LinkToID
                    udtPeopleFileLinkUSCensus_E.BusinessLinkedID = -1
                ElseIf Mode = "Business" Then
                    udtPeopleFileLinkUSCensus_E.PersonID = -1
                    udtPeopleFileLinkUSCensus_E.BusinessLinkedID = LinkToID
                End If
                udtPeopleFileLinkUSCensus_E.UpdateDate = GetDefDate()
                udtPeopleFileLinkUSCensus_E.UpdatedBy = ""

                With gclsDAFenvalix.mcomCommand.Parameters
                    .Clear()
                    .AddWithValue("@ID", udtPeopleFileLinkUSCensus_E.ID)
                    .AddWithValue("@PersonID", udtPeopleFileLinkUSCensus_E.PersonID)
                    .AddWithValue("@DocumentID", udtPeopleFileLinkUSCensus_E.DocumentID)
                    .AddWithValue("@BusinessLinkedID", udtPeopleFileLinkUSCensus_E.BusinessLinkedID)
                End With
                strCmd = PFL_US_CENSUS_INSERT_E

            Case v3DocTypeEnum.dtUS1880ManCensus2, v3DocTypeEnum.dtUS1885ManCensus2
                ' This branch calls no MaxIDGet. The ID is whatever mintID holds, normally the ID
                ' of the last _E link made by this instance, or the rec passed to the
                ' three-argument CensusUpdate if that ran later. Example: an _E link gets ID 42,
                ' then this branch inserts its row with ID 42 as well, so the _E link must come
                ' first.
                udtPeopleFileLinkUSCensus_F.ID = mintID
                NewID = udtPeopleFileLinkUSCensus_F.ID

                udtPeopleFileLinkUSCensus_F.DocumentID = LinkFromID
                ' Same People/Business rule as above. With any other Mode, both IDs keep their
                ' defaults.
                If Mode = "People" Then
                    udtPeopleFileLinkUSCensus_F.PersonID = LinkToID
                    udtPeopleFileLinkUSCensus_F.BusinessLinkedID = -1
                ElseIf Mode = "Business" Then
                    udtPeopleFileLinkUSCensus_F.PersonID = -1
                    udtPeopleFileLinkUSCensus_F.BusinessLinkedID = LinkToID
                End If
                udtPeopleFileLinkUSCensus_F.UpdateDate = GetDefDate()
                udtPeopleFileLinkUSCensus_F.UpdatedBy = ""

                With gclsDAFenvalix.mcomCommand.Parameters
                    .Clear()
                    .AddWithValue("@ID", udtPeopleFileLinkUSCensus_F.ID)
                    .AddWithValue("@PersonID", udtPeopleFileLinkUSCensus_F.PersonID)
                    .AddWithValue("@DocumentID", udtPeopleFileLinkUSCensus_F.DocumentID)
                    .AddWithValue("@BusinessLinkedID", udtPeopleFileLinkUSCensus_F.BusinessLinkedID)
                End With
                strCmd = PFL_US_CENSUS_INSERT_F


            ' Directory, tax, valuation, tithe and voter records go to the census-substitute
            ' table. Mode is not consulted here, so LinkToID is always stored as a person ID.
            Case v3DocTypeEnum.dtDirectory, v3DocTypeEnum.dtIrishValuation, v3DocTypeEnum.dtTaxRecord, v3DocTypeEnum.dtIrishTithe, v3DocTypeEnum.dtVotersList, v3DocTypeEnum.dtDirReligious, v3DocTypeEnum.dtDirSchool, v3DocTypeEnum.dtDirPopulation, v3DocTypeEnum.dtDirFarm, v3DocTypeEnum.dtDirBusPopulation, v3DocTypeEnum.dtDirBusFarm
                udtPeopleFileLinkCensusSubs.ID = MaxIDGet(PFL_CENSUS_SUBST_TABLE_NAME, "ID") + 1
                NewID = udtPeopleFileLinkCensusSubs.ID

                udtPeopleFileLinkCensusSubs.DocumentID = LinkFromID
                udtPeopleFileLinkCensusSubs.PersonID = LinkToID
                udtPeopleFileLinkCensusSubs.UpdateDate = Now.Date
                udtPeopleFileLinkCensusSubs.UpdatedBy = gstrUserName

                With gclsDAFenvalix.mcomCommand.Parameters
                    .Clear()
                    .AddWithValue("@ID", udtPeopleFileLinkCensusSubs.ID)
                    .AddWithValue("@PersonID", udtPeopleFileLinkCensusSubs.PersonID)
                    .AddWithValue("@DocumentID", udtPeopleFileLinkCensusSubs.DocumentID)
                    .AddWithValue("@DocumentTypeID", DocumentType)
                End With
                strCmd = PFL_CENSUS_SUBST_INSERT


        End Select
        Try
            ' clsParm is empty, and the values travel on the shared command's parameters set
            ' above. An OleDbException is caught and discarded, which leaves the count at 0, while
            ' any other exception reaches the caller.
            lngRecordsAffected = CType(gclsDAFenvalix.SPExecute(strCmd, COLEDBDataAccess.CommandExecuteEnum.enmExecuteNonQuery, clsParm), Long)
        Catch excError As System.Data.OleDb.OleDbException

        End Try
        ' A successful single-row insert normally returns 1. The Long is narrowed to Integer here.
        Return lngRecordsAffected

    End Function

    ''' <summary>
    ''' rec reaches the two-argument overload only through the class-level mintID, which is set
    ''' before the call. The assignment outlives the call, so it also becomes the ID that a later _F
    ''' link on this instance will use.
    ''' </summary>
    Public Function CensusUpdate(ByVal DocumentType As v3DocTypeEnum, ByVal CensusDetail As Object, ByVal rec As Integer) As Integer
        mintID = rec
        Return CensusUpdate(DocumentType, CensusDetail)
    End Function

#End Region

End Class
