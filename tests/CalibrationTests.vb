Imports System.IO
Imports Xunit

''' <summary>
''' The calibration commands against the stand-in's path gain 0.5 and decoder reference 0.3 V; the
''' calibrations play 0.5 V.
''' </summary>
Public Class CalibrationTests

    ''' <summary>
    ''' The decoder run stores 0.3 V; the encoder run then yields 0.6, which is that stored 0.3
    ''' divided by the path gain 0.5.
    ''' </summary>
    <Fact>
    Public Sub DecoderThenEncoderCalibrationUsesTheStoredDecoderValue()
        Using Run As New MacroRun()
            Assert.Equal("completed", Run.Run("decoder calibration", 3, Run.MakeFile("cal.set")))
            Assert.Equal("0.3", Run.Buffer(105))
            ' The .ccl file holds a header line, the side, and the value formatted without a
            ' leading zero, so 0.3 is written as ".3".
            Assert.Equal({"UPV_1GA50_CAL", "decoder", ".3"}, Run.Lines("decoder.ccl"))

            ' Only the file name "cal.set" is passed here, because the file was already created by
            ' the decoder run above.
            Assert.Equal("completed", Run.Run("encoder calibration", 3, "cal.set"))
            Assert.Equal("0.6", Run.Buffer(105))
            Assert.Equal({"UPV_1GA50_CAL", "encoder", ".6"}, Run.Lines("encoder.ccl"))
        End Using
    End Sub

    <Theory>
    <InlineData("mobile input calibration")>
    <InlineData("mobile input speech calibration")>
    Public Sub MobileInputCalibrationRaisesByNetworkLevelAndKeepsTheFilter(ByVal Command As String)
        Using Run As New MacroRun()
            ' Buffer 5 names the filter file and buffer 18 the network level in dB; with 14 at 0.3
            ' and 18 at -6 the result is 0.3 × 0.501187 / 0.5 ≈ 0.300712.
            Assert.Equal("completed", Run.Run(Command, 3, Run.MakeFile("cal.set"), 5, Run.MakeFile("uplink.flt"), 14, "0.3", 18, "-6"))
            ' 0.5 V x 0.3 V x 10^(-6/20) / (0.5 V x 0.5)
            Assert.Equal(0.3 * 10 ^ (-6 / 20) / 0.5, Val(Run.Buffer(105)), 6)
            ' The fourth line of mobile_in.ccl keeps the filter file name, and the value uses the
            ' same "#.######" format as the other .ccl values.
            Assert.Equal({"UPV_1GA50_CAL", "mobile_in", (0.3 * 10 ^ (-6 / 20) / 0.5).ToString("#.######"), "uplink.flt"}, Run.Lines("mobile_in.ccl"))
            ' The filter loaded from buffer 5 must still be selected on the generator once the
            ' calibration ends.
            Assert.Equal("UFIL9", Run.Query("SOUR:FILT?"))
        End Using
    End Sub

    <Fact>
    Public Sub MobileOutputCalibrationMeasuresTheEncoderReference()
        ' With a path gain of 0.25 and a reference of 0.8 V in buffer 15, the measured result is
        ' 0.8 × 0.25 = 0.2.
        Using Run As New MacroRun("--gain", "0.25")
            Assert.Equal("completed", Run.Run("mobile output calibration", 3, Run.MakeFile("cal.set"), 15, "0.8"))
            Assert.Equal("0.2", Run.Buffer(105))
            Assert.Equal("0.800000 V", Run.Query("SOUR:VOLT:REF?"))
            Assert.Equal("CH1", Run.Query("INP:CHAN?"))
        End Using
    End Sub

    ''' <summary>
    ''' Channel 1 writes the mobile_in and mobile_out files, and channel 2 writes the encoder and
    ''' decoder files.
    ''' </summary>
    <Theory>
    <InlineData("in/out calibration", 1, "mobile_in.ccl", "mobile_out.ccl")>
    <InlineData("in/out speech calibration", 2, "encoder.ccl", "decoder.ccl")>
    Public Sub InOutCalibrationStoresBothSidesByChannel(ByVal Command As String, ByVal Channel As Integer, ByVal GeneratorFile As String, ByVal AnalyzerFile As String)
        Using Run As New MacroRun()
            Assert.Equal("completed", Run.Run(Command, 3, Run.MakeFile("cal.set"), 12, Channel, 13, Channel))
            ' The generator side reads back the 0.5 V played, and the analyzer side reads 0.5 ×
            ' 0.5 = 0.25 through the path gain.
            Assert.Equal("0.5", Run.Buffer(105))
            Assert.Equal("0.25", Run.Buffer(106))
            Assert.Equal(".5", Run.Lines(GeneratorFile)(2))
            Assert.Equal(".25", Run.Lines(AnalyzerFile)(2))
            Assert.Equal("CH" & Channel, Run.Query("OUTP:CHAN?"))

            ' Putting a directory in place of the generator file makes the next store fail, so the
            ' run must report the storing error and not complete.
            File.Delete(Run.WorkFile(GeneratorFile))
            Directory.CreateDirectory(Run.WorkFile(GeneratorFile))
            Assert.Equal("error occured", Run.Run(Command, 3, "cal.set", 12, Channel, 13, Channel))
            Assert.Equal("Storing of calibration file failed", Run.Buffer(104))
        End Using
    End Sub

    <Fact>
    Public Sub MissingDefaultSetupIsAnError()
        Using Run As New MacroRun()
            ' With no buffer 3 the command falls back to a default setup path, and the error text
            ' names that path.
            Assert.Equal("error occured", Run.Run("decoder calibration"))
            Assert.Contains("D:\UPV\POLQA_CAL\DecoderCal.set", Run.Buffer(104))
        End Using
    End Sub

    <Fact>
    Public Sub MeasurementLongerThanTheTimeoutEndsAsTimeout()
        Using Run As New MacroRun("--runtime", "5000")
            ' A 5000 ms run against a 1000 ms limit in buffer 2 must end as "timeout".
            Assert.Equal("timeout", Run.Run("decoder calibration", 2, "1000", 3, Run.MakeFile("cal.set")))
            Assert.Equal("timeout", Run.Buffer(104))
        End Using
    End Sub

End Class
