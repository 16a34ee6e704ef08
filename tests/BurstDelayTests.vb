Imports System.IO
Imports Xunit

''' <summary>
''' "load burst delay setup" and "burst delay measurement" against the stand-in's burst waveform.
''' </summary>
Public Class BurstDelayTests

    ''' <summary>
    ''' Builds the burst setup as alternating buffer numbers and values, e.g. 30 → "40" and 31 →
    ''' "800", which AssertBurstSetup later reads back as SOUR:ONT? "40" and SOUR:FREQ? "800 HZ";
    ''' anything in More is appended after the defaults.
    ''' </summary>
    Private Shared Function LoadBurstSetup(ByVal Run As MacroRun, ByVal ParamArray More() As Object) As String
        Dim Buffers As New List(Of Object) From {3, Run.MakeFile("burst.set"), 12, 2, 13, 2, 14, "0.3", 15, "0.6", 30, "40", 31, "800"}
        Buffers.AddRange(More)
        Return Run.Run("load burst delay setup", Buffers.ToArray())
    End Function

    ''' <summary>
    ''' Checks the instrument state that a completed burst load leaves behind; buffer 15 "0.6" shows
    ''' up as the reference "0.600000 V", and the output must be switched on.
    ''' </summary>
    Private Shared Sub AssertBurstSetup(ByVal Run As MacroRun)
        Assert.Equal("40", Run.Query("SOUR:ONT?"))
        Assert.Equal("800 HZ", Run.Query("SOUR:FREQ?"))
        Assert.Equal("-10 DBR", Run.Query("SOUR:VOLT?"))
        Assert.Equal("0.600000 V", Run.Query("SOUR:VOLT:REF?"))
        Assert.Equal("LEV2", Run.Query("DISP:WAV:A:YSO?"))
        Assert.Equal("ON", Run.Query("OUTP?"))
    End Sub

    <Fact>
    Public Sub LoadBurstDelaySetupWithAndWithoutPreconditioning()
        Using Run As New MacroRun()
            ' Writing Debug.txt with this marker is what lets the later asserts find a Debug.log
            ' to read and check for UPVStartPlayMeas.
            File.WriteAllText(Run.WorkFile("Debug.txt"), "RS_UPV_DEBUG")
            Assert.Equal("completed", LoadBurstSetup(Run))
            AssertBurstSetup(Run)
            ' Without buffers 28 and 29 no play-and-measure start is logged, so the plain load
            ' does no preconditioning.
            Assert.DoesNotContain("UPVStartPlayMeas", File.ReadAllLines(Run.WorkFile("Debug.log")))

            ' Adds a precondition wave in buffer 28 and "4" in buffer 29; the same setup must
            ' still result, and only now is a UPVStartPlayMeas logged.
            Assert.Equal("completed", LoadBurstSetup(Run, 28, Run.MakeWave("precondition.wav", 0.5), 29, "4"))
            AssertBurstSetup(Run)
            Assert.Contains("UPVStartPlayMeas", File.ReadAllLines(Run.WorkFile("Debug.log")))
        End Using
    End Sub

    <Theory>
    <InlineData(100)>
    <InlineData(237)>
    Public Sub BurstDelayMeasurementFindsTheBurst(ByVal DelayMs As Integer)
        Using Run As New MacroRun("--delay", DelayMs.ToString())
            Assert.Equal("completed", LoadBurstSetup(Run))
            Assert.Equal("completed", Run.Run("burst delay measurement", 19, "curves"))
            ' The analyzer delays the burst by DelayMs milliseconds, and buffer 105 reports it in
            ' seconds: 237 ms must read 0.237, to six decimals.
            Assert.Equal(DelayMs / 1000, Val(Run.Buffer(105)), 6)
            Dim Curve() As String = File.ReadAllLines(Assert.Single(Run.FilesIn("curves")))
            ' The last value of the single curve file written to folder 19 must lie between 0.99
            ' and 1.0.
            Assert.InRange(Val(Curve(Curve.Length - 1)), 0.99, 1.0)
        End Using
    End Sub

    <Fact>
    Public Sub ClickOutsideTheBurstRaisesTheThreshold()
        ' A click at 900 ms lies outside the burst, yet buffer 105 must still give the 0.1 s burst
        ' position, so the click cannot be taken as the burst.
        Using Run As New MacroRun("--click", "900")
            Assert.Equal("completed", LoadBurstSetup(Run))
            Assert.Equal("completed", Run.Run("burst delay measurement", 2, "20000"))
            Assert.Equal(0.1, Val(Run.Buffer(105)), 6)
        End Using
    End Sub

    <Fact>
    Public Sub TimeoutBreaksTheBurstMeasurement()
        ' The measurement runs 3000 ms, but buffer 2 allows only 1000 ms, so both the run status
        ' and buffer 104 must say "timeout".
        Using Run As New MacroRun("--runtime", "3000")
            Assert.Equal("completed", LoadBurstSetup(Run))
            Assert.Equal("timeout", Run.Run("burst delay measurement", 2, "1000"))
            Assert.Equal("timeout", Run.Buffer(104))
        End Using
    End Sub

    <Fact>
    Public Sub TooWeakBurstIsNoSignal()
        Using Run As New MacroRun()
            ' Buffer 7 at "-80" makes the burst too weak to detect, which must end as "error
            ' occured" with "No signal." in buffer 104.
            Assert.Equal("completed", LoadBurstSetup(Run, 7, "-80"))
            Assert.Equal("error occured", Run.Run("burst delay measurement"))
            Assert.Equal("No signal.", Run.Buffer(104))
        End Using
    End Sub

End Class
