Imports System.IO
Imports Xunit

''' <summary>
''' "load delay setup" and "delay measurement" against the stand-in's delayed trace.
''' </summary>
Public Class DelayTests

    ''' <summary>
    ''' The default buffers give buffer 7 "-3" as the total level and 15 "0.6" as the reference;
    ''' arguments in More follow the defaults.
    ''' </summary>
    Private Shared Function LoadDelaySetup(ByVal Run As MacroRun, ByVal ParamArray More() As Object) As String
        Dim Buffers As New List(Of Object) From {3, Run.MakeFile("delay.set"), 4, Run.MakeWave("CSS_32k_48kHz.wav", 0.5), 7, "-3", 8, "false",
                                                 12, 2, 13, 2, 14, "0.3", 15, "0.6"}
        Buffers.AddRange(More)
        Return Run.Run("load delay setup", Buffers.ToArray())
    End Function

    <Fact>
    Public Sub LoadDelaySetupWithAndWithoutPreconditioning()
        Using Run As New MacroRun()
            Assert.Equal("completed", LoadDelaySetup(Run))
            Assert.Equal("PLAY", Run.Query("SOUR:FUNC?"))
            Assert.Equal("CSS_32k_48kHz.wav", Run.Query("MMEM:LOAD:ARB?"))
            Assert.Equal("0.600000 V", Run.Query("SOUR:VOLT:REF?"))
            Assert.Equal("-3 DBR", Run.Query("SOUR:VOLT:TOT?"))
            ' The measuring range must be set to 0.213 after the load.
            Assert.Equal(0.213, Val(Run.Query("SENS:VOLT:RANG2:VAL?")), 6)
            Assert.Equal("ON", Run.Query("OUTP?"))

            ' A 1.5 s precondition wave sets the aperture to 1.5 s with the measurement function
            ' off, while the main wave and level are kept.
            Assert.Equal("completed", LoadDelaySetup(Run, 28, Run.MakeWave("precondition.wav", 1.5), 29, "2"))
            Assert.Equal("1.50000 S", Run.Query("SENS:VOLT:APER?"))
            Assert.Equal("OFF", Run.Query("SENS:FUNC?"))
            Assert.Equal("CSS_32k_48kHz.wav", Run.Query("MMEM:LOAD:ARB?"))
            Assert.Equal("-3 DBR", Run.Query("SOUR:VOLT:TOT?"))
        End Using
    End Sub

    <Theory>
    <InlineData("0", 100.0)>
    <InlineData("0", 237.5)>
    <InlineData("empty", 100.0)>
    <InlineData("empty", 237.5)>
    Public Sub DelayMeasurementFindsTheDelay(ByVal CalculationLength As String, ByVal DelayMs As Double)
        Using Run As New MacroRun("--delay", DelayMs.ToString(Globalization.CultureInfo.InvariantCulture))
            Assert.Equal("completed", LoadDelaySetup(Run))
            Assert.Equal("completed", Run.Run("delay measurement", 19, "curves", 26, CalculationLength))
            Assert.Equal(DelayMs, Val(Run.Buffer(105)), 4.0 / 48)
            ' Buffer 106 must lie between 2 and 1000.
            Assert.InRange(Val(Run.Buffer(106)), 2.0, 1000.0)
            Dim Curve() As String = File.ReadAllLines(Assert.Single(Run.FilesIn("curves")))
            Assert.True(Curve.Length > 250)
            ' The curve must have more than 250 lines, and its next-to-last line must not be an
            ' all-zero pair.
            Assert.NotEqual("0.000000" & vbTab & "0.000000", Curve(Curve.Length - 2))
        End Using
    End Sub

    <Fact>
    Public Sub TooLowSignalToNoiseIsAbortedAfterTheRetries()
        Using Run As New MacroRun()
            File.WriteAllText(Run.WorkFile("Debug.txt"), "RS_UPV_DEBUG")
            Assert.Equal("completed", LoadDelaySetup(Run))
            ' With buffers 24, 26 and 27 set this way the S/N stays below the minimum, so the run
            ' ends as "aborted" and gives the reason in buffer 104.
            Assert.Equal("aborted", Run.Run("delay measurement", 24, "1", 26, "0", 27, "1000"))
            Assert.Equal("S/N in delay measurement below specified minimum.", Run.Buffer(104))
            ' Exactly two UPVStartPlayMeas lines are logged, showing that the measurement was
            ' started again before it was aborted.
            Dim Starts As Integer = File.ReadAllLines(Run.WorkFile("Debug.log")).Count(Function(L) L = "UPVStartPlayMeas")
            Assert.Equal(2, Starts)
        End Using
    End Sub

End Class
