' Copies one census detail record into the parameter list of the shared command held by
' gclsDAFenvalix, ready for an insert or an update to run. The action type decides only where the
' ID parameter goes: first for an add, last for an update, and omitted for any other action. Every
' other value goes in a fixed order, and a value equal to its type's default is sent either as 0
' (the three link keys) or as DBNull (the census figures). The caller must set the command's SQL
' text and run it; this class only fills parameters.
Imports System.Data.OleDb
Imports Fenvalix.Common
Imports DevExpress.Mvvm.Native

Partial Public Class CBLCensus
    Public Sub USCensusDetailParametersFill_F1(ByVal Actiontype As enmActionTypes, ByVal USCensus As USCensusDetails_F)
        ' Parameters are appended to the shared command's existing collection, and nothing here
        ' clears it first. Any parameters left from an earlier use stay ahead of these. With
        ' OleDb, parameters bind by position and not by name, so the order of the calls below must
        ' match the order of the placeholders in the command's SQL text.
        With gclsDAFenvalix.mcomCommand.Parameters
            ' For an add, the ID is the first parameter, so the insert statement's first
            ' placeholder must take it. For an update, the ID is added last instead (see the end
            ' of the method). Any other action type adds no ID parameter at all.
            If Actiontype = enmActionTypes.atAdd Then
                .AddWithValue(FieldNameToParamName("ID"), USCensus.ID)
            End If
            ' In VB, "= Nothing" compares against the type's default value. For a numeric property
            ' this test is true at 0, and for a string it is true at Nothing or "". The three link
            ' keys fall back to 0 rather than DBNull, so they are never sent as NULL.
            .AddWithValue("@PersonID", IIf(USCensus.PersonID = Nothing, 0, USCensus.PersonID))
            .AddWithValue("@DocumentID", IIf(USCensus.DocumentID = Nothing, 0, USCensus.DocumentID))
            .AddWithValue("@BusinesslinkedID", IIf(USCensus.BusinessLinkedID = Nothing, 0, USCensus.BusinessLinkedID))
            ' From here on, a property equal to its default is sent as DBNull.Value instead. This
            ' means a census figure of 0 is stored as NULL, not as zero: Washers = 0 gives DBNull,
            ' while Washers = 3 gives 3. IIf returns Object and evaluates both branches, which is
            ' harmless here because both only read a property.
            .AddWithValue("@SuperIntendant", IIf(USCensus.SuperIntendant = Nothing, DBNull.Value, USCensus.SuperIntendant))

            ' The staffing counts follow the same default-to-DBNull rule. A blank or zero entry
            ' and an unanswered one reach the database identically, as NULL.
            .AddWithValue("@Machinist", IIf(USCensus.Machinist = Nothing, DBNull.Value, USCensus.Machinist))
            .AddWithValue("@MachineTender", IIf(USCensus.MachineTender = Nothing, DBNull.Value, USCensus.MachineTender))
            .AddWithValue("@RagEngineer", IIf(USCensus.RagEngineer = Nothing, DBNull.Value, USCensus.RagEngineer))
            .AddWithValue("@ForemanLoft", IIf(USCensus.ForemanLoft = Nothing, DBNull.Value, USCensus.ForemanLoft))
            .AddWithValue("@ForemanFish", IIf(USCensus.ForemanFish = Nothing, DBNull.Value, USCensus.ForemanFish))
            .AddWithValue("@OtherSkilledLabor", IIf(USCensus.OtherSkilledLabor = Nothing, DBNull.Value, USCensus.OtherSkilledLabor))
            .AddWithValue("@Washers", IIf(USCensus.Washers = Nothing, DBNull.Value, USCensus.Washers))
            ' The length, diameter and capacity values for the washers, and the matching ones for
            ' the beaters below, each become their own parameter. A zero measurement is written as
            ' NULL like any other field.
            .AddWithValue("@WashersLengthRollBar", IIf(USCensus.WashersLengthRollBar = Nothing, DBNull.Value, USCensus.WashersLengthRollBar))
            .AddWithValue("@WashersRollDiam", IIf(USCensus.WashersRollDiam = Nothing, DBNull.Value, USCensus.WashersRollDiam))
            .AddWithValue("@WashersMaxCapacity", IIf(USCensus.WashersMaxCapacity = Nothing, DBNull.Value, USCensus.WashersMaxCapacity))
            .AddWithValue("@Beaters", IIf(USCensus.Beaters = Nothing, DBNull.Value, USCensus.Beaters))
            .AddWithValue("@BeatersLengthRollBar", IIf(USCensus.BeatersLengthRollBar = Nothing, DBNull.Value, USCensus.BeatersLengthRollBar))
            .AddWithValue("@BeatersRollDiam", IIf(USCensus.BeatersRollDiam = Nothing, DBNull.Value, USCensus.BeatersRollDiam))
            .AddWithValue("@BeatersMaxCapacity", IIf(USCensus.BeatersMaxCapacity = Nothing, DBNull.Value, USCensus.BeatersMaxCapacity))
            .AddWithValue("@KingslandEngines", IIf(USCensus.KingslandEngines = Nothing, DBNull.Value, USCensus.KingslandEngines))
            .AddWithValue("@JordanEngines", IIf(USCensus.JordanEngines = Nothing, DBNull.Value, USCensus.JordanEngines))
            .AddWithValue("@GouldEngines", IIf(USCensus.GouldEngines = Nothing, DBNull.Value, USCensus.GouldEngines))
            ' The six other-engine name fields are separate positional parameters in a fixed
            ' sequence. Adding or removing one means changing the placeholder list in the SQL to
            ' match.
            .AddWithValue("@NameOtherEngines1", IIf(USCensus.NameOtherEngines1 = Nothing, DBNull.Value, USCensus.NameOtherEngines1))
            .AddWithValue("@NameOtherEngines2", IIf(USCensus.NameOtherEngines2 = Nothing, DBNull.Value, USCensus.NameOtherEngines2))
            .AddWithValue("@NameOtherEngines3", IIf(USCensus.NameOtherEngines3 = Nothing, DBNull.Value, USCensus.NameOtherEngines3))
            .AddWithValue("@NameOtherEngines4", IIf(USCensus.NameOtherEngines4 = Nothing, DBNull.Value, USCensus.NameOtherEngines4))
            .AddWithValue("@NameOtherEngines5", IIf(USCensus.NameOtherEngines5 = Nothing, DBNull.Value, USCensus.NameOtherEngines5))
            .AddWithValue("@NameOtherEngines6", IIf(USCensus.NameOtherEngines6 = Nothing, DBNull.Value, USCensus.NameOtherEngines6))
            ' Raw-material values go in the same fixed order. Because parameter names do not drive
            ' binding, renaming a name here would not move a value, but reordering these lines
            ' would.
            .AddWithValue("@Rags", IIf(USCensus.Rags = Nothing, DBNull.Value, USCensus.Rags))
            .AddWithValue("@OldPaper", IIf(USCensus.OldPaper = Nothing, DBNull.Value, USCensus.OldPaper))
            .AddWithValue("@CottonWaste", IIf(USCensus.CottonWaste = Nothing, DBNull.Value, USCensus.CottonWaste))
            .AddWithValue("@ManilaStock", IIf(USCensus.ManilaStock = Nothing, DBNull.Value, USCensus.ManilaStock))
            .AddWithValue("@Straw", IIf(USCensus.Straw = Nothing, DBNull.Value, USCensus.Straw))
            .AddWithValue("@CornStock", IIf(USCensus.CornStock = Nothing, DBNull.Value, USCensus.CornStock))
            .AddWithValue("@EspartoGrass", IIf(USCensus.EspartoGrass = Nothing, DBNull.Value, USCensus.EspartoGrass))
            .AddWithValue("@PoplarWood", IIf(USCensus.PoplarWood = Nothing, DBNull.Value, USCensus.PoplarWood))
            .AddWithValue("@OtherWood", IIf(USCensus.OtherWood = Nothing, DBNull.Value, USCensus.OtherWood))
            ' The chemical, material and pulp values sit just before their total. The total is
            ' passed as stored on the record and is not recomputed from the lines above, so a
            ' caller must keep it consistent.
            .AddWithValue("@ValueChemicals", IIf(USCensus.ValueChemicals = Nothing, DBNull.Value, USCensus.ValueChemicals))
            .AddWithValue("@ValuePaperMat", IIf(USCensus.ValuePaperMat = Nothing, DBNull.Value, USCensus.ValuePaperMat))
            .AddWithValue("@PulpValue", IIf(USCensus.PulpValue = Nothing, DBNull.Value, USCensus.PulpValue))
            .AddWithValue("@TotalValuePaperMat", IIf(USCensus.TotalValuePaperMat = Nothing, DBNull.Value, USCensus.TotalValuePaperMat))
            ' The paper-product lines are followed by TotalValuePaperProd, which is likewise taken
            ' as given rather than summed here.
            .AddWithValue("@PrintingPaper", IIf(USCensus.PrintingPaper = Nothing, DBNull.Value, USCensus.PrintingPaper))
            .AddWithValue("@WritingPaper", IIf(USCensus.WritingPaper = Nothing, DBNull.Value, USCensus.WritingPaper))
            .AddWithValue("@WrappingPaper", IIf(USCensus.WrappingPaper = Nothing, DBNull.Value, USCensus.WrappingPaper))
            .AddWithValue("@BindersBoard", IIf(USCensus.BindersBoard = Nothing, DBNull.Value, USCensus.BindersBoard))
            .AddWithValue("@WallPaper", IIf(USCensus.WallPaper = Nothing, DBNull.Value, USCensus.WallPaper))
            .AddWithValue("@ColoredPaper", IIf(USCensus.ColoredPaper = Nothing, DBNull.Value, USCensus.ColoredPaper))
            .AddWithValue("@BaklNotePaper", IIf(USCensus.BaklNotePaper = Nothing, DBNull.Value, USCensus.BaklNotePaper))
            .AddWithValue("@TissuePaper", IIf(USCensus.TissuePaper = Nothing, DBNull.Value, USCensus.TissuePaper))
            .AddWithValue("@AllOtherPaper", IIf(USCensus.AllOtherPaper = Nothing, DBNull.Value, USCensus.AllOtherPaper))
            .AddWithValue("@TotalValuePaperProd", IIf(USCensus.TotalValuePaperProd = Nothing, DBNull.Value, USCensus.TotalValuePaperProd))
            ' The Fourdrinier/cylinder machine counts and widths, plus Emp, close out the
            ' paper-mill section. After this point the parameters switch to the
            ' agricultural-implement section of the same record.
            .AddWithValue("@FourMachine", IIf(USCensus.FourMachine = Nothing, DBNull.Value, USCensus.FourMachine))
            .AddWithValue("@FourWidth", IIf(USCensus.FourWidth = Nothing, DBNull.Value, USCensus.FourWidth))
            .AddWithValue("@CylMachine", IIf(USCensus.CylMachine = Nothing, DBNull.Value, USCensus.CylMachine))
            .AddWithValue("@CylWidth", IIf(USCensus.CylWidth = Nothing, DBNull.Value, USCensus.CylWidth))
            .AddWithValue("@Emp", IIf(USCensus.Emp = Nothing, DBNull.Value, USCensus.Emp))

            ' Lumber, iron and other material values precede ValueAllAgMat, which is passed as
            ' stored, not derived from them.
            .AddWithValue("@ValueLumber", IIf(USCensus.ValueLumber = Nothing, DBNull.Value, USCensus.ValueLumber))
            .AddWithValue("@ValueIron", IIf(USCensus.ValueIron = Nothing, DBNull.Value, USCensus.ValueIron))
            .AddWithValue("@ValueOtherAgMat", IIf(USCensus.ValueOtherAgMat = Nothing, DBNull.Value, USCensus.ValueOtherAgMat))
            .AddWithValue("@ValueAllAgMat", IIf(USCensus.ValueAllAgMat = Nothing, DBNull.Value, USCensus.ValueAllAgMat))
            ' Each implement count from here through SyrupEvaporators is one parameter. A zero
            ' count becomes NULL, so a query that sums these columns sees 0 and unanswered alike
            ' as missing.
            .AddWithValue("@CornPlanters", IIf(USCensus.CornPlanters = Nothing, DBNull.Value, USCensus.CornPlanters))
            .AddWithValue("@CottonPlanters", IIf(USCensus.CottonPlanters = Nothing, DBNull.Value, USCensus.CottonPlanters))
            .AddWithValue("@FertilizerDistr", IIf(USCensus.FertilizerDistr = Nothing, DBNull.Value, USCensus.FertilizerDistr))
            .AddWithValue("@GrainDrills", IIf(USCensus.GrainDrills = Nothing, DBNull.Value, USCensus.GrainDrills))
            .AddWithValue("@GrainSowers", IIf(USCensus.GrainSowers = Nothing, DBNull.Value, USCensus.GrainSowers))
            .AddWithValue("@SeedSowers", IIf(USCensus.SeedSowers = Nothing, DBNull.Value, USCensus.SeedSowers))
            .AddWithValue("@Transplanters", IIf(USCensus.Transplanters = Nothing, DBNull.Value, USCensus.Transplanters))
            .AddWithValue("@ClodCrushers", IIf(USCensus.ClodCrushers = Nothing, DBNull.Value, USCensus.ClodCrushers))
            .AddWithValue("@CottonChoppers", IIf(USCensus.CottonChoppers = Nothing, DBNull.Value, USCensus.CottonChoppers))
            .AddWithValue("@Cultivators", IIf(USCensus.Cultivators = Nothing, DBNull.Value, USCensus.Cultivators))
            .AddWithValue("@Harrows", IIf(USCensus.Harrows = Nothing, DBNull.Value, USCensus.Harrows))
            .AddWithValue("@Hoes", IIf(USCensus.Hoes = Nothing, DBNull.Value, USCensus.Hoes))
            .AddWithValue("@Plows", IIf(USCensus.Plows = Nothing, DBNull.Value, USCensus.Plows))
            .AddWithValue("@Shovels", IIf(USCensus.Shovels = Nothing, DBNull.Value, USCensus.Shovels))
            .AddWithValue("@Rollers", IIf(USCensus.Rollers = Nothing, DBNull.Value, USCensus.Rollers))
            .AddWithValue("@CornShuckers", IIf(USCensus.CornShuckers = Nothing, DBNull.Value, USCensus.CornShuckers))
            .AddWithValue("@FruitGatherers", IIf(USCensus.FruitGatherers = Nothing, DBNull.Value, USCensus.FruitGatherers))
            .AddWithValue("@GrainCradles", IIf(USCensus.GrainCradles = Nothing, DBNull.Value, USCensus.GrainCradles))
            .AddWithValue("@Harvesters", IIf(USCensus.Harvesters = Nothing, DBNull.Value, USCensus.Harvesters))
            .AddWithValue("@Handrakes", IIf(USCensus.Handrakes = Nothing, DBNull.Value, USCensus.Handrakes))
            .AddWithValue("@HayForks", IIf(USCensus.HayForks = Nothing, DBNull.Value, USCensus.HayForks))
            .AddWithValue("@HayLoaders", IIf(USCensus.HayLoaders = Nothing, DBNull.Value, USCensus.HayLoaders))
            .AddWithValue("@HayTedders", IIf(USCensus.HayTedders = Nothing, DBNull.Value, USCensus.HayTedders))
            .AddWithValue("@HorseRakes", IIf(USCensus.HorseRakes = Nothing, DBNull.Value, USCensus.HorseRakes))
            .AddWithValue("@LawmMowers", IIf(USCensus.LawmMowers = Nothing, DBNull.Value, USCensus.LawmMowers))
            .AddWithValue("@Mowers", IIf(USCensus.Mowers = Nothing, DBNull.Value, USCensus.Mowers))
            .AddWithValue("@PotatoDiggers", IIf(USCensus.PotatoDiggers = Nothing, DBNull.Value, USCensus.PotatoDiggers))
            .AddWithValue("@Reapers", IIf(USCensus.Reapers = Nothing, DBNull.Value, USCensus.Reapers))
            .AddWithValue("@ReapersMowers", IIf(USCensus.ReapersMowers = Nothing, DBNull.Value, USCensus.ReapersMowers))
            .AddWithValue("@Scythes", IIf(USCensus.Scythes = Nothing, DBNull.Value, USCensus.Scythes))
            .AddWithValue("@ScytheSnaths", IIf(USCensus.ScytheSnaths = Nothing, DBNull.Value, USCensus.ScytheSnaths))
            .AddWithValue("@Sickles", IIf(USCensus.Sickles = Nothing, DBNull.Value, USCensus.Sickles))
            .AddWithValue("@CloverHullers", IIf(USCensus.CloverHullers = Nothing, DBNull.Value, USCensus.CloverHullers))
            .AddWithValue("@CornHuskers", IIf(USCensus.CornHuskers = Nothing, DBNull.Value, USCensus.CornHuskers))
            .AddWithValue("@CornShellers", IIf(USCensus.CornShellers = Nothing, DBNull.Value, USCensus.CornShellers))
            .AddWithValue("@FanningMills", IIf(USCensus.FanningMills = Nothing, DBNull.Value, USCensus.FanningMills))
            .AddWithValue("@Separators", IIf(USCensus.Separators = Nothing, DBNull.Value, USCensus.Separators))
            .AddWithValue("@Threshers", IIf(USCensus.Threshers = Nothing, DBNull.Value, USCensus.Threshers))
            .AddWithValue("@CaneMills", IIf(USCensus.CaneMills = Nothing, DBNull.Value, USCensus.CaneMills))
            .AddWithValue("@CiderMills", IIf(USCensus.CiderMills = Nothing, DBNull.Value, USCensus.CiderMills))
            .AddWithValue("@Steamers", IIf(USCensus.Steamers = Nothing, DBNull.Value, USCensus.Steamers))
            .AddWithValue("@Cutters", IIf(USCensus.Cutters = Nothing, DBNull.Value, USCensus.Cutters))
            .AddWithValue("@HayPresses", IIf(USCensus.HayPresses = Nothing, DBNull.Value, USCensus.HayPresses))
            .AddWithValue("@HorsePowers", IIf(USCensus.HorsePowers = Nothing, DBNull.Value, USCensus.HorsePowers))
            .AddWithValue("@StalkPullers", IIf(USCensus.StalkPullers = Nothing, DBNull.Value, USCensus.StalkPullers))
            .AddWithValue("@StoneGatherers", IIf(USCensus.StoneGatherers = Nothing, DBNull.Value, USCensus.StoneGatherers))
            .AddWithValue("@StampPullers", IIf(USCensus.StampPullers = Nothing, DBNull.Value, USCensus.StampPullers))
            .AddWithValue("@SyrupEvaporators", IIf(USCensus.SyrupEvaporators = Nothing, DBNull.Value, USCensus.SyrupEvaporators))
            ' The five SpecifyAndKindOtherProd fields follow the same default-to-DBNull rule. If
            ' they are strings, an empty one is sent as NULL rather than "".
            .AddWithValue("@SpecifyAndKindOtherProd1", IIf(USCensus.SpecifyAndKindOtherProd1 = Nothing, DBNull.Value, USCensus.SpecifyAndKindOtherProd1))
            .AddWithValue("@SpecifyAndKindOtherProd2", IIf(USCensus.SpecifyAndKindOtherProd2 = Nothing, DBNull.Value, USCensus.SpecifyAndKindOtherProd2))
            .AddWithValue("@SpecifyAndKindOtherProd3", IIf(USCensus.SpecifyAndKindOtherProd3 = Nothing, DBNull.Value, USCensus.SpecifyAndKindOtherProd3))
            .AddWithValue("@SpecifyAndKindOtherProd4", IIf(USCensus.SpecifyAndKindOtherProd4 = Nothing, DBNull.Value, USCensus.SpecifyAndKindOtherProd4))
            .AddWithValue("@SpecifyAndKindOtherProd5", IIf(USCensus.SpecifyAndKindOtherProd5 = Nothing, DBNull.Value, USCensus.SpecifyAndKindOtherProd5))

            ' The final two value fields are passed as stored. TotalValueAgProd is not computed
            ' from ValueAllAgNotSpecProd or the implement counts.
            .AddWithValue("@ValueAllAgNotSpecProd", IIf(USCensus.ValueAllAgNotSpecProd = Nothing, DBNull.Value, USCensus.ValueAllAgNotSpecProd))
            .AddWithValue("@TotalValueAgProd", IIf(USCensus.TotalValueAgProd = Nothing, DBNull.Value, USCensus.TotalValueAgProd))
            ' The audit fields skip the default check and are added as they are. UpdatedBy or
            ' UpdateDate holding a default value is therefore passed through unchanged rather than
            ' mapped to DBNull, and the parameter's type is inferred from whatever value it holds.
            .AddWithValue("@UpdateDate", USCensus.UpdateDate)
            .AddWithValue("@UpdatedBy", USCensus.UpdatedBy)
            ' For an update, the ID is the very last parameter. This fits a statement whose final
            ' placeholder is the key in its WHERE clause; moving this block would bind the ID to a
            ' data column instead.
            If Actiontype = enmActionTypes.atUpdate Then
                .AddWithValue(FieldNameToParamName("ID"), USCensus.ID)
            End If
        End With
    End Sub
End Class
