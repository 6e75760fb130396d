' Loads the values of one USCensusDetails_E record into the parameter collection of the shared
' command gclsDAFenvalix.mcomCommand, so that an add or an update statement can run against it.
' The action type decides only where the ID parameter goes: first for an add, last for an update,
' and not at all for any other action. Each other field is added in one fixed sequence. Empty
' reference fields become 0, empty data fields become DBNull, and a few fields pass through
' untouched. The method only appends and never clears, so anything already in the collection stays
' ahead of these parameters.
Partial Public Class CBLCensus

    ''' <summary>
    ''' The caller picks Actiontype to match the SQL text already set on the shared command.
    ''' Parameters go into mcomCommand rather than a local command, so the caller must run that
    ''' command before it is reused for anything else.
    ''' </summary>
    Public Sub USCensusDetailParametersFill_E1(ByVal Actiontype As MCommon.enmActionTypes, ByVal USCensus As USCensusDetails_E)
        With gclsDAFenvalix.mcomCommand.Parameters
            ' ID goes first for an add and last for an update. That order matters wherever
            ' parameters bind by position rather than by name. An insert then receives ID with the
            ' leading column values, and an update's trailing WHERE placeholder receives it after
            ' all the SET values.
            If Actiontype = MCommon.enmActionTypes.atAdd Then
                ' Only the ID parameter's name is built through MCommon.FieldNameToParamName.
                ' Every other name in this method is a literal with an "@" prefix.
                .AddWithValue(MCommon.FieldNameToParamName("ID"), USCensus.ID)
            End If

            ' Any field ending in ID falls back to 0 instead of DBNull. So a PersonID left at its
            ' default is stored as 0, while an empty Page on the next lines is stored as NULL. IIf
            ' evaluates both branches and returns Object, so AddWithValue infers each parameter's
            ' type from the chosen value at run time.
            .AddWithValue("@PersonID", IIf(USCensus.PersonID = Nothing, 0, USCensus.PersonID))
            .AddWithValue("@DocumentID", IIf(USCensus.DocumentID = Nothing, 0, USCensus.DocumentID))
            .AddWithValue("@BusinesslinkedID", IIf(USCensus.BusinessLinkedID = Nothing, 0, USCensus.BusinessLinkedID))
            ' "= Nothing" compares against the property type's default value. For a numeric
            ' property that default is 0, so a genuine count of 0 cannot be told apart from "not
            ' entered." For example, Page = 0 yields DBNull, while Page = 3 yields 3.
            .AddWithValue("@Page", IIf(USCensus.Page = Nothing, DBNull.Value, USCensus.Page))
            .AddWithValue("@Day", IIf(USCensus.Day = Nothing, DBNull.Value, USCensus.Day))
            ' MonthID follows the ID rule rather than the data-field rule, so a missing month is
            ' written as 0, not NULL.
            .AddWithValue("@MonthID", IIf(USCensus.MonthID = Nothing, 0, USCensus.MonthID))
            .AddWithValue("@Year", IIf(USCensus.Year = Nothing, DBNull.Value, USCensus.Year))
            .AddWithValue("@LineNo", IIf(USCensus.LineNo = Nothing, DBNull.Value, USCensus.LineNo))
            .AddWithValue("@SurnameID", IIf(USCensus.SurnameID = Nothing, 0, USCensus.SurnameID))
            .AddWithValue("@GivenID", IIf(USCensus.GivenID = Nothing, 0, USCensus.GivenID))

            ' Owner, RentsMoney and RentsShares bypass the Nothing check entirely. Whatever they
            ' hold, including their type default, is sent unchanged and never converted to DBNull.
            .AddWithValue("@Owner", USCensus.Owner)
            .AddWithValue("@Remarks", IIf(USCensus.Remarks = Nothing, DBNull.Value, USCensus.Remarks))
            .AddWithValue("@RentsMoney", USCensus.RentsMoney)
            .AddWithValue("@RentsShares", USCensus.RentsShares)
            ' From here on, each acreage, valuation and count field uses the same mapping: a
            ' default value becomes DBNull, and any other value goes through as is. Adding a
            ' column means inserting its line at the same position the SQL expects.
            .AddWithValue("@Tilled", IIf(USCensus.Tilled = Nothing, DBNull.Value, USCensus.Tilled))
            .AddWithValue("@OtherImproved", IIf(USCensus.OtherImproved = Nothing, DBNull.Value, USCensus.OtherImproved))
            .AddWithValue("@WoodLand", IIf(USCensus.WoodLand = Nothing, DBNull.Value, USCensus.WoodLand))
            .AddWithValue("@OtherUnImproved", IIf(USCensus.OtherUnImproved = Nothing, DBNull.Value, USCensus.OtherUnImproved))
            .AddWithValue("@Farm", IIf(USCensus.Farm = Nothing, DBNull.Value, USCensus.Farm))
            .AddWithValue("@Implement", IIf(USCensus.Implement = Nothing, DBNull.Value, USCensus.Implement))

            ' Livestock, fences, fertilizer and wage figures follow the same default-to-DBNull
            ' rule as the land fields above.
            .AddWithValue("@LiveStock", IIf(USCensus.LiveStock = Nothing, DBNull.Value, USCensus.LiveStock))
            .AddWithValue("@Fences", IIf(USCensus.Fences = Nothing, DBNull.Value, USCensus.Fences))
            .AddWithValue("@Fertilizers", IIf(USCensus.Fertilizers = Nothing, DBNull.Value, USCensus.Fertilizers))
            .AddWithValue("@Wages", IIf(USCensus.Wages = Nothing, DBNull.Value, USCensus.Wages))
            .AddWithValue("@WeeksHired", IIf(USCensus.WeeksHired = Nothing, DBNull.Value, USCensus.WeeksHired))
            .AddWithValue("@EstValue", IIf(USCensus.EstValue = Nothing, DBNull.Value, USCensus.EstValue))

            ' Hay, seed and work-animal counts use the same mapping. A property left at 0 or
            ' Nothing is stored as NULL.
            .AddWithValue("@Mown", IIf(USCensus.Mown = Nothing, DBNull.Value, USCensus.Mown))
            .AddWithValue("@NotMown", IIf(USCensus.NotMown = Nothing, DBNull.Value, USCensus.NotMown))
            .AddWithValue("@Hay", IIf(USCensus.Hay = Nothing, DBNull.Value, USCensus.Hay))
            .AddWithValue("@CloverSeed", IIf(USCensus.CloverSeed = Nothing, DBNull.Value, USCensus.CloverSeed))
            .AddWithValue("@GrassSeed", IIf(USCensus.GrassSeed = Nothing, DBNull.Value, USCensus.GrassSeed))
            .AddWithValue("@Horses", IIf(USCensus.Horses = Nothing, DBNull.Value, USCensus.Horses))

            ' Cattle counts continue the same pattern. A herd size of 0 is written as NULL, not 0,
            ' because of the default comparison.
            .AddWithValue("@Mules", IIf(USCensus.Mules = Nothing, DBNull.Value, USCensus.Mules))
            .AddWithValue("@WorkOxes", IIf(USCensus.WorkOxes = Nothing, DBNull.Value, USCensus.WorkOxes))
            .AddWithValue("@MilchCows", IIf(USCensus.MilchCows = Nothing, DBNull.Value, USCensus.MilchCows))
            .AddWithValue("@OtherCattle", IIf(USCensus.OtherCattle = Nothing, DBNull.Value, USCensus.OtherCattle))
            .AddWithValue("@CalvesDrop", IIf(USCensus.CalvesDrop = Nothing, DBNull.Value, USCensus.CalvesDrop))
            .AddWithValue("@CalvesPurch", IIf(USCensus.CalvesPurch = Nothing, DBNull.Value, USCensus.CalvesPurch))

            ' Sales, slaughter, death and dairy outputs are mapped the same way. These lines must
            ' keep their relative order if the statement binds by position.
            .AddWithValue("@Sold", IIf(USCensus.Sold = Nothing, DBNull.Value, USCensus.Sold))
            .AddWithValue("@Slaught", IIf(USCensus.Slaught = Nothing, DBNull.Value, USCensus.Slaught))
            .AddWithValue("@Died", IIf(USCensus.Died = Nothing, DBNull.Value, USCensus.Died))
            .AddWithValue("@Milk", IIf(USCensus.Milk = Nothing, DBNull.Value, USCensus.Milk))
            .AddWithValue("@Butter", IIf(USCensus.Butter = Nothing, DBNull.Value, USCensus.Butter))
            .AddWithValue("@Cheese", IIf(USCensus.Cheese = Nothing, DBNull.Value, USCensus.Cheese))
            .AddWithValue("@OnHand", IIf(USCensus.OnHand = Nothing, DBNull.Value, USCensus.OnHand))
            ' Sheep and wool figures follow. Each one is checked independently, so one empty value
            ' does not affect its neighbours.
            .AddWithValue("@LambsDrop", IIf(USCensus.LambsDrop = Nothing, DBNull.Value, USCensus.LambsDrop))
            .AddWithValue("@SheepPurch", IIf(USCensus.SheepPurch = Nothing, DBNull.Value, USCensus.SheepPurch))
            .AddWithValue("@SoldSheep", IIf(USCensus.SoldSheep = Nothing, DBNull.Value, USCensus.SoldSheep))
            .AddWithValue("@SlaughtSheep", IIf(USCensus.SlaughtSheep = Nothing, DBNull.Value, USCensus.SlaughtSheep))
            .AddWithValue("@KilledBuDogs", IIf(USCensus.KilledBuDogs = Nothing, DBNull.Value, USCensus.KilledBuDogs))
            .AddWithValue("@DiedDisease", IIf(USCensus.DiedDisease = Nothing, DBNull.Value, USCensus.DiedDisease))
            .AddWithValue("@DiedWeather", IIf(USCensus.DiedWeather = Nothing, DBNull.Value, USCensus.DiedWeather))
            .AddWithValue("@Fleeces", IIf(USCensus.Fleeces = Nothing, DBNull.Value, USCensus.Fleeces))
            .AddWithValue("@Weight", IIf(USCensus.Weight = Nothing, DBNull.Value, USCensus.Weight))
            .AddWithValue("@Swine", IIf(USCensus.Swine = Nothing, DBNull.Value, USCensus.Swine))
            .AddWithValue("@BarnYard", IIf(USCensus.BarnYard = Nothing, DBNull.Value, USCensus.BarnYard))
            .AddWithValue("@Other", IIf(USCensus.Other = Nothing, DBNull.Value, USCensus.Other))
            .AddWithValue("@Eggs", IIf(USCensus.Eggs = Nothing, DBNull.Value, USCensus.Eggs))
            ' Crop figures are paired, acreage first and yield second (for example BarleyAcr then
            ' BarleyBush). The statement's column list must follow this same pairing order.
            .AddWithValue("@BarleyAcr", IIf(USCensus.BarleyAcr = Nothing, DBNull.Value, USCensus.BarleyAcr))
            .AddWithValue("@BarleyBush", IIf(USCensus.BarleyBush = Nothing, DBNull.Value, USCensus.BarleyBush))
            .AddWithValue("@BuckWheatAcr", IIf(USCensus.BuckWheatAcr = Nothing, DBNull.Value, USCensus.BuckWheatAcr))
            .AddWithValue("@BuckWheatBush", IIf(USCensus.BuckWheatBush = Nothing, DBNull.Value, USCensus.BuckWheatBush))
            .AddWithValue("@IndianCornAcr", IIf(USCensus.IndianCornAcr = Nothing, DBNull.Value, USCensus.IndianCornAcr))
            .AddWithValue("@IndianCornBush", IIf(USCensus.IndianCornBush = Nothing, DBNull.Value, USCensus.IndianCornBush))
            .AddWithValue("@OatsAcr", IIf(USCensus.OatsAcr = Nothing, DBNull.Value, USCensus.OatsAcr))
            .AddWithValue("@OatsBush", IIf(USCensus.OatsBush = Nothing, DBNull.Value, USCensus.OatsBush))
            .AddWithValue("@RyeAcr", IIf(USCensus.RyeAcr = Nothing, DBNull.Value, USCensus.RyeAcr))
            .AddWithValue("@RyeBush", IIf(USCensus.RyeBush = Nothing, DBNull.Value, USCensus.RyeBush))
            .AddWithValue("@WheatAcr", IIf(USCensus.WheatAcr = Nothing, DBNull.Value, USCensus.WheatAcr))
            .AddWithValue("@WheatBush", IIf(USCensus.WheatBush = Nothing, DBNull.Value, USCensus.WheatBush))
            .AddWithValue("@Peas", IIf(USCensus.Peas = Nothing, DBNull.Value, USCensus.Peas))
            .AddWithValue("@Beans", IIf(USCensus.Beans = Nothing, DBNull.Value, USCensus.Beans))
            ' Flax has an acreage entry but then Seed, Straw and Fiber in place of a single yield.
            ' Those three sit between FlaxAcr and the hemp pair.
            .AddWithValue("@FlaxAcr", IIf(USCensus.FlaxAcr = Nothing, DBNull.Value, USCensus.FlaxAcr))
            .AddWithValue("@Seed", IIf(USCensus.Seed = Nothing, DBNull.Value, USCensus.Seed))
            .AddWithValue("@Straw", IIf(USCensus.Straw = Nothing, DBNull.Value, USCensus.Straw))
            .AddWithValue("@Fiber", IIf(USCensus.Fiber = Nothing, DBNull.Value, USCensus.Fiber))
            .AddWithValue("@HempAcr", IIf(USCensus.HempAcr = Nothing, DBNull.Value, USCensus.HempAcr))
            .AddWithValue("@HempTon", IIf(USCensus.HempTon = Nothing, DBNull.Value, USCensus.HempTon))
            .AddWithValue("@SorghumAcr", IIf(USCensus.SorghumAcr = Nothing, DBNull.Value, USCensus.SorghumAcr))
            .AddWithValue("@SorghumSugar", IIf(USCensus.SorghumSugar = Nothing, DBNull.Value, USCensus.SorghumSugar))
            .AddWithValue("@SorghumMol", IIf(USCensus.SorghumMol = Nothing, DBNull.Value, USCensus.SorghumMol))
            ' The sugar, molasses, broom, hops, potato and tobacco pairs use the same
            ' acreage-then-quantity pattern with DBNull for defaults.
            .AddWithValue("@MapleSugar", IIf(USCensus.MapleSugar = Nothing, DBNull.Value, USCensus.MapleSugar))
            .AddWithValue("@MapleMol", IIf(USCensus.MapleMol = Nothing, DBNull.Value, USCensus.MapleMol))
            .AddWithValue("@BroomAcr", IIf(USCensus.BroomAcr = Nothing, DBNull.Value, USCensus.BroomAcr))
            .AddWithValue("@BroomLbs", IIf(USCensus.BroomLbs = Nothing, DBNull.Value, USCensus.BroomLbs))
            .AddWithValue("@HopsAcr", IIf(USCensus.HopsAcr = Nothing, DBNull.Value, USCensus.HopsAcr))
            .AddWithValue("@HopsLbs", IIf(USCensus.HopsLbs = Nothing, DBNull.Value, USCensus.HopsLbs))
            .AddWithValue("@IrishPotAcr", IIf(USCensus.IrishPotAcr = Nothing, DBNull.Value, USCensus.IrishPotAcr))
            .AddWithValue("@IrishPotBush", IIf(USCensus.IrishPotBush = Nothing, DBNull.Value, USCensus.IrishPotBush))
            .AddWithValue("@SweetPotAcr", IIf(USCensus.SweetPotAcr = Nothing, DBNull.Value, USCensus.SweetPotAcr))
            .AddWithValue("@SweetPotBush", IIf(USCensus.SweetPotBush = Nothing, DBNull.Value, USCensus.SweetPotBush))
            .AddWithValue("@TobaccoAcr", IIf(USCensus.TobaccoAcr = Nothing, DBNull.Value, USCensus.TobaccoAcr))
            .AddWithValue("@TobaccoLbs", IIf(USCensus.TobaccoLbs = Nothing, DBNull.Value, USCensus.TobaccoLbs))
            ' Orchard entries come in acreage, tree count and yield triples. They are followed by
            ' a single orchard-products value that uses the same mapping.
            .AddWithValue("@AppleAcr", IIf(USCensus.AppleAcr = Nothing, DBNull.Value, USCensus.AppleAcr))
            .AddWithValue("@AppleTrees", IIf(USCensus.AppleTrees = Nothing, DBNull.Value, USCensus.AppleTrees))
            .AddWithValue("@AppleBush", IIf(USCensus.AppleBush = Nothing, DBNull.Value, USCensus.AppleBush))
            .AddWithValue("@PeachAcr", IIf(USCensus.PeachAcr = Nothing, DBNull.Value, USCensus.PeachAcr))
            .AddWithValue("@PeachTrees", IIf(USCensus.PeachTrees = Nothing, DBNull.Value, USCensus.PeachTrees))
            .AddWithValue("@PeachBush", IIf(USCensus.PeachBush = Nothing, DBNull.Value, USCensus.PeachBush))
            .AddWithValue("@ValueOrchProds", IIf(USCensus.ValueOrchProds = Nothing, DBNull.Value, USCensus.ValueOrchProds))
            ' Nursery, vineyard and produce values keep the default-to-DBNull rule. As elsewhere,
            ' 0 is written as NULL.
            .AddWithValue("@NurseriesAcr", IIf(USCensus.NurseriesAcr = Nothing, DBNull.Value, USCensus.NurseriesAcr))
            .AddWithValue("@NurseriesValue", IIf(USCensus.NurseriesValue = Nothing, DBNull.Value, USCensus.NurseriesValue))
            .AddWithValue("@VineyardsAcr", IIf(USCensus.VineyardsAcr = Nothing, DBNull.Value, USCensus.VineyardsAcr))
            .AddWithValue("@VineyardsGrapes", IIf(USCensus.VineyardsGrapes = Nothing, DBNull.Value, USCensus.VineyardsGrapes))
            .AddWithValue("@VineyardsWine", IIf(USCensus.VineyardsWine = Nothing, DBNull.Value, USCensus.VineyardsWine))
            .AddWithValue("@ValueProduce", IIf(USCensus.ValueProduce = Nothing, DBNull.Value, USCensus.ValueProduce))
            ' The bee, wood and forest-product values close the data fields. They come just before
            ' the audit fields, which the statement expects next.
            .AddWithValue("@BeesHoney", IIf(USCensus.BeesHoney = Nothing, DBNull.Value, USCensus.BeesHoney))
            .AddWithValue("@BeesWax", IIf(USCensus.BeesWax = Nothing, DBNull.Value, USCensus.BeesWax))
            .AddWithValue("@WoodCut", IIf(USCensus.WoodCut = Nothing, DBNull.Value, USCensus.WoodCut))
            .AddWithValue("@ForestProdValue", IIf(USCensus.ForestProdValue = Nothing, DBNull.Value, USCensus.ForestProdValue))

            ' UpdateDate and UpdatedBy are passed directly with no DBNull mapping. The caller is
            ' responsible for setting them before this method runs.
            .AddWithValue("@UpdateDate", USCensus.UpdateDate)
            .AddWithValue("@UpdatedBy", USCensus.UpdatedBy)

            ' For an update, ID is added after the audit fields, so it is the final parameter,
            ' matching a trailing WHERE condition. Any action type other than add or update
            ' produces a collection with no ID at all.
            If Actiontype = MCommon.enmActionTypes.atUpdate Then
                .AddWithValue(MCommon.FieldNameToParamName("ID"), USCensus.ID)
            End If
        End With
    End Sub

End Class
