Imports App.Shared

''' <summary>
''' AppGlobals keeps the device model and its range as shared state, so each test sets the model
''' itself before every check instead of relying on what an earlier test left behind.
''' </summary>
Public Class DeviceRulesTests

    <Fact>
    Public Sub TheDeviceModelsFirstCharacterPicksTheScaleRange()
        AppGlobals.SetDeviceModel("2AB")
        ' Limits lists the six range fields in a fixed order, so one assertion compares a whole
        ' range.
        Assert.Equal({1.0F, 9.0F, 10.0F, 99.0F, 100.0F, 1500.0F}, Limits(AppGlobals.Range))
        AppGlobals.SetDeviceModel("1AB")
        Assert.Equal(999.0F, AppGlobals.Range.MaxLimit)
        AppGlobals.SetDeviceModel("3AB")
        Assert.Equal({0.1F, 0.9F, 1.0F, 9.9F, 10.0F, 99.9F}, Limits(AppGlobals.Range))

        ' An empty model yields the same 99.9 maximum as a model starting with "3".
        AppGlobals.SetDeviceModel("")
        Assert.Equal(99.9F, AppGlobals.Range.MaxLimit)

        AppGlobals.SetDeviceModel("9AB")
        ' A first character with no range of its own leaves all six limits at zero.
        Assert.Equal({0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F}, Limits(AppGlobals.Range))
    End Sub

    <Fact>
    Public Sub TheDeviceModelsFirstCharacterPicksTheCurrentBorders()
        Dim maximum As Integer = -1
        Dim minimum As Single = -1

        AppGlobals.DeviceModel = ""
        ' With no model, TryGetCurrentBorders returns False and leaves both ByRef arguments at
        ' their -1 starting values.
        Assert.False(RuntimeSettings.TryGetCurrentBorders(maximum, minimum))
        Assert.Equal(-1, maximum)
        Assert.Equal(-1.0F, minimum)

        AppGlobals.DeviceModel = "2AB"
        Assert.True(RuntimeSettings.TryGetCurrentBorders(maximum, minimum))
        Assert.Equal(1500, maximum)
        Assert.Equal(1.0F, minimum)

        AppGlobals.DeviceModel = "3AB"
        Assert.True(RuntimeSettings.TryGetCurrentBorders(maximum, minimum))
        Assert.Equal(100, maximum)
        Assert.Equal(0.1F, minimum)
    End Sub

    <Fact>
    Public Sub NumberChecksRejectNegativesTextAndZeroWhenItIsNotAllowed()
        ' Both parsers only report pass or fail, and the second argument decides whether zero
        ' passes.
        Assert.True(SystemHelpers.TryParseInt("0", True))
        Assert.False(SystemHelpers.TryParseInt("0", False))
        Assert.False(SystemHelpers.TryParseInt("-3", True))
        Assert.False(SystemHelpers.TryParseInt("3.5", True))

        Assert.True(SystemHelpers.TryParseSingle("0", True))
        Assert.False(SystemHelpers.TryParseSingle("0", False))
        Assert.False(SystemHelpers.TryParseSingle("-0.5", True))
        Assert.False(SystemHelpers.TryParseSingle("abc", True))
    End Sub

    Private Shared Function Limits(ByVal range As AppGlobals.ScaleRange) As Single()
        Return {range.Minimum, range.LowLimit, range.MidLimit, range.HighLimit, range.UpperLimit, range.MaxLimit}
    End Function

End Class
