' Stand-in for the NumericalMethods library: a least-squares straight line through the points
' added, with Pearson's correlation coefficient.
Namespace NumericalMethods.Approximation

    Public Class LinearRegression
        Private ReadOnly xs As New List(Of Double)()
        Private ReadOnly ys As New List(Of Double)()

        Public Sub Add(x As Double, y As Double)
            xs.Add(x)
            ys.Add(y)
        End Sub

        ''' <summary>
        ''' Sum of (x - mean x) * (y - first y). Since the x deviations sum to zero, this equals
        ''' the usual co-deviation, and it is exactly 0 when every y is the same.
        ''' </summary>
        Private ReadOnly Property Sxy As Double
            Get
                Dim meanX As Double = xs.Average()
                Dim sum As Double = 0
                For i = 0 To xs.Count - 1
                    sum += (xs(i) - meanX) * (ys(i) - ys(0))
                Next
                Return sum
            End Get
        End Property

        Private Shared Function SquaredDeviations(values As List(Of Double)) As Double
            Dim mean As Double = values.Average()
            Return values.Sum(Function(v) (v - mean) * (v - mean))
        End Function

        Public ReadOnly Property Slope As Double
            Get
                Return Sxy / SquaredDeviations(xs)
            End Get
        End Property

        Public ReadOnly Property Intercept As Double
            Get
                Return ys.Average() - Slope * xs.Average()
            End Get
        End Property

        Public ReadOnly Property CorrelationCoefficient As Double
            Get
                Return Sxy / Math.Sqrt(SquaredDeviations(xs) * SquaredDeviations(ys))
            End Get
        End Property
    End Class

End Namespace
