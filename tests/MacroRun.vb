Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' One run of the macro as the analyzer starts it: the analyzer stand-in on a free port, a fresh
''' start folder for both, buffers set before and read after the macro's own process exits.
''' </summary>
Public Class MacroRun
    Implements IDisposable

    Public Shared ReadOnly BinFolder As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly StartFolder As String = Path.Combine(Path.GetTempPath(), "macro-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Port As Integer
    Private ReadOnly StandIn As Process
    Private ReadOnly Client As New UPx.Application

    ''' <param name="Options">Stand-in options, e.g. "--firmware", "3.3.1".</param>
    Public Sub New(ParamArray Options() As String)
        Directory.CreateDirectory(Path.Combine(StartFolder, "\Bellefen&Prisator\POLQA_CAL"))
        Dim Probe As New TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        Port = CType(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()
        StandIn = Start("UPVStandIn.exe", "--port " & Port & " " & String.Join(" ", Options))
        StandIn.StandardInput.AutoFlush = True
        Environment.SetEnvironmentVariable("UPX_PORT", Port.ToString())
        For Attempt As Integer = 1 To 100
            Try
                Client.InitTCP("127.0.0.1")
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Private Function Start(ByVal Program As String, ByVal Arguments As String) As Process
        Dim Info As New ProcessStartInfo("mono", """" & Path.Combine(BinFolder, Program) & """ " & Arguments)
        Info.WorkingDirectory = StartFolder
        Info.UseShellExecute = False
        Info.RedirectStandardInput = True
        Info.EnvironmentVariables("UPX_PORT") = Port.ToString()
        Return Process.Start(Info)
    End Function

    ''' <summary>
    ''' A file of the macro's working folder, D:\UPV\POLQA_CAL, which Mono keeps as one literal name.
    ''' </summary>
    Public Function WorkFile(ByVal Name As String) As String
        Return Path.Combine(StartFolder, "D:\UPV\POLQA_CAL\" & Name)
    End Function

    ''' <summary>
    ''' Makes an empty file of that name in the start folder, where the macro and the stand-in find
    ''' it, and returns the name.
    ''' </summary>
    Public Function MakeFile(ByVal Name As String) As String
        File.WriteAllText(Path.Combine(StartFolder, Name), String.Empty)
        Return Name
    End Function

    ''' <summary>
    ''' Makes a silent mono 16-bit WAV file at 48 kHz of that play time in the start folder.
    ''' </summary>
    Public Function MakeWave(ByVal Name As String, ByVal Seconds As Double) As String
        Dim DataSize As Integer = 2 * CInt(48000 * Seconds)
        Using Writer As New BinaryWriter(File.Create(Path.Combine(StartFolder, Name)))
            Writer.Write("RIFF".ToCharArray()) : Writer.Write(36 + DataSize) : Writer.Write("WAVEfmt ".ToCharArray())
            Writer.Write(16) : Writer.Write(1S) : Writer.Write(1S) : Writer.Write(48000) : Writer.Write(96000) : Writer.Write(2S) : Writer.Write(16S)
            Writer.Write("data".ToCharArray()) : Writer.Write(DataSize) : Writer.Write(New Byte(DataSize - 1) {})
        End Using
        Return Name
    End Function

    ''' <summary>
    ''' The files the macro wrote into a folder named in a buffer: names of the form Folder\File in
    ''' the start folder.
    ''' </summary>
    Public Function FilesIn(ByVal Folder As String) As String()
        Return Array.FindAll(Directory.GetFiles(StartFolder), Function(F) Path.GetFileName(F).StartsWith(Folder & ""))
    End Function

    Public Function Lines(ByVal WorkFileName As String) As String()
        Return File.ReadAllLines(WorkFile(WorkFileName))
    End Function

    Public Function Query(ByVal Command As String) As String
        Client.Write(Command)
        Return Client.Read()
    End Function

    Public Sub SetBuffers(ParamArray NumbersAndTexts() As Object)
        For i As Integer = 0 To NumbersAndTexts.Length - 2 Step 2
            Client.Write("SYST:MEM:STR" & NumbersAndTexts(i).ToString() & " '" & NumbersAndTexts(i + 1).ToString() & "'")
        Next
    End Sub

    Public Function Buffer(ByVal Number As Integer) As String
        Return Query("SYST:MEM:STR" & Number & "?")
    End Function

    ''' <summary>
    ''' Sets buffer 1 and the given buffers, runs the macro to its end and returns buffer 102.
    ''' </summary>
    Public Function Run(ByVal Command As String, ParamArray NumbersAndTexts() As Object) As String
        SetBuffers(1, Command)
        SetBuffers(NumbersAndTexts)
        Using Macro As Process = Start("POLQA_Cal_Macro.exe", String.Empty)
            If Not Macro.WaitForExit(180000) Then Macro.Kill()
        End Using
        Return Buffer(102)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Client.Close()
        If Not StandIn.HasExited Then StandIn.Kill()
        StandIn.Dispose()
        Try
            Directory.Delete(StartFolder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
