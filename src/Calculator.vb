Imports NumericalMethods.Approximation

''' <summary>
''' Calculate copies the host's nested dictionaries into three typed RunResultsData objects.
''' ExecuteCalculate fits a calibration line on the filtered copy and scores the controls and
''' samples, and Calculate then maps those typed results back into a ResultContext. The nested
''' classes below hold fields only. Their single-object fields, such as FRT, Yellow, Green, GMI and
''' Graphs, are created with New, so chains like FRT.Yellow.Ct need no null checks, while their
''' array fields start as Nothing. Calculator has no fields of its own, so nothing is kept between
''' calls.
''' </summary>
Public Class Calculator
    Implements CalculationLib.ICalculator

#Region "ICalculator implementation"
    ''' <summary>
    ''' Copies the host's dictionaries into the plug-in's typed classes, runs ExecuteCalculate, then
    ''' copies the results back into a ResultContext. Missing series, constant or Ct keys leave the
    ''' typed fields at their defaults: 0 for Double and Nothing for arrays.
    ''' </summary>
    Public Function Calculate(context As CalculationLib.CalculationContext) As CalculationLib.ResultContext Implements CalculationLib.ICalculator.Calculate
        ' Any series value that is absent stays 0. That makes log10 of it -Infinity in
        ' AddCalibrationPoint.
        Dim serieValues As New SerieData()
        ' Series keys are looked up by exact name and are spelled differently from the reagent
        ' keys further down, with no underscore and a Value suffix. A value stored under any other
        ' spelling is treated as absent and leaves the calibrator value at 0.
        If context.SerieValues.ContainsKey("KstGM01pValue") Then
            serieValues.KstGM01pValue = context.SerieValues("KstGM01pValue")
        End If
        ' This value is paired with the KstGM_1p1 replicates only by the second
        ' AddCalibrationPoint call in ExecuteCalculate. Nothing here ties the series key to the
        ' reagent key.
        If context.SerieValues.ContainsKey("KstGM1pValue") Then
            serieValues.KstGM1pValue = context.SerieValues("KstGM1pValue")
        End If
        ' This third calibrator value becomes the X of every KstGM_5p1 replicate point, after
        ' log10 is taken in AddCalibrationPoint.
        If context.SerieValues.ContainsKey("KstGM5pValue") Then
            serieValues.KstGM5pValue = context.SerieValues("KstGM5pValue")
        End If
        ' Any constant that is absent stays 0. For example, a missing CtMax makes every finite
        ' reference Ct count as at or above the limit.
        Dim constValues As New ConstData()
        ' LinRangeMin and LinRangeMax are the clamping bounds in CalculateEndResult. If both are
        ' missing they are 0 and 0, so any positive rounded GMI is above LinRangeMax and every
        ' valid sample reports 0 with the More prefix.
        If context.ConstantValues.ContainsKey("LinRangeMin") Then
            constValues.LinRangeMin = context.ConstantValues("LinRangeMin")
        End If
        If context.ConstantValues.ContainsKey("LinRangeMax") Then
            constValues.LinRangeMax = context.ConstantValues("LinRangeMax")
        End If
        ' If this key is missing, CorrelationCoeffMin stays 0. The test |r| < 0 is then never
        ' true, so the correlation check in ExecuteCalculate cannot fail the run.
        If context.ConstantValues.ContainsKey("CorrelationCoeffMin") Then
            constValues.CorrelationCoeffMin = context.ConstantValues("CorrelationCoeffMin")
        End If
        ' CtMax is the limit for the Yellow Ct in CalculateEndResult. For example, with CtMax 35,
        ' a sample with Green 33.0 and Yellow 35.0 gets "Ref Ct NA", while Yellow 34.9 goes on to
        ' a GMI value.
        If context.ConstantValues.ContainsKey("CtMax") Then
            constValues.CtMax = context.ConstantValues("CtMax")
        End If

        ' These two bound the K+ GMI in ExecuteCalculate. If both are missing they stay 0, and a
        ' K+ result then passes only when it is exactly 0 or NaN; for example, 1.05 is above 0 and
        ' fails.
        If context.ConstantValues.ContainsKey("GmoKplusMax") Then
            constValues.GmoKplusMax = context.ConstantValues("GmoKplusMax")
        End If
        If context.ConstantValues.ContainsKey("GmoKplusMin") Then
            constValues.GmoKplusMin = context.ConstantValues("GmoKplusMin")
        End If

        ' srcRunResults, processedRunResults and filteredRunResults are filled by the same
        ' three-level lookup: point FRT, then channel Yellow or Green, then value Ct or
        ' FluorescenceValues. This is done for six reagents and the sample list, and each copy
        ' reads only from its own part of the context.
        Dim srcRunResults As New RunResultsData()
        ' AndAlso short-circuits, so the indexer is read only after ContainsKey succeeds, and
        ' Count is read only when the list is not Nothing. A Nothing or empty list leaves the
        ' array Nothing rather than zero-length.
        If context.SourceMeasuredValues.ReagentValues.ContainsKey("KstGM_01p1") AndAlso (context.SourceMeasuredValues.ReagentValues("KstGM_01p1") IsNot Nothing AndAlso context.SourceMeasuredValues.ReagentValues("KstGM_01p1").Count > 0) Then
            ' The array is sized to the host list, so the index stays in step with the For Each
            ' order. A reagent with no entries keeps a Nothing array, and ExecuteCalculate skips
            ' it.
            ReDim srcRunResults.Reagents.KstGM_01p1(context.SourceMeasuredValues.ReagentValues("KstGM_01p1").Count - 1)
            Dim index As Integer = 0
            ' For Each walks the host list in its own enumeration order. That order becomes the
            ' array index here and, later, the order of entries in ReagentResults.
            For Each measure As CalculationLib.MeasureContext In context.SourceMeasuredValues.ReagentValues("KstGM_01p1")
                ' A MeasureData is created for every host entry before any key is checked. A
                ' replicate with no FRT point therefore still exists in the array with both Ct
                ' values at 0, which CheckCtForNotNull counts as a present Ct.
                srcRunResults.Reagents.KstGM_01p1(index) = New MeasureData()
                If measure.Points.ContainsKey("FRT") Then
                    ' Yellow and Green are read independently. A replicate can have one channel
                    ' filled while the other keeps Ct 0 and a Nothing fluorescence array.
                    If measure.Points("FRT").Channels.ContainsKey("Yellow") Then
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("Ct") Then
                            ' A Ct that is missing from the host leaves 0, not PositiveInfinity.
                            ' Only an explicit PositiveInfinity from the host means "no Ct" in the
                            ' checks further on.
                            srcRunResults.Reagents.KstGM_01p1(index).FRT.Yellow.Ct = measure.Points("FRT").Channels("Yellow").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then
                            srcRunResults.Reagents.KstGM_01p1(index).FRT.Yellow.FluorescenceValues = measure.Points("FRT").Channels("Yellow").Values("FluorescenceValues")
                        End If
                    End If
                    If measure.Points("FRT").Channels.ContainsKey("Green") Then
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("Ct") Then
                            srcRunResults.Reagents.KstGM_01p1(index).FRT.Green.Ct = measure.Points("FRT").Channels("Green").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                            srcRunResults.Reagents.KstGM_01p1(index).FRT.Green.FluorescenceValues = measure.Points("FRT").Channels("Green").Values("FluorescenceValues")
                        End If
                    End If
                End If
                ' index advances once per host entry whether or not any key was found, so array
                ' slot i always matches the i-th entry of the host list.
                index += 1
            Next
        End If

        ' This block copies the second calibrator in the same way. Each block declares its own
        ' index inside its If, so numbering restarts at 0 for every reagent.
        If context.SourceMeasuredValues.ReagentValues.ContainsKey("KstGM_1p1") AndAlso (context.SourceMeasuredValues.ReagentValues("KstGM_1p1") IsNot Nothing AndAlso context.SourceMeasuredValues.ReagentValues("KstGM_1p1").Count > 0) Then
            ReDim srcRunResults.Reagents.KstGM_1p1(context.SourceMeasuredValues.ReagentValues("KstGM_1p1").Count - 1)
            Dim index As Integer = 0
            For Each measure As CalculationLib.MeasureContext In context.SourceMeasuredValues.ReagentValues("KstGM_1p1")
                srcRunResults.Reagents.KstGM_1p1(index) = New MeasureData()
                If measure.Points.ContainsKey("FRT") Then
                    If measure.Points("FRT").Channels.ContainsKey("Yellow") Then
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("Ct") Then
                            srcRunResults.Reagents.KstGM_1p1(index).FRT.Yellow.Ct = measure.Points("FRT").Channels("Yellow").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then
                            srcRunResults.Reagents.KstGM_1p1(index).FRT.Yellow.FluorescenceValues = measure.Points("FRT").Channels("Yellow").Values("FluorescenceValues")
                        End If
                    End If
                    If measure.Points("FRT").Channels.ContainsKey("Green") Then
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("Ct") Then
                            srcRunResults.Reagents.KstGM_1p1(index).FRT.Green.Ct = measure.Points("FRT").Channels("Green").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                            srcRunResults.Reagents.KstGM_1p1(index).FRT.Green.FluorescenceValues = measure.Points("FRT").Channels("Green").Values("FluorescenceValues")
                        End If
                    End If
                End If
                index += 1
            Next
        End If

        ' This block copies the third calibrator. ExecuteCalculate reads its filtered array last
        ' among the calibrator levels, after the other two have added their points to the
        ' regression.
        If context.SourceMeasuredValues.ReagentValues.ContainsKey("KstGM_5p1") AndAlso (context.SourceMeasuredValues.ReagentValues("KstGM_5p1") IsNot Nothing AndAlso context.SourceMeasuredValues.ReagentValues("KstGM_5p1").Count > 0) Then
            ReDim srcRunResults.Reagents.KstGM_5p1(context.SourceMeasuredValues.ReagentValues("KstGM_5p1").Count - 1)
            Dim index As Integer = 0
            For Each measure As CalculationLib.MeasureContext In context.SourceMeasuredValues.ReagentValues("KstGM_5p1")
                srcRunResults.Reagents.KstGM_5p1(index) = New MeasureData()
                If measure.Points.ContainsKey("FRT") Then
                    If measure.Points("FRT").Channels.ContainsKey("Yellow") Then
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("Ct") Then
                            srcRunResults.Reagents.KstGM_5p1(index).FRT.Yellow.Ct = measure.Points("FRT").Channels("Yellow").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then
                            srcRunResults.Reagents.KstGM_5p1(index).FRT.Yellow.FluorescenceValues = measure.Points("FRT").Channels("Yellow").Values("FluorescenceValues")
                        End If
                    End If
                    If measure.Points("FRT").Channels.ContainsKey("Green") Then
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("Ct") Then
                            srcRunResults.Reagents.KstGM_5p1(index).FRT.Green.Ct = measure.Points("FRT").Channels("Green").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                            srcRunResults.Reagents.KstGM_5p1(index).FRT.Green.FluorescenceValues = measure.Points("FRT").Channels("Green").Values("FluorescenceValues")
                        End If
                    End If
                End If
                index += 1
            Next
        End If

        ' An OKO replicate whose Green Ct key is missing keeps Ct 0. That value is finite, so
        ' ExecuteCalculate marks the replicate as an OKO failure.
        If context.SourceMeasuredValues.ReagentValues.ContainsKey("OKO") AndAlso (context.SourceMeasuredValues.ReagentValues("OKO") IsNot Nothing AndAlso context.SourceMeasuredValues.ReagentValues("OKO").Count > 0) Then
            ReDim srcRunResults.Reagents.OKO(context.SourceMeasuredValues.ReagentValues("OKO").Count - 1)
            Dim index As Integer = 0
            For Each measure As CalculationLib.MeasureContext In context.SourceMeasuredValues.ReagentValues("OKO")
                srcRunResults.Reagents.OKO(index) = New MeasureData()
                If measure.Points.ContainsKey("FRT") Then
                    If measure.Points("FRT").Channels.ContainsKey("Yellow") Then
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("Ct") Then
                            srcRunResults.Reagents.OKO(index).FRT.Yellow.Ct = measure.Points("FRT").Channels("Yellow").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then
                            srcRunResults.Reagents.OKO(index).FRT.Yellow.FluorescenceValues = measure.Points("FRT").Channels("Yellow").Values("FluorescenceValues")
                        End If
                    End If
                    If measure.Points("FRT").Channels.ContainsKey("Green") Then
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("Ct") Then
                            srcRunResults.Reagents.OKO(index).FRT.Green.Ct = measure.Points("FRT").Channels("Green").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                            srcRunResults.Reagents.OKO(index).FRT.Green.FluorescenceValues = measure.Points("FRT").Channels("Green").Values("FluorescenceValues")
                        End If
                    End If
                End If
                index += 1
            Next
        End If

        ' ExecuteCalculate checks both channels of each K- replicate. A missing Ct key on either
        ' channel leaves 0, which is finite, so that replicate counts as a K- failure.
        If context.SourceMeasuredValues.ReagentValues.ContainsKey("Kminus") AndAlso (context.SourceMeasuredValues.ReagentValues("Kminus") IsNot Nothing AndAlso context.SourceMeasuredValues.ReagentValues("Kminus").Count > 0) Then
            ReDim srcRunResults.Reagents.Kminus(context.SourceMeasuredValues.ReagentValues("Kminus").Count - 1)
            Dim index As Integer = 0
            For Each measure As CalculationLib.MeasureContext In context.SourceMeasuredValues.ReagentValues("Kminus")
                srcRunResults.Reagents.Kminus(index) = New MeasureData()
                If measure.Points.ContainsKey("FRT") Then
                    If measure.Points("FRT").Channels.ContainsKey("Yellow") Then
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("Ct") Then
                            srcRunResults.Reagents.Kminus(index).FRT.Yellow.Ct = measure.Points("FRT").Channels("Yellow").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then
                            srcRunResults.Reagents.Kminus(index).FRT.Yellow.FluorescenceValues = measure.Points("FRT").Channels("Yellow").Values("FluorescenceValues")
                        End If
                    End If
                    If measure.Points("FRT").Channels.ContainsKey("Green") Then
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("Ct") Then
                            srcRunResults.Reagents.Kminus(index).FRT.Green.Ct = measure.Points("FRT").Channels("Green").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                            srcRunResults.Reagents.Kminus(index).FRT.Green.FluorescenceValues = measure.Points("FRT").Channels("Green").Values("FluorescenceValues")
                        End If
                    End If
                End If
                index += 1
            Next
        End If

        ' K+ replicates go through CalculateEndResult just like samples. Their Green and Yellow Ct
        ' values produce a real GMI value, which is then checked against GmoKplusMin and
        ' GmoKplusMax.
        If context.SourceMeasuredValues.ReagentValues.ContainsKey("Kplus") AndAlso (context.SourceMeasuredValues.ReagentValues("Kplus") IsNot Nothing AndAlso context.SourceMeasuredValues.ReagentValues("Kplus").Count > 0) Then
            ReDim srcRunResults.Reagents.Kplus(context.SourceMeasuredValues.ReagentValues("Kplus").Count - 1)
            Dim index As Integer = 0
            For Each measure As CalculationLib.MeasureContext In context.SourceMeasuredValues.ReagentValues("Kplus")
                srcRunResults.Reagents.Kplus(index) = New MeasureData()
                If measure.Points.ContainsKey("FRT") Then
                    If measure.Points("FRT").Channels.ContainsKey("Yellow") Then
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("Ct") Then
                            srcRunResults.Reagents.Kplus(index).FRT.Yellow.Ct = measure.Points("FRT").Channels("Yellow").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then
                            srcRunResults.Reagents.Kplus(index).FRT.Yellow.FluorescenceValues = measure.Points("FRT").Channels("Yellow").Values("FluorescenceValues")
                        End If
                    End If
                    If measure.Points("FRT").Channels.ContainsKey("Green") Then
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("Ct") Then
                            srcRunResults.Reagents.Kplus(index).FRT.Green.Ct = measure.Points("FRT").Channels("Green").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                            srcRunResults.Reagents.Kplus(index).FRT.Green.FluorescenceValues = measure.Points("FRT").Channels("Green").Values("FluorescenceValues")
                        End If
                    End If
                End If
                index += 1
            Next
        End If

        ' For an empty sample list, ReDim to -1 produces a zero-length array, not Nothing. The
        ' loops over Samples in ExecuteCalculate depend on this.
        ReDim srcRunResults.Samples(context.SourceMeasuredValues.Samples.Count - 1)
        ' This counter needs its own name. A method-level variable called index would clash with
        ' the block-level index variables declared inside the If blocks, and VB does not allow a
        ' local to hide a variable in an enclosing block.
        Dim index1 As Integer = 0
        For Each measure As CalculationLib.MeasureContext In context.SourceMeasuredValues.Samples
            srcRunResults.Samples(index1) = New SampleMeasureData()
            ' Age and Sex are read as properties of the host measure with no key lookup. Only
            ' samples carry them, which is why samples use SampleMeasureData while reagents use
            ' plain MeasureData.
            srcRunResults.Samples(index1).Age = measure.Age
            srcRunResults.Samples(index1).Sex = measure.Sex
            ' Only the NotDetermined name is recognized. Any other name leaves the field at the
            ' enum's zero member.
            If measure.Biomaterial = [Enum].GetName(GetType(E_Biomaterials), E_Biomaterials.NotDetermined) Then
                ' NotDetermined is the only member of E_Biomaterials and so has the value 0. The
                ' field therefore holds NotDetermined whether or not this branch runs.
                srcRunResults.Samples(index1).Biomaterial = E_Biomaterials.NotDetermined
            End If
            ' A sample without the FRT point keeps Ct 0 on both channels. In CalculateEndResult
            ' that is a Green Ct below 40 and, with any positive CtMax, a Yellow Ct below the
            ' limit, so the sample goes down the valid path with a delta of 0.
            If measure.Points.ContainsKey("FRT") Then
                If measure.Points("FRT").Channels.ContainsKey("Yellow") Then
                    If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("Ct") Then
                        srcRunResults.Samples(index1).FRT.Yellow.Ct = measure.Points("FRT").Channels("Yellow").Values("Ct")
                    End If
                    If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then
                        srcRunResults.Samples(index1).FRT.Yellow.FluorescenceValues = measure.Points("FRT").Channels("Yellow").Values("FluorescenceValues")
                    End If
                End If
                If measure.Points("FRT").Channels.ContainsKey("Green") Then
                    If measure.Points("FRT").Channels("Green").Values.ContainsKey("Ct") Then
                        srcRunResults.Samples(index1).FRT.Green.Ct = measure.Points("FRT").Channels("Green").Values("Ct")
                    End If
                    If measure.Points("FRT").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                        srcRunResults.Samples(index1).FRT.Green.FluorescenceValues = measure.Points("FRT").Channels("Green").Values("FluorescenceValues")
                    End If
                End If
            End If
            index1 += 1
        Next

        ' The processed copy is filled exactly like srcRunResults, but from
        ' ProcessedMeasuredValues. It is passed to ExecuteCalculate alongside the other two
        ' copies.
        Dim processedRunResults As New RunResultsData()
        If context.ProcessedMeasuredValues.ReagentValues.ContainsKey("KstGM_01p1") AndAlso (context.ProcessedMeasuredValues.ReagentValues("KstGM_01p1") IsNot Nothing AndAlso context.ProcessedMeasuredValues.ReagentValues("KstGM_01p1").Count > 0) Then
            ReDim processedRunResults.Reagents.KstGM_01p1(context.ProcessedMeasuredValues.ReagentValues("KstGM_01p1").Count - 1)
            Dim index As Integer = 0
            For Each measure As CalculationLib.MeasureContext In context.ProcessedMeasuredValues.ReagentValues("KstGM_01p1")
                processedRunResults.Reagents.KstGM_01p1(index) = New MeasureData()
                If measure.Points.ContainsKey("FRT") Then
                    If measure.Points("FRT").Channels.ContainsKey("Yellow") Then
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("Ct") Then
                            processedRunResults.Reagents.KstGM_01p1(index).FRT.Yellow.Ct = measure.Points("FRT").Channels("Yellow").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then
                            processedRunResults.Reagents.KstGM_01p1(index).FRT.Yellow.FluorescenceValues = measure.Points("FRT").Channels("Yellow").Values("FluorescenceValues")
                        End If
                    End If
                    If measure.Points("FRT").Channels.ContainsKey("Green") Then
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("Ct") Then
                            processedRunResults.Reagents.KstGM_01p1(index).FRT.Green.Ct = measure.Points("FRT").Channels("Green").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                            processedRunResults.Reagents.KstGM_01p1(index).FRT.Green.FluorescenceValues = measure.Points("FRT").Channels("Green").Values("FluorescenceValues")
                        End If
                    End If
                End If
                index += 1
            Next
        End If

        If context.ProcessedMeasuredValues.ReagentValues.ContainsKey("KstGM_1p1") AndAlso (context.ProcessedMeasuredValues.ReagentValues("KstGM_1p1") IsNot Nothing AndAlso context.ProcessedMeasuredValues.ReagentValues("KstGM_1p1").Count > 0) Then
            ReDim processedRunResults.Reagents.KstGM_1p1(context.ProcessedMeasuredValues.ReagentValues("KstGM_1p1").Count - 1)
            Dim index As Integer = 0
            For Each measure As CalculationLib.MeasureContext In context.ProcessedMeasuredValues.ReagentValues("KstGM_1p1")
                processedRunResults.Reagents.KstGM_1p1(index) = New MeasureData()
                If measure.Points.ContainsKey("FRT") Then
                    If measure.Points("FRT").Channels.ContainsKey("Yellow") Then
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("Ct") Then
                            processedRunResults.Reagents.KstGM_1p1(index).FRT.Yellow.Ct = measure.Points("FRT").Channels("Yellow").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then
                            processedRunResults.Reagents.KstGM_1p1(index).FRT.Yellow.FluorescenceValues = measure.Points("FRT").Channels("Yellow").Values("FluorescenceValues")
                        End If
                    End If
                    If measure.Points("FRT").Channels.ContainsKey("Green") Then
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("Ct") Then
                            processedRunResults.Reagents.KstGM_1p1(index).FRT.Green.Ct = measure.Points("FRT").Channels("Green").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                            processedRunResults.Reagents.KstGM_1p1(index).FRT.Green.FluorescenceValues = measure.Points("FRT").Channels("Green").Values("FluorescenceValues")
                        End If
                    End If
                End If
                index += 1
            Next
        End If

        If context.ProcessedMeasuredValues.ReagentValues.ContainsKey("KstGM_5p1") AndAlso (context.ProcessedMeasuredValues.ReagentValues("KstGM_5p1") IsNot Nothing AndAlso context.ProcessedMeasuredValues.ReagentValues("KstGM_5p1").Count > 0) Then
            ReDim processedRunResults.Reagents.KstGM_5p1(context.ProcessedMeasuredValues.ReagentValues("KstGM_5p1").Count - 1)
            Dim index As Integer = 0
            For Each measure As CalculationLib.MeasureContext In context.ProcessedMeasuredValues.ReagentValues("KstGM_5p1")
                processedRunResults.Reagents.KstGM_5p1(index) = New MeasureData()
                If measure.Points.ContainsKey("FRT") Then
                    If measure.Points("FRT").Channels.ContainsKey("Yellow") Then
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("Ct") Then
                            processedRunResults.Reagents.KstGM_5p1(index).FRT.Yellow.Ct = measure.Points("FRT").Channels("Yellow").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then
                            processedRunResults.Reagents.KstGM_5p1(index).FRT.Yellow.FluorescenceValues = measure.Points("FRT").Channels("Yellow").Values("FluorescenceValues")
                        End If
                    End If
                    If measure.Points("FRT").Channels.ContainsKey("Green") Then
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("Ct") Then
                            processedRunResults.Reagents.KstGM_5p1(index).FRT.Green.Ct = measure.Points("FRT").Channels("Green").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                            processedRunResults.Reagents.KstGM_5p1(index).FRT.Green.FluorescenceValues = measure.Points("FRT").Channels("Green").Values("FluorescenceValues")
                        End If
                    End If
                End If
                index += 1
            Next
        End If

        If context.ProcessedMeasuredValues.ReagentValues.ContainsKey("OKO") AndAlso (context.ProcessedMeasuredValues.ReagentValues("OKO") IsNot Nothing AndAlso context.ProcessedMeasuredValues.ReagentValues("OKO").Count > 0) Then
            ReDim processedRunResults.Reagents.OKO(context.ProcessedMeasuredValues.ReagentValues("OKO").Count - 1)
            Dim index As Integer = 0
            For Each measure As CalculationLib.MeasureContext In context.ProcessedMeasuredValues.ReagentValues("OKO")
                processedRunResults.Reagents.OKO(index) = New MeasureData()
                If measure.Points.ContainsKey("FRT") Then
                    If measure.Points("FRT").Channels.ContainsKey("Yellow") Then
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("Ct") Then
                            processedRunResults.Reagents.OKO(index).FRT.Yellow.Ct = measure.Points("FRT").Channels("Yellow").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then
                            processedRunResults.Reagents.OKO(index).FRT.Yellow.FluorescenceValues = measure.Points("FRT").Channels("Yellow").Values("FluorescenceValues")
                        End If
                    End If
                    If measure.Points("FRT").Channels.ContainsKey("Green") Then
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("Ct") Then
                            processedRunResults.Reagents.OKO(index).FRT.Green.Ct = measure.Points("FRT").Channels("Green").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                            processedRunResults.Reagents.OKO(index).FRT.Green.FluorescenceValues = measure.Points("FRT").Channels("Green").Values("FluorescenceValues")
                        End If
                    End If
                End If
                index += 1
            Next
        End If

        If context.ProcessedMeasuredValues.ReagentValues.ContainsKey("Kminus") AndAlso (context.ProcessedMeasuredValues.ReagentValues("Kminus") IsNot Nothing AndAlso context.ProcessedMeasuredValues.ReagentValues("Kminus").Count > 0) Then
            ReDim processedRunResults.Reagents.Kminus(context.ProcessedMeasuredValues.ReagentValues("Kminus").Count - 1)
            Dim index As Integer = 0
            For Each measure As CalculationLib.MeasureContext In context.ProcessedMeasuredValues.ReagentValues("Kminus")
                processedRunResults.Reagents.Kminus(index) = New MeasureData()
                If measure.Points.ContainsKey("FRT") Then
                    If measure.Points("FRT").Channels.ContainsKey("Yellow") Then
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("Ct") Then
                            processedRunResults.Reagents.Kminus(index).FRT.Yellow.Ct = measure.Points("FRT").Channels("Yellow").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then
                            processedRunResults.Reagents.Kminus(index).FRT.Yellow.FluorescenceValues = measure.Points("FRT").Channels("Yellow").Values("FluorescenceValues")
                        End If
                    End If
                    If measure.Points("FRT").Channels.ContainsKey("Green") Then
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("Ct") Then
                            processedRunResults.Reagents.Kminus(index).FRT.Green.Ct = measure.Points("FRT").Channels("Green").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                            processedRunResults.Reagents.Kminus(index).FRT.Green.FluorescenceValues = measure.Points("FRT").Channels("Green").Values("FluorescenceValues")
                        End If
                    End If
                End If
                index += 1
            Next
        End If

        If context.ProcessedMeasuredValues.ReagentValues.ContainsKey("Kplus") AndAlso (context.ProcessedMeasuredValues.ReagentValues("Kplus") IsNot Nothing AndAlso context.ProcessedMeasuredValues.ReagentValues("Kplus").Count > 0) Then
            ReDim processedRunResults.Reagents.Kplus(context.ProcessedMeasuredValues.ReagentValues("Kplus").Count - 1)
            Dim index As Integer = 0
            For Each measure As CalculationLib.MeasureContext In context.ProcessedMeasuredValues.ReagentValues("Kplus")
                processedRunResults.Reagents.Kplus(index) = New MeasureData()
                If measure.Points.ContainsKey("FRT") Then
                    If measure.Points("FRT").Channels.ContainsKey("Yellow") Then
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("Ct") Then
                            processedRunResults.Reagents.Kplus(index).FRT.Yellow.Ct = measure.Points("FRT").Channels("Yellow").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then
                            processedRunResults.Reagents.Kplus(index).FRT.Yellow.FluorescenceValues = measure.Points("FRT").Channels("Yellow").Values("FluorescenceValues")
                        End If
                    End If
                    If measure.Points("FRT").Channels.ContainsKey("Green") Then
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("Ct") Then
                            processedRunResults.Reagents.Kplus(index).FRT.Green.Ct = measure.Points("FRT").Channels("Green").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                            processedRunResults.Reagents.Kplus(index).FRT.Green.FluorescenceValues = measure.Points("FRT").Channels("Green").Values("FluorescenceValues")
                        End If
                    End If
                End If
                index += 1
            Next
        End If

        ' As with the source samples, ReDim with Count - 1 gives a zero-length array for an empty
        ' list, never Nothing.
        ReDim processedRunResults.Samples(context.ProcessedMeasuredValues.Samples.Count - 1)
        ' index2 has its own name for the same block-scoping reason as index1.
        Dim index2 As Integer = 0
        For Each measure As CalculationLib.MeasureContext In context.ProcessedMeasuredValues.Samples
            processedRunResults.Samples(index2) = New SampleMeasureData()
            processedRunResults.Samples(index2).Age = measure.Age
            processedRunResults.Samples(index2).Sex = measure.Sex
            If measure.Biomaterial = [Enum].GetName(GetType(E_Biomaterials), E_Biomaterials.NotDetermined) Then
                processedRunResults.Samples(index2).Biomaterial = E_Biomaterials.NotDetermined
            End If
            If measure.Points.ContainsKey("FRT") Then
                If measure.Points("FRT").Channels.ContainsKey("Yellow") Then
                    If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("Ct") Then
                        processedRunResults.Samples(index2).FRT.Yellow.Ct = measure.Points("FRT").Channels("Yellow").Values("Ct")
                    End If
                    If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then
                        processedRunResults.Samples(index2).FRT.Yellow.FluorescenceValues = measure.Points("FRT").Channels("Yellow").Values("FluorescenceValues")
                    End If
                End If
                If measure.Points("FRT").Channels.ContainsKey("Green") Then
                    If measure.Points("FRT").Channels("Green").Values.ContainsKey("Ct") Then
                        processedRunResults.Samples(index2).FRT.Green.Ct = measure.Points("FRT").Channels("Green").Values("Ct")
                    End If
                    If measure.Points("FRT").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                        processedRunResults.Samples(index2).FRT.Green.FluorescenceValues = measure.Points("FRT").Channels("Green").Values("FluorescenceValues")
                    End If
                End If
            End If
            index2 += 1
        Next

        ' The filtered copy is built the same way from FilteredMeasuredValues. Its sample order
        ' fixes the order of SamplesResults, and its reagent arrays decide which reagent keys can
        ' appear in the result.
        Dim filteredRunResults As New RunResultsData()
        If context.FilteredMeasuredValues.ReagentValues.ContainsKey("KstGM_01p1") AndAlso (context.FilteredMeasuredValues.ReagentValues("KstGM_01p1") IsNot Nothing AndAlso context.FilteredMeasuredValues.ReagentValues("KstGM_01p1").Count > 0) Then
            ReDim filteredRunResults.Reagents.KstGM_01p1(context.FilteredMeasuredValues.ReagentValues("KstGM_01p1").Count - 1)
            Dim index As Integer = 0
            For Each measure As CalculationLib.MeasureContext In context.FilteredMeasuredValues.ReagentValues("KstGM_01p1")
                filteredRunResults.Reagents.KstGM_01p1(index) = New MeasureData()
                If measure.Points.ContainsKey("FRT") Then
                    If measure.Points("FRT").Channels.ContainsKey("Yellow") Then
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("Ct") Then
                            filteredRunResults.Reagents.KstGM_01p1(index).FRT.Yellow.Ct = measure.Points("FRT").Channels("Yellow").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then
                            filteredRunResults.Reagents.KstGM_01p1(index).FRT.Yellow.FluorescenceValues = measure.Points("FRT").Channels("Yellow").Values("FluorescenceValues")
                        End If
                    End If
                    If measure.Points("FRT").Channels.ContainsKey("Green") Then
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("Ct") Then
                            filteredRunResults.Reagents.KstGM_01p1(index).FRT.Green.Ct = measure.Points("FRT").Channels("Green").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                            filteredRunResults.Reagents.KstGM_01p1(index).FRT.Green.FluorescenceValues = measure.Points("FRT").Channels("Green").Values("FluorescenceValues")
                        End If
                    End If
                End If
                index += 1
            Next
        End If

        If context.FilteredMeasuredValues.ReagentValues.ContainsKey("KstGM_1p1") AndAlso (context.FilteredMeasuredValues.ReagentValues("KstGM_1p1") IsNot Nothing AndAlso context.FilteredMeasuredValues.ReagentValues("KstGM_1p1").Count > 0) Then
            ReDim filteredRunResults.Reagents.KstGM_1p1(context.FilteredMeasuredValues.ReagentValues("KstGM_1p1").Count - 1)
            Dim index As Integer = 0
            For Each measure As CalculationLib.MeasureContext In context.FilteredMeasuredValues.ReagentValues("KstGM_1p1")
                filteredRunResults.Reagents.KstGM_1p1(index) = New MeasureData()
                If measure.Points.ContainsKey("FRT") Then
                    If measure.Points("FRT").Channels.ContainsKey("Yellow") Then
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("Ct") Then
                            filteredRunResults.Reagents.KstGM_1p1(index).FRT.Yellow.Ct = measure.Points("FRT").Channels("Yellow").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then
                            filteredRunResults.Reagents.KstGM_1p1(index).FRT.Yellow.FluorescenceValues = measure.Points("FRT").Channels("Yellow").Values("FluorescenceValues")
                        End If
                    End If
                    If measure.Points("FRT").Channels.ContainsKey("Green") Then
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("Ct") Then
                            filteredRunResults.Reagents.KstGM_1p1(index).FRT.Green.Ct = measure.Points("FRT").Channels("Green").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                            filteredRunResults.Reagents.KstGM_1p1(index).FRT.Green.FluorescenceValues = measure.Points("FRT").Channels("Green").Values("FluorescenceValues")
                        End If
                    End If
                End If
                index += 1
            Next
        End If

        If context.FilteredMeasuredValues.ReagentValues.ContainsKey("KstGM_5p1") AndAlso (context.FilteredMeasuredValues.ReagentValues("KstGM_5p1") IsNot Nothing AndAlso context.FilteredMeasuredValues.ReagentValues("KstGM_5p1").Count > 0) Then
            ReDim filteredRunResults.Reagents.KstGM_5p1(context.FilteredMeasuredValues.ReagentValues("KstGM_5p1").Count - 1)
            Dim index As Integer = 0
            For Each measure As CalculationLib.MeasureContext In context.FilteredMeasuredValues.ReagentValues("KstGM_5p1")
                filteredRunResults.Reagents.KstGM_5p1(index) = New MeasureData()
                If measure.Points.ContainsKey("FRT") Then
                    If measure.Points("FRT").Channels.ContainsKey("Yellow") Then
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("Ct") Then
                            filteredRunResults.Reagents.KstGM_5p1(index).FRT.Yellow.Ct = measure.Points("FRT").Channels("Yellow").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then
                            filteredRunResults.Reagents.KstGM_5p1(index).FRT.Yellow.FluorescenceValues = measure.Points("FRT").Channels("Yellow").Values("FluorescenceValues")
                        End If
                    End If
                    If measure.Points("FRT").Channels.ContainsKey("Green") Then
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("Ct") Then
                            filteredRunResults.Reagents.KstGM_5p1(index).FRT.Green.Ct = measure.Points("FRT").Channels("Green").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                            filteredRunResults.Reagents.KstGM_5p1(index).FRT.Green.FluorescenceValues = measure.Points("FRT").Channels("Green").Values("FluorescenceValues")
                        End If
                    End If
                End If
                index += 1
            Next
        End If

        If context.FilteredMeasuredValues.ReagentValues.ContainsKey("OKO") AndAlso (context.FilteredMeasuredValues.ReagentValues("OKO") IsNot Nothing AndAlso context.FilteredMeasuredValues.ReagentValues("OKO").Count > 0) Then
            ReDim filteredRunResults.Reagents.OKO(context.FilteredMeasuredValues.ReagentValues("OKO").Count - 1)
            Dim index As Integer = 0
            For Each measure As CalculationLib.MeasureContext In context.FilteredMeasuredValues.ReagentValues("OKO")
                filteredRunResults.Reagents.OKO(index) = New MeasureData()
                If measure.Points.ContainsKey("FRT") Then
                    If measure.Points("FRT").Channels.ContainsKey("Yellow") Then
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("Ct") Then
                            filteredRunResults.Reagents.OKO(index).FRT.Yellow.Ct = measure.Points("FRT").Channels("Yellow").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then
                            filteredRunResults.Reagents.OKO(index).FRT.Yellow.FluorescenceValues = measure.Points("FRT").Channels("Yellow").Values("FluorescenceValues")
                        End If
                    End If
                    If measure.Points("FRT").Channels.ContainsKey("Green") Then
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("Ct") Then
                            filteredRunResults.Reagents.OKO(index).FRT.Green.Ct = measure.Points("FRT").Channels("Green").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                            filteredRunResults.Reagents.OKO(index).FRT.Green.FluorescenceValues = measure.Points("FRT").Channels("Green").Values("FluorescenceValues")
                        End If
                    End If
                End If
                index += 1
            Next
        End If

        If context.FilteredMeasuredValues.ReagentValues.ContainsKey("Kminus") AndAlso (context.FilteredMeasuredValues.ReagentValues("Kminus") IsNot Nothing AndAlso context.FilteredMeasuredValues.ReagentValues("Kminus").Count > 0) Then
            ReDim filteredRunResults.Reagents.Kminus(context.FilteredMeasuredValues.ReagentValues("Kminus").Count - 1)
            Dim index As Integer = 0
            For Each measure As CalculationLib.MeasureContext In context.FilteredMeasuredValues.ReagentValues("Kminus")
                filteredRunResults.Reagents.Kminus(index) = New MeasureData()
                If measure.Points.ContainsKey("FRT") Then
                    If measure.Points("FRT").Channels.ContainsKey("Yellow") Then
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("Ct") Then
                            filteredRunResults.Reagents.Kminus(index).FRT.Yellow.Ct = measure.Points("FRT").Channels("Yellow").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then
                            filteredRunResults.Reagents.Kminus(index).FRT.Yellow.FluorescenceValues = measure.Points("FRT").Channels("Yellow").Values("FluorescenceValues")
                        End If
                    End If
                    If measure.Points("FRT").Channels.ContainsKey("Green") Then
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("Ct") Then
                            filteredRunResults.Reagents.Kminus(index).FRT.Green.Ct = measure.Points("FRT").Channels("Green").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                            filteredRunResults.Reagents.Kminus(index).FRT.Green.FluorescenceValues = measure.Points("FRT").Channels("Green").Values("FluorescenceValues")
                        End If
                    End If
                End If
                index += 1
            Next
        End If

        If context.FilteredMeasuredValues.ReagentValues.ContainsKey("Kplus") AndAlso (context.FilteredMeasuredValues.ReagentValues("Kplus") IsNot Nothing AndAlso context.FilteredMeasuredValues.ReagentValues("Kplus").Count > 0) Then
            ReDim filteredRunResults.Reagents.Kplus(context.FilteredMeasuredValues.ReagentValues("Kplus").Count - 1)
            Dim index As Integer = 0
            For Each measure As CalculationLib.MeasureContext In context.FilteredMeasuredValues.ReagentValues("Kplus")
                filteredRunResults.Reagents.Kplus(index) = New MeasureData()
                If measure.Points.ContainsKey("FRT") Then
                    If measure.Points("FRT").Channels.ContainsKey("Yellow") Then
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("Ct") Then
                            filteredRunResults.Reagents.Kplus(index).FRT.Yellow.Ct = measure.Points("FRT").Channels("Yellow").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then
                            filteredRunResults.Reagents.Kplus(index).FRT.Yellow.FluorescenceValues = measure.Points("FRT").Channels("Yellow").Values("FluorescenceValues")
                        End If
                    End If
                    If measure.Points("FRT").Channels.ContainsKey("Green") Then
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("Ct") Then
                            filteredRunResults.Reagents.Kplus(index).FRT.Green.Ct = measure.Points("FRT").Channels("Green").Values("Ct")
                        End If
                        If measure.Points("FRT").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                            filteredRunResults.Reagents.Kplus(index).FRT.Green.FluorescenceValues = measure.Points("FRT").Channels("Green").Values("FluorescenceValues")
                        End If
                    End If
                End If
                index += 1
            Next
        End If

        ' ExecuteCalculate sizes endResults.Samples from this array, so the number of sample
        ' results always equals the number of filtered host samples.
        ReDim filteredRunResults.Samples(context.FilteredMeasuredValues.Samples.Count - 1)
        Dim index3 As Integer = 0
        For Each measure As CalculationLib.MeasureContext In context.FilteredMeasuredValues.Samples
            filteredRunResults.Samples(index3) = New SampleMeasureData()
            filteredRunResults.Samples(index3).Age = measure.Age
            filteredRunResults.Samples(index3).Sex = measure.Sex
            If measure.Biomaterial = [Enum].GetName(GetType(E_Biomaterials), E_Biomaterials.NotDetermined) Then
                filteredRunResults.Samples(index3).Biomaterial = E_Biomaterials.NotDetermined
            End If
            If measure.Points.ContainsKey("FRT") Then
                If measure.Points("FRT").Channels.ContainsKey("Yellow") Then
                    If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("Ct") Then
                        filteredRunResults.Samples(index3).FRT.Yellow.Ct = measure.Points("FRT").Channels("Yellow").Values("Ct")
                    End If
                    If measure.Points("FRT").Channels("Yellow").Values.ContainsKey("FluorescenceValues") Then
                        filteredRunResults.Samples(index3).FRT.Yellow.FluorescenceValues = measure.Points("FRT").Channels("Yellow").Values("FluorescenceValues")
                    End If
                End If
                If measure.Points("FRT").Channels.ContainsKey("Green") Then
                    If measure.Points("FRT").Channels("Green").Values.ContainsKey("Ct") Then
                        filteredRunResults.Samples(index3).FRT.Green.Ct = measure.Points("FRT").Channels("Green").Values("Ct")
                    End If
                    If measure.Points("FRT").Channels("Green").Values.ContainsKey("FluorescenceValues") Then
                        filteredRunResults.Samples(index3).FRT.Green.FluorescenceValues = measure.Points("FRT").Channels("Green").Values("FluorescenceValues")
                    End If
                End If
            End If
            index3 += 1
        Next

        ' The Ct checks, calibration and GMI values are all computed from filteredRunResults.
        Dim calcedValues As EndResultsData = ExecuteCalculate(serieValues, constValues, srcRunResults, processedRunResults, filteredRunResults)

        ' The result is filled in a fixed order: status and messages, then reagent lists, the
        ' sample list, the correlation coefficient and finally the calibration graph.
        Dim result As New CalculationLib.ResultContext()
        ' RunStatus stays OK unless ExecuteCalculate took one of its failure branches. On an OK
        ' run both messages are Nothing, because RunComment1 and RunComment2 are assigned only in
        ' those branches.
        result.RunStatus = calcedValues.RunStatus
        result.ErrorMessage1 = calcedValues.RunComment1
        result.ErrorMessage2 = calcedValues.RunComment2

        ' A reagent entry is added only when ExecuteCalculate produced an array for it. A reagent
        ' that was absent in the filtered data, or a run that ended early, adds no key. result is
        ' a new object, so Add cannot hit a duplicate key here.
        If calcedValues.Reagents.KstGM_01p1 IsNot Nothing Then
            ' The list is registered in ReagentResults before it is filled. It is the same List
            ' object, so the items added in the loop below appear in the result.
            Dim reagent As New List(Of CalculationLib.EndResult)()
            result.ReagentResults.Add("KstGM_01p1", reagent)
            If calcedValues.Reagents.KstGM_01p1 IsNot Nothing Then
                ' Results are appended in array order, which is the filtered host order, so
                ' position i in this list belongs to the i-th KstGM_01p1 replicate.
                For Each endResult As EndResultData In calcedValues.Reagents.KstGM_01p1
                    Dim contextResult As New CalculationLib.EndResult()
                    reagent.Add(contextResult)
                    ' GMI is written only when set. CtVK and Ct35S are always written, even when
                    ' their value is PositiveInfinity.
                    If endResult.GMI IsNot Nothing Then
                        ' Check-then-set overwrites an existing GMI key and adds a missing one, so
                        ' the write never throws on a duplicate key. For calibrators the
                        ' DigitalTestResult written here has its Result set to NaN by
                        ' AddCalibrationPoint.
                        If contextResult.TestResults.ContainsKey("GMI") Then
                            contextResult.TestResults("GMI") = endResult.GMI
                        Else
                            contextResult.TestResults.Add("GMI", endResult.GMI)
                        End If
                    End If
                    ' For calibrators, CtVK and Ct35S are the filtered replicate's Yellow and
                    ' Green Ct as copied in AddCalibrationPoint. They are the same values that
                    ' formed that replicate's graph point.
                    If contextResult.AdditionalResults.ContainsKey("CtVK") Then
                        contextResult.AdditionalResults("CtVK") = endResult.AdditionalResults.CtVK
                    Else
                        contextResult.AdditionalResults.Add("CtVK", endResult.AdditionalResults.CtVK)
                    End If
                    If contextResult.AdditionalResults.ContainsKey("Ct35S") Then
                        contextResult.AdditionalResults("Ct35S") = endResult.AdditionalResults.Ct35S
                    Else
                        contextResult.AdditionalResults.Add("Ct35S", endResult.AdditionalResults.Ct35S)
                    End If
                Next
            End If
        End If

        ' The second calibrator is mapped the same way. An early return in ExecuteCalculate leaves
        ' all three calibrator arrays Nothing, so none of these keys is added in that case.
        If calcedValues.Reagents.KstGM_1p1 IsNot Nothing Then
            Dim reagent As New List(Of CalculationLib.EndResult)()
            result.ReagentResults.Add("KstGM_1p1", reagent)
            If calcedValues.Reagents.KstGM_1p1 IsNot Nothing Then
                For Each endResult As EndResultData In calcedValues.Reagents.KstGM_1p1
                    Dim contextResult As New CalculationLib.EndResult()
                    reagent.Add(contextResult)
                    If endResult.GMI IsNot Nothing Then
                        If contextResult.TestResults.ContainsKey("GMI") Then
                            contextResult.TestResults("GMI") = endResult.GMI
                        Else
                            contextResult.TestResults.Add("GMI", endResult.GMI)
                        End If
                    End If
                    If contextResult.AdditionalResults.ContainsKey("CtVK") Then
                        contextResult.AdditionalResults("CtVK") = endResult.AdditionalResults.CtVK
                    Else
                        contextResult.AdditionalResults.Add("CtVK", endResult.AdditionalResults.CtVK)
                    End If
                    If contextResult.AdditionalResults.ContainsKey("Ct35S") Then
                        contextResult.AdditionalResults("Ct35S") = endResult.AdditionalResults.Ct35S
                    Else
                        contextResult.AdditionalResults.Add("Ct35S", endResult.AdditionalResults.Ct35S)
                    End If
                Next
            End If
        End If

        ' The third calibrator's entries carry a NaN GMI like the other levels, plus the Ct values
        ' that fed its regression points.
        If calcedValues.Reagents.KstGM_5p1 IsNot Nothing Then
            Dim reagent As New List(Of CalculationLib.EndResult)()
            result.ReagentResults.Add("KstGM_5p1", reagent)
            If calcedValues.Reagents.KstGM_5p1 IsNot Nothing Then
                For Each endResult As EndResultData In calcedValues.Reagents.KstGM_5p1
                    Dim contextResult As New CalculationLib.EndResult()
                    reagent.Add(contextResult)
                    If endResult.GMI IsNot Nothing Then
                        If contextResult.TestResults.ContainsKey("GMI") Then
                            contextResult.TestResults("GMI") = endResult.GMI
                        Else
                            contextResult.TestResults.Add("GMI", endResult.GMI)
                        End If
                    End If
                    If contextResult.AdditionalResults.ContainsKey("CtVK") Then
                        contextResult.AdditionalResults("CtVK") = endResult.AdditionalResults.CtVK
                    Else
                        contextResult.AdditionalResults.Add("CtVK", endResult.AdditionalResults.CtVK)
                    End If
                    If contextResult.AdditionalResults.ContainsKey("Ct35S") Then
                        contextResult.AdditionalResults("Ct35S") = endResult.AdditionalResults.Ct35S
                    Else
                        contextResult.AdditionalResults.Add("Ct35S", endResult.AdditionalResults.Ct35S)
                    End If
                Next
            End If
        End If

        ' OKO entries carry a NaN Result together with the IsError flag and messages set by
        ' ExecuteCalculate's Green Ct check. All of that travels inside the DigitalTestResult
        ' stored under the GMI key.
        If calcedValues.Reagents.OKO IsNot Nothing Then
            Dim reagent As New List(Of CalculationLib.EndResult)()
            result.ReagentResults.Add("OKO", reagent)
            If calcedValues.Reagents.OKO IsNot Nothing Then
                For Each endResult As EndResultData In calcedValues.Reagents.OKO
                    Dim contextResult As New CalculationLib.EndResult()
                    reagent.Add(contextResult)
                    If endResult.GMI IsNot Nothing Then
                        If contextResult.TestResults.ContainsKey("GMI") Then
                            contextResult.TestResults("GMI") = endResult.GMI
                        Else
                            contextResult.TestResults.Add("GMI", endResult.GMI)
                        End If
                    End If
                    If contextResult.AdditionalResults.ContainsKey("CtVK") Then
                        contextResult.AdditionalResults("CtVK") = endResult.AdditionalResults.CtVK
                    Else
                        contextResult.AdditionalResults.Add("CtVK", endResult.AdditionalResults.CtVK)
                    End If
                    If contextResult.AdditionalResults.ContainsKey("Ct35S") Then
                        contextResult.AdditionalResults("Ct35S") = endResult.AdditionalResults.Ct35S
                    Else
                        contextResult.AdditionalResults.Add("Ct35S", endResult.AdditionalResults.Ct35S)
                    End If
                Next
            End If
        End If

        ' K- entries have the same shape as OKO entries, with the error set when either channel
        ' had a finite Ct.
        If calcedValues.Reagents.Kminus IsNot Nothing Then
            Dim reagent As New List(Of CalculationLib.EndResult)()
            result.ReagentResults.Add("Kminus", reagent)
            If calcedValues.Reagents.Kminus IsNot Nothing Then
                For Each endResult As EndResultData In calcedValues.Reagents.Kminus
                    Dim contextResult As New CalculationLib.EndResult()
                    reagent.Add(contextResult)
                    If endResult.GMI IsNot Nothing Then
                        If contextResult.TestResults.ContainsKey("GMI") Then
                            contextResult.TestResults("GMI") = endResult.GMI
                        Else
                            contextResult.TestResults.Add("GMI", endResult.GMI)
                        End If
                    End If
                    If contextResult.AdditionalResults.ContainsKey("CtVK") Then
                        contextResult.AdditionalResults("CtVK") = endResult.AdditionalResults.CtVK
                    Else
                        contextResult.AdditionalResults.Add("CtVK", endResult.AdditionalResults.CtVK)
                    End If
                    If contextResult.AdditionalResults.ContainsKey("Ct35S") Then
                        contextResult.AdditionalResults("Ct35S") = endResult.AdditionalResults.Ct35S
                    Else
                        contextResult.AdditionalResults.Add("Ct35S", endResult.AdditionalResults.Ct35S)
                    End If
                Next
            End If
        End If

        ' K+ entries carry the GMI value from CalculateEndResult, possibly clamped with a prefix.
        ' IsError and the messages hold the outcome of the K+ range check, not the error text
        ' CalculateEndResult wrote.
        If calcedValues.Reagents.Kplus IsNot Nothing Then
            Dim reagent As New List(Of CalculationLib.EndResult)()
            result.ReagentResults.Add("Kplus", reagent)
            If calcedValues.Reagents.Kplus IsNot Nothing Then
                For Each endResult As EndResultData In calcedValues.Reagents.Kplus
                    Dim contextResult As New CalculationLib.EndResult()
                    reagent.Add(contextResult)
                    If endResult.GMI IsNot Nothing Then
                        If contextResult.TestResults.ContainsKey("GMI") Then
                            contextResult.TestResults("GMI") = endResult.GMI
                        Else
                            contextResult.TestResults.Add("GMI", endResult.GMI)
                        End If
                    End If
                    If contextResult.AdditionalResults.ContainsKey("CtVK") Then
                        contextResult.AdditionalResults("CtVK") = endResult.AdditionalResults.CtVK
                    Else
                        contextResult.AdditionalResults.Add("CtVK", endResult.AdditionalResults.CtVK)
                    End If
                    If contextResult.AdditionalResults.ContainsKey("Ct35S") Then
                        contextResult.AdditionalResults("Ct35S") = endResult.AdditionalResults.Ct35S
                    Else
                        contextResult.AdditionalResults.Add("Ct35S", endResult.AdditionalResults.Ct35S)
                    End If
                Next
            End If
        End If

        ' Samples is Nothing only after the early return for missing source data. A zero-length
        ' array adds no entries.
        If Not calcedValues.Samples Is Nothing Then
            ' Samples are appended by index in array order, matching the filtered sample order, so
            ' the i-th appended entry belongs to the i-th filtered host sample.
            For i = 0 To calcedValues.Samples.Length - 1
                Dim contextResult As New CalculationLib.EndResult()
                result.SamplesResults.Add(contextResult)
                ' For a sample, GMI may hold a computed value, a clamped bound with a prefix, an
                ' error text with Result left unset, or NaN after a failed fit.
                If calcedValues.Samples(i).GMI IsNot Nothing Then
                    If contextResult.TestResults.ContainsKey("GMI") Then
                        contextResult.TestResults("GMI") = calcedValues.Samples(i).GMI
                    Else
                        contextResult.TestResults.Add("GMI", calcedValues.Samples(i).GMI)
                    End If
                End If
                ' Ct values are reported for every sample, including samples whose GMI is an error
                ' or NaN. PositiveInfinity is passed through unchanged.
                If contextResult.AdditionalResults.ContainsKey("CtVK") Then
                    contextResult.AdditionalResults("CtVK") = calcedValues.Samples(i).AdditionalResults.CtVK
                Else
                    contextResult.AdditionalResults.Add("CtVK", calcedValues.Samples(i).AdditionalResults.CtVK)
                End If
                If contextResult.AdditionalResults.ContainsKey("Ct35S") Then
                    contextResult.AdditionalResults("Ct35S") = calcedValues.Samples(i).AdditionalResults.Ct35S
                Else
                    contextResult.AdditionalResults.Add("Ct35S", calcedValues.Samples(i).AdditionalResults.Ct35S)
                End If
            Next
        End If

        ' After a calibration failure or the early return, this reports the default 0.
        If result.AdditionalResults.ContainsKey("CorrelationCoeff") Then
            ' The value is |r| rounded to three decimals. For example, r = -0.99467 is stored as
            ' 0.995.
            result.AdditionalResults("CorrelationCoeff") = calcedValues.AdditionalResults.CorrelationCoeff
        Else
            result.AdditionalResults.Add("CorrelationCoeff", calcedValues.AdditionalResults.CorrelationCoeff)
        End If

        ' K and B are set only when calibration did not fail. Otherwise the line keeps its
        ' defaults, while the points added before the failure are still reported.
        result.Graphs.Add("CalibrationLine", New CalculationLib.GraphContext())
        ' These are the points ExecuteCalculate collected: one per calibrator replicate across all
        ' three levels, in call order. After the early return the collection has no points.
        result.Graphs("CalibrationLine").Components.Add("CalibrationPoints", calcedValues.Graphs.CalibrationLine.CalibrationPoints)
        ' The line holds K (slope) and B (intercept) of the fit, so Y = K*X + B can be drawn over
        ' the points in the same log10 and Ct-delta axes.
        result.Graphs("CalibrationLine").Components.Add("CalibrationLine", calcedValues.Graphs.CalibrationLine.CalibrationLine)

        Return result
    End Function
