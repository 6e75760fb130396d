' Adds one parameter to the shared data-access command for each field of a census detail record,
' ahead of an add or an update. The caller passes the action type and the record, and the method
' appends values to gclsDAFenvalix.mcomCommand.Parameters in a fixed order. It does not clear that
' collection first. The command text that later runs must therefore expect exactly this sequence
' of parameters, with ID at the position that matches the action.
Imports System.Data.OleDb
Imports clsDA = MCommon.gclsDAFenvalix
Imports MCommon

Partial Public Class CBLCensus

    ''' <summary>
    ''' Only atAdd and atUpdate decide where ID goes. Any other action type still adds every field
    ''' parameter but no ID at all. Each call adds parameters again, so calling it twice on the same
    ''' command without clearing leaves duplicates in the collection.
    ''' </summary>
    Public Sub USCensusDetailParametersFill_E2(ByVal Actiontype As enmActionTypes, ByVal USCensus As USCensusDetails_E)
        '19Nov2021
        With gclsDAFenvalix.mcomCommand.Parameters

            ' On an add, ID is added before all the other fields. An update adds it last instead,
            ' so the position of ID in the collection depends on the action.
            If Actiontype = enmActionTypes.atAdd Then
                .AddWithValue(FieldNameToParamName("ID"), USCensus.ID)
            End If
            ' In Visual Basic, comparing a value with Nothing tests it against the type's default:
            ' zero for numbers and an empty or null string for text. For this group of ID-style
            ' fields, that default is sent as 0 rather than as a database null. For example, a
            ' PersonID of 0 is sent as 0.
            .AddWithValue("@PersonID", IIf(USCensus.PersonID = Nothing, 0, USCensus.PersonID))
            .AddWithValue("@DocumentID", IIf(USCensus.DocumentID = Nothing, 0, USCensus.DocumentID))
            .AddWithValue("@BusinesslinkedID", IIf(USCensus.BusinessLinkedID = Nothing, 0, USCensus.BusinessLinkedID))
            ' For the remaining descriptive and count fields, the default maps to DBNull.Value, so
            ' the column is stored as null. As a result, a true zero can't be told apart from a
            ' missing value. For example, a Page of 0 is saved as null, not as 0.
            .AddWithValue("@Page", IIf(USCensus.Page = Nothing, DBNull.Value, USCensus.Page))
            .AddWithValue("@Day", IIf(USCensus.Day = Nothing, DBNull.Value, USCensus.Day))
            ' MonthID follows the same rule as the other ID fields, sending 0 instead of null. Day
            ' and Year on either side become null instead.
            .AddWithValue("@MonthID", IIf(USCensus.MonthID = Nothing, 0, USCensus.MonthID))
            .AddWithValue("@Year", IIf(USCensus.Year = Nothing, DBNull.Value, USCensus.Year))
            .AddWithValue("@LineNo", IIf(USCensus.LineNo = Nothing, DBNull.Value, USCensus.LineNo))
            .AddWithValue("@SurnameID", IIf(USCensus.SurnameID = Nothing, 0, USCensus.SurnameID))
            .AddWithValue("@GivenID", IIf(USCensus.GivenID = Nothing, 0, USCensus.GivenID))
            .AddWithValue("@Remarks", IIf(USCensus.Remarks = Nothing, DBNull.Value, USCensus.Remarks))
            .AddWithValue("@BusinessID", IIf(USCensus.BusinessID = Nothing, 0, USCensus.BusinessID))
            ' From here on, each census column follows the null rule: zero or empty is stored as
            ' null. For example, a Capital of 0 and a Capital never filled in both reach the
            ' database as null.
            .AddWithValue("@Capital", IIf(USCensus.Capital = Nothing, DBNull.Value, USCensus.Capital))
            .AddWithValue("@Employed", IIf(USCensus.Employed = Nothing, DBNull.Value, USCensus.Employed))
            .AddWithValue("@Male", IIf(USCensus.Male = Nothing, DBNull.Value, USCensus.Male))
            .AddWithValue("@Female", IIf(USCensus.Female = Nothing, DBNull.Value, USCensus.Female))
            .AddWithValue("@Children", IIf(USCensus.Children = Nothing, DBNull.Value, USCensus.Children))
            .AddWithValue("@MayNov", IIf(USCensus.MayNov = Nothing, DBNull.Value, USCensus.MayNov))
            .AddWithValue("@NovMay", IIf(USCensus.NovMay = Nothing, DBNull.Value, USCensus.NovMay))
            .AddWithValue("@Mechanic", IIf(USCensus.Mechanic = Nothing, DBNull.Value, USCensus.Mechanic))
            .AddWithValue("@SkilledLabor", IIf(USCensus.SkilledLabor = Nothing, DBNull.Value, USCensus.SkilledLabor))
            .AddWithValue("@Laborer", IIf(USCensus.Laborer = Nothing, DBNull.Value, USCensus.Laborer))
            ' IIf always evaluates both of its branches and returns Object. The value passed on is
            ' therefore boxed, and its runtime type is what AddWithValue uses to choose the
            ' parameter type.
            .AddWithValue("@TotalWages", IIf(USCensus.TotalWages = Nothing, DBNull.Value, USCensus.TotalWages))
            .AddWithValue("@FullTime", IIf(USCensus.FullTime = Nothing, DBNull.Value, USCensus.FullTime))
            .AddWithValue("@Time34", IIf(USCensus.Time34 = Nothing, DBNull.Value, USCensus.Time34))
            .AddWithValue("@Time12", IIf(USCensus.Time12 = Nothing, DBNull.Value, USCensus.Time12))
            .AddWithValue("@Time14", IIf(USCensus.Time14 = Nothing, DBNull.Value, USCensus.Time14))
            .AddWithValue("@Idle", IIf(USCensus.Idle = Nothing, DBNull.Value, USCensus.Idle))
            .AddWithValue("@ValueMaterial", IIf(USCensus.ValueMaterial = Nothing, DBNull.Value, USCensus.ValueMaterial))
            .AddWithValue("@ValueProduct", IIf(USCensus.ValueProduct = Nothing, DBNull.Value, USCensus.ValueProduct))
            .AddWithValue("@RiverStream", IIf(USCensus.RiverStream = Nothing, DBNull.Value, USCensus.RiverStream))
            .AddWithValue("@HeightFall", IIf(USCensus.HeightFall = Nothing, DBNull.Value, USCensus.HeightFall))
            .AddWithValue("@WheelsNo", IIf(USCensus.WheelsNo = Nothing, DBNull.Value, USCensus.WheelsNo))
            .AddWithValue("@Kind", IIf(USCensus.Kind = Nothing, DBNull.Value, USCensus.Kind))
            .AddWithValue("@Breadth", IIf(USCensus.Breadth = Nothing, DBNull.Value, USCensus.Breadth))
            .AddWithValue("@Revolutions", IIf(USCensus.Revolutions = Nothing, DBNull.Value, USCensus.Revolutions))
            .AddWithValue("@HorsePowerWater", IIf(USCensus.HorsePowerWater = Nothing, DBNull.Value, USCensus.HorsePowerWater))
            .AddWithValue("@BoilersNo", IIf(USCensus.BoilersNo = Nothing, DBNull.Value, USCensus.BoilersNo))
            .AddWithValue("@EnginesNo", IIf(USCensus.EnginesNo = Nothing, DBNull.Value, USCensus.EnginesNo))
            .AddWithValue("@HorsePowerSteam", IIf(USCensus.HorsePowerSteam = Nothing, DBNull.Value, USCensus.HorsePowerSteam))
            .AddWithValue("@SewingMach", IIf(USCensus.SewingMach = Nothing, DBNull.Value, USCensus.SewingMach))
            .AddWithValue("@PeggingMach", IIf(USCensus.PeggingMach = Nothing, DBNull.Value, USCensus.PeggingMach))
            .AddWithValue("@ScrewingMach", IIf(USCensus.ScrewingMach = Nothing, DBNull.Value, USCensus.ScrewingMach))
            .AddWithValue("@SidesSoleLeather", IIf(USCensus.SidesSoleLeather = Nothing, DBNull.Value, USCensus.SidesSoleLeather))
            .AddWithValue("@SidesUpperLeather", IIf(USCensus.SidesUpperLeather = Nothing, DBNull.Value, USCensus.SidesUpperLeather))
            .AddWithValue("@OtherLeather", IIf(USCensus.OtherLeather = Nothing, DBNull.Value, USCensus.OtherLeather))
            .AddWithValue("@ValueMachinesMat", IIf(USCensus.ValueMachinesMat = Nothing, DBNull.Value, USCensus.ValueMachinesMat))
            ' Totals such as this one are taken from the record as given. No sum is computed from
            ' the component fields here.
            .AddWithValue("@TotalValueMachinesMat", IIf(USCensus.TotalValueMachinesMat = Nothing, DBNull.Value, USCensus.TotalValueMachinesMat))
            .AddWithValue("@BootsPair", IIf(USCensus.BootsPair = Nothing, DBNull.Value, USCensus.BootsPair))
            .AddWithValue("@BootsValue", IIf(USCensus.BootsValue = Nothing, DBNull.Value, USCensus.BootsValue))
            .AddWithValue("@ShoesPair", IIf(USCensus.ShoesPair = Nothing, DBNull.Value, USCensus.ShoesPair))
            .AddWithValue("@ShoesValue", IIf(USCensus.ShoesValue = Nothing, DBNull.Value, USCensus.ShoesValue))
            .AddWithValue("@AllOtherProducts", IIf(USCensus.AllOtherProducts = Nothing, DBNull.Value, USCensus.AllOtherProducts))
            .AddWithValue("@TotalValueProducts", IIf(USCensus.TotalValueProducts = Nothing, DBNull.Value, USCensus.TotalValueProducts))
            .AddWithValue("@BarkHemlock", IIf(USCensus.BarkHemlock = Nothing, DBNull.Value, USCensus.BarkHemlock))
            .AddWithValue("@SourcesHemlock", IIf(USCensus.SourcesHemlock = Nothing, DBNull.Value, USCensus.SourcesHemlock))
            .AddWithValue("@BarkOak", IIf(USCensus.BarkOak = Nothing, DBNull.Value, USCensus.BarkOak))
            .AddWithValue("@SourcesOak", IIf(USCensus.SourcesOak = Nothing, DBNull.Value, USCensus.SourcesOak))
            .AddWithValue("@Hides", IIf(USCensus.Hides = Nothing, DBNull.Value, USCensus.Hides))
            .AddWithValue("@SkinsTanningMat", IIf(USCensus.SkinsTanningMat = Nothing, DBNull.Value, USCensus.SkinsTanningMat))
            .AddWithValue("@TotalValueTanningMat", IIf(USCensus.TotalValueTanningMat = Nothing, DBNull.Value, USCensus.TotalValueTanningMat))
            .AddWithValue("@SidesLeatherTanningProd", IIf(USCensus.SidesLeatherTanningProd = Nothing, DBNull.Value, USCensus.SidesLeatherTanningProd))
            .AddWithValue("@SkinsTanningProd", IIf(USCensus.SkinsTanningProd = Nothing, DBNull.Value, USCensus.SkinsTanningProd))
            .AddWithValue("@TotalValueTanningProd", IIf(USCensus.TotalValueTanningProd = Nothing, DBNull.Value, USCensus.TotalValueTanningProd))
            .AddWithValue("@SidesLeatherCurringMat", IIf(USCensus.SidesLeatherCurringMat = Nothing, DBNull.Value, USCensus.SidesLeatherCurringMat))
            .AddWithValue("@SkinsCurringMat", IIf(USCensus.SkinsCurringMat = Nothing, DBNull.Value, USCensus.SkinsCurringMat))
            .AddWithValue("@GallonsOil", IIf(USCensus.GallonsOil = Nothing, DBNull.Value, USCensus.GallonsOil))
            .AddWithValue("@TotalValueCurringMat", IIf(USCensus.TotalValueCurringMat = Nothing, DBNull.Value, USCensus.TotalValueCurringMat))
            .AddWithValue("@SidesLeatherCurringProd", IIf(USCensus.SidesLeatherCurringProd = Nothing, DBNull.Value, USCensus.SidesLeatherCurringProd))
            .AddWithValue("@SkinsCurringProd", IIf(USCensus.SkinsCurringProd = Nothing, DBNull.Value, USCensus.SkinsCurringProd))
            .AddWithValue("@TotalValueCurringProd", IIf(USCensus.TotalValueCurringProd = Nothing, DBNull.Value, USCensus.TotalValueCurringProd))
            ' UpdateDate and UpdatedBy are passed through without the Nothing test, so whatever
            ' the record holds is sent as it is. They are the only fields added without going
            ' through IIf.
            .AddWithValue("@UpdateDate", USCensus.UpdateDate)
            .AddWithValue("@UpdatedBy", USCensus.UpdatedBy)


            ' Company comes after the audit fields rather than with the other census columns. Its
            ' place in the order still has to match the command text, which the names alone don't
            ' guarantee.
            .AddWithValue("@Company", IIf(USCensus.Company = Nothing, DBNull.Value, USCensus.Company))

            ' On an update, ID is the final parameter, following Company. Moving any line above
            ' changes the position of every later parameter.
            If Actiontype = enmActionTypes.atUpdate Then
                ' The ID name comes from FieldNameToParamName, while the other parameter names are
                ' written out as literals.
                .AddWithValue(FieldNameToParamName("ID"), USCensus.ID)
            End If

        End With

    End Sub

End Class
