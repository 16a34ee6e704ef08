Imports System.IO
Imports Xunit

''' <summary>
''' "load setup" and "run single" against the stand-in (path gain 0.5, score 3.75).
''' </summary>
Public Class POLQATests

    Private Shared Function LoadSetup(ByVal Run As MacroRun, ByVal ParamArray More() As Object) As String
        ' Number/text pairs for SetBuffers; callers append further pairs through More, such as
        ' buffer 25 with a play mode.
        Dim Buffers As New List(Of Object) From {3, Run.MakeFile("polqa.set"), 4, Run.MakeFile("speech.wav"), 6, Run.MakeFile("downlink.flt"),
                                                 7, "-6", 8, "true", 12, 2, 13, 1, 15, "0.6", 16, "0.4"}
        Buffers.AddRange(More)
        Return Run.Run("load setup", Buffers.ToArray())
    End Function

    <Theory>
    <InlineData("single", "SINGLE")>
    <InlineData("empty", "0")>
    Public Sub LoadSetupSetsGeneratorAnalyzerAndPlayMode(ByVal PlayMode As String, ByVal Expected As String)
        Using Run As New MacroRun()
            Assert.Equal("completed", LoadSetup(Run, 25, PlayMode))
            ' The reference voltage of 0.6 V comes from buffer 15.
            Assert.Equal("0.600000 V", Run.Query("SOUR:VOLT:REF?"))
            ' The level of -6 DBR comes from buffer 7.
            Assert.Equal("-6 DBR", Run.Query("SOUR:VOLT:TOT?"))
            Assert.Equal("CH2", Run.Query("OUTP:CHAN?"))
            Assert.Equal("CH1", Run.Query("INP:CHAN?"))
            Assert.Equal(0.284, Val(Run.Query("SENS:VOLT:RANG1:VAL?")), 6)
            ' The filter file named in buffer 6 is loaded into user filter 8, which then becomes
            ' the input filter.
            Assert.Equal("downlink.flt", Run.Query("SENS:UFIL8:FNAM?"))
            Assert.Equal("UFIL8", Run.Query("INP:FILT?"))
            Assert.Equal("ON", Run.Query("SOUR:PLAY:SCAL?"))
            Assert.Equal("ON", Run.Query("OUTP?"))
            ' The answer is upper-cased so that case does not matter; the play mode "empty" is
            ' expected to read back as "0".
            Assert.Equal(Expected, Run.Query("SOUR:PLAY:MODE?").ToUpperInvariant())
        End Using
    End Sub

    <Fact>
    Public Sub LoadSetupWithoutMatchingCalibrationIsAborted()
        Using Run As New MacroRun()
            ' No .ccl calibration file exists yet, so the setup aborts and Trace.log records the
            ' reason.
            Assert.Equal("aborted", Run.Run("load setup", 3, Run.MakeFile("polqa.set"), 7, "0", 8, "false", 12, 2, 13, 2, 14, "0.3"))
            Assert.Contains("no encoder calibration value found", File.ReadAllText(Run.WorkFile("Trace.log")))

            ' The fourth line names other.flt while buffer 5 names uplink.flt, and this mismatch
            ' causes the abort.
            File.WriteAllLines(Run.WorkFile("mobile_in.ccl"), {"UPV_1GA50_CAL", "mobile_in", ".7", "other.flt"})
            ' polqa.set already exists from the first run, so here it is passed by name only.
            Assert.Equal("aborted", Run.Run("load setup", 3, "polqa.set", 5, Run.MakeFile("uplink.flt"), 7, "0", 8, "false", 12, 1, 13, 2, 14, "0.3"))
            Assert.Contains("mobile input calibration file does not match specified generator filter", File.ReadAllText(Run.WorkFile("Trace.log")))
        End Using
    End Sub

    <Fact>
    Public Sub LoadSetupOnChannelOneTakesAMobileInputCalibrationWithoutFilter()
        Using Run As New MacroRun()
            File.WriteAllLines(Run.WorkFile("mobile_out.ccl"), {"UPV_1GA50_CAL", "mobile_out", ".4", Run.MakeFile("downlink.flt")})
            ' This file has no filter line, and on channel 1 (buffer 12 = 1) it is still accepted.
            File.WriteAllLines(Run.WorkFile("mobile_in.ccl"), {"UPV_1GA50_CAL", "mobile_in", ".7"})
            Assert.Equal("completed", Run.Run("load setup", 3, Run.MakeFile("polqa.set"), 6, "downlink.flt", 7, "0", 8, "false", 12, 1, 13, 1))
            ' Buffer 15 is not set, so the 0.7 V comes from the ".7" line of mobile_in.ccl.
            Assert.Equal("0.700000 V", Run.Query("SOUR:VOLT:REF?"))
        End Using
    End Sub

    <Fact>
    Public Sub RunSingleWritesScoreRowAndDegradedFile()
        Using Run As New MacroRun("--score", "3.75")
            ' The setup must complete first, because "run single" works from it.
            Assert.Equal("completed", LoadSetup(Run))
            Assert.Equal("completed", Run.Run("run single", 9, "3", 10, "true", 19, "degraded"))
            Assert.Equal("3.75", Run.Buffer(105))
            Assert.Equal("speech.wav", Run.Buffer(108))
            Assert.Equal("3", Run.Buffer(110))
            Assert.Equal("3.75", Run.Buffer(112))
            ' 0.6 V at -6 dBr through the path gain 0.5, in dBV, plus the analyzer gain of 3 dB
            Assert.Equal(20 * Math.Log10(0.6 * 10 ^ (-6 / 20) * 0.5) + 3, Val(Run.Buffer(113)), 3)
            Assert.Equal("empty", Run.Buffer(114))
            Dim Degraded As String = Run.Buffer(126)
            ' The degraded file sits under the folder named in buffer 19.
            Assert.StartsWith("degraded\", Degraded)
            ' A length above 44 bytes, the size of a plain WAV header, shows the file holds sample
            ' data.
            Assert.True(New FileInfo(Path.Combine(Run.StartFolder, Degraded)).Length > 44)
        End Using
    End Sub

End Class
