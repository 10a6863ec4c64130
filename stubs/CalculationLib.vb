' Stand-in for CalculationLib, the library of the real-time PCR analysis program that loads the
' plug-in. The host program is not rebuilt: this file holds only the types and members that
' Calculator.vb uses, so that the plug-in builds and can be called as the host calls it.
Namespace CalculationLib

    Public Interface ICalculator
        Function Calculate(context As CalculationContext) As ResultContext
    End Interface

    Public Enum E_RunStatus
        OK
        Failure
    End Enum

    Public Enum E_Sex
        NotDetermined
    End Enum

    ''' <summary>
    ''' None is the zero member: a result inside the linear range has no prefix.
    ''' </summary>
    Public Enum E_DigitalResultPrefix
        None
        Less
        More
    End Enum

    Public Class CalculationContext
        Public SerieValues As New Dictionary(Of String, Double)()
        Public ConstantValues As New Dictionary(Of String, Double)()
        Public SourceMeasuredValues As New MeasuredValues()
        Public ProcessedMeasuredValues As New MeasuredValues()
        Public FilteredMeasuredValues As New MeasuredValues()
    End Class

    Public Class MeasuredValues
        Public ReagentValues As New Dictionary(Of String, List(Of MeasureContext))()
        Public Samples As New List(Of MeasureContext)()
    End Class

    Public Class MeasureContext
        Public Age As Double
        Public Sex As E_Sex
        Public Biomaterial As String
        Public Points As New Dictionary(Of String, PointContext)()
    End Class

    Public Class PointContext
        Public Channels As New Dictionary(Of String, ChannelContext)()
    End Class

    ''' <summary>
    ''' Values("Ct") is a Double; Values("FluorescenceValues") is a Double array.
    ''' </summary>
    Public Class ChannelContext
        Public Values As New Dictionary(Of String, Object)()
    End Class

    Public Class ResultContext
        Public RunStatus As E_RunStatus
        Public ErrorMessage1 As String
        Public ErrorMessage2 As String
        Public ReagentResults As New Dictionary(Of String, List(Of EndResult))()
        Public SamplesResults As New List(Of EndResult)()
        Public AdditionalResults As New Dictionary(Of String, Object)()
        Public Graphs As New Dictionary(Of String, GraphContext)()
    End Class

    Public Class EndResult
        Public TestResults As New Dictionary(Of String, DigitalTestResult)()
        Public AdditionalResults As New Dictionary(Of String, Object)()
    End Class

    ''' <summary>
    ''' A new result has Result 0, no prefix, IsError False and no messages.
    ''' </summary>
    Public Class DigitalTestResult
        Public Result As Double
        Public Prefix As E_DigitalResultPrefix
        Public IsError As Boolean
        Public ErrorMessage1 As String
        Public ErrorMessage2 As String
    End Class

    Public Class GraphContext
        Public Components As New Dictionary(Of String, Object)()
    End Class

    Namespace GraphComponents

        Public Class GraphPoint
            Public X As Double
            Public Y As Double
        End Class

        Public Class GraphPoints
            Public Points As New List(Of GraphPoint)()
        End Class

        ''' <summary>
        ''' The line Y = K * X + B.
        ''' </summary>
        Public Class GraphLine
            Public K As Double
            Public B As Double
        End Class

    End Namespace

End Namespace
