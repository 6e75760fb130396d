' Copies the fields of a CANCensusDetails_A record into the parameter collection of the shared
' command held by MCommon.gclsDAFenvalix, one OleDb parameter per field. Blank fields are turned
' into either 0 or DBNull.Value before they are added, while the audit fields and ID go in
' unchanged. The method only fills parameters: it neither clears the collection nor runs the
' command, so the caller prepares the command first and executes it afterwards. OleDb commands
' bind parameters by position rather than by name, so the order of the AddWithValue calls must
' match the order of the placeholders in whatever statement the command carries.
Partial Public Class CBLCensus

  ''' <summary>
  ''' Works on the global command instead of one passed in, so calling this twice without clearing
  ''' or executing in between leaves two full sets of parameters in the collection, the second set
  ''' after the first.
  ''' </summary>
  Public Sub CANCensusDetailParametersFill_A1(ByVal Actiontype As MCommon.enmActionTypes, ByVal CANCensus As CANCensusDetails_A)

    ' oParams refers to the live collection of the shared command, so every AddWithValue below
    ' changes that command directly; nothing is built locally and handed back.
    Dim oParams As System.Data.OleDb.OleDbParameterCollection = MCommon.gclsDAFenvalix.mcomCommand.Parameters

    ' Identifier fields fall back to 0 rather than NULL when blank. In VB a string compared with
    ' vbNullString matches both Nothing and an empty string, so a PersonID of Nothing or "" sends
    ' 0, while "42" is sent as "42". IIf evaluates both branches and returns Object, so
    ' AddWithValue infers the parameter type from whichever value was chosen.
    oParams.AddWithValue("@PersonID", IIf(CANCensus.PersonID = vbNullString, 0, CANCensus.PersonID))
    oParams.AddWithValue("@DocumentID", IIf(CANCensus.DocumentID = vbNullString, 0, CANCensus.DocumentID))
    oParams.AddWithValue("@BusinessID", IIf(CANCensus.BusinessID = vbNullString, 0, CANCensus.BusinessID))
    ' Descriptive fields such as Page become DBNull.Value when blank, so the database receives
    ' NULL instead of an empty string or zero: a Page of "" is sent as NULL, and a Page of "7" is
    ' sent as "7".
    oParams.AddWithValue("@Page", IIf(CANCensus.Page = vbNullString, DBNull.Value, CANCensus.Page))
    oParams.AddWithValue("@LineNo", IIf(CANCensus.LineNo = vbNullString, DBNull.Value, CANCensus.LineNo))
    oParams.AddWithValue("@RefPage", IIf(CANCensus.RefPage = vbNullString, DBNull.Value, CANCensus.RefPage))
    oParams.AddWithValue("@RefLineNo", IIf(CANCensus.RefLineNo = vbNullString, DBNull.Value, CANCensus.RefLineNo))
    oParams.AddWithValue("@Remarks", IIf(CANCensus.Remarks = vbNullString, DBNull.Value, CANCensus.Remarks))




    ' SurnameID and GivenID take the same 0 fallback as PersonID, not the NULL fallback used by
    ' the neighbouring descriptive fields.
    oParams.AddWithValue("@SurnameID", IIf(CANCensus.SurnameID = vbNullString, 0, CANCensus.SurnameID))
    oParams.AddWithValue("@GivenID", IIf(CANCensus.GivenID = vbNullString, 0, CANCensus.GivenID))
    ' Day and Year become NULL when blank, but MonthID, which sits between them, falls back to 0.
    ' A date with only a year filled in therefore sends Day as NULL, MonthID as 0 and Year as
    ' entered.
    oParams.AddWithValue("@Day", IIf(CANCensus.Day = vbNullString, DBNull.Value, CANCensus.Day))
    oParams.AddWithValue("@MonthID", IIf(CANCensus.MonthID = vbNullString, 0, CANCensus.MonthID))
    oParams.AddWithValue("@Year", IIf(CANCensus.Year = vbNullString, DBNull.Value, CANCensus.Year))
    ' Value1 to Value5 are added in numeric order; the statement sees only their position among
    ' the parameters, not their names.
    oParams.AddWithValue("@Value1", IIf(CANCensus.Value1 = vbNullString, DBNull.Value, CANCensus.Value1))
    oParams.AddWithValue("@Value2", IIf(CANCensus.Value2 = vbNullString, DBNull.Value, CANCensus.Value2))
    oParams.AddWithValue("@Value3", IIf(CANCensus.Value3 = vbNullString, DBNull.Value, CANCensus.Value3))
    oParams.AddWithValue("@Value4", IIf(CANCensus.Value4 = vbNullString, DBNull.Value, CANCensus.Value4))
    oParams.AddWithValue("@Value5", IIf(CANCensus.Value5 = vbNullString, DBNull.Value, CANCensus.Value5))
    oParams.AddWithValue("@Concession", IIf(CANCensus.Concession = vbNullString, DBNull.Value, CANCensus.Concession))
    oParams.AddWithValue("@Lot", IIf(CANCensus.Lot = vbNullString, DBNull.Value, CANCensus.Lot))
    ' Acreage figures are passed through as given. No conversion is done here, and nothing checks
    ' that the parts add up to AcresTotal, so any such rule has to be kept by the caller or the
    ' database.
    oParams.AddWithValue("@AcresTotal", IIf(CANCensus.AcresTotal = vbNullString, DBNull.Value, CANCensus.AcresTotal))
    oParams.AddWithValue("@AcresUnderCult", IIf(CANCensus.AcresUnderCult = vbNullString, DBNull.Value, CANCensus.AcresUnderCult))
    oParams.AddWithValue("@AcresUnderCrops", IIf(CANCensus.AcresUnderCrops = vbNullString, DBNull.Value, CANCensus.AcresUnderCrops))
    oParams.AddWithValue("@AcresUnderPasture", IIf(CANCensus.AcresUnderPasture = vbNullString, DBNull.Value, CANCensus.AcresUnderPasture))
    oParams.AddWithValue("@AcresOrchards", IIf(CANCensus.AcresOrchards = vbNullString, DBNull.Value, CANCensus.AcresOrchards))
    oParams.AddWithValue("@AcresWood", IIf(CANCensus.AcresWood = vbNullString, DBNull.Value, CANCensus.AcresWood))
    oParams.AddWithValue("@AcresOccupied", IIf(CANCensus.AcresOccupied = vbNullString, DBNull.Value, CANCensus.AcresOccupied))
    oParams.AddWithValue("@AcresImproved", IIf(CANCensus.AcresImproved = vbNullString, DBNull.Value, CANCensus.AcresImproved))
    oParams.AddWithValue("@AcresSalt", IIf(CANCensus.AcresSalt = vbNullString, DBNull.Value, CANCensus.AcresSalt))

    ' The two cash fields follow the NULL-when-blank rule, so an entered "0" still reaches the
    ' database as a value and stays distinct from a field left empty.
    oParams.AddWithValue("@CashFarm", IIf(CANCensus.CashFarm = vbNullString, DBNull.Value, CANCensus.CashFarm))
    oParams.AddWithValue("@CashFarmImp", IIf(CANCensus.CashFarmImp = vbNullString, DBNull.Value, CANCensus.CashFarmImp))

    'Crops
    oParams.AddWithValue("@FallWheatAcres", IIf(CANCensus.FallWheatAcres = vbNullString, DBNull.Value, CANCensus.FallWheatAcres))
    ' Crop figures come mostly as acres and bushels pairs kept next to each other. A new crop
    ' needs its AddWithValue at the same position as its placeholder in the statement, not just
    ' anywhere in this group.
    oParams.AddWithValue("@FallWheatBush", IIf(CANCensus.FallWheatBush = vbNullString, DBNull.Value, CANCensus.FallWheatBush))
    oParams.AddWithValue("@SpringWheatAcres", IIf(CANCensus.SpringWheatAcres = vbNullString, DBNull.Value, CANCensus.SpringWheatAcres))
    oParams.AddWithValue("@SpringWheatBush", IIf(CANCensus.SpringWheatBush = vbNullString, DBNull.Value, CANCensus.SpringWheatBush))
    oParams.AddWithValue("@BarleyAcres", IIf(CANCensus.BarleyAcres = vbNullString, DBNull.Value, CANCensus.BarleyAcres))
    oParams.AddWithValue("@BarleyBush", IIf(CANCensus.BarleyBush = vbNullString, DBNull.Value, CANCensus.BarleyBush))
    oParams.AddWithValue("@RyeAcres", IIf(CANCensus.RyeAcres = vbNullString, DBNull.Value, CANCensus.RyeAcres))
    oParams.AddWithValue("@ReyBush", IIf(CANCensus.ReyBush = vbNullString, DBNull.Value, CANCensus.ReyBush))
    oParams.AddWithValue("@PeasAcres", IIf(CANCensus.PeasAcres = vbNullString, DBNull.Value, CANCensus.PeasAcres))
    oParams.AddWithValue("@PeasBush", IIf(CANCensus.PeasBush = vbNullString, DBNull.Value, CANCensus.PeasBush))
    oParams.AddWithValue("@OatsAcres", IIf(CANCensus.OatsAcres = vbNullString, DBNull.Value, CANCensus.OatsAcres))
    oParams.AddWithValue("@OatsBush", IIf(CANCensus.OatsBush = vbNullString, DBNull.Value, CANCensus.OatsBush))
    oParams.AddWithValue("@Corn", IIf(CANCensus.Corn = vbNullString, DBNull.Value, CANCensus.Corn))
    oParams.AddWithValue("@BuckWheatAcres", IIf(CANCensus.BuckWheatAcres = vbNullString, DBNull.Value, CANCensus.BuckWheatAcres))
    oParams.AddWithValue("@BuckWheatBush", IIf(CANCensus.BuckWheatBush = vbNullString, DBNull.Value, CANCensus.BuckWheatBush))
    oParams.AddWithValue("@IndianCornAcres", IIf(CANCensus.IndianCornAcres = vbNullString, DBNull.Value, CANCensus.IndianCornAcres))
    oParams.AddWithValue("@IndianCornBush", IIf(CANCensus.IndianCornBush = vbNullString, DBNull.Value, CANCensus.IndianCornBush))
    oParams.AddWithValue("@PotatoesAcres", IIf(CANCensus.PotatoesAcres = vbNullString, DBNull.Value, CANCensus.PotatoesAcres))
    oParams.AddWithValue("@PotatoesBush", IIf(CANCensus.PotatoesBush = vbNullString, DBNull.Value, CANCensus.PotatoesBush))
    oParams.AddWithValue("@TurnipsAcres", IIf(CANCensus.TurnipsAcres = vbNullString, DBNull.Value, CANCensus.TurnipsAcres))
    oParams.AddWithValue("@TurnipsBush", IIf(CANCensus.TurnipsBush = vbNullString, DBNull.Value, CANCensus.TurnipsBush))
    oParams.AddWithValue("@MangelAcres", IIf(CANCensus.MangelAcres = vbNullString, DBNull.Value, CANCensus.MangelAcres))
    oParams.AddWithValue("@MangelBush", IIf(CANCensus.MangelBush = vbNullString, DBNull.Value, CANCensus.MangelBush))
    ' CarrotsBush and BeansBush have no acres partner, unlike the pairs above them, so the count
    ' of parameters per crop is not uniform.
    oParams.AddWithValue("@CarrotsBush", IIf(CANCensus.CarrotsBush = vbNullString, DBNull.Value, CANCensus.CarrotsBush))
    oParams.AddWithValue("@BeansBush", IIf(CANCensus.BeansBush = vbNullString, DBNull.Value, CANCensus.BeansBush))
    oParams.AddWithValue("@HopsLbs", IIf(CANCensus.HopsLbs = vbNullString, DBNull.Value, CANCensus.HopsLbs))
    oParams.AddWithValue("@HayTons", IIf(CANCensus.HayTons = vbNullString, DBNull.Value, CANCensus.HayTons))
    oParams.AddWithValue("@HayAcres", IIf(CANCensus.HayAcres = vbNullString, DBNull.Value, CANCensus.HayAcres))
    oParams.AddWithValue("@CloverSeedBush", IIf(CANCensus.CloverSeedBush = vbNullString, DBNull.Value, CANCensus.CloverSeedBush))
    oParams.AddWithValue("@FlaxLbs", IIf(CANCensus.FlaxLbs = vbNullString, DBNull.Value, CANCensus.FlaxLbs))
    oParams.AddWithValue("@FlaxHemp", IIf(CANCensus.FlaxHemp = vbNullString, DBNull.Value, CANCensus.FlaxHemp))
    oParams.AddWithValue("@Tobacco", IIf(CANCensus.Tobacco = vbNullString, DBNull.Value, CANCensus.Tobacco))
    oParams.AddWithValue("@Grapes", IIf(CANCensus.Grapes = vbNullString, DBNull.Value, CANCensus.Grapes))
    oParams.AddWithValue("@Apples", IIf(CANCensus.Apples = vbNullString, DBNull.Value, CANCensus.Apples))
    oParams.AddWithValue("@Pears", IIf(CANCensus.Pears = vbNullString, DBNull.Value, CANCensus.Pears))
    'Livestock
    oParams.AddWithValue("@WoolLbs", IIf(CANCensus.WoolLbs = vbNullString, DBNull.Value, CANCensus.WoolLbs))
    oParams.AddWithValue("@MapleSugarLbs", IIf(CANCensus.MapleSugarLbs = vbNullString, DBNull.Value, CANCensus.MapleSugarLbs))
    oParams.AddWithValue("@CiderGal", IIf(CANCensus.CiderGal = vbNullString, DBNull.Value, CANCensus.CiderGal))
    oParams.AddWithValue("@FulledClothYards", IIf(CANCensus.FulledClothYards = vbNullString, DBNull.Value, CANCensus.FulledClothYards))
    oParams.AddWithValue("@LinenYards", IIf(CANCensus.LinenYards = vbNullString, DBNull.Value, CANCensus.LinenYards))
    oParams.AddWithValue("@FlannelYards", IIf(CANCensus.FlannelYards = vbNullString, DBNull.Value, CANCensus.FlannelYards))
    oParams.AddWithValue("@Bulls", IIf(CANCensus.Bulls = vbNullString, DBNull.Value, CANCensus.Bulls))
    oParams.AddWithValue("@Steers", IIf(CANCensus.Steers = vbNullString, DBNull.Value, CANCensus.Steers))
    oParams.AddWithValue("@Cows", IIf(CANCensus.Cows = vbNullString, DBNull.Value, CANCensus.Cows))
    oParams.AddWithValue("@Horses", IIf(CANCensus.Horses = vbNullString, DBNull.Value, CANCensus.Horses))
    oParams.AddWithValue("@Colts", IIf(CANCensus.Colts = vbNullString, DBNull.Value, CANCensus.Colts))
    oParams.AddWithValue("@Oxen", IIf(CANCensus.Oxen = vbNullString, DBNull.Value, CANCensus.Oxen))
    oParams.AddWithValue("@Cattle", IIf(CANCensus.Cattle = vbNullString, DBNull.Value, CANCensus.Cattle))
    oParams.AddWithValue("@Sheep", IIf(CANCensus.Sheep = vbNullString, DBNull.Value, CANCensus.Sheep))
    oParams.AddWithValue("@Pigs", IIf(CANCensus.Pigs = vbNullString, DBNull.Value, CANCensus.Pigs))
    oParams.AddWithValue("@Hives", IIf(CANCensus.Hives = vbNullString, DBNull.Value, CANCensus.Hives))
    oParams.AddWithValue("@Swine", IIf(CANCensus.Swine = vbNullString, DBNull.Value, CANCensus.Swine))
    ' The killed counts are separate parameters from the head counts above, and each is nullable
    ' on its own.
    oParams.AddWithValue("@SwineKilled", IIf(CANCensus.SwineKilled = vbNullString, DBNull.Value, CANCensus.SwineKilled))
    oParams.AddWithValue("@SheepKilled", IIf(CANCensus.SheepKilled = vbNullString, DBNull.Value, CANCensus.SheepKilled))
    oParams.AddWithValue("@CattleKilled", IIf(CANCensus.CattleKilled = vbNullString, DBNull.Value, CANCensus.CattleKilled))
    oParams.AddWithValue("@ButterLbs", IIf(CANCensus.ButterLbs = vbNullString, DBNull.Value, CANCensus.ButterLbs))
    oParams.AddWithValue("@CheeseLbs", IIf(CANCensus.CheeseLbs = vbNullString, DBNull.Value, CANCensus.CheeseLbs))
    oParams.AddWithValue("@Honey", IIf(CANCensus.Honey = vbNullString, DBNull.Value, CANCensus.Honey))
    'Furs
    oParams.AddWithValue("@BeaversSkin", IIf(CANCensus.BeaversSkin = vbNullString, DBNull.Value, CANCensus.BeaversSkin))
    oParams.AddWithValue("@MuskRats", IIf(CANCensus.MuskRats = vbNullString, DBNull.Value, CANCensus.MuskRats))
    oParams.AddWithValue("@Minks", IIf(CANCensus.Minks = vbNullString, DBNull.Value, CANCensus.Minks))
    oParams.AddWithValue("@Otters", IIf(CANCensus.Otters = vbNullString, DBNull.Value, CANCensus.Otters))
    oParams.AddWithValue("@Seals", IIf(CANCensus.Seals = vbNullString, DBNull.Value, CANCensus.Seals))
    oParams.AddWithValue("@Martins", IIf(CANCensus.Martins = vbNullString, DBNull.Value, CANCensus.Martins))
    oParams.AddWithValue("@Foxes", IIf(CANCensus.Foxes = vbNullString, DBNull.Value, CANCensus.Foxes))
    oParams.AddWithValue("@Bears", IIf(CANCensus.Bears = vbNullString, DBNull.Value, CANCensus.Bears))
    oParams.AddWithValue("@Moose", IIf(CANCensus.Moose = vbNullString, DBNull.Value, CANCensus.Moose))
    oParams.AddWithValue("@Other", IIf(CANCensus.Other = vbNullString, DBNull.Value, CANCensus.Other))
    'Fisheries
    oParams.AddWithValue("@BeefBar", IIf(CANCensus.BeefBar = vbNullString, DBNull.Value, CANCensus.BeefBar))
    oParams.AddWithValue("@PorkBar", IIf(CANCensus.PorkBar = vbNullString, DBNull.Value, CANCensus.PorkBar))
    oParams.AddWithValue("@FishDried", IIf(CANCensus.FishDried = vbNullString, DBNull.Value, CANCensus.FishDried))
    oParams.AddWithValue("@FishSalted", IIf(CANCensus.FishSalted = vbNullString, DBNull.Value, CANCensus.FishSalted))
    oParams.AddWithValue("@FishFresh", IIf(CANCensus.FishFresh = vbNullString, DBNull.Value, CANCensus.FishFresh))
    oParams.AddWithValue("@Carriage", IIf(CANCensus.Carriage = vbNullString, DBNull.Value, CANCensus.Carriage))
    'Mining
    oParams.AddWithValue("@CopperOreTons", IIf(CANCensus.CopperOreTons = vbNullString, DBNull.Value, CANCensus.CopperOreTons))
    ' The ore tonnages and ProduceOrchads are each passed as entered, or as NULL when blank.
    oParams.AddWithValue("@IronOreTons", IIf(CANCensus.IronOreTons = vbNullString, DBNull.Value, CANCensus.IronOreTons))
    'Commercial Industry
    oParams.AddWithValue("@ProduceOrchads", IIf(CANCensus.ProduceOrchads = vbNullString, DBNull.Value, CANCensus.ProduceOrchads))
    'Master Builder
    oParams.AddWithValue("@Owner", IIf(CANCensus.Owner = vbNullString, DBNull.Value, CANCensus.Owner))
    ' KindEstab is the only field from Owner through ProductsQty that falls back to 0 instead of
    ' NULL when blank, in the same way as the identifier fields.
    oParams.AddWithValue("@KindEstab", IIf(CANCensus.KindEstab = vbNullString, 0, CANCensus.KindEstab))
    oParams.AddWithValue("@FixedCapital", IIf(CANCensus.FixedCapital = vbNullString, DBNull.Value, CANCensus.FixedCapital))
    oParams.AddWithValue("@FloatCapital", IIf(CANCensus.FloatCapital = vbNullString, DBNull.Value, CANCensus.FloatCapital))
    oParams.AddWithValue("@MonthOperation", IIf(CANCensus.MonthOperation = vbNullString, DBNull.Value, CANCensus.MonthOperation))
    ' The four worker counts are nullable one by one, so a blank count is sent as NULL while an
    ' entered "0" is sent as "0", and the two stay distinguishable in the stored row.
    oParams.AddWithValue("@MaleOver16", IIf(CANCensus.MaleOver16 = vbNullString, DBNull.Value, CANCensus.MaleOver16))
    oParams.AddWithValue("@FemaleOver16", IIf(CANCensus.FemaleOver16 = vbNullString, DBNull.Value, CANCensus.FemaleOver16))
    oParams.AddWithValue("@BoysUnder16", IIf(CANCensus.BoysUnder16 = vbNullString, DBNull.Value, CANCensus.BoysUnder16))
    oParams.AddWithValue("@GirlsUnder16", IIf(CANCensus.GirlsUnder16 = vbNullString, DBNull.Value, CANCensus.GirlsUnder16))
    oParams.AddWithValue("@YearlyWages", IIf(CANCensus.YearlyWages = vbNullString, DBNull.Value, CANCensus.YearlyWages))
    ' Kind and quantity fields for power, raw material and products are separate parameters, so a
    ' kind can be stored with a NULL quantity or the other way round.
    oParams.AddWithValue("@MovingPowerKind", IIf(CANCensus.MovingPowerKind = vbNullString, DBNull.Value, CANCensus.MovingPowerKind))
    oParams.AddWithValue("@MovingPowerForce", IIf(CANCensus.MovingPowerForce = vbNullString, DBNull.Value, CANCensus.MovingPowerForce))
    oParams.AddWithValue("@RawKind", IIf(CANCensus.RawKind = vbNullString, DBNull.Value, CANCensus.RawKind))
    oParams.AddWithValue("@RawQty", IIf(CANCensus.RawQty = vbNullString, DBNull.Value, CANCensus.RawQty))
    oParams.AddWithValue("@ProductsKind", IIf(CANCensus.ProductsKind = vbNullString, DBNull.Value, CANCensus.ProductsKind))
    oParams.AddWithValue("@ProductsQty", IIf(CANCensus.ProductsQty = vbNullString, DBNull.Value, CANCensus.ProductsQty))
    ' UpdateDate, UpdatedBy and Company skip the blank check and are passed exactly as held; a
    ' Nothing here is handed to AddWithValue as Nothing rather than being converted to
    ' DBNull.Value.
    oParams.AddWithValue("@UpdateDate", CANCensus.UpdateDate)
    oParams.AddWithValue("@UpdatedBy", CANCensus.UpdatedBy)
    oParams.AddWithValue("@Company", CANCensus.Company)

    ' ID is added last, under a name produced by MCommon.FieldNameToParamName rather than a
    ' literal, so its placeholder must be the final one in the statement. It has no blank
    ' fallback.
    oParams.AddWithValue(MCommon.FieldNameToParamName("ID"), CANCensus.ID)

  End Sub
End Class
