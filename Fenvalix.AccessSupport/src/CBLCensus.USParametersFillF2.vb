' Copies one census record's values from a USCensusDetails_F object into the parameter collection
' of the shared command held by gclsDAFenvalix, so that an insert or update can then run against
' it. The single method appends one parameter per field in a fixed sequence. Any value equal to
' its type's default is turned into DBNull.Value. The ID parameter goes first for an add and last
' for an update. When the command runs through OleDb, parameters are matched by position, not by
' name, so this sequence has to line up with the placeholders in the command text the caller has
' set.
Imports System.Data.OleDb
Imports Fenvalix.AccessSupport.clsPubFun
Imports Fenvalix.AccessSupport.MCommon

Partial Public Class CBLCensus


    ''' <summary>
    ''' Only appends to gclsDAFenvalix.mcomCommand.Parameters; it never clears or executes the
    ''' command. The caller must set the command text and leave in the collection only the
    ''' parameters that belong before these, then execute afterwards. Actiontype decides where the
    ''' ID goes, and for any value other than atAdd or atUpdate no ID parameter is added at all.
    ''' </summary>
    Public Sub USCensusDetailParametersFill_F2(ByVal Actiontype As enmActionTypes, ByVal USCensus As USCensusDetails_F)
        ' This is the second part of the census fields

        With gclsDAFenvalix.mcomCommand.Parameters
            ' For an add, the ID is the first of these values, so the command text must expect the
            ' ID placeholder ahead of the one for RunsStone.
            If Actiontype = enmActionTypes.atAdd Then
                ' The name here comes from FieldNameToParamName rather than a literal, unlike
                ' every other parameter in this method. With positional binding only its place in
                ' the collection matters.
                .AddWithValue(FieldNameToParamName("ID"), USCensus.ID)
            End If

            ' Each IIf compares the property with Nothing, which in Visual Basic means the default
            ' value of the property's type. For a numeric property 0 matches, so RunsStone = 0 is
            ' sent as DBNull.Value while RunsStone = 3 is sent as 3.
            .AddWithValue("@RunsStone", IIf(USCensus.RunsStone = Nothing, DBNull.Value, USCensus.RunsStone))
            .AddWithValue("@MaxCapDay", IIf(USCensus.MaxCapDay = Nothing, DBNull.Value, USCensus.MaxCapDay))
            .AddWithValue("@CustomWork", IIf(USCensus.CustomWork = Nothing, DBNull.Value, USCensus.CustomWork))
            .AddWithValue("@Elevator", IIf(USCensus.Elevator = Nothing, DBNull.Value, USCensus.Elevator))
            .AddWithValue("@WheatBush", IIf(USCensus.WheatBush = Nothing, DBNull.Value, USCensus.WheatBush))
            ' IIf evaluates both of its branches before choosing and returns Object, so the value
            ' arrives boxed and AddWithValue infers the parameter type from its run-time type.
            .AddWithValue("@WheatValue", IIf(USCensus.WheatValue = Nothing, DBNull.Value, USCensus.WheatValue))
            .AddWithValue("@OtherBush", IIf(USCensus.OtherBush = Nothing, DBNull.Value, USCensus.OtherBush))
            .AddWithValue("@OtherValueFlour", IIf(USCensus.OtherValueFlour = Nothing, DBNull.Value, USCensus.OtherValueFlour))
            .AddWithValue("@ValueMillSupplies", IIf(USCensus.ValueMillSupplies = Nothing, DBNull.Value, USCensus.ValueMillSupplies))
            ' Totals are passed exactly as held on USCensus; nothing here computes them or checks
            ' them against their parts. For example, TotalValueFlourMat is not derived from
            ' WheatValue, OtherValueFlour and ValueMillSupplies.
            .AddWithValue("@TotalValueFlourMat", IIf(USCensus.TotalValueFlourMat = Nothing, DBNull.Value, USCensus.TotalValueFlourMat))
            .AddWithValue("@WheatFlour", IIf(USCensus.WheatFlour = Nothing, DBNull.Value, USCensus.WheatFlour))
            .AddWithValue("@RyeFlour", IIf(USCensus.RyeFlour = Nothing, DBNull.Value, USCensus.RyeFlour))
            .AddWithValue("@BuckWheatFlour", IIf(USCensus.BuckWheatFlour = Nothing, DBNull.Value, USCensus.BuckWheatFlour))
            .AddWithValue("@BarleyMeal", IIf(USCensus.BarleyMeal = Nothing, DBNull.Value, USCensus.BarleyMeal))
            .AddWithValue("@CornMeal", IIf(USCensus.CornMeal = Nothing, DBNull.Value, USCensus.CornMeal))
            .AddWithValue("@Feed", IIf(USCensus.Feed = Nothing, DBNull.Value, USCensus.Feed))
            .AddWithValue("@Hominy", IIf(USCensus.Hominy = Nothing, DBNull.Value, USCensus.Hominy))
            .AddWithValue("@TotalValueOtherFlourProd", IIf(USCensus.TotalValueOtherFlourProd = Nothing, DBNull.Value, USCensus.TotalValueOtherFlourProd))
            .AddWithValue("@TotalValueFlourProd", IIf(USCensus.TotalValueFlourProd = Nothing, DBNull.Value, USCensus.TotalValueFlourProd))
            ' If DateSeasonOpened and DateSeasonEnded are Date values, Nothing stands for the
            ' type's default date, so a date left at that default is sent as DBNull.Value instead.
            .AddWithValue("@DateSeasonOpened", IIf(USCensus.DateSeasonOpened = Nothing, DBNull.Value, USCensus.DateSeasonOpened))
            .AddWithValue("@DateSeasonEnded", IIf(USCensus.DateSeasonEnded = Nothing, DBNull.Value, USCensus.DateSeasonEnded))
            ' Counts such as Cows follow the same rule: a count of 0 and an unset count are both
            ' stored as null.
            .AddWithValue("@Cows", IIf(USCensus.Cows = Nothing, DBNull.Value, USCensus.Cows))
            .AddWithValue("@CostOfMilk", IIf(USCensus.CostOfMilk = Nothing, DBNull.Value, USCensus.CostOfMilk))
            .AddWithValue("@TotalMilkUsed", IIf(USCensus.TotalMilkUsed = Nothing, DBNull.Value, USCensus.TotalMilkUsed))
            .AddWithValue("@Cheese", IIf(USCensus.Cheese = Nothing, DBNull.Value, USCensus.Cheese))
            .AddWithValue("@KindsOfCheese", IIf(USCensus.KindsOfCheese = Nothing, DBNull.Value, USCensus.KindsOfCheese))
            .AddWithValue("@MilkCheese", IIf(USCensus.MilkCheese = Nothing, DBNull.Value, USCensus.MilkCheese))
            .AddWithValue("@PriceCheese", IIf(USCensus.PriceCheese = Nothing, DBNull.Value, USCensus.PriceCheese))
            .AddWithValue("@PriceToMakeCheese", IIf(USCensus.PriceToMakeCheese = Nothing, DBNull.Value, USCensus.PriceToMakeCheese))
            .AddWithValue("@CostCheese", IIf(USCensus.CostCheese = Nothing, DBNull.Value, USCensus.CostCheese))
            .AddWithValue("@Butter", IIf(USCensus.Butter = Nothing, DBNull.Value, USCensus.Butter))
            .AddWithValue("@MilkButter", IIf(USCensus.MilkButter = Nothing, DBNull.Value, USCensus.MilkButter))
            .AddWithValue("@PriceButter", IIf(USCensus.PriceButter = Nothing, DBNull.Value, USCensus.PriceButter))
            .AddWithValue("@PriceToMakeButter", IIf(USCensus.PriceToMakeButter = Nothing, DBNull.Value, USCensus.PriceToMakeButter))
            .AddWithValue("@CostButter", IIf(USCensus.CostButter = Nothing, DBNull.Value, USCensus.CostButter))
            .AddWithValue("@ValueSoldButter", IIf(USCensus.ValueSoldButter = Nothing, DBNull.Value, USCensus.ValueSoldButter))
            .AddWithValue("@ButterCombo", IIf(USCensus.ButterCombo = Nothing, DBNull.Value, USCensus.ButterCombo))
            .AddWithValue("@CheeseCombo", IIf(USCensus.CheeseCombo = Nothing, DBNull.Value, USCensus.CheeseCombo))
            .AddWithValue("@MilkButterCombo", IIf(USCensus.MilkButterCombo = Nothing, DBNull.Value, USCensus.MilkButterCombo))
            .AddWithValue("@MilkCheeseCombo", IIf(USCensus.MilkCheeseCombo = Nothing, DBNull.Value, USCensus.MilkCheeseCombo))
            .AddWithValue("@PriceButterCombo", IIf(USCensus.PriceButterCombo = Nothing, DBNull.Value, USCensus.PriceButterCombo))
            .AddWithValue("@PriceCheeseCombo", IIf(USCensus.PriceCheeseCombo = Nothing, DBNull.Value, USCensus.PriceCheeseCombo))
            .AddWithValue("@MakeButter", IIf(USCensus.MakeButter = Nothing, DBNull.Value, USCensus.MakeButter))
            .AddWithValue("@MakeCheese", IIf(USCensus.MakeCheese = Nothing, DBNull.Value, USCensus.MakeCheese))
            .AddWithValue("@ButterCost", IIf(USCensus.ButterCost = Nothing, DBNull.Value, USCensus.ButterCost))
            .AddWithValue("@CheeseCost", IIf(USCensus.CheeseCost = Nothing, DBNull.Value, USCensus.CheeseCost))
            .AddWithValue("@ValueSoldCombo", IIf(USCensus.ValueSoldCombo = Nothing, DBNull.Value, USCensus.ValueSoldCombo))
            .AddWithValue("@Condensed", IIf(USCensus.Condensed = Nothing, DBNull.Value, USCensus.Condensed))
            .AddWithValue("@ValueCondensed", IIf(USCensus.ValueCondensed = Nothing, DBNull.Value, USCensus.ValueCondensed))
            ' The sequence continues unbroken into the mine fields. Inserting, removing or moving
            ' any AddWithValue call shifts every later position and needs the same change in the
            ' command text.
            .AddWithValue("@YearMineOpened", IIf(USCensus.YearMineOpened = Nothing, DBNull.Value, USCensus.YearMineOpened))
            .AddWithValue("@KindCoalMined", IIf(USCensus.KindCoalMined = Nothing, DBNull.Value, USCensus.KindCoalMined))
            .AddWithValue("@AcresWorked", IIf(USCensus.AcresWorked = Nothing, DBNull.Value, USCensus.AcresWorked))
            ' FireThisYear is passed without the IIf check, so its value, including its type's
            ' default, is stored as is and never becomes DBNull.Value.
            .AddWithValue("@FireThisYear", USCensus.FireThisYear)
            .AddWithValue("@Cause", IIf(USCensus.Cause = Nothing, DBNull.Value, USCensus.Cause))
            .AddWithValue("@AmtOfLoss", IIf(USCensus.AmtOfLoss = Nothing, DBNull.Value, USCensus.AmtOfLoss))
            .AddWithValue("@PrincipalMarketCoal", IIf(USCensus.PrincipalMarketCoal = Nothing, DBNull.Value, USCensus.PrincipalMarketCoal))
            .AddWithValue("@ModeTransportationCoal", IIf(USCensus.ModeTransportationCoal = Nothing, DBNull.Value, USCensus.ModeTransportationCoal))
            .AddWithValue("@KilledCoal", IIf(USCensus.KilledCoal = Nothing, DBNull.Value, USCensus.KilledCoal))
            .AddWithValue("@PermDisabledCoal", IIf(USCensus.PermDisabledCoal = Nothing, DBNull.Value, USCensus.PermDisabledCoal))
            .AddWithValue("@DisabledCoal", IIf(USCensus.DisabledCoal = Nothing, DBNull.Value, USCensus.DisabledCoal))
            .AddWithValue("@YearlyCapacity", IIf(USCensus.YearlyCapacity = Nothing, DBNull.Value, USCensus.YearlyCapacity))
            .AddWithValue("@MineDepth", IIf(USCensus.MineDepth = Nothing, DBNull.Value, USCensus.MineDepth))
            .AddWithValue("@ShaftDepth", IIf(USCensus.ShaftDepth = Nothing, DBNull.Value, USCensus.ShaftDepth))
            .AddWithValue("@TunnelLength", IIf(USCensus.TunnelLength = Nothing, DBNull.Value, USCensus.TunnelLength))
            ' Under positional binding these names are not matched against the command text, so
            ' only the order of the calls decides which column receives each value.
            .AddWithValue("@UndegroundPlus16", IIf(USCensus.UndegroundPlus16 = Nothing, DBNull.Value, USCensus.UndegroundPlus16))
            .AddWithValue("@UndegroundMinus16", IIf(USCensus.UndegroundMinus16 = Nothing, DBNull.Value, USCensus.UndegroundMinus16))
            .AddWithValue("@AboveGroundPlus16", IIf(USCensus.AboveGroundPlus16 = Nothing, DBNull.Value, USCensus.AboveGroundPlus16))
            .AddWithValue("@AboveGroundMinus16", IIf(USCensus.AboveGroundMinus16 = Nothing, DBNull.Value, USCensus.AboveGroundMinus16))
            .AddWithValue("@Hoisting", IIf(USCensus.Hoisting = Nothing, DBNull.Value, USCensus.Hoisting))
            .AddWithValue("@Drainage", IIf(USCensus.Drainage = Nothing, DBNull.Value, USCensus.Drainage))
            .AddWithValue("@Breaking", IIf(USCensus.Breaking = Nothing, DBNull.Value, USCensus.Breaking))
            .AddWithValue("@CordsWoodCoal", IIf(USCensus.CordsWoodCoal = Nothing, DBNull.Value, USCensus.CordsWoodCoal))
            .AddWithValue("@ValueExplosives", IIf(USCensus.ValueExplosives = Nothing, DBNull.Value, USCensus.ValueExplosives))
            .AddWithValue("@OtherCoalMat", IIf(USCensus.OtherCoalMat = Nothing, DBNull.Value, USCensus.OtherCoalMat))
            .AddWithValue("@TotalValueCoalMat", IIf(USCensus.TotalValueCoalMat = Nothing, DBNull.Value, USCensus.TotalValueCoalMat))
            .AddWithValue("@BitCoal", IIf(USCensus.BitCoal = Nothing, DBNull.Value, USCensus.BitCoal))
            .AddWithValue("@BitCoalValue", IIf(USCensus.BitCoalValue = Nothing, DBNull.Value, USCensus.BitCoalValue))
            .AddWithValue("@AnthCoal", IIf(USCensus.AnthCoal = Nothing, DBNull.Value, USCensus.AnthCoal))
            .AddWithValue("@AnthCoalValue", IIf(USCensus.AnthCoalValue = Nothing, DBNull.Value, USCensus.AnthCoalValue))
            .AddWithValue("@YearQuarryOpened", IIf(USCensus.YearQuarryOpened = Nothing, DBNull.Value, USCensus.YearQuarryOpened))
            .AddWithValue("@AcresExcavated", IIf(USCensus.AcresExcavated = Nothing, DBNull.Value, USCensus.AcresExcavated))
            .AddWithValue("@KindRockQuarried", IIf(USCensus.KindRockQuarried = Nothing, DBNull.Value, USCensus.KindRockQuarried))
            ' RockDressedAtRotary, like FireThisYear, skips the default-to-null conversion and is
            ' stored as held.
            .AddWithValue("@RockDressedAtRotary", USCensus.RockDressedAtRotary)
            .AddWithValue("@PrincipalMarketQuarry", IIf(USCensus.PrincipalMarketQuarry = Nothing, DBNull.Value, USCensus.PrincipalMarketQuarry))
            .AddWithValue("@ModeTransportationQuarry", IIf(USCensus.ModeTransportationQuarry = Nothing, DBNull.Value, USCensus.ModeTransportationQuarry))
            ' SteamUsed is the third value passed directly, so its default value reaches the
            ' database rather than DBNull.Value.
            .AddWithValue("@SteamUsed", USCensus.SteamUsed)
            .AddWithValue("@KilledQuarry", IIf(USCensus.KilledQuarry = Nothing, DBNull.Value, USCensus.KilledQuarry))
            .AddWithValue("@PermDisabledQuarry", IIf(USCensus.PermDisabledQuarry = Nothing, DBNull.Value, USCensus.PermDisabledQuarry))
            .AddWithValue("@DisabledQuarry", IIf(USCensus.DisabledQuarry = Nothing, DBNull.Value, USCensus.DisabledQuarry))
            .AddWithValue("@SteamDrills", IIf(USCensus.SteamDrills = Nothing, DBNull.Value, USCensus.SteamDrills))
            .AddWithValue("@SteamCranes", IIf(USCensus.SteamCranes = Nothing, DBNull.Value, USCensus.SteamCranes))
            ' The six numbered machine entries occupy fixed consecutive slots. A slot whose value
            ' equals its type's default is sent as DBNull.Value, so unused slots still hold their
            ' positions.
            .AddWithValue("@SpecifyAndKindOtherMach1", IIf(USCensus.SpecifyAndKindOtherMach1 = Nothing, DBNull.Value, USCensus.SpecifyAndKindOtherMach1))
            .AddWithValue("@SpecifyAndKindOtherMach2", IIf(USCensus.SpecifyAndKindOtherMach2 = Nothing, DBNull.Value, USCensus.SpecifyAndKindOtherMach2))
            .AddWithValue("@SpecifyAndKindOtherMach3", IIf(USCensus.SpecifyAndKindOtherMach3 = Nothing, DBNull.Value, USCensus.SpecifyAndKindOtherMach3))
            .AddWithValue("@SpecifyAndKindOtherMach4", IIf(USCensus.SpecifyAndKindOtherMach4 = Nothing, DBNull.Value, USCensus.SpecifyAndKindOtherMach4))
            .AddWithValue("@SpecifyAndKindOtherMach5", IIf(USCensus.SpecifyAndKindOtherMach5 = Nothing, DBNull.Value, USCensus.SpecifyAndKindOtherMach5))
            .AddWithValue("@SpecifyAndKindOtherMach6", IIf(USCensus.SpecifyAndKindOtherMach6 = Nothing, DBNull.Value, USCensus.SpecifyAndKindOtherMach6))
            .AddWithValue("@TonsCoal", IIf(USCensus.TonsCoal = Nothing, DBNull.Value, USCensus.TonsCoal))
            .AddWithValue("@CordsWoodQuarry", IIf(USCensus.CordsWoodQuarry = Nothing, DBNull.Value, USCensus.CordsWoodQuarry))
            .AddWithValue("@ToatlValueQuarryMat", IIf(USCensus.ToatlValueQuarryMat = Nothing, DBNull.Value, USCensus.ToatlValueQuarryMat))
            .AddWithValue("@YardsProductRemoved", IIf(USCensus.YardsProductRemoved = Nothing, DBNull.Value, USCensus.YardsProductRemoved))
            .AddWithValue("@YardsProductRemovedValue", IIf(USCensus.YardsProductRemovedValue = Nothing, DBNull.Value, USCensus.YardsProductRemovedValue))

            ' For an update, the ID comes after every field value, so the command text must have
            ' its ID placeholder after all the field assignments, such as in a final condition on
            ' ID.
            If Actiontype = enmActionTypes.atUpdate Then
                ' Both branches use the same FieldNameToParamName("ID") name and the same
                ' USCensus.ID value. Only the position differs, and here it is the last parameter
                ' in the collection.
                .AddWithValue(FieldNameToParamName("ID"), USCensus.ID)
            End If
        End With

    End Sub

End Class