#End Region

    ''' <summary>
    ''' Runs the whole check and fit on the filtered data set. The early return for missing data
    ''' leaves Samples, every reagent array and the graph line unset. When calibration fails,
    ''' controls and samples are still filled in, but with a NaN GMI. RunStatus starts as OK and is
    ''' only ever moved to Failure.
    ''' </summary>
    Public Function ExecuteCalculate(ByVal SerieValues As SerieData, ByVal ConstValues As ConstData, ByVal SrcRunResults As RunResultsData, ByVal ProcessedRunResults As RunResultsData, ByVal FilteredRunResults As RunResultsData) As Calculator.EndResultsData
        ' A fresh EndResultsData is created on each call. Its Reagents, Graphs and
        ' AdditionalResults objects exist from construction, while Samples and every reagent array
        ' stay Nothing until they are assigned below.
        Dim endResults As New Calculator.EndResultsData()
        endResults.RunStatus = CalculationLib.E_RunStatus.OK

        'Проверка наличия ненулевых исходных данных
        Dim hasCt As Boolean = False
        ' Or evaluates every call, so all six reagents are scanned even after one has found a Ct.
        ' Any single replicate with a Ct other than PositiveInfinity is enough to make hasCt True.
        hasCt = hasCt Or CheckCtForNotNull(FilteredRunResults.Reagents.Kminus)
        hasCt = hasCt Or CheckCtForNotNull(FilteredRunResults.Reagents.Kplus)
        hasCt = hasCt Or CheckCtForNotNull(FilteredRunResults.Reagents.OKO)
        hasCt = hasCt Or CheckCtForNotNull(FilteredRunResults.Reagents.KstGM_01p1)
        hasCt = hasCt Or CheckCtForNotNull(FilteredRunResults.Reagents.KstGM_1p1)
        hasCt = hasCt Or CheckCtForNotNull(FilteredRunResults.Reagents.KstGM_5p1)
        ' This i is also the loop variable of every For loop further down. Each of those loops
        ' sets it back to 0, so its value after the While loop is not carried over.
        Dim i As Integer = 0
        ' Stops scanning samples once any Ct is found. Because And does not short-circuit, both
        ' sides are evaluated on every pass. An empty Samples array skips the loop.
        While i < FilteredRunResults.Samples.Length And Not hasCt
            ' Samples(i) is a SampleMeasureData, which inherits MeasureData, so this call resolves
            ' to the single-measure overload rather than the array one.
            hasCt = hasCt Or CheckCtForNotNull(FilteredRunResults.Samples(i))
            i += 1
        End While

        'Расчет только при наличии как минимум одного не нулевого канала реакции
        If Not hasCt Then
            ' Failure is reported before any calibrator is read. The graph therefore has no
            ' points, CorrelationCoeff stays 0, and Calculate adds no reagent or sample entries.
            endResults.RunStatus = CalculationLib.E_RunStatus.Failure
            endResults.RunComment1 = "Сбой расчёта, нет исходных данных"
            endResults.RunComment2 = "Failure, there is no source data"
            Return endResults
        End If

        ' The flag starts True and is only ever cleared. It is the one switch CalculateEndResult
        ' uses to choose between computing a GMI and returning NaN.
        Dim isRegressionsRight As Boolean = True

        'Расчет коэффицентов линейной регресси и создание списка результатов калибраторов
        Dim lineReg As New LinearRegression()
        ' The flag is passed ByRef to each AddCalibrationPoint call, so a failure in any level
        ' reaches the check below.
        Dim calibrationFailure As Boolean = False

        ' The third argument is a field passed ByRef, so the ReDim inside AddCalibrationPoint
        ' stores the new array straight into endResults.Reagents. If this were changed to a
        ' property, the method would only update a temporary copy and the calibrator results would
        ' stay Nothing.
        AddCalibrationPoint(lineReg, endResults, endResults.Reagents.KstGM_01p1, calibrationFailure, SerieValues.KstGM01pValue, FilteredRunResults.Reagents.KstGM_01p1)
        ' Each level adds one point per replicate. For example, three replicates at each of three
        ' levels give nine points, and replicates of the same level share one X and differ only in
        ' Y.
        AddCalibrationPoint(lineReg, endResults, endResults.Reagents.KstGM_1p1, calibrationFailure, SerieValues.KstGM1pValue, FilteredRunResults.Reagents.KstGM_1p1)
        AddCalibrationPoint(lineReg, endResults, endResults.Reagents.KstGM_5p1, calibrationFailure, SerieValues.KstGM5pValue, FilteredRunResults.Reagents.KstGM_5p1)

        ' A calibration failure, a zero slope or a correlation below the minimum all clear
        ' isRegressionsRight. That flag makes every later call to CalculateEndResult return NaN
        ' instead of a GMI value.
        If calibrationFailure Then
            endResults.RunStatus = CalculationLib.E_RunStatus.Failure
            endResults.RunComment1 = "Сбой калибраторов"
            endResults.RunComment2 = "Calibrators failure"
            isRegressionsRight = False
        Else
            ' K and B are written before the slope and correlation checks, so a run that then
            ' fails on a zero slope or a low |r| still reports the line it rejected.
            endResults.Graphs.CalibrationLine.CalibrationLine.K = lineReg.Slope
            endResults.Graphs.CalibrationLine.CalibrationLine.B = lineReg.Intercept
            ' The stored coefficient is |r| rounded to three decimals. The check against
            ' CorrelationCoeffMin below uses the unrounded |r|, so the stored value can look equal
            ' to the minimum while still failing.
            endResults.AdditionalResults.CorrelationCoeff = Math.Round(Math.Abs(lineReg.CorrelationCoefficient), 3)

            ' A zero slope would make the GMI formula divide by zero, so the run is failed here
            ' before any sample is calculated.
            If lineReg.Slope = 0 Then
                endResults.RunStatus = CalculationLib.E_RunStatus.Failure
                endResults.RunComment1 = "Сбой калибраторов"
                endResults.RunComment2 = "Calibrators failure"
                isRegressionsRight = False
            ElseIf Math.Abs(lineReg.CorrelationCoefficient) < ConstValues.CorrelationCoeffMin Then
                endResults.RunStatus = CalculationLib.E_RunStatus.Failure
                endResults.RunComment1 = "Failure: R^2"
                endResults.RunComment2 = "Сбой: R^2"
                isRegressionsRight = False
            End If
        End If
        'Расчет ОКО
        If FilteredRunResults.Reagents.OKO IsNot Nothing Then
            ' OKO results are built even when calibration failed, because they depend only on the
            ' Green Ct and not on the fit.
            ReDim endResults.Reagents.OKO(FilteredRunResults.Reagents.OKO.Length - 1)
            ' There is one result per filtered OKO replicate, with the same index, so Calculate
            ' can emit them in host order.
            For i = 0 To FilteredRunResults.Reagents.OKO.Length - 1
                endResults.Reagents.OKO(i) = New EndResultData()
                'Значения флюоресценции по Ct
                endResults.Reagents.OKO(i).AdditionalResults.Ct35S = FilteredRunResults.Reagents.OKO(i).FRT.Green.Ct
                endResults.Reagents.OKO(i).AdditionalResults.CtVK = FilteredRunResults.Reagents.OKO(i).FRT.Yellow.Ct
                endResults.Reagents.OKO(i).GMI.Result = Double.NaN
                ' OKO fails only on a finite Green Ct. Its Yellow channel is reported but not
                ' checked.
                If FilteredRunResults.Reagents.OKO(i).FRT.Green.Ct < Double.PositiveInfinity Then
                    ' For example, a Green Ct of 38.2 is below PositiveInfinity and fails, while
                    ' PositiveInfinity passes. Result stays NaN in both cases.
                    endResults.Reagents.OKO(i).GMI.IsError = True
                    endResults.Reagents.OKO(i).GMI.ErrorMessage1 = "OKO failure"
                    endResults.Reagents.OKO(i).GMI.ErrorMessage2 = "Сбой ОКО"
                Else
                    endResults.Reagents.OKO(i).GMI.IsError = False
                    endResults.Reagents.OKO(i).GMI.ErrorMessage1 = Nothing
                    endResults.Reagents.OKO(i).GMI.ErrorMessage2 = Nothing
                End If
            Next
        End If

        'Расчет K-
        If FilteredRunResults.Reagents.Kminus IsNot Nothing Then
            ' Like OKO, K- results do not use the regression and are produced whatever
            ' isRegressionsRight is.
            ReDim endResults.Reagents.Kminus(FilteredRunResults.Reagents.Kminus.Length - 1)
            For i = 0 To FilteredRunResults.Reagents.Kminus.Length - 1
                endResults.Reagents.Kminus(i) = New EndResultData()
                'Значения флюоресценции по Ct
                endResults.Reagents.Kminus(i).AdditionalResults.Ct35S = FilteredRunResults.Reagents.Kminus(i).FRT.Green.Ct
                endResults.Reagents.Kminus(i).AdditionalResults.CtVK = FilteredRunResults.Reagents.Kminus(i).FRT.Yellow.Ct
                endResults.Reagents.Kminus(i).GMI.Result = Double.NaN
                ' K- fails when either channel has any finite Ct, meaning any amplification at all
                ' in the negative control.
                If FilteredRunResults.Reagents.Kminus(i).FRT.Green.Ct < Double.PositiveInfinity Or FilteredRunResults.Reagents.Kminus(i).FRT.Yellow.Ct < Double.PositiveInfinity Then
                    ' For example, Green PositiveInfinity with Yellow 31.4 still fails, because Or
                    ' needs only one finite channel.
                    endResults.Reagents.Kminus(i).GMI.IsError = True
                    endResults.Reagents.Kminus(i).GMI.ErrorMessage1 = "K- failure"
                    endResults.Reagents.Kminus(i).GMI.ErrorMessage2 = "Сбой К-"
                Else
                    endResults.Reagents.Kminus(i).GMI.IsError = False
                    endResults.Reagents.Kminus(i).GMI.ErrorMessage1 = Nothing
                    endResults.Reagents.Kminus(i).GMI.ErrorMessage2 = Nothing
                End If
            Next
        End If

        'Расчет K+
        If FilteredRunResults.Reagents.Kplus IsNot Nothing Then
            ' K+ is scored after isRegressionsRight is final, so it sees the same fit outcome as
            ' the samples.
            ReDim endResults.Reagents.Kplus(FilteredRunResults.Reagents.Kplus.Length - 1)
            For i = 0 To FilteredRunResults.Reagents.Kplus.Length - 1
                ' CalculateEndResult supplies Result, Prefix and the two Ct values. Only IsError
                ' and the two messages are then replaced by the range check below.
                endResults.Reagents.Kplus(i) = CalculateEndResult(FilteredRunResults.Reagents.Kplus(i), lineReg, ConstValues, SerieValues, isRegressionsRight)

                ' NaN never satisfies either comparison. So a K+ result that is NaN, from a failed
                ' fit or an error branch, ends up with IsError False, and this Else branch clears
                ' any error text CalculateEndResult set. A clamped K+ value is compared as
                ' clamped. Both bounds are inclusive passes.
                If endResults.Reagents.Kplus(i).GMI.Result < ConstValues.GmoKplusMin Or endResults.Reagents.Kplus(i).GMI.Result > ConstValues.GmoKplusMax Then
                    ' For example, with GmoKplusMin 0.8 and GmoKplusMax 1.2, a K+ GMI of 1.35
                    ' fails, 1.2 passes and 0.75 fails.
                    endResults.Reagents.Kplus(i).GMI.IsError = True
                    endResults.Reagents.Kplus(i).GMI.ErrorMessage1 = "K+ failure"
                    endResults.Reagents.Kplus(i).GMI.ErrorMessage2 = "Сбой К+"
                Else
                    endResults.Reagents.Kplus(i).GMI.IsError = False
                    endResults.Reagents.Kplus(i).GMI.ErrorMessage1 = Nothing
                    endResults.Reagents.Kplus(i).GMI.ErrorMessage2 = Nothing
                End If
            Next
        End If

        ' One end result per filtered sample, in the same order. Calculate relies on this index
        ' order when it appends SamplesResults. A zero-length Samples array gives a zero-length
        ' result array.
        ReDim endResults.Samples(FilteredRunResults.Samples.Length - 1)
        For i = 0 To FilteredRunResults.Samples.Length - 1
            ' Every sample uses the same lineReg and flag, so all samples in a run share one fit
            ' and one pass or fail state.
            endResults.Samples(i) = CalculateEndResult(FilteredRunResults.Samples(i), lineReg, ConstValues, SerieValues, isRegressionsRight)
        Next

        ' On this path Samples is always set, and each reagent array is set exactly when its
        ' filtered input array was not Nothing.
        Return endResults
    End Function

    ''' <summary>
    ''' True when any replicate has a usable Ct. A Nothing array, meaning the reagent was absent,
    ''' counts as no data.
    ''' </summary>
    Public Function CheckCtForNotNull(ByVal repeatsMeasureData() As MeasureData) As Boolean
        ' A reagent that was absent from the host, or had no entries, has a Nothing array here and
        ' contributes no Ct.
        If repeatsMeasureData Is Nothing Then
            Return False
        End If
        For Each measure As MeasureData In repeatsMeasureData
            ' measure is a MeasureData, so this call binds to the single-measure overload, not
            ' back to this array version. The loop stops at the first replicate with a Ct.
            If CheckCtForNotNull(measure) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Calculate fills every array slot with a New object, and FRT, Green and Yellow are created
    ''' with New in the nested classes, so the member chain below always resolves for measures built
    ''' by Calculate.
    ''' </summary>
    Public Function CheckCtForNotNull(ByVal measureData As MeasureData) As Boolean
        ' PositiveInfinity is the "no Ct" marker. Any other value, including NaN and the default 0
        ' left when a Ct key was missing from the context, counts as present.
        Return measureData.FRT.Green.Ct <> Double.PositiveInfinity Or measureData.FRT.Yellow.Ct <> Double.PositiveInfinity
    End Function

    ''' <summary>
    ''' Adds one calibrator level's replicates to the regression and to the graph points, and
    ''' creates their end results with a NaN GMI. Both endResults and calibrationFailure are written
    ''' back through ByRef. calibrationFailure is only ever set to True, never reset, so a failure
    ''' in one level survives the later levels. A Nothing input array adds nothing and leaves the
    ''' output array unset.
    ''' </summary>
    Public Sub AddCalibrationPoint(ByRef lineReg As LinearRegression, ByRef resultsData As EndResultsData, ByRef endResults() As EndResultData, ByRef calibrationFailure As Boolean, ByVal calibratorValue As Double, ByVal calibratorsMeasureData() As MeasureData)
        ' A Nothing input touches neither the graph nor the regression, and the output array stays
        ' Nothing.
        If Not calibratorsMeasureData Is Nothing Then
            ' The output array has the same length as the input, so result i belongs to replicate
            ' i. For example, three replicates give ReDim(2) and indexes 0 to 2.
            ReDim endResults(calibratorsMeasureData.Length - 1)
            For i = 0 To calibratorsMeasureData.Length - 1
                endResults(i) = New EndResultData()
                ' Calibrators never get a GMI value. Only Result is set to NaN, and IsError and
                ' the messages keep the defaults of a new DigitalTestResult.
                endResults(i).GMI.Result = Double.NaN
                ' The Ct values are reported exactly as copied, including PositiveInfinity, so the
                ' host sees which channel failed to amplify.
                endResults(i).AdditionalResults.Ct35S = calibratorsMeasureData(i).FRT.Green.Ct
                endResults(i).AdditionalResults.CtVK = calibratorsMeasureData(i).FRT.Yellow.Ct

                Dim calibrationPoint As New CalculationLib.GraphComponents.GraphPoint()
                ' X is the decimal log of the nominal calibrator value. A value of 1 gives X = 0,
                ' 0.1 gives X = -1, and 5 gives about 0.699. A value of 0 gives -Infinity and a
                ' negative value gives NaN. A calibrator key missing from SerieValues leaves the
                ' value at 0.
                calibrationPoint.X = Math.Log10(calibratorValue)
                ' Y is the Green minus Yellow Ct delta. For example, Green 32.5 and Yellow 26.0
                ' give Y = 6.5. If either Ct is PositiveInfinity, Y is infinite or NaN.
                calibrationPoint.Y = calibratorsMeasureData(i).FRT.Green.Ct - calibratorsMeasureData(i).FRT.Yellow.Ct
                ' Points accumulate across the three calls in call order, in the same collection
                ' that Calculate later puts into the graph.
                resultsData.Graphs.CalibrationLine.CalibrationPoints.Points.Add(calibrationPoint)
                ' The point goes into the regression before the Ct check below. An unamplified
                ' replicate is therefore still part of the fit, and only the calibrationFailure
                ' flag keeps that line from being used.
                lineReg.Add(calibrationPoint.X, calibrationPoint.Y)

                ' A PositiveInfinity on either channel sets the flag. A Ct of 0 left by a missing
                ' host key is not PositiveInfinity and does not set it, even though its point
                ' enters the fit with Y equal to Green minus 0.
                If calibratorsMeasureData(i).FRT.Green.Ct = Double.PositiveInfinity Or calibratorsMeasureData(i).FRT.Yellow.Ct = Double.PositiveInfinity Then
                    calibrationFailure = True
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds one result from a measure. Green is the 35S target and Yellow is the reference (VK).
    ''' A GMI value is only computed when the fit passed and both Ct values are usable. Otherwise
    ''' the result carries an error text, or NaN when the fit failed.
    ''' </summary>
    Public Function CalculateEndResult(ByVal measureData As MeasureData, ByVal lineReg As LinearRegression, ByVal constData As ConstData, serieValues As SerieData, ByVal isRegressionsRight As Boolean) As EndResultData
        Dim endResult As New EndResultData()
        ' The Ct values are copied first, so they are reported on every path, including the NaN
        ' path and the error paths.
        endResult.AdditionalResults.Ct35S = measureData.FRT.Green.Ct
        endResult.AdditionalResults.CtVK = measureData.FRT.Yellow.Ct
        ' When the fit failed, the whole Ct decision tree is skipped and only a NaN Result is
        ' produced.
        If isRegressionsRight Then
            ' A Green Ct of 40 or more, including PositiveInfinity for no amplification, counts as
            ' no target signal. This 40 is fixed here and does not come from ConstData.
            If endResult.AdditionalResults.Ct35S >= 40 Then
                ' This branch uses a strict "greater than" while the reference check further down
                ' uses ">=". So a Yellow Ct exactly equal to CtMax gives "GMO Ct NA" here, but
                ' "Ref Ct NA" when Green Ct is below 40.
                If endResult.AdditionalResults.CtVK > constData.CtMax Then
                    'GMO No Amp
                    endResult.GMI.IsError = True
                    ' This is the case where neither channel is usable: Green at 40 or above and
                    ' Yellow above CtMax. For example, Green and Yellow both PositiveInfinity with
                    ' CtMax 35.
                    endResult.GMI.ErrorMessage1 = "No Amp"
                    endResult.GMI.ErrorMessage2 = "No Amp"
                Else
                    'GMO Ct NA
                    endResult.GMI.IsError = True
                    ' Here the reference amplified within CtMax but the target did not reach below
                    ' 40. For example, Green 41.0 and Yellow 27.3 with CtMax 35.
                    endResult.GMI.ErrorMessage1 = "GMO Ct NA"
                    endResult.GMI.ErrorMessage2 = "GMO Ct NA"
                End If
            Else
                ' Green is below 40 here, so only the reference channel can make the sample
                ' unusable. With CtMax 35, a Yellow Ct of 35.0 or PositiveInfinity both end here.
                If endResult.AdditionalResults.CtVK >= constData.CtMax Then
                    'Ref Ct NA
                    endResult.GMI.IsError = True
                    ' None of the error branches sets Result. It keeps the default of a new
                    ' DigitalTestResult, while IsError and the message carry the reason.
                    endResult.GMI.ErrorMessage1 = "Ref Ct NA"
                    endResult.GMI.ErrorMessage2 = "Ref Ct NA"
                Else
                    'Valid result
                    endResult.GMI.IsError = False
                    ' The delta is Green minus Yellow, the same quantity used as Y for the
                    ' calibration points. For example, Green 30.1 and Yellow 25.0 give 5.1.
                    Dim delta As Double = endResult.AdditionalResults.Ct35S - endResult.AdditionalResults.CtVK
                    ' Inverts the calibration line Y = K*X + B, where Y is the Green minus Yellow
                    ' Ct delta and X is log10 of the calibrator value. For example, with K = -3.32
                    ' and B = 2, a delta of 5.32 gives 10^((5.32 - 2) / -3.32) = 10^-1 = 0.1, and
                    ' a delta of 2 gives 10^0 = 1. The earlier Slope = 0 branch keeps this
                    ' division from running with a zero divisor.
                    Dim calculatedGMI As Double = Math.Round(10.0 ^ ((delta - lineReg.Intercept) / lineReg.Slope), 2)
                    ' Values outside the linear range are clamped to the nearest bound, and the
                    ' prefix marks them as below or above it. Clamping happens after rounding to
                    ' two decimals, so the bounds are compared against the rounded value.
                    If calculatedGMI < constData.LinRangeMin Then
                        ' For example, with LinRangeMin 0.05, a calculated 0.03 is reported as
                        ' 0.05 with the Less prefix.
                        endResult.GMI.Result = constData.LinRangeMin
                        endResult.GMI.Prefix = CalculationLib.E_DigitalResultPrefix.Less
                    ElseIf calculatedGMI > constData.LinRangeMax Then
                        ' For example, with LinRangeMax 10, a calculated 12.4 is reported as 10
                        ' with the More prefix.
                        endResult.GMI.Result = constData.LinRangeMax
                        endResult.GMI.Prefix = CalculationLib.E_DigitalResultPrefix.More
                    Else
                        ' In-range values leave Prefix at its default. Only the two clamping
                        ' branches set it.
                        endResult.GMI.Result = calculatedGMI
                    End If
                End If
            End If
        Else
            ' Only Result is set here. IsError and the messages keep whatever default a new
            ' DigitalTestResult has.
            endResult.GMI.Result = Double.NaN
        End If
        ' The caller gets a new EndResultData every time, so changes ExecuteCalculate makes to a
        ' K+ result affect only that result.
        Return endResult
    End Function


    ''' <summary>
    ''' Nominal calibrator values, which become the X axis after log10.
    ''' </summary>
    Public Class SerieData
        ''' <summary>
        ''' Each value goes through log10 in AddCalibrationPoint, so only positive values give a
        ''' finite X.
        ''' </summary>
        Public KstGM01pValue As Double
        Public KstGM1pValue As Double
        Public KstGM5pValue As Double
    End Class

    ''' <summary>
    ''' Thresholds for the run. LinRangeMin and LinRangeMax clamp the GMI value. CorrelationCoeffMin
    ''' is compared with |r|. CtMax is the limit for the reference (Yellow) Ct. GmoKplusMin and
    ''' GmoKplusMax bound the positive control.
    ''' </summary>
    Public Class ConstData
        ''' <summary>
        ''' All six constants default to 0 when their key is missing from the host context.
        ''' </summary>
        Public LinRangeMin As Double
        Public LinRangeMax As Double
        Public CorrelationCoeffMin As Double
        Public CtMax As Double
        Public GmoKplusMax As Double
        Public GmoKplusMin As Double
    End Class

    ''' <summary>
    ''' With a single member of value 0, this is also the value any unassigned Biomaterial field
    ''' holds.
    ''' </summary>
    Public Enum E_Biomaterials
        NotDetermined
    End Enum

    ''' <summary>
    ''' Ct is PositiveInfinity when the host reports no amplification, and 0 when the host sent no
    ''' Ct at all.
    ''' </summary>
    Public Class ChannelData
        ''' <summary>
        ''' Ct is copied from the host as is. FluorescenceValues stays Nothing when the host sent no
        ''' such key.
        ''' </summary>
        Public Ct As Double
        Public FluorescenceValues() As Double
    End Class

    ''' <summary>
    ''' Groups the two channels of the FRT point, read by every Ct check and by the GMI delta.
    ''' </summary>
    Public Class PointData
        ''' <summary>
        ''' Each PointData creates its own two channel objects, so no two measures share a
        ''' ChannelData.
        ''' </summary>
        Public Yellow As New Calculator.ChannelData()
        Public Green As New Calculator.ChannelData()
    End Class

    ''' <summary>
    ''' Shared shape for reagent replicates and, through SampleMeasureData, for samples.
    ''' </summary>
    Public Class MeasureData
        ''' <summary>
        ''' FRT is created with New, so every MeasureData has a point and two channels even when the
        ''' host sent no FRT point.
        ''' </summary>
        Public FRT As New Calculator.PointData()
    End Class

    ''' <summary>
    ''' Adds the per-sample fields that Calculate copies from the host. Because it inherits
    ''' MeasureData, samples go through CheckCtForNotNull and CalculateEndResult without any
    ''' conversion.
    ''' </summary>
    Public Class SampleMeasureData
        Inherits Calculator.MeasureData
        Public Biomaterial As E_Biomaterials
        Public Age As Double
        Public Sex As CalculationLib.E_Sex
    End Class

    ''' <summary>
    ''' Each array is Nothing when the reagent was missing from the context or had no entries.
    ''' </summary>
    Public Class ReagentsData
        ''' <summary>
        ''' These arrays are filled only by Calculate's copy blocks. ExecuteCalculate reads the
        ''' filtered instance's arrays.
        ''' </summary>
        Public KstGM_01p1() As Calculator.MeasureData
        Public KstGM_1p1() As Calculator.MeasureData
        Public KstGM_5p1() As Calculator.MeasureData
        Public OKO() As Calculator.MeasureData
        Public Kminus() As Calculator.MeasureData
        Public Kplus() As Calculator.MeasureData
    End Class

    ''' <summary>
    ''' One run's inputs: the reagent arrays plus the sample array.
    ''' </summary>
    Public Class RunResultsData
        ''' <summary>
        ''' Samples is Nothing until Calculate ReDims it. Calculate does so in every case, so after
        ''' Calculate it is never Nothing.
        ''' </summary>
        Public Samples() As Calculator.SampleMeasureData
        ''' <summary>
        ''' Created with New, so Calculate can ReDim the reagent arrays directly through Reagents
        ''' without creating this object first.
        ''' </summary>
        Public Reagents As New Calculator.ReagentsData()
    End Class

    ''' <summary>
    ''' The output counterpart of ReagentsData.
    ''' </summary>
    Public Class ReagentsEndResultsData
        ''' <summary>
        ''' Each array is set only when the matching filtered input array was not Nothing and
        ''' ExecuteCalculate got past its early return.
        ''' </summary>
        Public KstGM_01p1() As Calculator.EndResultData
        Public KstGM_1p1() As Calculator.EndResultData
        Public KstGM_5p1() As Calculator.EndResultData
        Public OKO() As Calculator.EndResultData
        Public Kminus() As Calculator.EndResultData
        Public Kplus() As Calculator.EndResultData
    End Class

    Public Class SampleAdditionalResultData
        ''' <summary>
        ''' Both values are copied unchanged from the measure's channels, so PositiveInfinity
        ''' reaches the host as is.
        ''' </summary>
        Public CtVK As Double
        Public Ct35S As Double
    End Class

    Public Class AdditionalResultData
        Public CorrelationCoeff As Double

    End Class

    ''' <summary>
    ''' This is the type EndResultsData uses for its run-level extra values.
    ''' </summary>
    Public Class RunAdditionalResultData
        ''' <summary>
        ''' Stays 0 unless calibration did not fail, in which case ExecuteCalculate stores |r|
        ''' rounded to three decimals.
        ''' </summary>
        Public CorrelationCoeff As Double

    End Class

    ''' <summary>
    ''' Used for reagents and samples alike. Ct35S is the Green Ct and CtVK is the Yellow Ct.
    ''' </summary>
    Public Class EndResultData
        ''' <summary>
        ''' GMI is created with New, so every result holds a DigitalTestResult even when no field of
        ''' it is written.
        ''' </summary>
        Public GMI As New CalculationLib.DigitalTestResult()
        Public AdditionalResults As New Calculator.SampleAdditionalResultData()
    End Class

    ''' <summary>
    ''' Pairs the scatter of calibrator points with the fitted line for the single graph Calculate
    ''' emits.
    ''' </summary>
    Public Class CalibrationLineData
        ''' <summary>
        ''' Both members are created up front, so Calculate can always add them to the graph, even
        ''' after the early return.
        ''' </summary>
        Public CalibrationPoints As New CalculationLib.GraphComponents.GraphPoints()
        Public CalibrationLine As New CalculationLib.GraphComponents.GraphLine()
    End Class

    ''' <summary>
    ''' Holds the one calibration graph; Calculate reads CalibrationLine from it for the result.
    ''' </summary>
    Public Class GraphsData
        Public CalibrationLine As New CalibrationLineData()
    End Class
    ''' <summary>
    ''' RunComment1 and RunComment2 hold the same message in two languages.
    ''' </summary>
    Public Class EndResultsData
        ''' <summary>
        ''' Nothing after the early return. Otherwise there is one entry per filtered sample, in
        ''' order.
        ''' </summary>
        Public Samples() As Calculator.EndResultData
        Public Reagents As New Calculator.ReagentsEndResultsData()
        ''' <summary>
        ''' Holds the enum's default until ExecuteCalculate sets OK at its start; after that it can
        ''' only be moved to Failure.
        ''' </summary>
        Public RunStatus As CalculationLib.E_RunStatus
        Public RunComment1 As String
        Public RunComment2 As String
        ''' <summary>
        ''' Created with New, so AddCalibrationPoint can add points to it without any null check.
        ''' </summary>
        Public Graphs As New Calculator.GraphsData()
        ''' <summary>
        ''' Created with New, so Calculate can read CorrelationCoeff even after the early return,
        ''' when it is still 0.
        ''' </summary>
        Public AdditionalResults As New RunAdditionalResultData()
    End Class
End Class
