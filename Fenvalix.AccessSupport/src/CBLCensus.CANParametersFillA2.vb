Imports System.Data.OleDb
Imports Fenvalix.Common

Partial Public Class CBLCensus
    ''' <summary>
    ''' Adds one parameter per census detail field to the shared command. The order of these calls
    ''' is the contract with the command text, so adding, removing or moving a field here needs the
    ''' same change in the SQL.
    ''' </summary>
    Public Sub CANCensusDetailParametersFill_A2(ByVal Actiontype As MCommon.enmActionTypes,
                ByVal CANCensus As CANCensusDetails_A)
        ' OLE DB binds parameters by position, not by name, so each call must sit where its
        ' placeholder sits in the command text. These are appended after whatever the collection
        ' already holds, and nothing here clears it.
        With MCommon.gclsDAFenvalix.mcomCommand.Parameters
            ' Identifier fields send 0 rather than DBNull when empty, so key and lookup columns
            ' always receive a number. For example, PersonID of Nothing is sent as 0.
            .AddWithValue("@PersonID", IIf(CANCensus.PersonID = Nothing, 0, CANCensus.PersonID))
            ' DocumentID and BusinessID are tested on their own, like PersonID. The fallback 0 is
            ' the Integer literal, and AddWithValue takes the parameter type from the value it is
            ' given. So an empty identifier binds as a 32-bit integer, whatever type the property
            ' itself has.
            .AddWithValue("@DocumentID", IIf(CANCensus.DocumentID = Nothing, 0, CANCensus.DocumentID))
            ' IIf always evaluates both its true and false arguments before returning one. Each
            ' property in this method is therefore read twice per call: once in the test and once
            ' as the value.
            .AddWithValue("@BusinessID", IIf(CANCensus.BusinessID = Nothing, 0, CANCensus.BusinessID))
            ' From here on, a value equal to its type's default (Nothing, an empty string, or a
            ' numeric zero) is sent as DBNull. For example, Remarks of "" is stored as null rather
            ' than as an empty string.
            .AddWithValue("@Page", IIf(CANCensus.Page = Nothing, DBNull.Value, CANCensus.Page))
            ' Under the null rule, a real value of zero counts as empty. For example, Page 3 binds
            ' as 3, but Page 0 binds as DBNull, so a stored null cannot show whether the page was
            ' zero or missing.
            .AddWithValue("@LineNo", IIf(CANCensus.LineNo = Nothing, DBNull.Value, CANCensus.LineNo))
            ' RefPage and RefLineNo are checked separately. RefPage 5 with RefLineNo 0 binds as 5
            ' and null, not as a pair of nulls.
            .AddWithValue("@RefPage", IIf(CANCensus.RefPage = Nothing, DBNull.Value, CANCensus.RefPage))
            .AddWithValue("@RefLineNo", IIf(CANCensus.RefLineNo = Nothing, DBNull.Value, CANCensus.RefLineNo))
            ' For a string, VB treats both "" and Nothing as equal to Nothing, so both bind as
            ' DBNull. A string of spaces is not equal to Nothing and is sent unchanged.
            .AddWithValue("@Remarks", IIf(CANCensus.Remarks = Nothing, DBNull.Value, CANCensus.Remarks))

            ' Surname and given name are identifiers, so they follow the 0 rule, not the null
            ' rule.
            .AddWithValue("@SurnameID", IIf(CANCensus.SurnameID = Nothing, 0, CANCensus.SurnameID))
            ' GivenID is tested without regard to SurnameID. A record holding only a surname
            ' identifier binds as that number followed by 0.
            .AddWithValue("@GivenID", IIf(CANCensus.GivenID = Nothing, 0, CANCensus.GivenID))

            ' Day and Year go to null when empty, but MonthID between them goes to 0. A record
            ' with no date is stored as null, 0, null.
            .AddWithValue("@Day", IIf(CANCensus.Day = Nothing, DBNull.Value, CANCensus.Day))
            ' Day 14 with MonthID empty and Year filled binds as 14, then 0, then the year. Month
            ' 0 here always means "no month", because 0 is also the fallback for an empty MonthID.
            .AddWithValue("@MonthID", IIf(CANCensus.MonthID = Nothing, 0, CANCensus.MonthID))
            ' A Year of 0 equals its type's default and binds as DBNull, the same as a missing
            ' year.
            .AddWithValue("@Year", IIf(CANCensus.Year = Nothing, DBNull.Value, CANCensus.Year))

            ' Buildings, Families, Rooms and Inmates are independent counts. Families 2 with Rooms
            ' 0 binds as 2 and null.
            .AddWithValue("@Buildings", IIf(CANCensus.Buildings = Nothing, DBNull.Value, CANCensus.Buildings))
            .AddWithValue("@Families", IIf(CANCensus.Families = Nothing, DBNull.Value, CANCensus.Families))
            .AddWithValue("@Rooms", IIf(CANCensus.Rooms = Nothing, DBNull.Value, CANCensus.Rooms))
            ' Inmates closes the dwelling counts. The real estate block that follows starts its
            ' own run of placeholders.
            .AddWithValue("@Inmates", IIf(CANCensus.Inmates = Nothing, DBNull.Value, CANCensus.Inmates))
            ' Line continuations here only wrap long lines and do not change the order of the
            ' parameters.
            .AddWithValue("@RealEstateTotalAcres", _
             IIf(CANCensus.RealEstateTotalAcres = Nothing, DBNull.Value, CANCensus.RealEstateTotalAcres))
            ' Each real estate field is checked on its own. Any mix of filled and empty values in
            ' this block binds field by field, with no total checked against the parts.
            .AddWithValue("@RealEstateTown", IIf(CANCensus.RealEstateTown = Nothing, DBNull.Value, CANCensus.RealEstateTown))
            .AddWithValue("@RealEstateHouses", IIf(CANCensus.RealEstateHouses = Nothing, DBNull.Value, CANCensus.RealEstateHouses))
            .AddWithValue("@RealEstateWarehouses", _
             IIf(CANCensus.RealEstateWarehouses = Nothing, DBNull.Value, CANCensus.RealEstateWarehouses))
            .AddWithValue("@RealEstateBarns", IIf(CANCensus.RealEstateBarns = Nothing, DBNull.Value, CANCensus.RealEstateBarns))
            .AddWithValue("@RealEstateSilos", IIf(CANCensus.RealEstateSilos = Nothing, DBNull.Value, CANCensus.RealEstateSilos))
            ' RealEstateMan is the seventh and last of the first real estate block. The Oth block
            ' below has the same seven fields in the same order.
            .AddWithValue("@RealEstateMan", IIf(CANCensus.RealEstateMan = Nothing, DBNull.Value, CANCensus.RealEstateMan))

            ' The Oth fields mirror the seven above, one for one. Binding is positional, so if a
            ' field were swapped with its Oth twin, nothing here would catch it by name, and each
            ' value would go to the other column.
            .AddWithValue("@RealEstateOthTotalAcres", _
             IIf(CANCensus.RealEstateOthTotalAcres = Nothing, DBNull.Value, CANCensus.RealEstateOthTotalAcres))
            .AddWithValue("@RealEstateOthTown", IIf(CANCensus.RealEstateOthTown = Nothing, DBNull.Value, CANCensus.RealEstateOthTown))
            .AddWithValue("@RealEstateOthHouses", _
             IIf(CANCensus.RealEstateOthHouses = Nothing, DBNull.Value, CANCensus.RealEstateOthHouses))
            .AddWithValue("@RealEstateOthWarehouses", _
             IIf(CANCensus.RealEstateOthWarehouses = Nothing, DBNull.Value, CANCensus.RealEstateOthWarehouses))
            .AddWithValue("@RealEstateOthBarns", _
             IIf(CANCensus.RealEstateOthBarns = Nothing, DBNull.Value, CANCensus.RealEstateOthBarns))
            .AddWithValue("@RealEstateOthSilos", IIf(CANCensus.RealEstateOthSilos = Nothing, DBNull.Value, CANCensus.RealEstateOthSilos))
            ' RealEstateOthMan ends the mirrored block. Its placeholder must come directly before
            ' the vehicles group.
            .AddWithValue("@RealEstateOthMan", IIf(CANCensus.RealEstateOthMan = Nothing, DBNull.Value, CANCensus.RealEstateOthMan))

            ' Eight vehicle and implement counts follow, from VehiclesCarriages to
            ' VehiclesFanMills. Each one binds as null when it equals 0.
            .AddWithValue("@VehiclesCarriages", IIf(CANCensus.VehiclesCarriages = Nothing, DBNull.Value, CANCensus.VehiclesCarriages))
            .AddWithValue("@VehiclesCars", IIf(CANCensus.VehiclesCars = Nothing, DBNull.Value, CANCensus.VehiclesCars))
            .AddWithValue("@VehiclesPleasureBoats", _
             IIf(CANCensus.VehiclesPleasureBoats = Nothing, DBNull.Value, CANCensus.VehiclesPleasureBoats))
            .AddWithValue("@VehiclesPloughs", IIf(CANCensus.VehiclesPloughs = Nothing, DBNull.Value, CANCensus.VehiclesPloughs))
            .AddWithValue("@VehiclesRaspers", IIf(CANCensus.VehiclesRaspers = Nothing, DBNull.Value, CANCensus.VehiclesRaspers))
            .AddWithValue("@VehiclesHorseRakes", IIf(CANCensus.VehiclesHorseRakes = Nothing, DBNull.Value, CANCensus.VehiclesHorseRakes))
            .AddWithValue("@VehiclesTrashMach", IIf(CANCensus.VehiclesTrashMach = Nothing, DBNull.Value, CANCensus.VehiclesTrashMach))
            ' VehiclesFanMills is the last of the eight. The three house counts bind next.
            .AddWithValue("@VehiclesFanMills", IIf(CANCensus.VehiclesFanMills = Nothing, DBNull.Value, CANCensus.VehiclesFanMills))

            ' HousesConstruction, HousesVacant and HousesInhabited are separate values. Nothing
            ' here checks that they agree with Buildings or add up to any total.
            .AddWithValue("@HousesConstruction", IIf(CANCensus.HousesConstruction = Nothing, DBNull.Value, CANCensus.HousesConstruction))
            .AddWithValue("@HousesVacant", IIf(CANCensus.HousesVacant = Nothing, DBNull.Value, CANCensus.HousesVacant))
            .AddWithValue("@HousesInhabited", IIf(CANCensus.HousesInhabited = Nothing, DBNull.Value, CANCensus.HousesInhabited))

            ' PlaceOfHabitation is a single field between the house counts and the church group.
            ' If it is a string, an empty or Nothing value binds as null.
            .AddWithValue("@PlaceOfHabitation", IIf(CANCensus.PlaceOfHabitation = Nothing, DBNull.Value, CANCensus.PlaceOfHabitation))

            ' Religion identifiers use the 0 rule, while the counts beside them use the null rule.
            .AddWithValue("@ChurchReligionID", IIf(CANCensus.ChurchReligionID = Nothing, 0, CANCensus.ChurchReligionID))
            ' ChurchCom and ChurchSeats are tested without regard to ChurchReligionID. Seats can
            ' be stored for a record whose religion identifier binds as 0.
            .AddWithValue("@ChurchCom", IIf(CANCensus.ChurchCom = Nothing, DBNull.Value, CANCensus.ChurchCom))
            .AddWithValue("@ChurchSeats", IIf(CANCensus.ChurchSeats = Nothing, DBNull.Value, CANCensus.ChurchSeats))

            ' The Sunday school group has the same shape as the church group: one identifier that
            ' falls back to 0, then two values that fall back to null.
            .AddWithValue("@SunSchoolReligionID", IIf(CANCensus.SunSchoolReligionID = Nothing, 0, CANCensus.SunSchoolReligionID))
            .AddWithValue("@SunSchoolOffices", IIf(CANCensus.SunSchoolOffices = Nothing, DBNull.Value, CANCensus.SunSchoolOffices))
            .AddWithValue("@SunSchoolScholars", IIf(CANCensus.SunSchoolScholars = Nothing, DBNull.Value, CANCensus.SunSchoolScholars))

            ' The public school fields run rooms, teachers, scholars, then the three parts of the
            ' school date. All six bind in this fixed order.
            .AddWithValue("@PubSchoolRooms", IIf(CANCensus.PubSchoolRooms = Nothing, DBNull.Value, CANCensus.PubSchoolRooms))
            .AddWithValue("@PubSchoolTeachers", IIf(CANCensus.PubSchoolTeachers = Nothing, DBNull.Value, CANCensus.PubSchoolTeachers))
            .AddWithValue("@PubSchoolScholars", IIf(CANCensus.PubSchoolScholars = Nothing, DBNull.Value, CANCensus.PubSchoolScholars))
            .AddWithValue("@PubSchoolDay", IIf(CANCensus.PubSchoolDay = Nothing, DBNull.Value, CANCensus.PubSchoolDay))
            ' The school date uses the same split as the main date: day and year go to null, and
            ' the month identifier goes to 0.
            .AddWithValue("@PubSchoolMonthID", IIf(CANCensus.PubSchoolMonthID = Nothing, 0, CANCensus.PubSchoolMonthID))
            ' A school date with only the year filled binds as null for the day, 0 for the month
            ' and the year as given.
            .AddWithValue("@PubSchoolYear", IIf(CANCensus.PubSchoolYear = Nothing, DBNull.Value, CANCensus.PubSchoolYear))

            ' Reason follows the null rule. An empty string and Nothing both bind as DBNull, while
            ' any non-empty text, including spaces, is sent as it stands.
            .AddWithValue("@Reason", IIf(CANCensus.Reason = Nothing, DBNull.Value, CANCensus.Reason))

            ' Sixteen timber fields run from PineWhite through Finewood, each bound as null when
            ' equal to its type's default.
            .AddWithValue("@PineWhite", IIf(CANCensus.PineWhite = Nothing, DBNull.Value, CANCensus.PineWhite))
            .AddWithValue("@PineRed", IIf(CANCensus.PineRed = Nothing, DBNull.Value, CANCensus.PineRed))
            .AddWithValue("@Oak", IIf(CANCensus.Oak = Nothing, DBNull.Value, CANCensus.Oak))
            .AddWithValue("@Tamarac", IIf(CANCensus.Tamarac = Nothing, DBNull.Value, CANCensus.Tamarac))
            .AddWithValue("@Birch", IIf(CANCensus.Birch = Nothing, DBNull.Value, CANCensus.Birch))
            .AddWithValue("@Elm", IIf(CANCensus.Elm = Nothing, DBNull.Value, CANCensus.Elm))
            .AddWithValue("@WalnutBlack", IIf(CANCensus.WalnutBlack = Nothing, DBNull.Value, CANCensus.WalnutBlack))
            .AddWithValue("@WalnutOther", IIf(CANCensus.WalnutOther = Nothing, DBNull.Value, CANCensus.WalnutOther))
            .AddWithValue("@Hickory", IIf(CANCensus.Hickory = Nothing, DBNull.Value, CANCensus.Hickory))
            ' PineLogs and SpruceLogs sit inside the timber run. Their placeholders must stay
            ' between Hickory and Spars.
            .AddWithValue("@PineLogs", IIf(CANCensus.PineLogs = Nothing, DBNull.Value, CANCensus.PineLogs))
            .AddWithValue("@SpruceLogs", IIf(CANCensus.SpruceLogs = Nothing, DBNull.Value, CANCensus.SpruceLogs))
            .AddWithValue("@Spars", IIf(CANCensus.Spars = Nothing, DBNull.Value, CANCensus.Spars))
            .AddWithValue("@Staves", IIf(CANCensus.Staves = Nothing, DBNull.Value, CANCensus.Staves))
            .AddWithValue("@LathWood", IIf(CANCensus.LathWood = Nothing, DBNull.Value, CANCensus.LathWood))
            .AddWithValue("@TanBark", IIf(CANCensus.TanBark = Nothing, DBNull.Value, CANCensus.TanBark))
            ' Finewood ends this run. OtherTimber belongs with timber by name, but it is bound
            ' much later, after the quarry fields.
            .AddWithValue("@Finewood", IIf(CANCensus.Finewood = Nothing, DBNull.Value, CANCensus.Finewood))

            ' The steam, sail and barge groups each bind a Shares value and then an Own value. The
            ' two are tested apart, so SteamShares 4 with SteamOwn 0 binds as 4 and null.
            .AddWithValue("@SteamShares", IIf(CANCensus.SteamShares = Nothing, DBNull.Value, CANCensus.SteamShares))
            .AddWithValue("@SteamOwn", IIf(CANCensus.SteamOwn = Nothing, DBNull.Value, CANCensus.SteamOwn))

            .AddWithValue("@SailShares", IIf(CANCensus.SailShares = Nothing, DBNull.Value, CANCensus.SailShares))
            .AddWithValue("@SailOwn", IIf(CANCensus.SailOwn = Nothing, DBNull.Value, CANCensus.SailOwn))

            .AddWithValue("@BargeShares", IIf(CANCensus.BargeShares = Nothing, DBNull.Value, CANCensus.BargeShares))
            ' BargeOwn ends the three shares-and-own pairs. The fishing vessel and boat pairs that
            ' follow use amount-then-men order instead.
            .AddWithValue("@BargeOwn", IIf(CANCensus.BargeOwn = Nothing, DBNull.Value, CANCensus.BargeOwn))

            ' Each fishing pair binds the amount first and the number of men second. FishVesselAmt
            ' 2 with FishVesselMen 0 binds as 2 and null.
            .AddWithValue("@FishVesselAmt", IIf(CANCensus.FishVesselAmt = Nothing, DBNull.Value, CANCensus.FishVesselAmt))
            .AddWithValue("@FishVesselMen", IIf(CANCensus.FishVesselMen = Nothing, DBNull.Value, CANCensus.FishVesselMen))

            .AddWithValue("@FishBoatsAmt", IIf(CANCensus.FishBoatsAmt = Nothing, DBNull.Value, CANCensus.FishBoatsAmt))
            .AddWithValue("@FishBoatsMen", IIf(CANCensus.FishBoatsMen = Nothing, DBNull.Value, CANCensus.FishBoatsMen))

            ' Shoremen, Nets and Weir are single values between the boat pairs and the catch list,
            ' each with the null rule.
            .AddWithValue("@Shoremen", IIf(CANCensus.Shoremen = Nothing, DBNull.Value, CANCensus.Shoremen))
            .AddWithValue("@Nets", IIf(CANCensus.Nets = Nothing, DBNull.Value, CANCensus.Nets))
            .AddWithValue("@Weir", IIf(CANCensus.Weir = Nothing, DBNull.Value, CANCensus.Weir))

            ' Fourteen catch fields run from Cod to OtherFish. Each one binds as null at 0, so a
            ' reported catch of zero is stored the same as no entry.
            .AddWithValue("@Cod", IIf(CANCensus.Cod = Nothing, DBNull.Value, CANCensus.Cod))
            .AddWithValue("@Haddock", IIf(CANCensus.Haddock = Nothing, DBNull.Value, CANCensus.Haddock))
            .AddWithValue("@Sounds", IIf(CANCensus.Sounds = Nothing, DBNull.Value, CANCensus.Sounds))
            .AddWithValue("@Herrings", IIf(CANCensus.Herrings = Nothing, DBNull.Value, CANCensus.Herrings))
            .AddWithValue("@GasPareaux", IIf(CANCensus.GasPareaux = Nothing, DBNull.Value, CANCensus.GasPareaux))
            .AddWithValue("@Mackerel", IIf(CANCensus.Mackerel = Nothing, DBNull.Value, CANCensus.Mackerel))
            .AddWithValue("@Sardines", IIf(CANCensus.Sardines = Nothing, DBNull.Value, CANCensus.Sardines))
            .AddWithValue("@Halibut", IIf(CANCensus.Halibut = Nothing, DBNull.Value, CANCensus.Halibut))
            .AddWithValue("@Salmon", IIf(CANCensus.Salmon = Nothing, DBNull.Value, CANCensus.Salmon))
            .AddWithValue("@Shad", IIf(CANCensus.Shad = Nothing, DBNull.Value, CANCensus.Shad))
            .AddWithValue("@Eels", IIf(CANCensus.Eels = Nothing, DBNull.Value, CANCensus.Eels))
            .AddWithValue("@WhiteFish", IIf(CANCensus.WhiteFish = Nothing, DBNull.Value, CANCensus.WhiteFish))
            .AddWithValue("@Trout", IIf(CANCensus.Trout = Nothing, DBNull.Value, CANCensus.Trout))
            ' OtherFish closes the catch list. The four by-product fields from Roes to
            ' OtherFishOil come next.
            .AddWithValue("@OtherFish", IIf(CANCensus.OtherFish = Nothing, DBNull.Value, CANCensus.OtherFish))

            .AddWithValue("@Roes", IIf(CANCensus.Roes = Nothing, DBNull.Value, CANCensus.Roes))
            .AddWithValue("@Oysters", IIf(CANCensus.Oysters = Nothing, DBNull.Value, CANCensus.Oysters))
            .AddWithValue("@CodLiverOil", IIf(CANCensus.CodLiverOil = Nothing, DBNull.Value, CANCensus.CodLiverOil))
            ' OtherFishOil is the last fishing field before the fifteen mineral fields.
            .AddWithValue("@OtherFishOil", IIf(CANCensus.OtherFishOil = Nothing, DBNull.Value, CANCensus.OtherFishOil))

            ' Fifteen mineral fields run from Gold to Salt. If a field has a fractional type, 0.0
            ' also equals Nothing and binds as null.
            .AddWithValue("@Gold", IIf(CANCensus.Gold = Nothing, DBNull.Value, CANCensus.Gold))
            .AddWithValue("@Silver", IIf(CANCensus.Silver = Nothing, DBNull.Value, CANCensus.Silver))
            .AddWithValue("@CopperOreTons", IIf(CANCensus.CopperOreTons = Nothing, DBNull.Value, CANCensus.CopperOreTons))
            .AddWithValue("@IronOreTons", IIf(CANCensus.IronOreTons = Nothing, DBNull.Value, CANCensus.IronOreTons))
            .AddWithValue("@Perites", IIf(CANCensus.Perites = Nothing, DBNull.Value, CANCensus.Perites))
            .AddWithValue("@ManganeseOre", IIf(CANCensus.ManganeseOre = Nothing, DBNull.Value, CANCensus.ManganeseOre))
            .AddWithValue("@LeadOre", IIf(CANCensus.LeadOre = Nothing, DBNull.Value, CANCensus.LeadOre))
            .AddWithValue("@Coal", IIf(CANCensus.Coal = Nothing, DBNull.Value, CANCensus.Coal))
            .AddWithValue("@Peat", IIf(CANCensus.Peat = Nothing, DBNull.Value, CANCensus.Peat))
            .AddWithValue("@Plumbago", IIf(CANCensus.Plumbago = Nothing, DBNull.Value, CANCensus.Plumbago))
            .AddWithValue("@Gypsum", IIf(CANCensus.Gypsum = Nothing, DBNull.Value, CANCensus.Gypsum))
            .AddWithValue("@Phosphate", IIf(CANCensus.Phosphate = Nothing, DBNull.Value, CANCensus.Phosphate))
            .AddWithValue("@Mica", IIf(CANCensus.Mica = Nothing, DBNull.Value, CANCensus.Mica))
            .AddWithValue("@CrudePetroleum", IIf(CANCensus.CrudePetroleum = Nothing, DBNull.Value, CANCensus.CrudePetroleum))
            ' Salt ends the mineral run. The quarry fields and OtherTimber make up the last
            ' null-rule group.
            .AddWithValue("@Salt", IIf(CANCensus.Salt = Nothing, DBNull.Value, CANCensus.Salt))

            ' GrainedMarble, BuildingStore, RoofingSlate and Other bind in this order, each as
            ' null when equal to its type's default.
            .AddWithValue("@GrainedMarble", IIf(CANCensus.GrainedMarble = Nothing, DBNull.Value, CANCensus.GrainedMarble))
            .AddWithValue("@BuildingStore", IIf(CANCensus.BuildingStore = Nothing, DBNull.Value, CANCensus.BuildingStore))
            .AddWithValue("@RoofingSlate", IIf(CANCensus.RoofingSlate = Nothing, DBNull.Value, CANCensus.RoofingSlate))
            .AddWithValue("@Other", IIf(CANCensus.Other = Nothing, DBNull.Value, CANCensus.Other))
            ' OtherTimber is placed here, after Other, not in the timber block at PineWhite. Its
            ' placeholder in the command text must sit in this same position.
            .AddWithValue("@OtherTimber", IIf(CANCensus.OtherTimber = Nothing, DBNull.Value, CANCensus.OtherTimber))

            ' The audit fields are passed as they stand, with no empty check, so the caller must
            ' fill them before this runs.
            .AddWithValue("@UpdateDate", CANCensus.UpdateDate)
            ' UpdatedBy and Company are bound as given. Unlike the fields above, an empty value
            ' here is not turned into DBNull.
            .AddWithValue("@UpdatedBy", CANCensus.UpdatedBy)
            ' Counting from PersonID, Company is the 126th parameter and ID the 127th. The command
            ' text needs exactly that many placeholders in this order for the bindings to line up.
            .AddWithValue("@Company", CANCensus.Company)
            ' ID is added last, so it must match the last placeholder in the command text. Moving
            ' it earlier would shift every later binding by one.
            .AddWithValue(MCommon.FieldNameToParamName("ID"), CANCensus.ID)
        End With
    End Sub

End Class
