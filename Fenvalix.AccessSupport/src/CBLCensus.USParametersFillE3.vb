' Builds the parameter list for a shared database command from one USCensusDetails_E record, so
' that the record can be written by an add or an update. The caller passes an action type and the
' record, and the sub appends one parameter per field to the Parameters collection of
' MCommon.gclsDAFenvalix.mcomCommand. Most fields go through IIf, so a value equal to Nothing is
' sent as DBNull.Value, while three fields pass straight through. ID is placed first for an add
' and last for an update, so the parameter order has to line up with the command text used for
' that action.
Imports System.Data.OleDb

Imports Fenvalix.Common

Partial Public Class CBLCensus

#Region "USCensusDetails_E Table Functions-Subs"


    ''' <summary>
    ''' The action type decides where ID is bound, or whether it is bound at all. Any action type
    ''' other than atAdd or atUpdate binds no ID, which leaves 73 parameters instead of 74.
    ''' </summary>
    Public Sub USCensusDetailParametersFill_E3(ByVal Actiontype As MCommon.enmActionTypes, _
                        ByVal USCensus As USCensusDetails_E)

        ' The parameters are appended to a command reached through a shared module member, so the
        ' collection is shared state. This sub never clears it, so anything already in the
        ' collection stays ahead of these entries and shifts every position after it.
        With MCommon.gclsDAFenvalix.mcomCommand.Parameters
            ' For an add, ID comes first. With atAdd the collection gains ID at index 0, followed
            ' by the 73 field parameters, with @Gangs at index 1 and @ValueSalt at index 73.
            If Actiontype = MCommon.enmActionTypes.atAdd Then
                ' The ID parameter name comes from MCommon.FieldNameToParamName, while every other
                ' name is a literal. Both ID placements use the same call, so the add and update
                ' paths produce the same name.
                .AddWithValue(MCommon.FieldNameToParamName("ID"), USCensus.ID)
            End If
            ' These fields are Strings: comparing with Nothing matches only an empty String, so an
            ' empty entry is stored as null and an entered "0" is kept.
            .AddWithValue("@Gangs", IIf(USCensus.Gangs = Nothing, System.DBNull.Value, USCensus.Gangs))
            ' IIf is a function, so both of its branches are evaluated before one is chosen, and
            ' each property on these lines is read twice. Its result is typed Object, which lets
            ' DBNull.Value and the field value share one expression.
            .AddWithValue("@SawsInGang", IIf(USCensus.SawsInGang = Nothing, System.DBNull.Value, USCensus.SawsInGang))
            .AddWithValue("@CircularSaws", IIf(USCensus.CircularSaws = Nothing, System.DBNull.Value, USCensus.CircularSaws))
            .AddWithValue("@MuleySaws", IIf(USCensus.MuleySaws = Nothing, System.DBNull.Value, USCensus.MuleySaws))
            .AddWithValue("@BandSaws", IIf(USCensus.BandSaws = Nothing, System.DBNull.Value, USCensus.BandSaws))
            .AddWithValue("@ValueOfLogs", IIf(USCensus.ValueOfLogs = Nothing, System.DBNull.Value, USCensus.ValueOfLogs))
            .AddWithValue("@ValueMillSuppliers", IIf(USCensus.ValueMillSuppliers = Nothing, System.DBNull.Value, USCensus.ValueMillSuppliers))
            .AddWithValue("@TotalValueLumberMat", IIf(USCensus.TotalValueLumberMat = Nothing, System.DBNull.Value, USCensus.TotalValueLumberMat))
            .AddWithValue("@Lumber", IIf(USCensus.Lumber = Nothing, System.DBNull.Value, USCensus.Lumber))
            .AddWithValue("@Laths", IIf(USCensus.Laths = Nothing, System.DBNull.Value, USCensus.Laths))
            .AddWithValue("@Shingles", IIf(USCensus.Shingles = Nothing, System.DBNull.Value, USCensus.Shingles))
            .AddWithValue("@Staves", IIf(USCensus.Staves = Nothing, System.DBNull.Value, USCensus.Staves))
            .AddWithValue("@Headings", IIf(USCensus.Headings = Nothing, System.DBNull.Value, USCensus.Headings))
            .AddWithValue("@Bobbin", IIf(USCensus.Bobbin = Nothing, System.DBNull.Value, USCensus.Bobbin))
            .AddWithValue("@TotalValueLumberProd", IIf(USCensus.TotalValueLumberProd = Nothing, System.DBNull.Value, USCensus.TotalValueLumberProd))
            .AddWithValue("@TotalValueOtherLumberProd", IIf(USCensus.TotalValueOtherLumberProd = Nothing, System.DBNull.Value, USCensus.TotalValueOtherLumberProd))
            ' Remanufacture is bound as it stands, without the Nothing-to-DBNull step. Whatever
            ' value it holds, its default included, reaches the database rather than a null.
            .AddWithValue("@Remanufacture", USCensus.Remanufacture)
            .AddWithValue("@TotalValueRemanufacture", IIf(USCensus.TotalValueRemanufacture = Nothing, System.DBNull.Value, USCensus.TotalValueRemanufacture))
            .AddWithValue("@Hands", IIf(USCensus.Hands = Nothing, System.DBNull.Value, USCensus.Hands))
            .AddWithValue("@Region", IIf(USCensus.Region = Nothing, System.DBNull.Value, USCensus.Region))
            ' DoOwnLogging is also bound directly with no DBNull substitution, so it is never
            ' stored as null through this sub.
            .AddWithValue("@DoOwnLogging", USCensus.DoOwnLogging)
            .AddWithValue("@ProportionLogs", IIf(USCensus.ProportionLogs = Nothing, System.DBNull.Value, USCensus.ProportionLogs))
            ' ShipInOwnVessel follows the same direct binding as the two fields above. These three
            ' are the only fields in the list without the IIf wrapper.
            .AddWithValue("@ShipInOwnVessel", USCensus.ShipInOwnVessel)
            .AddWithValue("@CordsWood", IIf(USCensus.CordsWood = Nothing, System.DBNull.Value, USCensus.CordsWood))
            .AddWithValue("@ValueOtherBrickMat", IIf(USCensus.ValueOtherBrickMat = Nothing, System.DBNull.Value, USCensus.ValueOtherBrickMat))
            .AddWithValue("@TotalValueBrickMat", IIf(USCensus.TotalValueBrickMat = Nothing, System.DBNull.Value, USCensus.TotalValueBrickMat))
            .AddWithValue("@CommonBrick", IIf(USCensus.CommonBrick = Nothing, System.DBNull.Value, USCensus.CommonBrick))
            .AddWithValue("@FireBrick", IIf(USCensus.FireBrick = Nothing, System.DBNull.Value, USCensus.FireBrick))
            .AddWithValue("@PressedBrick", IIf(USCensus.PressedBrick = Nothing, System.DBNull.Value, USCensus.PressedBrick))
            .AddWithValue("@ValueTile", IIf(USCensus.ValueTile = Nothing, System.DBNull.Value, USCensus.ValueTile))
            .AddWithValue("@ValueDrainPipe", IIf(USCensus.ValueDrainPipe = Nothing, System.DBNull.Value, USCensus.ValueDrainPipe))
            .AddWithValue("@TotalValueOtherBrickProd", IIf(USCensus.TotalValueOtherBrickProd = Nothing, System.DBNull.Value, USCensus.TotalValueOtherBrickProd))
            .AddWithValue("@TotalValueBrickProd", IIf(USCensus.TotalValueBrickProd = Nothing, System.DBNull.Value, USCensus.TotalValueBrickProd))
            ' The fields keep one fixed sequence throughout the list. Inserting a field anywhere
            ' means inserting its placeholder at the matching spot in the command text; otherwise
            ' every later value lands in the wrong column.
            .AddWithValue("@BeevesSlaught", IIf(USCensus.BeevesSlaught = Nothing, System.DBNull.Value, USCensus.BeevesSlaught))
            .AddWithValue("@WeightBeeves", IIf(USCensus.WeightBeeves = Nothing, System.DBNull.Value, USCensus.WeightBeeves))
            .AddWithValue("@ValueBeeves", IIf(USCensus.ValueBeeves = Nothing, System.DBNull.Value, USCensus.ValueBeeves))
            .AddWithValue("@SheepSlaught", IIf(USCensus.SheepSlaught = Nothing, System.DBNull.Value, USCensus.SheepSlaught))
            .AddWithValue("@WeightSheep", IIf(USCensus.WeightSheep = Nothing, System.DBNull.Value, USCensus.WeightSheep))
            .AddWithValue("@ValueSheep", IIf(USCensus.ValueSheep = Nothing, System.DBNull.Value, USCensus.ValueSheep))
            .AddWithValue("@HogsSlaught", IIf(USCensus.HogsSlaught = Nothing, System.DBNull.Value, USCensus.HogsSlaught))
            .AddWithValue("@WeightHogs", IIf(USCensus.WeightHogs = Nothing, System.DBNull.Value, USCensus.WeightHogs))
            .AddWithValue("@ValueHogs", IIf(USCensus.ValueHogs = Nothing, System.DBNull.Value, USCensus.ValueHogs))
            .AddWithValue("@ValueSlaught", IIf(USCensus.ValueSlaught = Nothing, System.DBNull.Value, USCensus.ValueSlaught))
            .AddWithValue("@ValueOtherSlaughtMat", IIf(USCensus.ValueOtherSlaughtMat = Nothing, System.DBNull.Value, USCensus.ValueOtherSlaughtMat))
            .AddWithValue("@TotalValueSlaughtMat", IIf(USCensus.TotalValueSlaughtMat = Nothing, System.DBNull.Value, USCensus.TotalValueSlaughtMat))
            .AddWithValue("@FreshBeefLbs", IIf(USCensus.FreshBeefLbs = Nothing, System.DBNull.Value, USCensus.FreshBeefLbs))
            .AddWithValue("@CannedBeefLbs", IIf(USCensus.CannedBeefLbs = Nothing, System.DBNull.Value, USCensus.CannedBeefLbs))
            .AddWithValue("@CuredBeefLbs", IIf(USCensus.CuredBeefLbs = Nothing, System.DBNull.Value, USCensus.CuredBeefLbs))
            .AddWithValue("@FreshMuttonLbs", IIf(USCensus.FreshMuttonLbs = Nothing, System.DBNull.Value, USCensus.FreshMuttonLbs))
            .AddWithValue("@FreshPorkLbs", IIf(USCensus.FreshPorkLbs = Nothing, System.DBNull.Value, USCensus.FreshPorkLbs))
            .AddWithValue("@SaltedPorkLbs", IIf(USCensus.SaltedPorkLbs = Nothing, System.DBNull.Value, USCensus.SaltedPorkLbs))
            .AddWithValue("@BaconHam", IIf(USCensus.BaconHam = Nothing, System.DBNull.Value, USCensus.BaconHam))
            .AddWithValue("@LardLbs", IIf(USCensus.LardLbs = Nothing, System.DBNull.Value, USCensus.LardLbs))
            .AddWithValue("@ValueOtherSlaughtProd", IIf(USCensus.ValueOtherSlaughtProd = Nothing, System.DBNull.Value, USCensus.ValueOtherSlaughtProd))
            .AddWithValue("@TotalValueSlaughtProd", IIf(USCensus.TotalValueSlaughtProd = Nothing, System.DBNull.Value, USCensus.TotalValueSlaughtProd))
            .AddWithValue("@Blocks", IIf(USCensus.Blocks = Nothing, System.DBNull.Value, USCensus.Blocks))
            .AddWithValue("@BoilersSalt", IIf(USCensus.BoilersSalt = Nothing, System.DBNull.Value, USCensus.BoilersSalt))
            .AddWithValue("@CapacityBoilers", IIf(USCensus.CapacityBoilers = Nothing, System.DBNull.Value, USCensus.CapacityBoilers))
            .AddWithValue("@Kettles", IIf(USCensus.Kettles = Nothing, System.DBNull.Value, USCensus.Kettles))
            .AddWithValue("@CapacityKettles", IIf(USCensus.CapacityKettles = Nothing, System.DBNull.Value, USCensus.CapacityKettles))
            .AddWithValue("@Pans", IIf(USCensus.Pans = Nothing, System.DBNull.Value, USCensus.Pans))
            .AddWithValue("@CapacityPans", IIf(USCensus.CapacityPans = Nothing, System.DBNull.Value, USCensus.CapacityPans))
            .AddWithValue("@TonsCoal", IIf(USCensus.TonsCoal = Nothing, System.DBNull.Value, USCensus.TonsCoal))
            .AddWithValue("@ValueCoal", IIf(USCensus.ValueCoal = Nothing, System.DBNull.Value, USCensus.ValueCoal))
            .AddWithValue("@CordsWoodSalt", IIf(USCensus.CordsWoodSalt = Nothing, System.DBNull.Value, USCensus.CordsWoodSalt))
            .AddWithValue("@ValueWood", IIf(USCensus.ValueWood = Nothing, System.DBNull.Value, USCensus.ValueWood))
            .AddWithValue("@ValueOtherSaltMat", IIf(USCensus.ValueOtherSaltMat = Nothing, System.DBNull.Value, USCensus.ValueOtherSaltMat))
            .AddWithValue("@TotalValueSaltMat", IIf(USCensus.TotalValueSaltMat = Nothing, System.DBNull.Value, USCensus.TotalValueSaltMat))
            .AddWithValue("@Vats", IIf(USCensus.Vats = Nothing, System.DBNull.Value, USCensus.Vats))
            .AddWithValue("@AggrArea", IIf(USCensus.AggrArea = Nothing, System.DBNull.Value, USCensus.AggrArea))
            .AddWithValue("@TotalValueSolarMat", IIf(USCensus.TotalValueSolarMat = Nothing, System.DBNull.Value, USCensus.TotalValueSolarMat))
            .AddWithValue("@BushelsSalt", IIf(USCensus.BushelsSalt = Nothing, System.DBNull.Value, USCensus.BushelsSalt))
            ' @ValueSalt is the last field parameter. Any new field must still go before the
            ' update-only ID block below, or the update's ID would stop being the final parameter.
            .AddWithValue("@ValueSalt", IIf(USCensus.ValueSalt = Nothing, System.DBNull.Value, USCensus.ValueSalt))
            ' For an update, ID is appended after all 73 field values, at index 73 of 74, which
            ' suits a command whose key condition follows the list of assigned columns. Moving ID
            ' between positions depending on the action is what makes position, not just name,
            ' part of the contract with the command text.
            If Actiontype = MCommon.enmActionTypes.atUpdate Then
                ' ID is bound without the IIf wrapper, so it is sent even when it equals its
                ' type's default. The update then targets whichever row has that ID value rather
                ' than comparing against null.
                .AddWithValue(MCommon.FieldNameToParamName("ID"), USCensus.ID)
            End If
        End With
    End Sub


#End Region


End Class
