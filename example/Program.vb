' Example host: does the part of the real-time PCR analysis program that loads the plug-in, and
' no more. It reads a run file, fills a CalculationContext, calls the plug-in through
' CalculationLib.ICalculator and prints the ResultContext that it returns.
'
' Run file: one item a line, words split on blanks, "#" starts a comment line.
'   serie NAME VALUE          a serie value (KstGM01pValue, KstGM1pValue, KstGM5pValue)
'   const NAME VALUE          a constant (LinRangeMin, LinRangeMax, CorrelationCoeffMin, ...)
'   sample GREEN YELLOW       a sample's Ct values
'   REAGENT GREEN YELLOW      a reagent replicate's Ct values (KstGM_01p1, OKO, Kminus, ...)
' Numbers use the invariant culture; Infinity is a Ct that the instrument did not find.
Module Program

    Function Main(args As String()) As Integer
        If args.Length <> 1 Then
            Console.Error.WriteLine("usage: dotnet run --project example -- RUNFILE")
            Return 2
        End If
        CultureInfo.CurrentCulture = CultureInfo.InvariantCulture

        Dim context As New CalculationLib.CalculationContext()
        For Each text As String In File.ReadAllLines(args(0))
            Dim words As String() = text.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If words.Length = 0 OrElse words(0).StartsWith("#") Then
                Continue For
            End If
            If words(0) = "serie" Then
                context.SerieValues(words(1)) = Double.Parse(words(2))
            ElseIf words(0) = "const" Then
                context.ConstantValues(words(1)) = Double.Parse(words(2))
            Else
                Dim measure As CalculationLib.MeasureContext = NewMeasure(Double.Parse(words(1)), Double.Parse(words(2)))
                ' The same measures serve as source, processed and filtered values.
                For Each values As CalculationLib.MeasuredValues In {context.SourceMeasuredValues, context.ProcessedMeasuredValues, context.FilteredMeasuredValues}
                    If words(0) = "sample" Then
                        values.Samples.Add(measure)
                    Else
                        If Not values.ReagentValues.ContainsKey(words(0)) Then
                            values.ReagentValues.Add(words(0), New List(Of CalculationLib.MeasureContext)())
                        End If
                        values.ReagentValues(words(0)).Add(measure)
                    End If
                Next
            End If
        Next

        Dim plugin As CalculationLib.ICalculator = New Calculator.Calculator()
        Dim result As CalculationLib.ResultContext = plugin.Calculate(context)

        Console.WriteLine("Run status: {0}", result.RunStatus)
        Console.WriteLine("Message 1: {0}", result.ErrorMessage1)
        Console.WriteLine("Message 2: {0}", result.ErrorMessage2)
        Console.WriteLine("CorrelationCoeff: {0}", result.AdditionalResults("CorrelationCoeff"))
        Dim graph As CalculationLib.GraphContext = result.Graphs("CalibrationLine")
        Dim line As CalculationLib.GraphComponents.GraphLine = graph.Components("CalibrationLine")
        Console.WriteLine("Calibration line: K = {0}, B = {1}", line.K, line.B)
        Dim points As CalculationLib.GraphComponents.GraphPoints = graph.Components("CalibrationPoints")
        For Each point As CalculationLib.GraphComponents.GraphPoint In points.Points
            Console.WriteLine("Calibration point: X = {0}, Y = {1}", point.X, point.Y)
        Next
        For Each reagent As KeyValuePair(Of String, List(Of CalculationLib.EndResult)) In result.ReagentResults
            For Each endResult As CalculationLib.EndResult In reagent.Value
                Console.WriteLine("{0}: {1}", reagent.Key, Describe(endResult))
            Next
        Next
        For i = 0 To result.SamplesResults.Count - 1
            Console.WriteLine("Sample {0}: {1}", i + 1, Describe(result.SamplesResults(i)))
        Next
        Return 0
    End Function

    Function NewMeasure(green As Double, yellow As Double) As CalculationLib.MeasureContext
        Dim point As New CalculationLib.PointContext()
        point.Channels.Add("Green", New CalculationLib.ChannelContext())
        point.Channels("Green").Values.Add("Ct", green)
        point.Channels.Add("Yellow", New CalculationLib.ChannelContext())
        point.Channels("Yellow").Values.Add("Ct", yellow)
        Dim measure As New CalculationLib.MeasureContext()
        measure.Points.Add("FRT", point)
        Return measure
    End Function

    Function Describe(endResult As CalculationLib.EndResult) As String
        Dim text As String = ""
        If endResult.TestResults.ContainsKey("GMI") Then
            Dim gmi As CalculationLib.DigitalTestResult = endResult.TestResults("GMI")
            text = String.Format("GMI {0} {1}, error {2}, ""{3}"" / ""{4}""; ", gmi.Prefix, gmi.Result, gmi.IsError, gmi.ErrorMessage1, gmi.ErrorMessage2)
        End If
        Return text & String.Format("Ct35S {0}, CtVK {1}", endResult.AdditionalResults("Ct35S"), endResult.AdditionalResults("CtVK"))
    End Function

End Module
