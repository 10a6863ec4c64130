''' <summary>
''' Every test builds a CalculationContext and calls the plug-in through ICalculator, as the host
''' does. The run starts as one that passes; a test changes the measures or constants it needs.
''' The calibrators lie near the line K = -3.495, B = 7.016 with |r| = 0.998.
''' </summary>
Public Class CalculateTests
    ''' <summary>
    ''' Positive infinity stands for a Ct that was not found; the plug-in is expected to treat it as
    ''' no amplification, so OKO and Kminus below pass with it.
    ''' </summary>
    Private Const NoCt As Double = Double.PositiveInfinity
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from the passing run set up
    ''' in the constructor and may change it freely.
    ''' </summary>
    Private ReadOnly context As New CalculationContext()

    Public Sub New()
        ' The calibrators' serie values 0.1, 1 and 5 become the calibration X values through
        ' log10: -1, 0 and about 0.699.
        context.SerieValues("KstGM01pValue") = 0.1
        context.SerieValues("KstGM1pValue") = 1
        context.SerieValues("KstGM5pValue") = 5
        context.ConstantValues("LinRangeMin") = 0.1
        context.ConstantValues("LinRangeMax") = 5
        context.ConstantValues("CorrelationCoeffMin") = 0.98
        context.ConstantValues("CtMax") = 35
        context.ConstantValues("GmoKplusMin") = 0.5
        context.ConstantValues("GmoKplusMax") = 1.5
        ' The Yellow Ct of 25 is subtracted from Green on each calibrator, so these give
        ' calibration Y values 10.6, 6.8 and 4.7.
        SetMeasure("KstGM_01p1", 35.6, 25)
        SetMeasure("KstGM_1p1", 31.8, 25)
        SetMeasure("KstGM_5p1", 29.7, 25)
        SetMeasure("OKO", NoCt, 25.3)
        SetMeasure("Kminus", NoCt, NoCt)
        ' With these values the passing run has no control errors; ControlsFailOnTheirRules and
        ' ControlBranches each change one channel to break a rule.
        SetMeasure("Kplus", 32, 25)
    End Sub

    ''' <summary>
    ''' Puts one measure under a reagent name, or under the samples for "sample", in the source,
    ''' processed and filtered values alike. A reagent's earlier measure is replaced.
    ''' </summary>
    Private Sub SetMeasure(name As String, green As Double, yellow As Double)
        ' The same measure object goes into all three value sets, so a change to it would show in
        ' each.
        Dim measure As New MeasureContext()
        measure.Points("FRT") = New PointContext()
        For Each channel In {("Green", green), ("Yellow", yellow)}
            measure.Points("FRT").Channels(channel.Item1) = New ChannelContext()
            measure.Points("FRT").Channels(channel.Item1).Values("Ct") = channel.Item2
        Next
        For Each values In {context.SourceMeasuredValues, context.ProcessedMeasuredValues, context.FilteredMeasuredValues}
            If name = "sample" Then
                ' Samples are appended, so each call adds one sample and the result order follows
                ' call order.
                values.Samples.Add(measure)
            Else
                ' A new one-item list replaces any earlier list under the name, so a reagent
                ' always has exactly one replicate here.
                values.ReagentValues(name) = New List(Of MeasureContext) From {measure}
            End If
        Next
    End Sub

    Private Function Calculate() As ResultContext
        ' A fresh plug-in per call, so no state carries from one calculation to the next.
        Dim plugin As ICalculator = New Global.Calculator.Calculator()
        Return plugin.Calculate(context)
    End Function

    Private Shared Function Gmi(result As EndResult) As DigitalTestResult
        Return result.TestResults("GMI")
    End Function

    Private Shared Function CalibrationPoints(result As ResultContext) As List(Of GraphComponents.GraphPoint)
        Return CType(result.Graphs("CalibrationLine").Components("CalibrationPoints"), GraphComponents.GraphPoints).Points
    End Function

    Private Shared Function CalibrationLine(result As ResultContext) As GraphComponents.GraphLine
        Return result.Graphs("CalibrationLine").Components("CalibrationLine")
    End Function

    <Fact>
    Public Sub PassingRunReportsEveryResult()
        SetMeasure("sample", 33, 25)
        SetMeasure("sample", 31, 25)

        Dim result = Calculate()

        Assert.Equal(E_RunStatus.OK, result.RunStatus)
        Assert.Null(result.ErrorMessage1)
        Assert.Null(result.ErrorMessage2)
        Assert.Equal({"KstGM_01p1", "KstGM_1p1", "KstGM_5p1", "OKO", "Kminus", "Kplus"}, result.ReagentResults.Keys)
        For Each control In {"OKO", "Kminus", "Kplus"}
            Assert.False(Gmi(result.ReagentResults(control)(0)).IsError, control)
        Next
        Assert.Equal(2, result.SamplesResults.Count)
        Assert.All(result.SamplesResults, Sub(sample) Assert.False(Double.IsNaN(Gmi(sample).Result)))
        ' The comparison is exact, so the stored coefficient must already be rounded to three
        ' places.
        Assert.Equal(0.998, result.AdditionalResults("CorrelationCoeff"))
        Assert.Equal(3, CalibrationPoints(result).Count)
        Assert.NotEqual(0.0, CalibrationLine(result).K)
    End Sub

    <Fact>
    Public Sub ReagentWithoutMeasureListIsSkipped()
        For Each values In {context.SourceMeasuredValues, context.ProcessedMeasuredValues, context.FilteredMeasuredValues}
            ' The key stays with a Nothing list; the plug-in must skip it rather than fail, and
            ' the other controls must still be judged.
            values.ReagentValues("Kminus") = Nothing
        Next

        Dim result = Calculate()

        Assert.Equal(E_RunStatus.OK, result.RunStatus)
        Assert.False(result.ReagentResults.ContainsKey("Kminus"))
        Assert.False(Gmi(result.ReagentResults("Kplus")(0)).IsError)
    End Sub

    <Fact>
    Public Sub RunWithoutAnyCtFailsWithNoSourceData()
        For Each reagent In {"KstGM_01p1", "KstGM_1p1", "KstGM_5p1", "OKO", "Kplus"}
            ' Kminus already has no Ct in either channel, so after this no measure in the run has
            ' any Ct.
            SetMeasure(reagent, NoCt, NoCt)
        Next
        SetMeasure("sample", NoCt, NoCt)

        Dim result = Calculate()

        Assert.Equal(E_RunStatus.Failure, result.RunStatus)
        Assert.Equal("Сбой расчёта, нет исходных данных", result.ErrorMessage1)
        Assert.Equal("Failure, there is no source data", result.ErrorMessage2)
        Assert.Empty(result.ReagentResults)
        Assert.Empty(result.SamplesResults)
        ' Even on this early failure the coefficient entry exists, as 0.
        Assert.Equal(0.0, result.AdditionalResults("CorrelationCoeff"))
    End Sub

    <Fact>
    Public Sub CalibratorsGiveGraphPointsLineAndRoundedCorrelation()
        Dim result = Calculate()

        Dim points = CalibrationPoints(result)
        ' Each point is (log10 serie value, Green Ct minus Yellow Ct); for example, 35.6 - 25 =
        ' 10.6 at log10(0.1) = -1.
        Dim expected = {(-1.0, 10.6), (0.0, 6.8), (Math.Log10(5), 4.7)}
        Assert.Equal(expected.Length, points.Count)
        For i = 0 To expected.Length - 1
            Assert.Equal(expected(i).Item1, points(i).X, 9)
            Assert.Equal(expected(i).Item2, points(i).Y, 9)
        Next
        Assert.Equal(-3.495213, CalibrationLine(result).K, 6)
        Assert.Equal(7.015945, CalibrationLine(result).B, 6)
        Assert.Equal(0.998, result.AdditionalResults("CorrelationCoeff"))
    End Sub

    <Fact>
    Public Sub CalibratorWithoutCtFailsRunButKeepsPoints()
        ' Only one calibrator loses its Green Ct, yet three points are still expected while the
        ' line stays at K = 0.
        SetMeasure("KstGM_1p1", NoCt, 25)
        SetMeasure("sample", 33, 25)

        Dim result = Calculate()

        Assert.Equal(E_RunStatus.Failure, result.RunStatus)
        Assert.Equal("Calibrators failure", result.ErrorMessage2)
        Assert.True(Double.IsNaN(Gmi(result.SamplesResults(0)).Result))
        Assert.Equal(3, CalibrationPoints(result).Count)
        Assert.Equal(0.0, CalibrationLine(result).K)
    End Sub

    <Fact>
    Public Sub ZeroSlopeFailsRun()
        For Each calibrator In {"KstGM_01p1", "KstGM_1p1", "KstGM_5p1"}
            ' Every calibrator now gives ΔCt 7, so the regression's co-deviation is exactly 0 and
            ' the slope is 0; the test accepts the failure text in either message slot.
            SetMeasure(calibrator, 32, 25)
        Next
        SetMeasure("sample", 33, 25)

        Dim result = Calculate()

        Assert.Equal(E_RunStatus.Failure, result.RunStatus)
        Assert.Contains("Calibrators failure", {result.ErrorMessage1, result.ErrorMessage2})
        Assert.True(Double.IsNaN(Gmi(result.SamplesResults(0)).Result))
    End Sub

    <Fact>
    Public Sub CorrelationUnderMinimumFailsRun()
        ' The rounded coefficient 0.998 is now below the minimum.
        context.ConstantValues("CorrelationCoeffMin") = 0.999
        SetMeasure("sample", 33, 25)

        Dim result = Calculate()

        Assert.Equal(E_RunStatus.Failure, result.RunStatus)
        Assert.Equal("Failure: R^2", result.ErrorMessage1)
        Assert.True(Double.IsNaN(Gmi(result.SamplesResults(0)).Result))
    End Sub

    <Fact>
    Public Sub ControlsFailOnTheirRules()
        SetMeasure("OKO", 30, 25)
        ' Kminus fails with a Green Ct of 30 even though Yellow is absent.
        SetMeasure("Kminus", 30, NoCt)
        SetMeasure("Kplus", 35, 25)

        Dim result = Calculate()

        Dim failures = {("OKO", "OKO failure", "Сбой ОКО"), ("Kminus", "K- failure", "Сбой К-"), ("Kplus", "K+ failure", "Сбой К+")}
        For Each failure In failures
            Dim control = Gmi(result.ReagentResults(failure.Item1)(0))
            Assert.True(control.IsError, failure.Item1)
            Assert.Equal(failure.Item2, control.ErrorMessage1)
            Assert.Equal(failure.Item3, control.ErrorMessage2)
        Next
    End Sub

    <Theory>
    <InlineData("Kminus", NoCt, 30.0)>
    <InlineData("Kplus", 31.0, 25.0)>
    Public Sub ControlBranches(control As String, green As Double, yellow As Double)
        SetMeasure(control, green, yellow)

        Assert.True(Gmi(Calculate().ReagentResults(control)(0)).IsError)
    End Sub

    <Fact>
    Public Sub SampleGmiFromCalibrationLine()
        SetMeasure("sample", 33, 25)

        Dim sample = Calculate().SamplesResults(0)

        ' ΔCt 33 - 25 = 8 gives x = (8 - 7.015945) / -3.495213 ≈ -0.2816, and 10^x ≈ 0.523, which
        ' is expected rounded to 0.52.
        Assert.Equal(0.52, Gmi(sample).Result)
        Assert.Equal(E_DigitalResultPrefix.None, Gmi(sample).Prefix)
        Assert.False(Gmi(sample).IsError)
        ' The raw channel Cts are reported unchanged beside the GMI result.
        Assert.Equal(33.0, sample.AdditionalResults("Ct35S"))
        Assert.Equal(25.0, sample.AdditionalResults("CtVK"))
    End Sub

    <Theory>
    <InlineData(NoCt, 36.0, "No Amp")>
    <InlineData(40.0, 25.0, "GMO Ct NA")>
    <InlineData(30.0, 36.0, "Ref Ct NA")>
    Public Sub SampleWithoutUsableCtGetsErrorText(green As Double, yellow As Double, message As String)
        SetMeasure("sample", green, yellow)

        Dim gmiResult = Gmi(Calculate().SamplesResults(0))

        Assert.True(gmiResult.IsError)
        Assert.Equal(message, gmiResult.ErrorMessage1)
        Assert.Equal(message, gmiResult.ErrorMessage2)
    End Sub

    <Theory>
    <InlineData(36.0, 0.1, E_DigitalResultPrefix.Less)>
    <InlineData(28.0, 5.0, E_DigitalResultPrefix.More)>
    Public Sub SampleGmiIsClampedToLinearRange(green As Double, clamped As Double, prefix As E_DigitalResultPrefix)
        SetMeasure("sample", green, 25)

        Dim gmiResult = Gmi(Calculate().SamplesResults(0))

        Assert.Equal(clamped, gmiResult.Result)
        Assert.Equal(prefix, gmiResult.Prefix)
    End Sub
End Class
