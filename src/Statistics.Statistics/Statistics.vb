''' <summary>
''' Computes descriptive statistics over Double arrays and provides helpers for the standard normal
''' distribution. Every array routine treats the data as 1-based: element 0 is ignored, and values
''' sit at indices 1 through GetUpperBound(0), so that upper bound is the sample count. Callers get
''' the mean from average and pass it into the variance and standard deviation routines, which never
''' compute it themselves. Normal_Prob supplies the density that CumNorm uses, while CND and
''' inverseNormal stand alone. Tau3 sorts a copy of the data and writes its intermediate moments
''' into a late-bound Risk object.
''' </summary>
Public Class Statistics
    ' A colleciton of functions to perform simple statistical analysis
    Public Shared Function max(ByRef x() As Double) As Double
        Dim I As Integer
        ' Starts from index 1 because element 0 is not data, then folds in indices 2 through the
        ' upper bound.
        max = x(1)
        For I = 2 To x.GetUpperBound(0)
            max = System.Math.Max(max, x(I))
        Next I
    End Function
    Public Shared Function min(ByRef x() As Double) As Double
        Dim I As Integer
        min = x(1)
        For I = 2 To x.GetUpperBound(0)
            min = System.Math.Min(min, x(I))
        Next I
    End Function
    Public Shared Function average(ByRef x() As Double) As Double
        Dim I As Integer, temp As Double
        average = 0.0#
        If IsNothing(x) = False Then
            ' A length above 1 means at least one data element beyond the unused slot; otherwise
            ' the result stays 0.
            If x.Length > 1 Then
                temp = x(1)
                For I = 2 To x.GetUpperBound(0)
                    temp += x(I)
                Next I
                ' Divides by the upper bound, which is the data count: for {unused, 2, 4, 6} the
                ' sum is 12, so the mean is 12 / 3 = 4.
                average = temp / (x.GetUpperBound(0))
            End If
        End If
    End Function
    ''' <summary>
    ''' Population variance about the avg the caller supplies, not a recomputed mean, so passing any
    ''' other value changes the result.
    ''' </summary>
    Public Function variancep(ByRef x() As Double, ByRef avg As Double) As Double
        Dim I As Integer, temp As Double
        variancep = 0.0#
        temp = 0.0#
        If IsNothing(x) = False Then
            If x.Length > 1 Then
                For I = 1 To x.GetUpperBound(0)
                    temp += System.Math.Pow(x(I) - avg, 2)
                Next I
                ' With {unused, 2, 4, 6} and avg 4, the squared deviations 4, 0 and 4 sum to 8,
                ' giving 8 / 3.
                variancep = temp / (x.GetUpperBound(0))
            End If
        End If
    End Function
    Public Shared Function variances(ByRef x() As Double, ByRef avg As Double) As Double
        Dim I As Integer, temp As Double
        variances = 0.0#
        temp = 0.0#
        If IsNothing(x) = False Then
            If x.Length > 1 Then
                For I = 1 To x.GetUpperBound(0)
                    temp += System.Math.Pow(x(I) - avg, 2)
                Next I
                ' Guards the n - 1 divisor, which would be zero for a single data element, by
                ' returning 0 instead; the earlier example gives 8 / 2 = 4.
                If UBound(x, 1) > 1 Then
                    variances = temp / (x.GetUpperBound(0) - 1)
                Else
                    variances = 0
                End If
            End If
        End If
    End Function
    Public Function STDDEVP(ByRef x() As Double, ByRef avg As Double) As Double
        STDDEVP = 0.0#
        If IsNothing(x) = False Then
            If x.Length > 1 Then
                ' Needs at least two data elements; with one, the result is 0 and variancep is not
                ' called.
                If x.GetUpperBound(0) > 1 Then
                    STDDEVP = variancep(x, avg)
                    STDDEVP = System.Math.Sqrt(STDDEVP)
                Else
                    STDDEVP = 0
                End If

            End If
        End If
    End Function
    Public Shared Function STDDEVS(ByRef x() As Double, ByRef avg As Double) As Double
        STDDEVS = 0.0#
        If IsNothing(x) = False Then
            If x.Length > 1 Then
                If x.GetUpperBound(0) > 1 Then
                    STDDEVS = variances(x, avg)
                    STDDEVS = System.Math.Sqrt(STDDEVS)
                Else
                    STDDEVS = 0
                End If

            End If
        End If
    End Function
    Public Function Normal_Prob(z As Double) As Double
        ' Standard normal density exp(-z²/2) / sqrt(2π), about 0.3989 at z = 0.
        Return Math.Exp(-(Math.Pow(z, 2) / 2)) / Math.Sqrt(2 * Math.PI)
    End Function
    Public Function CumNorm(z As Double) As Double
        Dim poly As Double
        Dim density As Double
        Dim t As Double
        Dim k As Double
        ' Works on |z| so the polynomial only sees the right half; the symmetry N(-z) = 1 - N(z)
        ' restores negative inputs at the end.
        k = Math.Abs(z)
        t = 1 / (1 + 0.2316419 * k)
        density = Normal_Prob(k)
        ' The fifth-degree polynomial in t, times the density, estimates the upper tail, so
        ' subtracting it from 1 gives N(k).
        poly = 0.31938153 * t - 0.356563782 * Math.Pow(t, 2) + 1.781477937 * Math.Pow(t, 3) - _
            1.821255978 * Math.Pow(t, 4) + 1.330274429 * Math.Pow(t, 5)
        CumNorm = 1 - density * poly
        If z < 0 Then
            CumNorm = 1 - CumNorm
        End If
    End Function
    Public Function CND(z As Double) As Double
        ' Approximation of cumulative normal distribution
        Dim output As Double
        Dim nx As Long
        Dim root2 As Double
        Dim w As Double
        root2 = 1.41421356237309
        ' Beyond ±7 the result is fixed at 1 or 0 instead of summing the series.
        If z > 7 Then
            output = 1
        ElseIf z < -7 Then
            output = 0
        Else
            ' Sums 13 terms with w from 0.5 to 12.5; the factor exp(-w²/9) makes the later terms
            ' tiny.
            For nx = 0 To 12
                w = nx + 0.5
                output += 1 / w * Math.Exp(-w * w / 9) * Math.Sin(root2 / 3 * w * z)
            Next
            ' The Fourier sum is pi * (N(z) - 1/2).
            output = 0.5 + output / Math.PI
        End If
        Return output
    End Function
    Public Function inverseNormal(uniformRandVar As Double) As Double
        Dim a1 As Double = 2.50662823884
        Dim a2 As Double = -18.61500062529
        Dim a3 As Double = 41.39119773534
        Dim a4 As Double = -25.44106049637
        Dim b1 As Double = -8.4735109309
        Dim b2 As Double = 23.08336743743
        Dim b3 As Double = -21.06224101826
        Dim b4 As Double = 3.13082909833
        Dim c1 As Double = 0.337475482272615
        Dim c2 As Double = 0.976169019091719
        Dim c3 As Double = 0.160797971491821
        Dim c4 As Double = 0.0276438810333863
        Dim c5 As Double = 0.0038405729373609
        Dim c6 As Double = 0.0003951896511919
        Dim c7 As Double = 0.0000321767881768
        Dim c8 As Double = 0.0000002888167364
        Dim c9 As Double = 0.0000003960315187
        Dim x As Double
        Dim tx As Double
        Dim rx As Double
        Dim sx As Double
        ' Centres the probability on 0, so the central branch covers probabilities between 0.08
        ' and 0.92.
        x = uniformRandVar - 0.5
        inverseNormal = 0

        If System.Math.Abs(x) < 0.42 Then
            inverseNormal = x * x
            ' Rational function of x² multiplied by x, which is odd in x, so an input of 0.5 maps
            ' to 0.
            inverseNormal = x * (((a4 * inverseNormal + a3) * inverseNormal + a2) * inverseNormal + a1) / ((((b4 * inverseNormal + b3) * inverseNormal + b2) * inverseNormal + b1) * inverseNormal + 1)
        Else
            ' Tail branch: takes the smaller of p and 1 - p, evaluates a nested polynomial in
            ' log(-log(q)), then restores the sign from x so lower-tail inputs give negative
            ' quantiles.
            inverseNormal = uniformRandVar
            If x > 0 Then inverseNormal = 1 - uniformRandVar
            inverseNormal = Math.Log(-Math.Log(inverseNormal))
            sx = inverseNormal * (c8 + inverseNormal * c9)
            tx = inverseNormal * (c6 + inverseNormal * (c7 + sx))
            rx = inverseNormal * (c4 + inverseNormal * (c5 + tx))
            inverseNormal = c1 + inverseNormal * (c2 + inverseNormal * (c3 + rx))
            If x < 0 Then inverseNormal = -inverseNormal
        End If
    End Function
    ''' <summary>
    ''' L-skewness from probability-weighted moments of the sorted data. Risk must expose indexable
    ''' M and L and a settable Tau3, and M(1) and M(2) are added onto their current values.
    ''' </summary>
    Public Function Tau3(Y() As Double, ByRef Risk As Object) As Double
        ' Using very complex LMOM method
        ' I simplified it by using Tau to approximate Skewness

        Dim N As Integer = Y.GetUpperBound(0)
        Dim i As Integer
        Dim yy(N) As Double
        Array.Copy(Y, yy, Y.Length)
        ' yy has Y's bounds; sorting only indices 1 to N keeps the unused element 0 in place.
        Array.Sort(yy, 1, N)
        Risk.M(0) = average(yy)
        For i = 2 To N
            ' Builds b1 as the sum of (i-1)·y(i) over n(n-1); the loop starts at 2 because the i =
            ' 1 term is zero.
            Risk.M(1) = Risk.M(1) + (i - 1) * yy(i)
        Next i
        Risk.M(1) = Risk.M(1) / N / (N - 1)
        For i = 3 To N
            Risk.M(2) = Risk.M(2) + (i - 1) * (i - 2) * yy(i)
        Next i
        Risk.M(2) = Risk.M(2) / N / (N - 1) / (N - 2)
        'And L-moments
        Risk.L(2) = 2 * Risk.M(1) - Risk.M(0)
        Risk.L(3) = 6 * Risk.M(2) - 6 * Risk.M(1) + Risk.M(0)
        Risk.Tau3 = Risk.L(3) / Risk.L(2) 'lmom
        Tau3 = Risk.Tau3
        'End of lmom
    End Function
End Class
