' Holds one record of detailed schedule answers tied to a person, a document and a linked
' business, as a value type nested inside the partial CBLCensus class. Almost every answer is a
' String, so counts, capacities, widths and money values hold whatever text was stored, and any
' parsing or range checking has to happen wherever the record is filled or read. Only
' FireThisYear, RockDressedAtRotary and SteamUsed are Boolean, UpdateDate is a Date, and the four
' keys are Integer. Because this is a Structure, assigning it or passing it ByVal makes a copy, so
' edits to the copy do not reach the original.
Imports System.Data.OleDb

Partial Public Class CBLCensus


    ''' <summary>
    ''' Going by their names, the fields fall into consecutive blocks: paper-mill staff, equipment,
    ''' materials and products; agricultural implements and their values; flour-mill grinding and
    ''' output; cheese and butter making; coal-mine operation and output; and quarry operation and
    ''' output. Keeping that order makes it easier to match fields against whatever reads or writes
    ''' them.
    ''' </summary>
    Public Structure USCensusDetails_F
        ''' <summary>
        ''' In a new instance the Integer keys start at 0 and every String field starts as Nothing,
        ''' so a zero key or a Nothing answer cannot be told apart from a value that was never
        ''' assigned.
        ''' </summary>
        Public ID As Integer
        Public PersonID As Integer
        Public DocumentID As Integer
        ''' <summary>
        ''' BusinessLinkedID is a plain Integer with no constraint here, so nothing in this
        ''' structure checks that it matches an existing business row.
        ''' </summary>
        Public BusinessLinkedID As Integer
        Public SuperIntendant As String
        Public Machinist As String
        Public MachineTender As String
        Public RagEngineer As String
        Public ForemanLoft As String
        Public ForemanFish As String
        Public OtherSkilledLabor As String
        Public Washers As String
        Public WashersLengthRollBar As String
        Public WashersRollDiam As String
        Public WashersMaxCapacity As String
        Public Beaters As String
        Public BeatersLengthRollBar As String
        Public BeatersRollDiam As String
        Public BeatersMaxCapacity As String
        Public KingslandEngines As String
        Public JordanEngines As String
        Public GouldEngines As String
        ''' <summary>
        ''' There are exactly six numbered slots for other engine names, so a seventh name has no
        ''' field to go in unless a member is added.
        ''' </summary>
        Public NameOtherEngines1 As String
        Public NameOtherEngines2 As String
        Public NameOtherEngines3 As String
        Public NameOtherEngines4 As String
        Public NameOtherEngines5 As String
        Public NameOtherEngines6 As String
        Public Rags As String
        Public OldPaper As String
        Public CottonWaste As String
        Public ManilaStock As String
        Public Straw As String
        Public CornStock As String
        Public EspartoGrass As String
        Public PoplarWood As String
        Public OtherWood As String
        Public ValueChemicals As String
        Public ValuePaperMat As String
        Public PulpValue As String
        Public TotalValuePaperMat As String
        Public PrintingPaper As String
        Public WritingPaper As String
        Public WrappingPaper As String
        Public BindersBoard As String
        Public WallPaper As String
        Public ColoredPaper As String
        Public BaklNotePaper As String
        Public TissuePaper As String
        Public AllOtherPaper As String
        Public TotalValuePaperProd As String
        Public FourMachine As String
        Public FourWidth As String
        Public CylMachine As String
        Public CylWidth As String
        Public Emp As String
        Public ValueLumber As String
        Public ValueIron As String
        Public ValueOtherAgMat As String
        Public ValueAllAgMat As String
        Public CornPlanters As String
        Public CottonPlanters As String
        Public FertilizerDistr As String
        Public GrainDrills As String
        Public GrainSowers As String
        Public SeedSowers As String
        Public Transplanters As String
        Public ClodCrushers As String
        Public CottonChoppers As String
        Public Cultivators As String
        Public Harrows As String
        Public Hoes As String
        Public Plows As String
        Public Shovels As String
        Public Rollers As String
        Public CornShuckers As String
        Public FruitGatherers As String
        Public GrainCradles As String
        Public Harvesters As String
        Public Handrakes As String
        Public HayForks As String
        Public HayLoaders As String
        Public HayTedders As String
        Public HorseRakes As String
        Public LawmMowers As String
        Public Mowers As String
        Public PotatoDiggers As String
        Public Reapers As String
        Public ReapersMowers As String
        Public Scythes As String
        Public ScytheSnaths As String
        Public Sickles As String
        Public CloverHullers As String
        Public CornHuskers As String
        Public CornShellers As String
        Public FanningMills As String
        Public Separators As String
        Public Threshers As String
        Public CaneMills As String
        Public CiderMills As String
        Public Steamers As String
        Public Cutters As String
        Public HayPresses As String
        Public HorsePowers As String
        Public StalkPullers As String
        Public StoneGatherers As String
        Public StampPullers As String
        Public SyrupEvaporators As String
        ''' <summary>
        ''' Other products have five numbered slots, SpecifyAndKindOtherProd1 to
        ''' SpecifyAndKindOtherProd5, and each is free text.
        ''' </summary>
        Public SpecifyAndKindOtherProd1 As String
        Public SpecifyAndKindOtherProd2 As String
        Public SpecifyAndKindOtherProd3 As String
        Public SpecifyAndKindOtherProd4 As String
        Public SpecifyAndKindOtherProd5 As String
        Public ValueAllAgNotSpecProd As String
        Public TotalValueAgProd As String
        Public RunsStone As String
        Public MaxCapDay As String
        Public CustomWork As String
        Public Elevator As String
        Public WheatBush As String
        Public WheatValue As String
        Public OtherBush As String
        Public OtherValueFlour As String
        Public ValueMillSupplies As String
        Public TotalValueFlourMat As String
        Public WheatFlour As String
        Public RyeFlour As String
        Public BuckWheatFlour As String
        Public BarleyMeal As String
        Public CornMeal As String
        Public Feed As String
        Public Hominy As String
        Public TotalValueOtherFlourProd As String
        Public TotalValueFlourProd As String
        ''' <summary>
        ''' The season open and end values are Strings rather than Dates, so no date format is
        ''' enforced and any order check between them must be done elsewhere.
        ''' </summary>
        Public DateSeasonOpened As String
        Public DateSeasonEnded As String
        Public Cows As String
        Public CostOfMilk As String
        Public TotalMilkUsed As String
        Public Cheese As String
        Public KindsOfCheese As String
        Public MilkCheese As String
        Public PriceCheese As String
        Public PriceToMakeCheese As String
        Public CostCheese As String
        Public Butter As String
        Public MilkButter As String
        Public PriceButter As String
        Public PriceToMakeButter As String
        Public CostButter As String
        Public ValueSoldButter As String
        ''' <summary>
        ''' The Combo members are a second set of butter and cheese fields alongside the separate
        ''' butter and cheese fields above; they are distinct members, so setting one set leaves the
        ''' other unchanged.
        ''' </summary>
        Public ButterCombo As String
        Public CheeseCombo As String
        Public MilkButterCombo As String
        Public MilkCheeseCombo As String
        Public PriceButterCombo As String
        Public PriceCheeseCombo As String
        Public MakeButter As String
        Public MakeCheese As String
        Public ButterCost As String
        Public CheeseCost As String
        Public ValueSoldCombo As String
        Public Condensed As String
        Public ValueCondensed As String
        Public YearMineOpened As String
        Public KindCoalMined As String
        Public AcresWorked As String
        ''' <summary>
        ''' FireThisYear defaults to False, so an unanswered question reads the same as a no; Cause
        ''' and AmtOfLoss are free text that stays Nothing unless assigned.
        ''' </summary>
        Public FireThisYear As Boolean
        Public Cause As String
        Public AmtOfLoss As String
        Public PrincipalMarketCoal As String
        Public ModeTransportationCoal As String
        Public KilledCoal As String
        Public PermDisabledCoal As String
        Public DisabledCoal As String
        Public YearlyCapacity As String
        Public MineDepth As String
        Public ShaftDepth As String
        Public TunnelLength As String
        ''' <summary>
        ''' These four counts are split by location, underground or above ground, and by the Plus16
        ''' and Minus16 suffixes; each is text, so a total has to be parsed from all four.
        ''' </summary>
        Public UndegroundPlus16 As String
        Public UndegroundMinus16 As String
        Public AboveGroundPlus16 As String
        Public AboveGroundMinus16 As String
        Public Hoisting As String
        Public Drainage As String
        Public Breaking As String
        Public CordsWoodCoal As String
        Public ValueExplosives As String
        Public OtherCoalMat As String
        Public TotalValueCoalMat As String
        Public BitCoal As String
        Public BitCoalValue As String
        Public AnthCoal As String
        Public AnthCoalValue As String
        Public YearQuarryOpened As String
        Public AcresExcavated As String
        Public KindRockQuarried As String
        ''' <summary>
        ''' Like FireThisYear, RockDressedAtRotary and SteamUsed below both default to False, which
        ''' hides the difference between no and not answered.
        ''' </summary>
        Public RockDressedAtRotary As Boolean
        Public PrincipalMarketQuarry As String
        Public ModeTransportationQuarry As String
        Public SteamUsed As Boolean
        Public KilledQuarry As String
        Public PermDisabledQuarry As String
        Public DisabledQuarry As String
        Public SteamDrills As String
        Public SteamCranes As String
        ''' <summary>
        ''' Other quarry machinery gets six numbered free-text slots, one more than the
        ''' other-products list above.
        ''' </summary>
        Public SpecifyAndKindOtherMach1 As String
        Public SpecifyAndKindOtherMach2 As String
        Public SpecifyAndKindOtherMach3 As String
        Public SpecifyAndKindOtherMach4 As String
        Public SpecifyAndKindOtherMach5 As String
        Public SpecifyAndKindOtherMach6 As String
        Public TonsCoal As String
        Public CordsWoodQuarry As String
        Public ToatlValueQuarryMat As String
        Public YardsProductRemoved As String
        Public YardsProductRemovedValue As String
        ''' <summary>
        ''' If UpdateDate is never set it holds Date.MinValue, and UpdatedBy holds Nothing, so code
        ''' that writes the record should fill both.
        ''' </summary>
        Public UpdateDate As Date
        Public UpdatedBy As String
    End Structure

End Class
