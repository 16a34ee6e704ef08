Imports Xunit

Public Class FastCorrelatorTests

    ''' <summary>
    ''' Noise-like reference and a copy of it delayed by Delay samples at half the amplitude.
    ''' </summary>
    Private Shared Function PeakLag(ByVal Correlator As FastCorrelator, ByVal Delay As Integer, ByVal ByBlocks As Boolean) As Integer
        ' The fixed seed makes the noise, and so the correlation peak, the same on every run.
        Dim Random As New Random(7), Signal(3999) As Double
        For n As Integer = 0 To Signal.Length - 1
            Signal(n) = Random.NextDouble() - 0.5
        Next
        For n As Integer = 0 To Signal.Length - 1
            ' The degraded sample at n is half the reference sample from Delay steps earlier, and
            ' 0 while n < Delay; If() evaluates only the chosen branch, so Signal(n - Delay) is
            ' never read with a negative index.
            Dim Degraded As Double = If(n >= Delay And n - Delay < Signal.Length, 0.5 * Signal(n - Delay), 0)
            If ByBlocks Then Correlator.LengthUpdate(Signal(n), Degraded) Else Correlator.Update(Signal(n), Degraded)
        Next
        Dim Result() As Single = Correlator.CorrelationResult
        Dim Peak As Integer = 0
        For k As Integer = 1 To Result.Length - 1
            If Result(k) > Result(Peak) Then Peak = k
        Next
        ' The copy has half the amplitude, yet the peak must lie between 0.8 and 1.01, so the test
        ' relies on the result being scaled to the signal level.
        Assert.InRange(Result(Peak), 0.8F, 1.01F)
        Return Peak
    End Function

    <Fact>
    Public Sub UpdateFindsTheDelayedCopy()
        Assert.Equal(123, PeakLag(New FastCorrelator(500, 4000, False), 123, False))
    End Sub

    <Fact>
    Public Sub LengthUpdateFindsTheDelayedCopyInBlocks()
        Assert.Equal(300, PeakLag(New FastCorrelator(500, 4000, False, 512), 300, True))
    End Sub

    <Fact>
    Public Sub BidirectionalCentresLagZero()
        ' In bidirectional mode the expected index is the delay shifted by 250, half the first
        ' constructor argument; delay 40 peaks at 290.
        Assert.Equal(250 + 40, PeakLag(New FastCorrelator(500, 4000, True), 40, False))
    End Sub

End Class
