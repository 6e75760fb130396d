' Turns one census detail object into the ordered parameter list of the shared command, so that an
' insert or update statement prepared elsewhere can run with it. The action type decides only
' where the record ID goes: first for an add, last for an update, and nowhere otherwise. Every
' other property is added in a fixed sequence. Most of them pass through IIf, so that an empty
' value becomes DBNull, 0, False or an empty string, depending on the column. The caller must open
' gclsDAFenvalix and set the command text before this call, and execute the command after it.
#Region " Imports "

Imports System.Data.OleDb
Imports DevExpress.Mvvm.Native
Imports MCommon

#End Region

Partial Public Class CBLCensus
#Region " Public Methods "

    ''' <summary>
    ''' Appends one parameter for each column of a census detail row to the shared command of
    ''' gclsDAFenvalix. The command must already exist with its SQL set, and its parameter list must be
    ''' empty, because nothing here clears it. OLE DB binds parameters by position, not by name, so
    ''' the order of the calls below must match the order of the placeholders in the insert or
    ''' update statement exactly. Moving, adding or dropping one line shifts every later value into
    ''' the wrong column. For any action other than add or update, no ID parameter is added at all.
    ''' </summary>
    Public Sub USCensusDetailParametersFill_D(ByVal Actiontype As enmActionTypes, ByVal USCensus As USCensusDetails)

        'Note: clsDAFenvalix needs to be opened before

        With gclsDAFenvalix.mcomCommand.Parameters

            ' For an add, ID is the first parameter, so the insert statement's first placeholder
            ' must be the key column. Together with the 120 fixed parameters below, an insert
            ' binds 121 values.
            If Actiontype = enmActionTypes.atAdd Then
                .AddWithValue(FieldNameToParamName("ID"), USCensus.ID)
            End If

            ' PersonID and DocumentID are added as they are, with no substitution for an empty
            ' value. Whatever the object holds, including 0, is written unchanged.
            .AddWithValue(FieldNameToParamName("PersonID"), USCensus.PersonID)
            .AddWithValue(FieldNameToParamName("DocumentID"), USCensus.DocumentID)
            ' The IIf pattern compares against Nothing, which Visual Basic reads as the default
            ' value of the property's type: 0 for numbers, Nothing or an empty string for strings,
            ' False for Boolean, and the minimum date for Date. So if DocumentTypeID is numeric, a
            ' value of 0 is stored as NULL rather than 0. IIf always evaluates both branches and
            ' returns Object. AddWithValue then infers the OLE DB type from whichever boxed value
            ' wins.
            .AddWithValue(FieldNameToParamName("DocumentTypeID"), IIf(USCensus.DocumentTypeID = Nothing, DBNull.Value, USCensus.DocumentTypeID))
            .AddWithValue(FieldNameToParamName("Page"), IIf(USCensus.Page = Nothing, DBNull.Value, USCensus.Page))
            .AddWithValue(FieldNameToParamName("Line"), IIf(USCensus.Line = Nothing, DBNull.Value, USCensus.Line))
            .AddWithValue(FieldNameToParamName("Day"), IIf(USCensus.Day = Nothing, DBNull.Value, USCensus.Day))
            ' Month differs from its neighbours: an empty month is written as 0, not NULL, so a
            ' row without a month still holds a number in that column. For example, Month = 0
            ' stays 0, while Day = 0 on the line above becomes NULL.
            .AddWithValue(FieldNameToParamName("Month"), IIf(USCensus.Month = Nothing, 0, USCensus.Month))
            .AddWithValue(FieldNameToParamName("Year"), IIf(USCensus.Year = Nothing, DBNull.Value, USCensus.Year))

            ' This lookup ID, like SurnameID, OccupationID, CityID, ReligionID and RelationID,
            ' falls back to 0 instead of NULL. An unset reference therefore reaches the table as
            ' the number 0, never as a NULL.
            .AddWithValue(FieldNameToParamName("StreetID"), IIf(USCensus.StreetID = Nothing, 0, USCensus.StreetID))
            .AddWithValue(FieldNameToParamName("DwellingNo"), IIf(USCensus.DwellingNo = Nothing, DBNull.Value, USCensus.DwellingNo))
            .AddWithValue(FieldNameToParamName("FamilyNo"), IIf(USCensus.FamilyNo = Nothing, DBNull.Value, USCensus.FamilyNo))
            .AddWithValue(FieldNameToParamName("SurnameID"), IIf(USCensus.SurnameID = Nothing, 0, USCensus.SurnameID))
            .AddWithValue(FieldNameToParamName("GivenID"), IIf(USCensus.GivenID = Nothing, DBNull.Value, USCensus.GivenID))
            ' If Age is numeric, an age of 0 compares equal to Nothing and is written as NULL. A
            ' recorded age of 0 therefore cannot be told apart from a missing age once stored.
            .AddWithValue(FieldNameToParamName("Age"), IIf(USCensus.Age = Nothing, DBNull.Value, USCensus.Age))
            .AddWithValue(FieldNameToParamName("MartialStatus"), IIf(USCensus.MartialStatus = Nothing, DBNull.Value, USCensus.MartialStatus))

            .AddWithValue(FieldNameToParamName("OccupationID"), IIf(USCensus.OccupationID = Nothing, 0, USCensus.OccupationID))
            .AddWithValue(FieldNameToParamName("CityID"), IIf(USCensus.CityID = Nothing, 0, USCensus.CityID))
            ' For string columns such as Remarks, both Nothing and an empty string pass the test,
            ' so "" is written as NULL. A single space is not empty and is stored as it is.
            .AddWithValue(FieldNameToParamName("Remarks"), IIf(USCensus.Remarks = Nothing, DBNull.Value, USCensus.Remarks))
            .AddWithValue(FieldNameToParamName("Nationality"), IIf(USCensus.Nationality = Nothing, DBNull.Value, USCensus.Nationality))
            .AddWithValue(FieldNameToParamName("ReligionID"), IIf(USCensus.ReligionID = Nothing, 0, USCensus.ReligionID))
            .AddWithValue(FieldNameToParamName("Disability"), IIf(USCensus.Disability = Nothing, DBNull.Value, USCensus.Disability))
            .AddWithValue(FieldNameToParamName("BirthPlace"), IIf(USCensus.BirthPlace = Nothing, DBNull.Value, USCensus.BirthPlace))
            .AddWithValue(FieldNameToParamName("Relationship"), IIf(USCensus.Relationship = Nothing, DBNull.Value, USCensus.Relationship))
            .AddWithValue(FieldNameToParamName("RelationID"), IIf(USCensus.RelationID = Nothing, 0, USCensus.RelationID))
            .AddWithValue(FieldNameToParamName("EmplType"), IIf(USCensus.EmplType = Nothing, DBNull.Value, USCensus.EmplType))
            ' UpdateDate and UpdatedBy are passed without substitution, so their values reach the
            ' database exactly as set on the object. They close the block of fields named by
            ' literal strings.
            .AddWithValue(FieldNameToParamName("UpdateDate"), USCensus.UpdateDate)
            .AddWithValue(FieldNameToParamName("UpdatedBy"), USCensus.UpdatedBy)

            ' From here on, parameter names come from PFL_US_CENSUS constants instead of literals.
            ' Because binding is positional, the name only labels the parameter; the sequence from
            ' this line to the end must still follow the statement's placeholder order one for
            ' one.
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PAGEN), IIf(USCensus.PageN = Nothing, DBNull.Value, USCensus.PageN))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_LINEN), IIf(USCensus.LineN = Nothing, DBNull.Value, USCensus.LineN))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_SELFSUPPORTING), IIf(USCensus.SelfSupporting = Nothing, DBNull.Value, USCensus.SelfSupporting))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_ILLNESSOCCURED), IIf(USCensus.IllnessOccured = Nothing, DBNull.Value, USCensus.IllnessOccured))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_TOTALTIME), IIf(USCensus.TotalTime = Nothing, DBNull.Value, USCensus.TotalTime))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_YEARDISCHARGE), IIf(USCensus.YearDischarge = Nothing, DBNull.Value, USCensus.YearDischarge))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PAYPATIENT), IIf(USCensus.PayPatient = Nothing, DBNull.Value, USCensus.PayPatient))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_FORMDISEASE), IIf(USCensus.FormDisease = Nothing, DBNull.Value, USCensus.FormDisease))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_DURATIONATTACK), IIf(USCensus.DurationAttack = Nothing, DBNull.Value, USCensus.DurationAttack))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_TOTALATTACK), IIf(USCensus.TotalAttack = Nothing, DBNull.Value, USCensus.TotalAttack))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_AGEFIRSTATTACK), IIf(USCensus.AgeFirstAttack = Nothing, DBNull.Value, USCensus.AgeFirstAttack))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_LOCAKEDCELL), IIf(USCensus.LocakedCell = Nothing, DBNull.Value, USCensus.LocakedCell))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_REQUIRERESTARAN), IIf(USCensus.RequireRestaran = Nothing, DBNull.Value, USCensus.RequireRestaran))
            ' If the flag properties are plain Boolean, False equals Nothing. The IIf then returns
            ' False for False and the value itself for True, so each flag passes through unchanged
            ' and never becomes NULL. The same holds for every later IIf that falls back to False.
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_IDIOTS_EPILEPTIC), IIf(USCensus.Idiots_Epileptic = Nothing, False, USCensus.Idiots_Epileptic))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_IDIOTS_SUICIDAL), IIf(USCensus.Idiots_Suicidal = Nothing, False, USCensus.Idiots_Suicidal))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_IDIOTS_HOMICIDAL), IIf(USCensus.Idiots_Homicidal = Nothing, False, USCensus.Idiots_Homicidal))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_CAUSEOFIDIOCY), IIf(USCensus.CauseOfIdiocy = Nothing, DBNull.Value, USCensus.CauseOfIdiocy))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_SIZEHEAD), IIf(USCensus.SizeHead = Nothing, DBNull.Value, USCensus.SizeHead))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_INSANE), IIf(USCensus.Insane = Nothing, False, USCensus.Insane))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_BLINDC), IIf(USCensus.Blindc = Nothing, False, USCensus.Blindc))
            ' Deaf, and CauseOfDeath a few lines below, are named by literal strings inside the
            ' constant-named block. That has no effect on binding, which depends only on this
            ' position in the sequence.
            .AddWithValue(FieldNameToParamName("Deaf"), IIf(USCensus.Deaf = Nothing, False, USCensus.Deaf))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_EPILEPTIC), IIf(USCensus.Epileptic = Nothing, False, USCensus.Epileptic))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PARALYZED), IIf(USCensus.Paralyzed = Nothing, False, USCensus.Paralyzed))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_RIGTH), IIf(USCensus.Rigth = Nothing, False, USCensus.Rigth))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_LEFTS), IIf(USCensus.Lefts = Nothing, False, USCensus.Lefts))
            .AddWithValue(FieldNameToParamName("CauseOfDeath"), IIf(USCensus.CauseOfDeath = Nothing, DBNull.Value, USCensus.CauseOfDeath))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_SEMIMUTE), IIf(USCensus.SemiMute = Nothing, False, USCensus.SemiMute))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_SEMIDEAF), IIf(USCensus.SemiDeaf = Nothing, False, USCensus.SemiDeaf))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_DEAFINSANE), IIf(USCensus.DeafInsane = Nothing, False, USCensus.DeafInsane))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_DEAFIDIOTIC), IIf(USCensus.DeafIdiotic = Nothing, False, USCensus.DeafIdiotic))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_DEAFBLIND), IIf(USCensus.DeafBlind = Nothing, False, USCensus.DeafBlind))
            ' BlindForm is the only property in this method that falls back to an empty string. An
            ' unset form is stored as "" rather than NULL, unlike nearby text columns such as
            ' BlindCause.
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_BLINDFORM), IIf(USCensus.BlindForm = Nothing, "", USCensus.BlindForm))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_BLINDDEAFMUTE), IIf(USCensus.BlindDeafMute = Nothing, False, USCensus.BlindDeafMute))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_BLINDCAUSE), IIf(USCensus.BlindCause = Nothing, DBNull.Value, USCensus.BlindCause))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_BLINDTOTALLYBLIND), IIf(USCensus.BlindTotallyBlind = Nothing, False, USCensus.BlindTotallyBlind))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_CHLBLINDSEMI), IIf(USCensus.chlBlindSemi = Nothing, False, USCensus.chlBlindSemi))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_BLINDINSANE), IIf(USCensus.BlindInsane = Nothing, False, USCensus.BlindInsane))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_BLINDIDIOTIC), IIf(USCensus.BlindIdiotic = Nothing, False, USCensus.BlindIdiotic))
            ' Homeless_Father through Homeless_Rescued fall back to DBNull, so the default value
            ' of each one's type is stored as NULL. If any of them is Boolean, False becomes NULL
            ' as well, unlike the flags that fall back to False.
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_HOMELESS_FATHER), IIf(USCensus.Homeless_Father = Nothing, DBNull.Value, USCensus.Homeless_Father))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_HOMELESS_MOTHER), IIf(USCensus.Homeless_Mother = Nothing, DBNull.Value, USCensus.Homeless_Mother))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_HOMELESS_ABANDONED), IIf(USCensus.Homeless_Abandoned = Nothing, DBNull.Value, USCensus.Homeless_Abandoned))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_HOMELESS_PARENTS), IIf(USCensus.Homeless_Parents = Nothing, DBNull.Value, USCensus.Homeless_Parents))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_HOMELESS_BORN), IIf(USCensus.Homeless_Born = Nothing, DBNull.Value, USCensus.Homeless_Born))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_HOMELESS_YEARADMITTED), IIf(USCensus.Homeless_YearAdmitted = Nothing, DBNull.Value, USCensus.Homeless_YearAdmitted))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_HOMELESS_ILLEGIMATE), IIf(USCensus.Homeless_Illegimate = Nothing, DBNull.Value, USCensus.Homeless_Illegimate))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_HOMELESS_SEPARATED), IIf(USCensus.Homeless_Separated = Nothing, DBNull.Value, USCensus.Homeless_Separated))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_HOMELESS_EVERARESTED), IIf(USCensus.Homeless_EverArested = Nothing, DBNull.Value, USCensus.Homeless_EverArested))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_HOMELESS_CONVICTED), IIf(USCensus.Homeless_Convicted = Nothing, DBNull.Value, USCensus.Homeless_Convicted))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_HOMELESS_RESPECTABLE), IIf(USCensus.Homeless_Respectable = Nothing, DBNull.Value, USCensus.Homeless_Respectable))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_HOMELESS_RESCUED), IIf(USCensus.Homeless_Rescued = Nothing, DBNull.Value, USCensus.Homeless_Rescued))
            ' These three homeless flags fall back to False, like the disability flags above. They
            ' are written as True or False and never as NULL.
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_HOMELESS_BLIND), IIf(USCensus.Homeless_Blind = Nothing, False, USCensus.Homeless_Blind))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_HOMELESS_DEAF), IIf(USCensus.Homeless_Deaf = Nothing, False, USCensus.Homeless_Deaf))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_HOMELESS_IDIOT), IIf(USCensus.Homeless_Idiot = Nothing, False, USCensus.Homeless_Idiot))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRISON_US), IIf(USCensus.Prison_US = Nothing, DBNull.Value, USCensus.Prison_US))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRISON_AWAITING), IIf(USCensus.Prison_Awaiting = Nothing, False, USCensus.Prison_Awaiting))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRISON_SERVING), IIf(USCensus.Prison_Serving = Nothing, False, USCensus.Prison_Serving))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRISON_SERVINGFINE), IIf(USCensus.Prison_ServingFine = Nothing, False, USCensus.Prison_ServingFine))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRISON_AWAITINGEXECUTION), IIf(USCensus.Prison_AwaitingExecution = Nothing, False, USCensus.Prison_AwaitingExecution))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRISON_AWAITINGREMOVAL), IIf(USCensus.Prison_AwaitingRemoval = Nothing, False, USCensus.Prison_AwaitingRemoval))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRISON_HELD), IIf(USCensus.Prison_Held = Nothing, False, USCensus.Prison_Held))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRISON_IMPRISONED), IIf(USCensus.Prison_Imprisoned = Nothing, False, USCensus.Prison_Imprisoned))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRISON_IMPRISONEDINSARITY), IIf(USCensus.Prison_ImprisonedInsarity = Nothing, False, USCensus.Prison_ImprisonedInsarity))
            ' If Prison_Date is a Date, an unset value holds the minimum date. That compares equal
            ' to Nothing, so it is stored as NULL instead of a date in year 1.
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRISON_DATE), IIf(USCensus.Prison_Date = Nothing, DBNull.Value, USCensus.Prison_Date))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRISON_ALLEGED), IIf(USCensus.Prison_Alleged = Nothing, DBNull.Value, USCensus.Prison_Alleged))
            ' If Prison_Fine is numeric, a fine of 0 is written as NULL, the same as no fine
            ' recorded.
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRISON_FINE), IIf(USCensus.Prison_Fine = Nothing, DBNull.Value, USCensus.Prison_Fine))
            ' If Prison_Days and Prison_Years are numeric, each zero part of a term is stored as
            ' NULL. A term of 2 years and 0 days reads back with 2 in the years column and NULL in
            ' the days column.
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRISON_DAYS), IIf(USCensus.Prison_Days = Nothing, DBNull.Value, USCensus.Prison_Days))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRISON_YEARS), IIf(USCensus.Prison_Years = Nothing, DBNull.Value, USCensus.Prison_Years))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRISON_PRISONER), IIf(USCensus.Prison_Prisoner = Nothing, DBNull.Value, USCensus.Prison_Prisoner))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRISON_INSIDE), IIf(USCensus.Prison_Inside = Nothing, DBNull.Value, USCensus.Prison_Inside))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PRISON_LABOR), IIf(USCensus.Prison_Labor = Nothing, DBNull.Value, USCensus.Prison_Labor))
            ' The four Pauper cost fields fall back to False, like the flags above. Each is
            ' written as True or False and never as NULL.
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PAUPER_COST), IIf(USCensus.Pauper_Cost = Nothing, False, USCensus.Pauper_Cost))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PAUPER_COSTCOUNTRY), IIf(USCensus.Pauper_CostCountry = Nothing, False, USCensus.Pauper_CostCountry))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PAUPER_COSTSTATE), IIf(USCensus.Pauper_CostState = Nothing, False, USCensus.Pauper_CostState))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PAUPER_COSTINSTITUTION), IIf(USCensus.Pauper_CostInstitution = Nothing, False, USCensus.Pauper_CostInstitution))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PAUPER_ABLEBODIED), IIf(USCensus.Pauper_AbleBodied = Nothing, DBNull.Value, USCensus.Pauper_AbleBodied))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PAUPER_HABITUALLY), IIf(USCensus.Pauper_Habitually = Nothing, DBNull.Value, USCensus.Pauper_Habitually))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PAUPER_EPILEPTIC), IIf(USCensus.Pauper_Epileptic = Nothing, DBNull.Value, USCensus.Pauper_Epileptic))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PAUPER_CONVICTED), IIf(USCensus.Pauper_Convicted = Nothing, DBNull.Value, USCensus.Pauper_Convicted))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PAUPER_DISABILITY), IIf(USCensus.Pauper_Disability = Nothing, DBNull.Value, USCensus.Pauper_Disability))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PAUPER_BORN), IIf(USCensus.Pauper_Born = Nothing, DBNull.Value, USCensus.Pauper_Born))
            ' Pauper_DateAdmitted follows the same rule as Prison_Date: a default date becomes
            ' NULL.
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PAUPER_DATEADMITTED), IIf(USCensus.Pauper_DateAdmitted = Nothing, DBNull.Value, USCensus.Pauper_DateAdmitted))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PAUPER_HUSBAND), IIf(USCensus.Pauper_Husband = Nothing, DBNull.Value, USCensus.Pauper_Husband))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PAUPER_WIFE), IIf(USCensus.Pauper_Wife = Nothing, DBNull.Value, USCensus.Pauper_Wife))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PAUPER_MOTHER), IIf(USCensus.Pauper_Mother = Nothing, DBNull.Value, USCensus.Pauper_Mother))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PAUPER_FOTHER), IIf(USCensus.Pauper_Fother = Nothing, DBNull.Value, USCensus.Pauper_Fother))
            ' If the relative counts on these lines are numeric, a count of 0 sons, daughters,
            ' brothers or sisters is stored as NULL rather than 0. A query that adds them up then
            ' meets missing values instead of zeros.
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PAUPER_SONS), IIf(USCensus.Pauper_Sons = Nothing, DBNull.Value, USCensus.Pauper_Sons))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PAUPER_DAUTHER), IIf(USCensus.Pauper_Dauther = Nothing, DBNull.Value, USCensus.Pauper_Dauther))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PAUPER_BROTHERS), IIf(USCensus.Pauper_Brothers = Nothing, DBNull.Value, USCensus.Pauper_Brothers))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PAUPER_SISTERS), IIf(USCensus.Pauper_Sisters = Nothing, DBNull.Value, USCensus.Pauper_Sisters))
            ' The last four Pauper flags fall back to False, so they too pass through as True or
            ' False.
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PAUPER_BLIND), IIf(USCensus.Pauper_Blind = Nothing, False, USCensus.Pauper_Blind))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PAUPER_INSANE), IIf(USCensus.Pauper_Insane = Nothing, False, USCensus.Pauper_Insane))
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PAUPER_IDIOTIC), IIf(USCensus.Pauper_Idiotic = Nothing, False, USCensus.Pauper_Idiotic))
            ' This is the 120th fixed parameter. An update statement therefore needs exactly 120
            ' placeholders before the key placeholder in its WHERE clause.
            .AddWithValue(FieldNameToParamName(PFL_US_CENSUS_PAUPER_DEAF), IIf(USCensus.Pauper_Deaf = Nothing, False, USCensus.Pauper_Deaf))

            'Where condition
            If Actiontype = enmActionTypes.atUpdate Then
                ' For an update, ID is bound last because it fills the WHERE placeholder that
                ' follows the SET list. Adding it at the top instead would shift every value by
                ' one column and match the row on the wrong field. With the 120 parameters above,
                ' an update also binds 121 values.
                .AddWithValue(FieldNameToParamName("ID"), USCensus.ID)
            End If

        End With

    End Sub

#End Region 'Public methods

End Class
