Imports System.IO
Imports Xunit

''' <summary>
''' Commands run through the macro's own process against the analyzer stand-in.
''' </summary>
Public Class MacroTests

    <Theory>
    <InlineData("3.4.0", "yes")>
    <InlineData("3.3.1", "no")>
    Public Sub CanAveragePOLQAFollowsFirmwareVersion(ByVal Firmware As String, ByVal Expected As String)
        Using Run As New MacroRun("--firmware", Firmware)
            Assert.Equal("completed", Run.Run("can average POLQA"))
            ' Buffer 126 holds the yes/no answer: firmware 3.4.0 gives "yes" and 3.3.1 gives "no".
            Assert.Equal(Expected, Run.Buffer(126))
            Assert.Equal("can average POLQA", Run.Buffer(101))
            ' Buffer 103 must parse as a date, which the macro writes on completion.
            Assert.True(Date.TryParse(Run.Buffer(103), Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub UnknownCommandIsAborted()
        Using Run As New MacroRun()
            Assert.Equal("aborted", Run.Run("tune piano"))
            ' Buffer 104 carries the reason for the abort.
            Assert.Equal("parameters insufficient", Run.Buffer(104))
        End Using
    End Sub

    <Fact>
    Public Sub MalformedVersionFileStopsBeforeTheCommand()
        Using Run As New MacroRun()
            Directory.CreateDirectory(Path.Combine(Run.StartFolder, "D:\UPV\POLQA_CAL"))
            ' With a version.inf of "1.5", buffer 102 reads "empty" and buffer 1 keeps the
            ' command, so the command is never taken up.
            File.WriteAllText(Run.WorkFile("version.inf"), "1.5")
            Assert.Equal("empty", Run.Run("can average POLQA"))
            Assert.Equal("can average POLQA", Run.Buffer(1))
        End Using
    End Sub

End Class
