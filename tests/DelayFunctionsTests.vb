Imports System.IO
Imports Xunit

''' <summary>
''' DelayMeasurementFunctions' public calls that Form1 doesn't make, in this process against the
''' stand-in, on a delay set-up loaded with LoadSetup.
''' </summary>
Public Class DelayFunctionsTests
    Implements IDisposable

    ''' <summary>
    ''' UPVRemote holds the connection in shared state, so each test closes it here; otherwise the
    ''' next InitiateUpx would meet an open connection.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If UPVRemote.UPVConnected Then UPVRemote.CloseUpx()
    End Sub

    ''' <summary>
    ''' Connects to the local analyzer and loads a delay setup with channel 2, reference 0.6 V, 0.3
    ''' and level -3; an empty Signal loads no play file at all.
    ''' </summary>
    Private Shared Function Connect(ByVal Run As MacroRun, ByVal Signal As String) As DelayMeasurementFunctions
        Assert.True(UPVRemote.InitiateUpx("localhost"))
        Dim Delay As New DelayMeasurementFunctions With {.RemoteControlled = True}
        Dim SignalFile As String = If(Signal = String.Empty, String.Empty, Path.Combine(Run.StartFolder, Run.MakeWave(Signal, 1)))
        Assert.True(Delay.LoadSetup(2, 0.6, 0.3, Path.Combine(Run.StartFolder, Run.MakeFile("delay.set")), SignalFile, -3, String.Empty, String.Empty, False))
        Return Delay
    End Function

    <Fact>
    Public Sub RunMultipleThenStatisticsIgnoresHighestAndLowest()
        Using Run As New MacroRun("--delay", "100,120,180")
            Dim Delay As DelayMeasurementFunctions = Connect(Run, "CSS_32k_48kHz.wav")
            Dim Tables As New TableCollection, NewRows() As System.Data.DataRow = Nothing
            ' Three measurements are configured at 100, 120 and 180 ms and come back 10 ms lower,
            ' as 90 to 170 ms; the tolerance of 4/48 ms equals four samples at 48 kHz.
            Assert.True(Delay.RunMultiple("Uplink", 4, 2.0, 0, 10, 3, Path.Combine(Run.StartFolder, "curves"), "A", Tables.DelayResult, NewRows, False))
            Assert.Equal(3, Tables.DelayResult.Rows.Count)
            Assert.Equal(90.0, CDbl(NewRows(0)("Delay")), 4.0 / 48)
            Assert.Equal("CSS_32k_48kHz.wav", NewRows(2)("Signal"))
            Assert.True(File.Exists(CStr(NewRows(2)("CrossCorrelationFile"))))

            ' Statistics must drop the highest and lowest rows for the average, leaving 110, while
            ' min and max still report 90 and 170.
            Dim Statistics As System.Data.DataRow = Delay.Statistics("Uplink", 1, 1, "A", Tables.DelayResult, Tables.DelayStatistics, NewRows)
            Assert.Equal(110.0, CDbl(Statistics("DelayAverage")), 4.0 / 48)
            Assert.Equal(90.0, CDbl(Statistics("DelayMin")), 4.0 / 48)
            Assert.Equal(170.0, CDbl(Statistics("DelayMax")), 4.0 / 48)
            Assert.True(CDate(Statistics("StartTime")) <= CDate(Statistics("EndTime")))
            ' Every new row must carry the "A" identifier that was passed to both calls.
            Assert.All(NewRows, Sub(Row) Assert.Equal("A", Row("AverageIdentifier")))
        End Using
    End Sub

    <Fact>
    Public Sub LengthRunMultipleOnTheLongSignalFindsALongDelay()
        Using Run As New MacroRun("--delay", "700")
            Dim Delay As DelayMeasurementFunctions = Connect(Run, "CSS_64k_48kHz.wav")
            Dim Tables As New TableCollection, NewRows() As System.Data.DataRow = Nothing
            ' The longer 64k signal allows a 700 ms delay to be found, and the requested length of
            ' 1024 is stored in the row.
            Assert.True(Delay.LengthRunMultiple("Downlink", 4, 1024, 2.0, 0, 0, 1, String.Empty, Run.StartFolder, "B", Tables.DelayResult, NewRows, False))
            Assert.Equal(700.0, CDbl(NewRows(0)("Delay")), 4.0 / 48)
            Assert.Equal(1024, NewRows(0)("Length"))
        End Using
    End Sub

    <Fact>
    Public Sub SetupWithoutPlayFunctionIsInappropriate()
        Using Run As New MacroRun()
            Dim Delay As DelayMeasurementFunctions = Connect(Run, String.Empty)
            ' A setup loaded without a play signal must fail before any measurement, leaving
            ' "Inappropriate Setup" in ErrorMessage.
            Assert.False(Delay.RunMultiple("Uplink", 4, 2.0, 0, 0, 1, String.Empty, "C", New TableCollection().DelayResult, Nothing, False))
            Assert.Equal("Inappropriate Setup", Delay.ErrorMessage)
        End Using
    End Sub

End Class
