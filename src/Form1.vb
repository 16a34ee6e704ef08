Option Compare Text
Imports PELLEVO.CMUCalFunctions
Imports TableCollection
Imports System.IO
''' <summary>
''' Runs one remotely ordered job per process start and then closes. Form1_Load waits for any
''' earlier instance to exit, prepares WorkingDir and opens the remote link. It then reads a command
''' and its parameters from string buffers 1 to 31, runs the command through Calib or Delay, and
''' posts status, results and error text to buffers 101 to 132. GetParameters fills the private
''' fields that the command branches in Form1_Load read, choosing which buffers to read from a
''' per-command Boolean table. Calibration results are kept in .ccl files in WorkingDir and reloaded
''' by later runs whose matching buffer is "empty", so decoder calibration feeds encoder and mobile
''' input calibration, and encoder feeds mobile output. Timer1, armed from buffer 2, sets
''' TimeoutOccurred and breaks a running measurement; Form1_Closed then saves TraceLog to Trace.log,
''' posts the end time and releases the link.
''' </summary>
Public Class Form1



    Inherits System.Windows.Forms.Form

#Region " Windows-Funktionen "

    ''' <summary>
    ''' Sentinel for "no value". It is the largest Single magnitude, not a real NaN, so ordinary
    ''' comparisons work. Every test "x &lt; NaN" below means "x holds a read or measured value". A
    ''' routine that returns exactly this number is treated as having failed.
    ''' </summary>
    Private Const NaN As Double = 3.402823466385E+38
    ''' <summary>
    ''' Calib runs the calibration, setup-load, single-test and firmware-query parts of the
    ''' commands. After each call Form1_Load reads Calib.ErrorMessage, and for setup loads also
    ''' UPVErrorMessage, to build the trace and error text. Timer1_Tick breaks through this object
    ''' for every command that is not one of the four delay commands.
    ''' </summary>
    Private Calib As New CMUCalFunctions
    ''' <summary>
    ''' Delay serves "load delay setup", "load burst delay setup", "delay measurement" and "burst
    ''' delay measurement". Timer1_Tick breaks through this object for exactly those four names, so
    ''' a new delay command has to be added both to the Select in Form1_Load and to the name test in
    ''' Timer1_Tick, or a timeout would break the wrong object.
    ''' </summary>
    Private Delay As New DelayMeasurementFunctions
    ''' <summary>
    ''' In-memory trace of this run. AppendTrace adds timestamped entries and SaveTrace writes all
    ''' of them to Trace.log from Form1_Closed; nothing is written to disk before the form closes.
    ''' </summary>
    Private TraceLog(0) As String
    ''' <summary>
    ''' Root for the .ccl calibration files, version.inf, Debug.txt, Debug.log, Trace.log and the
    ''' default setup and signal files. CheckWorkingDir creates it and fills it from
    ''' ProgramFileDirectory before the connection is opened.
    ''' </summary>
    Private WorkingDir As String = "D:\UPV\POLQA_CAL"
    ''' <summary>
    ''' Holds only its initial value until Form1_Load replaces it with ApplicationFolder() &amp;
    ''' "\Files", which happens before CheckWorkingDir copies from it.
    ''' </summary>
    Private ProgramFileDirectory As String = "C:\Program Files\Bellefen&Prisator\POLQA_CAL\Files"
    ''' <summary>
    ''' Compared in CheckWorkingDir with the version stored in version.inf, and written by
    ''' WriteVersionFile. It must keep three dot-separated numeric parts, or CheckWorkingDir returns
    ''' False and the run ends before connecting.
    ''' </summary>
    Private Version As String = "1.5.0"
    ''' <summary>
    ''' Text of buffer 1 exactly as read, original case kept. The Select statements and the "="
    ''' tests in GetParameters and Timer1_Tick compare it under Option Compare Text, so any
    ''' capitalisation of a command name selects the same branch.
    ''' </summary>
    Private CalCommand As String
    ''' <summary>
    ''' Timer1 interval in milliseconds from buffer 2. The value -1, set when buffer 2 is "empty",
    ''' and 0 both leave the timer off, since the timer is started only for values above zero.
    ''' </summary>
    Private Timeout As Integer = -1
    ''' <summary>
    ''' Set only by Timer1_Tick and never reset. Once it is True, every failure branch in Form1_Load
    ''' reports Timeout instead of the helper's error message, and the final status after the Select
    ''' becomes Timeout.
    ''' </summary>
    Private TimeoutOccurred As Boolean = False

    ''' <summary>
    ''' Setup file from buffer 3, or a per-command default in WorkingDir. GetParameters checks that
    ''' a supplied path exists, but a default path is assigned without that check.
    ''' </summary>
    Private SetupFile As String
    ''' <summary>
    ''' Signal file from buffer 4. When buffer 4 is "empty" it becomes String.Empty, except for
    ''' "load delay setup", which falls back to CSS_32k_48kHz.wav in WorkingDir.
    ''' </summary>
    Private SignalFile As String
    ''' <summary>
    ''' Generator filter path from buffer 5. An "empty" buffer leaves the field untouched, which on
    ''' a fresh start means Nothing; VB string comparison treats Nothing like an empty string, and
    ''' that decides the filter-name check for mobile_in.ccl in GetParameters.
    ''' </summary>
    Private GenFilterFile As String
    ''' <summary>
    ''' Analyzer filter path from buffer 6, handled like GenFilterFile and checked against the name
    ''' stored in mobile_out.ccl.
    ''' </summary>
    Private AnaFilterFile As String
    ''' <summary>
    ''' Generator level from buffer 7. It starts at the sentinel, and an "empty" buffer is an error
    ''' for every command that reads it except "load burst delay setup", which falls back to -10.
    ''' </summary>
    Private GenLevel As Double = NaN
    ''' <summary>
    ''' Flag from buffer 8 that is passed to each setup load. An "empty" buffer is an error rather
    ''' than defaulting to False.
    ''' </summary>
    Private ScalePkToFS As Boolean

    ''' <summary>
    ''' Network level from buffer 18. Only the two mobile input calibrations read it, and they pass
    ''' it to Calib as the last argument.
    ''' </summary>
    Private NetworkLevel As Double = NaN
    ''' <summary>
    ''' Analyzer gain from buffer 9, read for "load setup" and "run single"; an "empty" buffer gives
    ''' 0. Form1_Load passes it to RunSingleTest.
    ''' </summary>
    Private AnaGain As Double = NaN
    ''' <summary>
    ''' Read from buffer 10 for "run single" only; there it is required, and an "empty" buffer is an
    ''' error.
    ''' </summary>
    Private Normalize As Boolean = False
    Private AutoGain As Boolean = False

    ''' <summary>
    ''' Both come from buffer 25, which only "load setup" reads. SpecifyPlayMode chooses which
    ''' LoadSetup overload Form1_Load calls, and PlayModeSingle is passed only when SpecifyPlayMode
    ''' is True.
    ''' </summary>
    Private SpecifyPlayMode As Boolean = False
    Private PlayModeSingle As Boolean = True

    ''' <summary>
    ''' The four calibration values start at the sentinel. GetParameters fills them from buffers 14
    ''' to 17, or from decoder.ccl, encoder.ccl, mobile_out.ccl and mobile_in.ccl when the buffer is
    ''' "empty". A value still at the sentinel means none was found.
    ''' </summary>
    Private DecoderCalValue As Double = NaN
    Private EncoderCalValue As Double = NaN
    Private MobileOutCalValue As Double = NaN
    Private MobileInCalValue As Double = NaN
    ''' <summary>
    ''' Channels from buffers 12 and 13, read as bytes and then limited to 1 or 2. For the three
    ''' setup commands, channel 1 selects the mobile calibration value and channel 2 the encoder or
    ''' decoder value. The in/out calibrations use them to choose the .ccl file that each result is
    ''' stored in.
    ''' </summary>
    Private GenChannel As Byte
    Private AnaChannel As Byte
    ''' <summary>
    ''' Directory from buffer 19, created by GetParameters if missing; String.Empty when "empty". It
    ''' is passed to RunSingleTest, and the delay result writers put their curve file there.
    ''' </summary>
    Private DegradedDir As String


    ''' <summary>
    ''' Delay-measurement settings from buffers 20 to 24. An "empty" buffer gives 0, 32768, 725, 4
    ''' and 3 in that order, and supplied text goes through Val without any range check.
    ''' </summary>
    Private MinimumDelay As Double
    Private CorrelationLength As Integer

    Private AnalysisLength As Integer
    Private SpeedFactor As Byte
    Private MaxRetry As Integer

    ''' <summary>
    ''' For "delay measurement", 0 selects DelayMeasurement and any other value selects
    ''' LengthDelayMeasurement with this length. Buffer 26 resets it to 1024 when "empty", so 0
    ''' arises only from a supplied value.
    ''' </summary>
    Private CalculationLength As Integer = 0
    ''' <summary>
    ''' MinSN is passed to both delay-measurement variants. Buffer 27 "empty" sets it to 2.0, the
    ''' same as its declared value.
    ''' </summary>
    Private MinSN As Double = 2.0

    ''' <summary>
    ''' Last status posted to buffer 102. It is changed only by WriteStatus, which sets it before
    ''' posting.
    ''' </summary>
    Private CurrentStatus As CompletionCode = CompletionCode.Idle
    ''' <summary>
    ''' Single-value result of the four single-value calibrations. Form1_Load compares it with the
    ''' sentinel to choose between storing and posting, or failure handling.
    ''' </summary>
    Private Result As Double

    ''' <summary>
    ''' Each parameter table has 32 entries indexed by input buffer number. Entry k True means
    ''' GetParameters reads buffer k for that command. Entries 0 and 1 are never consulted: buffer 1
    ''' always holds the command, and buffer 2 (timeout) is read for every command whatever entry 2
    ''' says.
    ''' </summary>
    Private DecoderCalParameters() As Boolean = {False, False, True, True, False, False, False, False, False, False, _
                                                 False, False, False, False, False, False, False, False, False, False, _
                                                 False, False, False, False, False, False, False, False, False, False, False, False}

    ''' <summary>
    ''' Encoder calibration reads buffer 3 (setup) and buffer 14, the decoder value, which therefore
    ''' comes from buffer 14 or from decoder.ccl.
    ''' </summary>
    Private EncoderCalParameters() As Boolean = {False, False, True, True, False, False, False, False, False, False, _
                                                 False, False, False, False, True, False, False, False, False, False, _
                                                 False, False, False, False, False, False, False, False, False, False, False, False}

    ''' <summary>
    ''' Mobile output calibration reads buffer 3 and buffer 15, the encoder value, from the buffer
    ''' or from encoder.ccl.
    ''' </summary>
    Private MobileOutCalParameters() As Boolean = {False, False, True, True, False, False, False, False, False, False, _
                                                   False, False, False, False, False, True, False, False, False, False, _
                                                   False, False, False, False, False, False, False, False, False, False, False, False}
    ''' <summary>
    ''' Shared by both mobile input calibrations: buffer 3 (setup), 5 (generator filter), 14
    ''' (decoder value) and 18 (network level).
    ''' </summary>
    Private MobileInCalParameters() As Boolean = {False, False, True, True, False, True, False, False, False, False, _
                                                  False, False, False, False, True, False, False, False, True, False, _
                                                  False, False, False, False, False, False, False, False, False, False, False, False}
    ''' <summary>
    ''' Shared by both in/out calibrations: buffers 3, 5 and 6 (setup and both filters), and 12 and
    ''' 13 (channels). Entries 14 to 17 stay off, because the channels switch them on only for the
    ''' setup commands.
    ''' </summary>
    Private InOutCalParameters() As Boolean = {False, False, True, True, False, True, True, False, False, False, _
                                               False, False, True, True, False, False, False, False, False, False, _
                                               False, False, False, False, False, False, False, False, False, False, False, False}

    ''' <summary>
    ''' "load setup" reads buffers 3 to 9, 12, 13 and 25. GetParameters then switches on one of
    ''' entries 15 or 17 and one of 14 or 16 from the channels; for example, generator 1 and
    ''' analyzer 2 add 17 (mobile input value) and 14 (decoder value).
    ''' </summary>
    Private LoadSetupParameters() As Boolean = {False, False, True, True, True, True, True, True, True, True, _
                                                False, False, True, True, False, False, False, False, False, False, _
                                                False, False, False, False, False, True, False, False, False, False, False, False}

    ''' <summary>
    ''' "run single" reads only buffers 9, 10 and 19 besides the timeout; no setup file or channel
    ''' is read for it.
    ''' </summary>
    Private RunSingleParameters() As Boolean = {False, False, True, False, False, False, False, False, False, True, _
                                                True, False, False, False, False, False, False, False, False, True, _
                                                False, False, False, False, False, False, False, False, False, False, False, False}

    ''' <summary>
    ''' "load delay setup" reads buffers 3 to 8, 12, 13, 28 and 29 (preconditioning file and level),
    ''' plus the calibration entries that the channels switch on.
    ''' </summary>
    Private LoadDelaySetupParameters() As Boolean = {False, False, True, True, True, True, True, True, True, False, _
                                                     False, False, True, True, False, False, False, False, False, False, _
                                                     False, False, False, False, False, False, False, False, True, True, False, False}

    ''' <summary>
    ''' "delay measurement" reads buffer 19 and buffers 20 to 24, 26 and 27; buffer 25 is skipped.
    ''' </summary>
    Private DelayMeasurementParameters() As Boolean = {False, False, True, False, False, False, False, False, False, False, _
                                                       False, False, False, False, False, False, False, False, False, True, _
                                                       True, True, True, True, True, False, True, True, False, False, False, False}


    ''' <summary>
    ''' "load burst delay setup" reads buffers 3, 7, 12, 13 and 28 to 31. Buffers 4, 5, 6 and 8 are
    ''' not read, so the signal file, filter names and ScalePkToFS that Form1_Load passes to
    ''' LoadSetupPrecondition keep their initial field values.
    ''' </summary>
    Private LoadBurstDelaySetupParameters() As Boolean = {False, False, True, True, False, False, False, True, False, False, _
                                                          False, False, True, True, False, False, False, False, False, False, _
                                                          False, False, False, False, False, False, False, False, True, True, True, True}

    ''' <summary>
    ''' "burst delay measurement" reads only buffer 19 besides the timeout. Buffer 20 is not read,
    ''' so the MinimumDelay passed to BurstDelayMeasurement keeps its initial value of 0.
    ''' </summary>
    Private BurstDelayMeasurementParameters() As Boolean = {False, False, True, False, False, False, False, False, False, False, _
                                                            False, False, False, False, False, False, False, False, False, True, _
                                                            False, False, False, False, False, False, False, False, False, False, False, False}

    ''' <summary>
    ''' Used for "can average POLQA". Even with every entry False, GetParameters still reads buffer
    ''' 2 as the timeout.
    ''' </summary>
    Private NoParameters() As Boolean = {False, False, False, False, False, False, False, False, False, False, _
                                         False, False, False, False, False, False, False, False, False, False, _
                                         False, False, False, False, False, False, False, False, False, False, False, False}

    ''' <summary>
    ''' Preconditioning is on only when buffer 28 names an existing file; a path that does not exist
    ''' turns it off without an error.
    ''' </summary>
    Private Precondition As Boolean = False
    Private PreconditionSignalFile As String
    ''' <summary>
    ''' Preconditioning level from buffer 29, +4 when "empty".
    ''' </summary>
    Private PreconditionGenLevel As Double = NaN
    ''' <summary>
    ''' Burst length and frequency from buffers 30 and 31, which only "load burst delay setup"
    ''' reads; "empty" gives 50 and 1000.
    ''' </summary>
    Private BurstLength As Double = 50.0
    Private BurstFrequency As Double = 1000.0
    ''' <summary>
    ''' Field initializers run in declaration order, so WorkingDir must stay declared above this
    ''' line for the path to include it.
    ''' </summary>
    Private DebugLogFile As String = WorkingDir & "\Debug.log"
    ''' <summary>
    ''' Set from Debug.txt by CheckDebugLog at the start of Form1_Load.
    ''' </summary>
    Private DebugLog As Boolean = False

    ''' <summary>
	''' Der Haupteinstiegspunkt für die Anwendung
	''' </summary>
    <STAThread()> _
    Public Shared Sub Main()
        ' Windows Forms needs the STA thread. The whole job runs inside Form1_Load, and the form
        ' closes itself when it is done. Mono then raises ObjectDisposedException as Run tries to
        ' show the closed form; the job is finished by that time.
        Try
            Application.Run(New Form1)
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    ''' <summary>
    ''' The base Form constructor runs first, then InitializeComponent. All the work happens later
    ''' in Form1_Load, which Application.Run triggers when it shows the form.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Connects to "localhost" and returns InitiateUpx's result. On False, Form1_Load skips the
    ''' whole command, posts ErrorOccurred and traces the failed connection.
    ''' </summary>
    Private Function OpenUPVRemote() As Boolean
        Return (InitiateUpx("localhost"))
    End Function

    ''' <summary>
    ''' Guarded by UPVConnected, so Form1_Closed can call it on every path, including a run whose
    ''' connection never opened.
    ''' </summary>
    Private Sub CloseUPVRemote()
        If UPVConnected Then CloseUpx()
    End Sub

    ''' <summary>
    ''' Used for levels, gains and calibration values. Val accepts any text, so False (with Value
    ''' set to the sentinel) appears only when Val itself raises; a malformed number such as "x1"
    ''' becomes 0 and passes.
    ''' </summary>
    Private Function ReadDouble(ByVal Instring As String, ByRef Value As Double) As Boolean
        Try
            ' Val reads the leading number and always uses '.' as the decimal mark. For example,
            ' "-3.5 dB" gives -3.5 and "2,5" gives 2. "abc" gives 0 and still returns True, so
            ' only an exception leads to False.
            Value = Val(Instring)
            Return True
        Catch ex As Exception
            AppendTrace("Error during ReadDouble")
            Value = NaN
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Used for buffers 8 and 10. The return value tells whether the text was a Boolean word at
    ''' all, and Value tells which one. GetParameters reports a read error only on a False return.
    ''' </summary>
    Private Function ReadBoolean(ByVal Instring As String, ByRef Value As Boolean) As Boolean
        Try
            ' Option Compare Text already makes each "=" ignore case, so "tRUE" also counts as
            ' True. Any text that is neither true nor false returns False and leaves Value False.
            Value = Instring = "True" Or Instring = "true" Or Instring = "TRUE"
            If Not Value Then
                If Instring = "False" Or Instring = "false" Or Instring = "FALSE" Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return True
            End If
        Catch ex As Exception
            AppendTrace("Error during ReadBoolean")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Used for the channel buffers 12 and 13. "0" passes here and is rejected afterwards by the
    ''' 1-to-2 range check in GetParameters.
    ''' </summary>
    Private Function ReadByte(ByVal Instring As String, ByRef Value As Byte) As Boolean
        Try
            ' Convert.ToByte raises for text outside 0 to 255 or with a fraction: "3" passes,
            ' while "300" and "1.5" return False.
            Value = Convert.ToByte(Instring)
            Return True
        Catch ex As Exception
            AppendTrace("Error during ReadByte")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Used only for buffer 2. A negative number passes here and then leaves the timer off, the
    ''' same as the -1 used for "empty".
    ''' </summary>
    Private Function ReadInteger(ByVal Instring As String, ByRef Value As Integer) As Boolean
        Try
            ' Convert.ToInt32 accepts only whole-number text: "5000" passes, while "5e3" returns
            ' False.
            Value = Convert.ToInt32(Instring)
            Return True
        Catch ex As Exception
            AppendTrace("Error during ReadInteger")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Date.Now.ToString follows the current culture, so the timestamps in Trace.log use the
    ''' machine's date format. A tab separates the time from the message.
    ''' </summary>
    Private Sub AppendTrace(ByVal Message As String)
        ' Grows the array by one per message. Element 0 is declared by TraceLog(0) and never
        ' filled, so the saved trace starts with an empty line.
        ReDim Preserve TraceLog(TraceLog.Length)
        TraceLog(TraceLog.Length - 1) = Date.Now.ToString & vbTab & Message
    End Sub

    ''' <summary>
    ''' Buffer 104 holds one text only, and each call overwrites it, so after a run it shows the
    ''' last error written. For example, a "setup file ... not found" from GetParameters is replaced
    ''' by "parameters insufficient" from Form1_Load. Without a connection nothing is written.
    ''' </summary>
    Private Sub WriteErrorInfo(ByVal Content As String)
        Try
            ' Buffer 104 holds the error text. It is written through UPVCommand2 instead of
            ' WriteBuffer because WriteBuffer's Catch calls this method, and a failing WriteBuffer
            ' must not be entered again from there.
            If UPVConnected Then UPVCommand2("SYST:MEM:STR104 '" & Content & "'")
        Catch ex As Exception
            AppendTrace("Error during WriteErrorInfo")
            AppendTrace(ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Buffer 102 holds the status text. A code outside the listed cases writes nothing and leaves
    ''' the previous text in place.
    ''' </summary>
    Private Sub WriteCurrentStatus()
        Try
            Select Case CurrentStatus
                Case CompletionCode.Idle
                    WriteBuffer(102, "idle")
                Case CompletionCode.Running
                    WriteBuffer(102, "running")
                Case CompletionCode.Completed
                    WriteBuffer(102, "completed")
                Case CompletionCode.ErrorOccurred
                    WriteBuffer(102, "error occured")
                Case CompletionCode.Aborted
                    WriteBuffer(102, "aborted")
                Case CompletionCode.Timeout
                    WriteBuffer(102, "timeout")
            End Select
        Catch ex As Exception
            WriteErrorInfo("Error during WriteCurrentStatus")
            AppendTrace("Error during WriteCurrentStatus")
            AppendTrace(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' CurrentStatus is set before posting, so it keeps the new code even if writing buffer 102
    ''' fails.
    ''' </summary>
    Private Sub WriteStatus(ByVal MyStatus As CompletionCode)
        Try
            CurrentStatus = MyStatus
            WriteCurrentStatus()
        Catch ex As Exception
            WriteErrorInfo("Error during WriteStatus")
            AppendTrace("Error during WriteStatus")
            AppendTrace(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when WorkingDir exists, either just created or already there, and its shipped
    ''' files are current. Any exception ends in the Catch, which has no Return and so yields the
    ''' default False; Form1_Load then closes before connecting.
    ''' </summary>
    Private Function CheckWorkingDir() As Boolean

        Try
            Dim TargetFile As String
            Dim FileEntry As String
            Dim FileFields() As String

            If Not Directory.Exists(WorkingDir) Then
                Directory.CreateDirectory(WorkingDir)

                ' A missing ProgramFileDirectory is not an error: WorkingDir stays empty and the
                ' method still returns True.
                If Directory.Exists(ProgramFileDirectory) Then
                    For Each FileEntry In Directory.GetFiles(ProgramFileDirectory)
                        ' First creation copies without overwrite and writes no version.inf, so
                        ' the next start takes the full-copy path once more.
                        TargetFile = WorkingDir & "\" & FileEntry.Substring(FileEntry.LastIndexOf("\") + 1)
                        File.Copy(FileEntry, TargetFile)
                    Next
                End If
            Else

                Dim VersionFile As String
                Dim CurrentVer As Integer
                Dim NewerVer As Integer
                Dim AllCopied As Boolean

                ' A missing version.inf forces a full copy that overwrites files of the same name
                ' and then writes version.inf.
                If Not File.Exists(WorkingDir & "\version.inf") Then
                    AllCopied = True

                Else
                    FileFields = Version.Split(".")
                    If FileFields.Length = 3 Then
                        ' Versions compare as major*1000000 + minor*1000 + patch, e.g. "1.5.0"
                        ' gives 1005000. Minor and patch are assumed to be below 1000. Anything
                        ' other than three dot-separated parts returns False, and Form1_Load then
                        ' closes.
                        NewerVer = (Val(FileFields(0)) * 1000000) + (Val(FileFields(1)) * 1000) + Val(FileFields(2))
                    Else
                        Return False
                    End If

                    ' File number 9 is used only for version.inf in this method.
                    FileOpen(9, WorkingDir & "\version.inf", OpenMode.Input)
                    ' Input strips the quotes that WriteLine puts around strings. version.inf must
                    ' keep being written with WriteLine below for this read to return the bare
                    ' version.
                    Input(9, VersionFile)
                    FileClose(9)

                    ' The stored version is parsed the same way. For example, a stored "1.4.9"
                    ' gives 1004009, which is below 1005000, so the copy runs. A stored text
                    ' without three parts returns False.
                    FileFields = VersionFile.Split(".")
                    If FileFields.Length = 3 Then
                        CurrentVer = (Val(FileFields(0)) * 1000000) + (Val(FileFields(1)) * 1000) + Val(FileFields(2))
                    Else
                        Return False
                    End If

                    ' An equal or higher stored version copies nothing, so files edited in
                    ' WorkingDir are kept.
                    If NewerVer > CurrentVer Then
                        AllCopied = True

                    End If
                End If

                If AllCopied Then
                    If Directory.Exists(ProgramFileDirectory) Then
                        For Each FileEntry In Directory.GetFiles(ProgramFileDirectory)
                            TargetFile = WorkingDir & "\" & FileEntry.Substring(FileEntry.LastIndexOf("\") + 1)
                            ' Overwrite is on, so an upgrade replaces any edited file in
                            ' WorkingDir that has the same name as a shipped file.
                            File.Copy(FileEntry, TargetFile, True)
                        Next
                    End If
                    If File.Exists(WorkingDir & "\version.inf") Then
                        File.Delete(WorkingDir & "\version.inf")
                    End If
                    FileOpen(9, WorkingDir & "\version.inf", OpenMode.Output)
                    WriteLine(9, Version)
                    FileClose(9)

                End If

            End If

            ' Reached after either branch; the first-creation branch and the version check both
            ' end here with True.
            Return True
        Catch ex As Exception
            WriteLineDebugLog("Error during CheckWorkingDir")
            ' FileClose without arguments closes every file opened with FileOpen, so no file
            ' number stays open after the failure.
            FileClose()
            AppendTrace("Error during CheckWorkingDir")
            AppendTrace(ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Returns True once UPVCommand2 returns without raising. On an exception it writes buffer 104
    ''' and falls through to the default False, which WriteResultValue and the other result writers
    ''' pass on to Form1_Load.
    ''' </summary>
    Private Function WriteBuffer(ByVal BufferNo As Byte, ByVal Content As String) As Boolean
        Try
            ' Empty content is not traced, so clearing the 63 buffers at start does not fill the
            ' trace.
            If Content <> String.Empty Then AppendTrace("Buffer " & BufferNo.ToString & " := " & Content)
            ' Content is sent between single quotes as it is, so it must not contain a single
            ' quote itself. Output buffers: 101 command echo, 102 status, 103 end time, 104 error
            ' text, 105 and 106 main results, 107 to 126 result row columns.
            UPVCommand2("SYST:MEM:STR" & BufferNo.ToString & " '" & Content & "'")
            Return True
        Catch ex As Exception
            WriteErrorInfo("Error during WriteBuffer, BufferNo = " & BufferNo.ToString & "  Content = " & Content)
            AppendTrace("Error during WriteBuffer, BufferNo = " & BufferNo.ToString & "  Content = " & Content)
            AppendTrace(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Each input buffer is read through here once per command. GetParameters compares the returned
    ''' text with "empty" to tell a missing value from a supplied one.
    ''' </summary>
    Private Function ReadBuffer(ByVal BufferNo As Byte) As String
        Dim Result As String = "E"
        Try
            ' On failure the initial "E" is returned. It is not "empty", so callers treat it as a
            ' supplied value; for example, an unreadable buffer 1 ends as "command invalid".
            Result = UPVQuery2("SYST:MEM:STR" & BufferNo.ToString & "?")
        Catch ex As Exception
            WriteErrorInfo("Error during ReadBuffer, BufferNo = " & BufferNo.ToString & "  Result = " & Result)
            AppendTrace("Error during ReadBuffer, BufferNo = " & BufferNo.ToString & "  Result = " & Result)
            AppendTrace(ex.ToString)
        End Try
        Return Result

    End Function


    ''' <summary>
    ''' Declared without a return type, so it returns Object, which stays Nothing because there is
    ''' no Return; callers ignore it. The loop's Integer counter is passed to the Byte parameter,
    ''' and 132 fits in a Byte.
    ''' </summary>
    Private Function ClearOutBuffers()
        Try
            ' The range 101 to 132 covers the output buffers named in WriteBuffer and also 127 to
            ' 132.
            For BufferCounter As Integer = 101 To 132
                WriteBuffer(BufferCounter, String.Empty)
            Next

        Catch ex As Exception
            WriteErrorInfo("Error during ClearOutBuffers")
            AppendTrace("Error during ClearOutBuffers")
            AppendTrace(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Buffer 1 is cleared as well, so the command text of this run does not stay in buffer 1 after
    ''' the run.
    ''' </summary>
    Private Function ClearInBuffers()
        Try
            For BufferCounter As Integer = 1 To 31
                WriteBuffer(BufferCounter, String.Empty)
            Next

        Catch ex As Exception
            WriteErrorInfo("Error during ClearInBuffers")
            AppendTrace("Error during ClearInBuffers")
            AppendTrace(ex.ToString)
        End Try

    End Function


    ''' <summary>
    ''' Reads buffer 1 for the command, then the buffers its table selects, filling the fields used
    ''' by Form1_Load. An exception ends in the Catch and returns the default False, which
    ''' Form1_Load treats like insufficient parameters.
    ''' </summary>
    Private Function GetParameters() As Boolean
        Try
            ' Starts True; only the parameter checks below clear it.
            Dim Properly As Boolean = True
            Dim ReturnValue As String
            Dim FileName As String
            ' When buffer 1 is "empty", nothing else is read: GetParameters writes "no command" to
            ' buffer 104 and returns False, and Form1_Load then posts Aborted.
            ReturnValue = ReadBuffer(1)
            ' "empty" is taken as the marker for a buffer with no value. Any other text, including
            ' an empty string, counts as supplied.
            If ReturnValue <> "empty" Then
                CalCommand = ReturnValue
                ' The echo in buffer 101 comes before the command is validated, so an unknown
                ' command is echoed too, and then reported as "command invalid" in buffer 104.
                WriteBuffer(101, CalCommand)
                AppendTrace("Command = " & CalCommand)
                WriteLineDebugLog("Command = " & CalCommand)

                Dim ParameterTable As Boolean()
                ' Under Option Compare Text this match ignores case, so "Run Single" selects the
                ' same branch as "run single". The same holds for every "empty" test below.
                Select Case CalCommand
                    Case "decoder calibration"
                        ParameterTable = DecoderCalParameters
                    Case "encoder calibration"
                        ParameterTable = EncoderCalParameters
                    Case "mobile input calibration"
                        ParameterTable = MobileInCalParameters
                    Case "mobile input speech calibration"
                        ParameterTable = MobileInCalParameters
                    Case "mobile output calibration"
                        ParameterTable = MobileOutCalParameters
                    Case "in/out calibration"
                        ParameterTable = InOutCalParameters
                    Case "in/out speech calibration"
                        ParameterTable = InOutCalParameters
                    Case "load setup"
                        ParameterTable = LoadSetupParameters
                    Case "run single"
                        ParameterTable = RunSingleParameters
                    Case "load delay setup"
                        ParameterTable = LoadDelaySetupParameters
                    Case "load burst delay setup"
                        ParameterTable = LoadBurstDelaySetupParameters
                    Case "delay measurement"
                        ParameterTable = DelayMeasurementParameters
                    Case "burst delay measurement"
                        ParameterTable = BurstDelayMeasurementParameters
                    Case "can average POLQA"
                        ParameterTable = NoParameters
                    Case Else
                        WriteErrorInfo("command invalid")
                        AppendTrace("command invalid")
                        WriteLineDebugLog("command invalid")
                        Return False
                End Select
                ' Buffer 2 is read for every known command, whatever entry 2 of the table holds.
                ReturnValue = ReadBuffer(2)
                AppendTrace("Buffer(2) = " & ReturnValue)
                If ReturnValue <> "empty" Then
                    ' Buffer 2 is given in milliseconds for Timer1. A text that is not an integer
                    ' fails here; a missing value disables the timer with -1.
                    If Not ReadInteger(ReturnValue, Timeout) Then
                        WriteErrorInfo("error when reading timeout")
                        AppendTrace("error when reading timeout")
                        WriteLineDebugLog("error when reading timeout")
                        Properly = False
                    End If
                Else
                    AppendTrace("no timeout information. timeout disabled")
                    Timeout = -1
                End If

                ' Entry 3 is set in every table except those for run single, delay measurement,
                ' burst delay measurement and NoParameters.
                If ParameterTable(3) Then
                    SetupFile = ReadBuffer(3)
                    AppendTrace("Buffer(3) = " & SetupFile)
                    If SetupFile <> "empty" Then
                        If Not File.Exists(SetupFile) Then
                            WriteErrorInfo("setup file " & SetupFile & " not found")
                            AppendTrace("setup file '" & SetupFile & "' not found")
                            WriteLineDebugLog("setup file '" & SetupFile & "' not found")
                            Properly = False
                        End If
                    Else
                        ' Only the calibration commands have a default setup file. Other commands
                        ' that read buffer 3 fail when it is empty.
                        Select Case CalCommand
                            Case "decoder calibration"
                                SetupFile = WorkingDir & "\DecoderCal.set"
                                AppendTrace("no setup file specified, using '" & SetupFile & "'")
                            Case "encoder calibration"
                                SetupFile = WorkingDir & "\DecoderCal.set"
                                AppendTrace("no setup file specified, using '" & SetupFile & "'")
                            Case "mobile input calibration"
                                SetupFile = WorkingDir & "\UplinkCal.SET"
                                AppendTrace("no setup file specified, using '" & SetupFile & "'")
                                ParameterTable = MobileInCalParameters
                            Case "mobile input speech calibration"
                                SetupFile = WorkingDir & "\UplinkSpeechCal.SET"
                                AppendTrace("no setup file specified, using '" & SetupFile & "'")
                            Case "mobile output calibration"
                                SetupFile = WorkingDir & "\DownlinkCal.set"
                                AppendTrace("no setup file specified, using '" & SetupFile & "'")
                            Case "in/out calibration"
                                SetupFile = WorkingDir & "\LoopCal.SET"
                                AppendTrace("no setup file specified, using '" & SetupFile & "'")
                            Case "in/out speech calibration"
                                SetupFile = WorkingDir & "\LoopCal.SET"
                                AppendTrace("no setup file specified, using '" & SetupFile & "'")
                            Case Else
                                WriteErrorInfo("no setup file specified")
                                AppendTrace("no setup file specified")
                                WriteLineDebugLog("no setup file specified")
                                Properly = False
                        End Select
                    End If

                End If


                ' Entry 4 is set only for "load setup" and "load delay setup".
                If ParameterTable(4) Then
                    ReturnValue = ReadBuffer(4)
                    AppendTrace("Buffer(4) = " & ReturnValue)
                    If ReturnValue <> "empty" Then
                        SignalFile = ReturnValue
                        If Not File.Exists(SignalFile) Then
                            WriteErrorInfo("signal file " & SignalFile & " not found")
                            AppendTrace("signal file '" & SignalFile & "' not found")
                            WriteLineDebugLog("signal file '" & SignalFile & "' not found")
                            Properly = False
                        End If
                    ElseIf CalCommand = "load delay setup" Then
                        ' Only "load delay setup" has a default signal file. For other commands an
                        ' empty buffer 4 means no signal file.
                        SignalFile = WorkingDir & "\CSS_32k_48kHz.wav"
                    Else
                        SignalFile = String.Empty
                    End If
                End If

                ' An "empty" buffer 5 leaves GenFilterFile unchanged rather than clearing it; a
                ' supplied path must exist.
                If ParameterTable(5) Then
                    ReturnValue = ReadBuffer(5)
                    AppendTrace("Buffer(5) = " & ReturnValue)
                    If ReturnValue <> "empty" Then
                        GenFilterFile = ReturnValue
                        If Not File.Exists(GenFilterFile) Then
                            WriteErrorInfo("generator filter file " & GenFilterFile & " not found")
                            AppendTrace("generator filter file '" & GenFilterFile & "' not found")
                            WriteLineDebugLog("generator filter file '" & GenFilterFile & "' not found")
                            Properly = False
                        End If
                    End If
                End If


                If ParameterTable(6) Then
                    ReturnValue = ReadBuffer(6)
                    AppendTrace("Buffer(6) = " & ReturnValue)
                    If ReturnValue <> "empty" Then
                        AnaFilterFile = ReturnValue
                        If Not File.Exists(AnaFilterFile) Then
                            WriteErrorInfo("analyzer filter file " & AnaFilterFile & " not found")
                            AppendTrace("analyzer filter '" & AnaFilterFile & "' not found")
                            WriteLineDebugLog("analyzer filter '" & AnaFilterFile & "' not found")
                            Properly = False
                        End If
                    End If
                End If


                ' Unlike most numeric buffers, buffer 7 has no default except for "load burst
                ' delay setup". Val reads "-6 dB" as -6, while "empty" for "load setup" is an
                ' error.
                If ParameterTable(7) Then
                    ReturnValue = ReadBuffer(7)
                    AppendTrace("Buffer(7) = " & ReturnValue)
                    If ReturnValue <> "empty" Then

                        If Not ReadDouble(ReturnValue, GenLevel) Then
                            WriteErrorInfo("error when reading generator level")
                            AppendTrace("error when reading generator level")
                            WriteLineDebugLog("error when reading generator level")
                            Properly = False
                        End If
                    ElseIf CalCommand = "load burst delay setup" Then
                        AppendTrace("no generator level specified, set to -10 dB")
                        GenLevel = -10.0
                    Else
                        WriteErrorInfo("no generator level specified")
                        AppendTrace("no generator level specified")
                        WriteLineDebugLog("no generator level specified")
                        Properly = False
                    End If
                End If


                ' Buffer 8 must hold "true" or "false" in any case; other text, including an empty
                ' string, is an error.
                If ParameterTable(8) Then
                    ReturnValue = ReadBuffer(8)
                    AppendTrace("Buffer(8) = " & ReturnValue)
                    If ReturnValue <> "empty" Then

                        If Not ReadBoolean(ReturnValue, ScalePkToFS) Then
                            WriteErrorInfo("error when reading ScalePkToFS")
                            AppendTrace("error when reading ScalePkToFS")
                            WriteLineDebugLog("error when reading ScalePkToFS")
                            Properly = False
                        End If
                    Else
                        WriteErrorInfo("no ScalePkToFS information specified")
                        AppendTrace("no ScalePkToFS information specified")
                        WriteLineDebugLog("no ScalePkToFS information specified")
                        Properly = False
                    End If
                End If

                ' Read for "load setup" and "run single"; an "empty" buffer is not an error here.
                If ParameterTable(9) Then
                    ReturnValue = ReadBuffer(9)
                    AppendTrace("Buffer(9) = " & ReturnValue)
                    If ReturnValue <> "empty" Then

                        If Not ReadDouble(ReturnValue, AnaGain) Then
                            WriteErrorInfo("error when reading analyzer gain")
                            AppendTrace("error when reading analyzer gain")
                            WriteLineDebugLog("error when reading analyzer gain")
                            Properly = False
                        End If
                    Else
                        ' An empty buffer 9 gives zero gain, not an error.
                        AppendTrace("no analyzer gain specified. Analyzer gain set to zero.")
                        AnaGain = 0.0
                    End If
                End If


                ' Buffer 10 is read only for "run single".
                If ParameterTable(10) Then
                    ReturnValue = ReadBuffer(10)
                    AppendTrace("Buffer(10) = " & ReturnValue)
                    If ReturnValue <> "empty" Then

                        If Not ReadBoolean(ReturnValue, Normalize) Then
                            WriteErrorInfo("error when reading Normalize")
                            AppendTrace("error when reading Normalize")
                            WriteLineDebugLog("error when reading Normalize")
                            Properly = False
                        End If
                    Else
                        WriteErrorInfo("no Normalize information specified")
                        AppendTrace("no Normalize information specified")
                        WriteLineDebugLog("no Normalize information specified")
                        Properly = False
                    End If
                End If


                If ParameterTable(11) Then
                    ReturnValue = ReadBuffer(11)
                    AppendTrace("Buffer(11) = " & ReturnValue)
                    If ReturnValue <> "empty" Then

                        If Not ReadBoolean(ReturnValue, AutoGain) Then
                            WriteErrorInfo("error when reading AutoGain")
                            AppendTrace("error when reading AutoGain")
                            WriteLineDebugLog("error when reading AutoGain")
                            Properly = False
                        End If
                    Else
                        WriteErrorInfo("no AutoGain information specified")
                        AppendTrace("no AutoGain information specified")
                        WriteLineDebugLog("no AutoGain information specified")
                        Properly = False
                    End If
                End If


                ' Channel buffers are required whenever they are read: "empty" is an error, not a
                ' default.
                If ParameterTable(12) Then
                    ReturnValue = ReadBuffer(12)
                    AppendTrace("Buffer(12) = " & ReturnValue)
                    If ReturnValue <> "empty" Then

                        If Not ReadByte(ReturnValue, GenChannel) Then
                            WriteErrorInfo("error when reading generator channel")
                            AppendTrace("error when reading generator channel")
                            WriteLineDebugLog("error when reading generator channel")
                            Properly = False
                        Else
                            ' A value of 0 or 3 fails here, yet the table switch below still runs
                            ' for it; 3 takes the Else branch like channel 2. Properly is already
                            ' False, so the run still ends as insufficient.
                            If GenChannel < 1 Or GenChannel > 2 Then
                                WriteErrorInfo("invalid generator channel")
                                AppendTrace("invalid generator channel")
                                WriteLineDebugLog("invalid generator channel")
                                Properly = False
                            End If
                            If CalCommand = "load setup" Or _
                                CalCommand = "load delay setup" Or _
                                CalCommand = "load burst delay setup" Then
                                If GenChannel = 1 Then
                                    ' ParameterTable refers to the shared table field, not a
                                    ' copy, so this flag stays set for the rest of the process,
                                    ' which handles one command. Generator channel 1 pulls in the
                                    ' mobile input value (buffer 17); channel 2 pulls in the
                                    ' encoder value (buffer 15).
                                    ParameterTable(17) = True
                                Else
                                    ParameterTable(15) = True
                                End If

                            End If
                        End If
                    Else
                        WriteErrorInfo("no generator channel info")
                        AppendTrace("no generator channel info")
                        WriteLineDebugLog("no generator channel info")
                        Properly = False
                    End If
                End If


                ' Handled like buffer 12, with the analyzer side choosing entry 16 or 14.
                If ParameterTable(13) Then
                    ReturnValue = ReadBuffer(13)
                    AppendTrace("Buffer(13) = " & ReturnValue)
                    If ReturnValue <> "empty" Then

                        If Not ReadByte(ReturnValue, AnaChannel) Then
                            WriteErrorInfo("error when reading analyzer channel")
                            AppendTrace("error when reading analyzer channel")
                            WriteLineDebugLog("error when reading analyzer channel")
                            Properly = False
                        Else
                            If AnaChannel < 1 Or AnaChannel > 2 Then
                                WriteErrorInfo("invalid analyzer channel")
                                AppendTrace("invalid analyzer channel")
                                WriteLineDebugLog("invalid analyzer channel")
                                Properly = False
                            End If
                            If CalCommand = "load setup" Or CalCommand = "load delay setup" Or CalCommand = "load burst delay setup" Then
                                If AnaChannel = 1 Then
                                    ' Analyzer channel 1 pulls in the mobile output value (buffer
                                    ' 16); channel 2 pulls in the decoder value (buffer 14). This
                                    ' matches the channel choice made in the setup branches of
                                    ' Form1_Load.
                                    ParameterTable(16) = True
                                Else
                                    ParameterTable(14) = True
                                End If
                            End If

                        End If
                    Else
                        WriteErrorInfo("no analyzer channel info")
                        AppendTrace("no analyzer channel info")
                        WriteLineDebugLog("no analyzer channel info")
                        Properly = False
                    End If
                End If


                ' Buffers 12 and 13 must be handled before this point because they can switch on
                ' entries 14 to 17. Buffers 5 and 6 must come before 16 and 17 because the stored
                ' filter name is compared with GenFilterFile and AnaFilterFile.
                If ParameterTable(14) Then
                    ReturnValue = ReadBuffer(14)
                    AppendTrace("Buffer(14) = " & ReturnValue)
                    If ReturnValue <> "empty" Then

                        If Not ReadDouble(ReturnValue, DecoderCalValue) Then
                            WriteErrorInfo("error when reading decoder calibration value")
                            AppendTrace("error when reading decoder calibration value")
                            WriteLineDebugLog("error when reading decoder calibration value")
                            Properly = False
                        End If
                    Else
                        ' Without a value in buffer 14, the last stored decoder calibration is
                        ' used. If the file is missing, invalid or of another type, LoadCalFile
                        ' returns the sentinel and this check fails.
                        DecoderCalValue = LoadCalFile(WorkingDir & "\decoder.ccl", "decoder", String.Empty)
                        If Not (DecoderCalValue < NaN) Then
                            WriteErrorInfo("no decoder calibration value found")
                            AppendTrace("no decoder calibration value found")
                            WriteLineDebugLog("no decoder calibration value found")
                            Properly = False
                        End If

                    End If
                End If


                ' The encoder value has the same two sources as the decoder value: buffer 15, or
                ' encoder.ccl when the buffer is "empty".
                If ParameterTable(15) Then
                    ReturnValue = ReadBuffer(15)
                    AppendTrace("Buffer(15) = " & ReturnValue)
                    If ReturnValue <> "empty" Then

                        If Not ReadDouble(ReturnValue, EncoderCalValue) Then
                            WriteErrorInfo("error when reading encoder calibration value")
                            AppendTrace("error when reading encoder calibration value")
                            WriteLineDebugLog("error when reading encoder calibration value")
                            Properly = False
                        End If
                    Else
                        EncoderCalValue = LoadCalFile(WorkingDir & "\encoder.ccl", "encoder", String.Empty)
                        If Not (EncoderCalValue < NaN) Then
                            WriteErrorInfo("no encoder calibration value found")
                            AppendTrace("no encoder calibration value found")
                            WriteLineDebugLog("no encoder calibration value found")
                            Properly = False
                        End If
                    End If
                End If

                ' The value comes from buffer 16 or from mobile_out.ccl. A stored value is
                ' accepted only together with a matching analyzer filter name.
                If ParameterTable(16) Then
                    ReturnValue = ReadBuffer(16)
                    AppendTrace("Buffer(16) = " & ReturnValue)
                    If ReturnValue <> "empty" Then

                        If Not ReadDouble(ReturnValue, MobileOutCalValue) Then
                            WriteErrorInfo("error when reading mobile output calibration value")
                            AppendTrace("error when reading mobile output calibration value")
                            WriteLineDebugLog("error when reading mobile output calibration value")
                            Properly = False
                        End If
                    Else
                        ' FileName receives the filter name stored in the calibration file; the
                        ' file's value and filter name are reused only if that name equals
                        ' AnaFilterFile.
                        MobileOutCalValue = LoadCalFile(WorkingDir & "\mobile_out.ccl", "mobile_out", FileName)
                        If Not (MobileOutCalValue < NaN) Then
                            WriteErrorInfo("no mobile output calibration value found")
                            AppendTrace("no mobile output calibration value found")
                            WriteLineDebugLog("no mobile output calibration value found")
                            Properly = False
                        ElseIf FileName <> AnaFilterFile Then
                            WriteErrorInfo("mobile output calibration file does not match specified analyzer filter")
                            AppendTrace("mobile output calibration file does not match specified analyzer filter")
                            WriteLineDebugLog("mobile output calibration file does not match specified analyzer filter")
                            Properly = False

                        End If
                    End If
                End If


                If ParameterTable(17) Then
                    ReturnValue = ReadBuffer(17)
                    AppendTrace("Buffer(17) = " & ReturnValue)
                    If ReturnValue <> "empty" Then

                        If Not ReadDouble(ReturnValue, MobileInCalValue) Then
                            WriteErrorInfo("error when reading mobile input calibration value")
                            AppendTrace("error when reading mobile input calibration value")
                            WriteLineDebugLog("error when reading mobile input calibration value")
                            Properly = False
                        End If
                    Else
                        ' FileName is reset first, so a name left over from the mobile_out.ccl
                        ' lookup above cannot stand in for the mobile input filter name when
                        ' mobile_in.ccl has no fourth line.
                        FileName = String.Empty
                        MobileInCalValue = LoadCalFile(WorkingDir & "\mobile_in.ccl", "mobile_in", FileName)
                        If Not (MobileInCalValue < NaN) Then
                            WriteErrorInfo("no mobile input calibration value found")
                            AppendTrace("no mobile input calibration value found")
                            WriteLineDebugLog("no mobile input calibration value found")
                            Properly = False
                        ElseIf FileName <> GenFilterFile Then
                            WriteErrorInfo("mobile input calibration file does not match specified generator filter")
                            AppendTrace("mobile input calibration file does not match specified generator filter")
                            WriteLineDebugLog("mobile input calibration file does not match specified generator filter")
                            Properly = False
                        End If
                    End If
                End If


                ' Required whenever read; only the mobile input calibrations read it.
                If ParameterTable(18) Then
                    ReturnValue = ReadBuffer(18)
                    AppendTrace("Buffer(18) = " & ReturnValue)
                    If ReturnValue <> "empty" Then

                        If Not ReadDouble(ReturnValue, NetworkLevel) Then
                            WriteErrorInfo("error when reading network level")
                            AppendTrace("error when reading network level")
                            WriteLineDebugLog("error when reading network level")
                            Properly = False
                        End If
                    Else
                        WriteErrorInfo("no network level information specified")
                        AppendTrace("no network level information specified")
                        WriteLineDebugLog("no network level information specified")
                        Properly = False
                    End If
                End If


                If ParameterTable(19) Then
                    ' The directory is created here, before any measurement, so a path that cannot
                    ' be created stops the run at the parameter stage.
                    DegradedDir = ReadBuffer(19)
                    AppendTrace("Buffer(19) = " & DegradedDir)
                    If DegradedDir <> "empty" Then
                        Try
                            If Not Directory.Exists(DegradedDir) Then
                                Directory.CreateDirectory(DegradedDir)
                            End If
                        Catch ex As Exception
                            WriteErrorInfo("generating directory '" & DegradedDir & "' failed")
                            AppendTrace("generating directory '" & DegradedDir & "' failed")
                            WriteLineDebugLog("generating directory '" & DegradedDir & "' failed")
                            Properly = False
                        End Try
                    Else
                        DegradedDir = String.Empty
                    End If
                End If

                ' Val without a check: "abc" gives 0, the same as "empty".
                If ParameterTable(20) Then
                    ReturnValue = ReadBuffer(20)
                    AppendTrace("Buffer(20) = " & ReturnValue)
                    If ReturnValue = "empty" Then
                        MinimumDelay = 0.0
                    Else
                        MinimumDelay = Val(ReturnValue)
                    End If
                End If

                ' An "empty" buffer 21 gives 32768.
                If ParameterTable(21) Then
                    ReturnValue = ReadBuffer(21)
                    AppendTrace("Buffer(21) = " & ReturnValue)
                    If ReturnValue = "empty" Then
                        CorrelationLength = 32768
                    Else
                        ' Val's Double is rounded into the Integer, e.g. "1024.6" gives 1025.
                        CorrelationLength = Val(ReturnValue)
                    End If
                End If

                ' An "empty" buffer 22 gives 725. Supplied text is rounded into the Integer, as
                ' for buffer 21.
                If ParameterTable(22) Then
                    ReturnValue = ReadBuffer(22)
                    AppendTrace("Buffer(22) = " & ReturnValue)
                    If ReturnValue = "empty" Then
                        AnalysisLength = 725
                    Else
                        AnalysisLength = Val(ReturnValue)
                    End If
                End If
                ' An "empty" buffer 23 gives 4.
                If ParameterTable(23) Then
                    ReturnValue = ReadBuffer(23)
                    AppendTrace("Buffer(23) = " & ReturnValue)
                    If ReturnValue = "empty" Then
                        SpeedFactor = 4
                    Else
                        ' Val returns a Double, which is rounded when stored in the Byte. A value
                        ' outside 0 to 255 raises OverflowException, and the outer Catch then ends
                        ' GetParameters with False.
                        SpeedFactor = Val(ReturnValue)
                    End If
                End If
                ' An "empty" buffer 24 gives 3. The retry loops test their exit condition only
                ' after each pass, so even a MaxRetry of 0 allows the first attempt.
                If ParameterTable(24) Then
                    ReturnValue = ReadBuffer(24)
                    AppendTrace("Buffer(24) = " & ReturnValue)
                    If ReturnValue = "empty" Then
                        MaxRetry = 3
                    Else
                        MaxRetry = Val(ReturnValue)
                    End If
                End If

                If ParameterTable(25) Then
                    ReturnValue = ReadBuffer(25)
                    AppendTrace("Buffer(25) = " & ReturnValue)
                    ' String.StartsWith ignores Option Compare Text and is case-sensitive, hence
                    ' both spellings are listed. "SINGLE" matches neither and leaves
                    ' SpecifyPlayMode False.
                    If ReturnValue.StartsWith("Sin") Or ReturnValue.StartsWith("sin") Then
                        SpecifyPlayMode = True
                        PlayModeSingle = True
                    ElseIf ReturnValue.StartsWith("Con") Or ReturnValue.StartsWith("con") Then
                        SpecifyPlayMode = True
                        PlayModeSingle = False
                    Else
                        SpecifyPlayMode = False
                    End If

                End If

                ' An "empty" buffer 26 gives 1024.
                If ParameterTable(26) Then
                    ReturnValue = ReadBuffer(26)
                    AppendTrace("Buffer(26) = " & ReturnValue)
                    If ReturnValue = "empty" Then
                        CalculationLength = 1024
                    Else
                        CalculationLength = Val(ReturnValue)
                    End If
                End If

                ' An "empty" buffer 27 restores 2.0.
                If ParameterTable(27) Then
                    ReturnValue = ReadBuffer(27)
                    AppendTrace("Buffer(27) = " & ReturnValue)
                    If ReturnValue = "empty" Then
                        MinSN = 2.0
                    Else
                        MinSN = Val(ReturnValue)
                    End If
                End If

                ' Preconditioning depends on File.Exists alone. A path that does not exist is
                ' traced only as the buffer value and does not make GetParameters fail.
                If ParameterTable(28) Then
                    ReturnValue = ReadBuffer(28)
                    AppendTrace("Buffer(28) = " & ReturnValue)
                    If ReturnValue = "empty" Then
                        Precondition = False
                    ElseIf File.Exists(ReturnValue) Then
                        PreconditionSignalFile = ReturnValue
                        Precondition = True
                    Else
                        Precondition = False
                    End If

                End If

                ' An "empty" buffer 29 gives +4; other text goes through ReadDouble.
                If ParameterTable(29) Then
                    ReturnValue = ReadBuffer(29)
                    AppendTrace("Buffer(29) = " & ReturnValue)
                    If ReturnValue = "empty" Then
                        AppendTrace("no preconditioning generator level specified, set to +4 dB")
                        PreconditionGenLevel = 4.0
                    ElseIf Not ReadDouble(ReturnValue, PreconditionGenLevel) Then
                        WriteErrorInfo("error when reading preconditioning generator level")
                        AppendTrace("error when reading generator preconditioning level")
                        WriteLineDebugLog("error when reading generator preconditioning level")
                        Properly = False
                    End If
                End If

                ' An "empty" buffer 30 gives 50; other text goes through ReadDouble, which fails
                ' only on an exception.
                If ParameterTable(30) Then
                    ReturnValue = ReadBuffer(30)
                    AppendTrace("Buffer(30) = " & ReturnValue)
                    If ReturnValue = "empty" Then
                        AppendTrace("no burst length specified, set to 50 ms")
                        BurstLength = 50.0
                    ElseIf Not ReadDouble(ReturnValue, BurstLength) Then
                        WriteErrorInfo("error when reading burst length")
                        AppendTrace("error when reading burst length")
                        WriteLineDebugLog("error when reading burst length")
                        Properly = False
                    End If
                End If

                ' An "empty" buffer 31 gives 1000, handled the same way as buffer 30.
                If ParameterTable(31) Then
                    ReturnValue = ReadBuffer(31)
                    AppendTrace("Buffer(31) = " & ReturnValue)
                    If ReturnValue = "empty" Then
                        AppendTrace("no burst frequency specified, set to 1000 Hz")
                        BurstFrequency = 1000.0
                    ElseIf Not ReadDouble(ReturnValue, BurstFrequency) Then
                        WriteErrorInfo("error when reading burst frequency")
                        AppendTrace("error when reading burst frequency")
                        WriteLineDebugLog("error when reading burst frequency")
                        Properly = False
                    End If
                End If
                ' All checks run even after one fails, so every problem is traced and reported.
                ' Only a missing or unknown command returns early.
                Return Properly
            Else
                ' On this path no timeout is read, and Form1_Load does not start Timer1 before
                ' posting Aborted.
                WriteErrorInfo("no command")
                AppendTrace("no command")
                WriteLineDebugLog("no command")
                Return False
            End If

        Catch ex As Exception
            ' An exception, such as the overflow from buffer 23, skips every buffer after the one
            ' being read; the function then returns the default False.
            WriteLineDebugLog("Error during GetParameters")
            WriteErrorInfo("Error during GetParameters")
            AppendTrace("Error during GetParameters")
            AppendTrace(ex.ToString)

        End Try

    End Function

    ''' <summary>
    ''' Posts a single calibration value to buffer 105. It returns WriteBuffer's result, or False
    ''' after an exception.
    ''' </summary>
    Private Function WriteResultValue(ByVal Value As Double) As Boolean
        Dim Result As Boolean = True
        Try
            ' "0.########" keeps up to eight decimals with a leading zero, e.g. 0.5 gives "0.5"
            ' and -12.125 gives "-12.125". The separator follows the current culture.
            Result = WriteBuffer(105, Value.ToString("0.########"))
            Return Result
        Catch ex As Exception
            WriteErrorInfo("Error during WriteResult")
            AppendTrace("Error during WriteResult")
            AppendTrace(ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Used by the in/out calibrations: the generator-side AValue goes to buffer 105 and the
    ''' analyzer-side BValue to buffer 106.
    ''' </summary>
    Private Function WriteResultValues(ByVal Value1 As Double, ByVal Value2 As Double) As Boolean
        Dim Result As Boolean = True
        Try
            Result = WriteBuffer(105, Value1.ToString("0.########"))
            ' And does not short-circuit, so the second buffer is written even when the first
            ' write failed.
            Result = Result And WriteBuffer(106, Value2.ToString("0.########"))
            Return Result
        Catch ex As Exception
            WriteErrorInfo("Error during WriteResultValues")
            AppendTrace("Error during WriteResultValues")
            AppendTrace(ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Walks columns 1 to 20 of the row from RunSingleTest; column 0 is not written. It returns
    ''' False for a row that is Nothing or when any write failed, but keeps writing the remaining
    ''' columns after a failure.
    ''' </summary>
    Private Function WriteResultsRow(ByVal ResultsRow As TableCollection.ResultRow) As Boolean
        Dim i As Integer
        Dim Result As Boolean = True
        Try


            If Not ResultsRow Is Nothing Then
                For i = 1 To 20
                    If Not IsDBNull(ResultsRow.Item(i)) Then
                        ' Row columns 1 to 20 go to buffers 107 to 126. DBNull columns are skipped
                        ' and leave their buffer as it was cleared at start. Column 6 is also
                        ' copied to buffer 105.
                        If Not WriteBuffer(106 + i, ResultsRow.Item(i).ToString) Then
                            WriteErrorInfo("writing of results to buffer " & (106 + i).ToString & " failed")
                            AppendTrace("writing of results to buffer " & (106 + i).ToString & " failed")
                            Result = False
                        End If
                    End If
                    If Not IsDBNull(ResultsRow.Item(6)) Then
                        If Not WriteBuffer(105, ResultsRow.Item(6).ToString) Then
                            WriteErrorInfo("writing of MOS result failed")
                            AppendTrace("writing of MOS result failed")
                            Result = False
                        End If
                    End If
                Next
            Else
                WriteErrorInfo("WriteResults: no results")
                AppendTrace("WriteResults: no results")
                Return False
            End If

            Return Result
        Catch ex As Exception
            WriteErrorInfo("Error during WriteResultsRow")
            AppendTrace("Error during WriteResultsRow")
            AppendTrace(ex.ToString)

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Posts the delay to 105 and the second value to 106, then writes the optional curve file. The
    ''' file is written even if a buffer write failed, and the method still returns False in that
    ''' case.
    ''' </summary>
    Private Function WriteDelayResults(ByVal DelayResult As Double, ByVal SN As Double, ByVal XValues() As Double, ByVal YValues() As Double, ByVal DegradedDirectory As String) As Boolean
        Dim Result As Boolean = True
        Dim StartTime As DateTime = DateTime.Now
        Dim FileName As String
        Dim i As Integer
        Try
            ' Fixed eight decimals, e.g. 0.0123 gives "0.01230000".
            Result = WriteBuffer(105, DelayResult.ToString("0.00000000"))
            Result = Result And WriteBuffer(106, SN.ToString("0.00000000"))

            ' An empty DegradedDirectory (buffer 19 was "empty") skips the curve file; the results
            ' still go to buffers 105 and 106.
            If DegradedDirectory <> String.Empty Then
                ' "HH" is the 24-hour clock, so only a run in the same second as an earlier one gets
                ' the same name, and the earlier file is deleted first. Each line is X, a tab,
                ' then Y with six decimals. YValues must be at least as long as XValues.
                FileName = DegradedDirectory & "\" & StartTime.ToString("yyMMdd-HHmmss") & ".txt"
                If File.Exists(FileName) Then
                    File.Delete(FileName)
                End If
                ' File number 1 is used by both delay writers. The Catch closes all open files, so
                ' a failure in the middle of writing leaves the partial file in place.
                FileOpen(1, FileName, OpenMode.Output)
                For i = 0 To XValues.Length - 1
                    PrintLine(1, XValues(i).ToString("0.000000") & vbTab & YValues(i).ToString("0.000000"))
                Next
                FileClose(1)
            End If

            Return Result
        Catch ex As Exception
            FileClose()
            WriteErrorInfo("Error during WriteResultsRow")
            AppendTrace("Error during WriteResultsRow")
            AppendTrace(ex.ToString)

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Follows WriteDelayResults but has no second value, so buffer 106 stays as it was cleared at
    ''' start.
    ''' </summary>
    Private Function WriteBurstDelayResults(ByVal DelayResult As Double, ByVal XValues() As Double, ByVal YValues() As Double, ByVal DegradedDirectory As String) As Boolean
        Dim Result As Boolean = True
        Dim StartTime As DateTime = DateTime.Now
        Dim FileName As String
        Dim i As Integer
        Try
            Result = WriteBuffer(105, DelayResult.ToString("0.00000000"))

            If DegradedDirectory <> String.Empty Then
                ' Same naming and layout as in WriteDelayResults; only buffer 105 is written here.
                FileName = DegradedDirectory & "\" & StartTime.ToString("yyMMdd-HHmmss") & ".txt"
                If File.Exists(FileName) Then
                    File.Delete(FileName)
                End If
                FileOpen(1, FileName, OpenMode.Output)
                For i = 0 To XValues.Length - 1
                    PrintLine(1, XValues(i).ToString("0.000000") & vbTab & YValues(i).ToString("0.000000"))
                Next
                FileClose(1)
            End If

            Return Result
        Catch ex As Exception
            FileClose()
            WriteErrorInfo("Error during WriteResultsRow")
            AppendTrace("Error during WriteResultsRow")
            AppendTrace(ex.ToString)

        End Try
        Return False
    End Function


    ''' <summary>
    ''' Performs the same timer start as Form1_Load, which starts Timer1 itself. A Timeout of zero
    ''' or below leaves the timer off, and the returned value is False in every case.
    ''' </summary>
    Private Function StartTimer(ByVal Timeout As Integer)
        Try
            If Timeout > 0 Then
                Timer1.Interval = Timeout
                Timer1.Enabled = True
                Timer1.Start()
            End If
        Catch ex As Exception
            WriteErrorInfo("Error during StartTimer")
            AppendTrace("Error during StartTimer")
            AppendTrace(ex.ToString)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The result is the install folder without a trailing backslash, to which Form1_Load appends
    ''' "\Files". A warning box appears only when no candidate exists or an exception occurs, and
    ''' start-up then continues with the empty result.
    ''' </summary>
    Private Function ApplicationFolder() As String
        Dim MyFolder As String
        Dim RelativePath As String = "\Bellefen&Prisator\POLQA_CAL"
        Try
            ' For a 32-bit process on 64-bit Windows, ProgramFiles resolves to the x86 folder,
            ' hence the two explicit fallbacks. If neither exists the result is empty, and
            ' ProgramFileDirectory becomes "\Files".
            MyFolder = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & RelativePath

            If Not Directory.Exists(MyFolder) Then
                If Directory.Exists("C:\Program Files" & RelativePath) Then
                    MyFolder = "C:\Program Files" & RelativePath
                Else
                    If Directory.Exists("C:\Program Files (x86)" & RelativePath) Then
                        MyFolder = "C:\Program Files (x86)" & RelativePath
                    Else
                        MyFolder = String.Empty
                        MessageBox.Show("Program files directory not found." & vbCrLf & "'" & MyFolder & "'", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End If
                End If
            End If

        Catch ex As Exception
            MyFolder = String.Empty
            MessageBox.Show("Error during determination of program files directory.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        Return MyFolder

    End Function

    ''' <summary>
    ''' File number 98 is used only here. An empty Debug.txt makes LineInput raise, and the Catch
    ''' closes the file and leaves the result False.
    ''' </summary>
    Private Function CheckDebugLog() As Boolean
        Dim FileName As String = WorkingDir & "\Debug.txt"
        Dim Line As String
        CheckDebugLog = False
        Try
            If File.Exists(FileName) Then
                FileOpen(98, FileName, OpenMode.Input)
                Line = LineInput(98)
                FileClose(98)
                ' Only the first line of Debug.txt counts, compared without regard to case. A
                ' missing or unreadable file leaves debug logging off.
                CheckDebugLog = Line.ToUpper = "RS_UPV_DEBUG"
            End If
        Catch ex As Exception
            FileClose()
        End Try
    End Function

    ''' <summary>
    ''' Replaces the file in full. It returns True only after closing the file, and the default
    ''' False on any exception.
    ''' </summary>
    Private Function StoreCalFile(ByVal FileName As String, ByVal CalValue As Double, ByVal CalType As String) As Boolean
        Try
            If File.Exists(FileName) Then
                File.Delete(FileName)
            End If
            FileOpen(4, FileName, OpenMode.Output)
            ' LoadCalFile compares this first line and the type line exactly as written here, so
            ' the strings must change together in both methods.
            PrintLine(4, "UPV_1GA50_CAL")
            PrintLine(4, CalType)
            ' Calibration file layout: header line, type line, then the value with up to six
            ' decimals and no forced leading zero. For example, -0.5 is written "-.5", which Val
            ' reads back as -0.5. ToString follows the current culture while Val accepts only '.',
            ' so the value reads back unchanged only where '.' is the decimal separator.
            PrintLine(4, CalValue.ToString("#.######"))
            FileClose(4)
            Return True
        Catch ex As Exception
            FileClose(4)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same layout as the three-argument overload plus an optional fourth line. It writes
    ''' mobile_in.ccl and mobile_out.ccl, and the stored filter name is what GetParameters later
    ''' compares with GenFilterFile or AnaFilterFile before reusing the value.
    ''' </summary>
    Private Function StoreCalFile(ByVal FileName As String, ByVal CalValue As Double, ByVal CalType As String, ByVal FilterFile As String) As Boolean
        Try
            If File.Exists(FileName) Then
                File.Delete(FileName)
            End If
            FileOpen(4, FileName, OpenMode.Output)
            PrintLine(4, "UPV_1GA50_CAL")
            PrintLine(4, CalType)
            PrintLine(4, CalValue.ToString("#.######"))
            ' With an empty filter name the file has three lines, and LoadCalFile then leaves the
            ' caller's filter name unchanged.
            If FilterFile <> String.Empty Then
                PrintLine(4, FilterFile)
            End If
            FileClose(4)
            Return True
        Catch ex As Exception
            FileClose(4)
        End Try
    End Function

    ''' <summary>
    ''' Reads a file written by StoreCalFile. It returns the sentinel when the file is missing, when
    ''' the header or type does not match, or when reading fails. FilterFile changes only for the
    ''' mobile types, and only when a fourth line is read.
    ''' </summary>
    Private Function LoadCalFile(ByVal FileName As String, ByVal CalType As String, ByRef FilterFile As String) As Double
        Dim FileValue As String
        Dim Value As Double = NaN
        Try
            ' The trace shows the incoming FilterFile, so a caller variable that was never set
            ' appears as empty text.
            AppendTrace("LoadCalFile(" & FileName & ", " & CalType & ", " & FilterFile & ")")
            If File.Exists(FileName) Then
                AppendTrace("File exists.")
                FileOpen(4, FileName, OpenMode.Input)

                FileValue = LineInput(4)
                AppendTrace("Header = " & FileValue)
                ' The header and the type compare under Option Compare Text, so "upv_1ga50_cal"
                ' also passes.
                If FileValue = "UPV_1GA50_CAL" Then
                    FileValue = LineInput(4)
                    AppendTrace("Type = " & FileValue)
                    If FileValue = CalType Then
                        FileValue = LineInput(4)
                        AppendTrace("Value = " & FileValue)
                        Value = Val(FileValue)
                        ' And binds tighter than Or, so the EOF test guards only "mobile_out". For
                        ' "mobile_in" a missing fourth line is caught by the inner Try, and
                        ' FilterFile keeps its incoming value.
                        If CalType = "mobile_in" Or CalType = "mobile_out" And Not EOF(4) Then

                            Try
                                FilterFile = LineInput(4)
                            Catch ex As Exception
                                AppendTrace("No filter file specified")
                            End Try
                        End If
                    Else
                        AppendTrace("Calibration file does not match the type of calibration value.")
                        WriteErrorInfo("Calibration file does not match the type of calibration value.")
                        ' A wrong header or type posts Aborted at once from inside GetParameters.
                        ' The returned sentinel then makes GetParameters fail, and Form1_Load
                        ' posts Aborted again and overwrites buffer 104 with "parameters
                        ' insufficient".
                        WriteStatus(CompletionCode.Aborted)
                    End If
                Else
                    AppendTrace("Calibration file invalid.")
                    WriteErrorInfo("Calibration file invalid.")
                    WriteStatus(CompletionCode.Aborted)
                End If

                ' Reached on every path where the file was opened, whether or not header and type
                ' matched.
                FileClose(4)
            End If

        Catch ex As Exception
            FileClose(4)
        End Try
        Return Value
    End Function

    ''' <summary>
    ''' Expects a header line followed by the version. Any other first line gives an empty string.
    ''' </summary>
    Private Function ReadVersionFile() As String
        Dim VersionNumber As String = String.Empty
        Try
            If File.Exists(WorkingDir & "\Version.Inf") Then
                FileOpen(4, WorkingDir & "\Version.Inf", OpenMode.Input)
                If LineInput(4) = "UPV_1GA62_VER" Then
                    VersionNumber = LineInput(4)
                End If
                FileClose(4)
            End If
        Catch ex As Exception
            MessageBox.Show("Error while reading version file.", "Input and Output Calibration for PESQ", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        Return VersionNumber
    End Function

    ''' <summary>
    ''' Writes the header and then Version with PrintLine, so ReadVersionFile reads the version back
    ''' without quotes.
    ''' </summary>
    Private Sub WriteVersionFile()
        Try
            If File.Exists(WorkingDir & "\Version.Inf") Then
                File.Delete(WorkingDir & "\Version.Inf")
            End If
            FileOpen(4, WorkingDir & "\Version.Inf", OpenMode.Output)
            PrintLine(4, "UPV_1GA62_VER")
            PrintLine(4, Version)
            FileClose(4)
        Catch ex As Exception
            MessageBox.Show("Error while writing version file.", "Input and Output Calibration for PESQ", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes Trace.log; SaveTrace also deletes the file itself before writing.
    ''' </summary>
    Private Sub ClearTraceFile()
        Try
            Dim FileName As String = WorkingDir & "\Trace.log"
            If File.Exists(FileName) Then
                File.Delete(FileName)
            End If
        Catch ex As Exception
            WriteErrorInfo("Error during ClearTraceFile")
        End Try
    End Sub

    ''' <summary>
    ''' Overwrites Trace.log with the entries of this run only.
    ''' </summary>
    Private Sub SaveTrace()
        Dim i As Integer
        Dim FileName As String
        Try

            FileName = WorkingDir & "\Trace.log"
            If File.Exists(FileName) Then
                File.Delete(FileName)
            End If
            ' File number 11 is used only here. Each entry becomes one line, starting with the
            ' empty element 0.
            FileOpen(11, FileName, OpenMode.Output)
            For i = 0 To TraceLog.Length - 1
                PrintLine(11, TraceLog(i))
            Next
            FileClose(11)
        Catch ex As Exception
            WriteErrorInfo("Error during SaveTrace")
        End Try
    End Sub


    ''' <summary>
    ''' Runs one command from start to finish: instance check, working directory, connection,
    ''' parameters, the command itself, final status, and close.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim i As Integer
            Dim CorrelationDelay As Double
            Dim PowerCorrelation As Double
            Dim MinimumXValues() As Double
            Dim MinimumYValues() As Double
            Dim CorrelationXValues() As Double
            Dim CorrelationYValues() As Double
            Dim BurstDelay As Double

            ' Debug.txt is checked before Debug.log is deleted, so the old log is removed even
            ' when debug logging stays off.
            DebugLog = CheckDebugLog()
            ' Debug.log is deleted on each start, so it only ever covers the current run.
            If File.Exists(DebugLogFile) Then
                File.Delete(DebugLogFile)
            End If
            If DebugLog Then
                ' Set only when Debug.txt asks for it; otherwise DebugFile and UPVRemote.DebugLog
                ' are left unchanged.
                DebugFile = DebugLogFile
                UPVRemote.DebugLog = True
            End If


            ' StartTime holds Environment.TickCount in milliseconds, and the loop compares the
            ' elapsed time with 10000.
            Dim StartTime As Int64 = Environment.TickCount
            Dim curProcessesByName(-1) As Process
            Do
                ' GetProcessesByName counts this process too, so the loop waits up to 10 seconds
                ' for an earlier instance to exit. If the executable runs under another name the
                ' count is 0. The loop then runs the full 10 seconds and start-up continues, since
                ' only more than one match stops it.
                curProcessesByName = Process.GetProcessesByName("POLQA_Cal_Macro")
            Loop Until (curProcessesByName.Length = 1) Or ((Environment.TickCount - StartTime) > 10000)

            ' This path closes before connecting, so no status buffer is written; the trace and
            ' debug log record the refusal.
            If (curProcessesByName.Length > 1) Then
                WriteLineDebugLog("Cannot run two instances of POLQA_Cal_Macro.exe")
                AppendTrace("Cannot run two instances of POLQA_Cal_Macro.exe")
                Close()
                Exit Sub
            End If


            ' Must run before CheckWorkingDir, which copies from ProgramFileDirectory.
            ProgramFileDirectory = ApplicationFolder() & "\Files"
            ' CheckWorkingDir runs before the connection is opened, so a False return ends the run
            ' without any status in buffer 102.
            If Not CheckWorkingDir() Then
                Close()
                Exit Sub
            End If

            WriteDebugLog("Trying to open UPV connection")


            ' Everything that reads or writes the buffers happens inside this branch, apart from
            ' the status on the Else path and the end time written by Form1_Closed.
            If OpenUPVRemote() Then
                ' Output buffers 101 to 132 are cleared before "idle" is posted, so results and
                ' error text from an earlier run are gone by the time this status appears.
                ClearOutBuffers()
                ' "idle" is posted before the parameters are read, so a caller polling buffer 102
                ' sees idle, then running or aborted, then the final status.
                WriteStatus(CompletionCode.Idle)
                ' When GetParameters fails, the input buffers are not cleared and keep what the
                ' caller wrote, and no timer is started.
                If GetParameters() Then
                    ' Timer1 is a Windows Forms timer, so its Tick runs on this thread through the
                    ' message loop. During Form1_Load it can fire only while a called routine
                    ' processes window messages. Interval is in milliseconds; a Timeout of -1 (no
                    ' buffer 2) or 0 leaves the timer off.
                    If Timeout > 0 Then
                        Timer1.Interval = Timeout
                        Timer1.Enabled = True
                        Timer1.Start()
                    End If
                    ' "running" is posted after the timer starts, so the timeout covers the whole
                    ' command.
                    WriteStatus(CompletionCode.Running)
                    ' Both helpers are switched to remote operation whichever one the command
                    ' uses.
                    Calib.RemoteControlled = True
                    Delay.RemoteControlled = True
                    ' Inputs are cleared only after GetParameters has read them. Moved above
                    ' GetParameters, this would leave nothing to read.
                    ClearInBuffers()
                    ' GetParameters has already rejected any name not listed here, so every
                    ' command that reaches this Select matches a Case.
                    Select Case CalCommand
                        Case "decoder calibration"
                            ' Decoder calibration needs only the setup file. On success the value
                            ' is first stored in decoder.ccl and then posted to 105, so a storing
                            ' failure ends the run before any result is posted.
                            Result = Calib.DecoderCal(SetupFile)
                            If Result < NaN Then
                                If Not StoreCalFile(WorkingDir & "\decoder.ccl", Result, "decoder") Then
                                    WriteStatus(CompletionCode.ErrorOccurred)
                                    AppendTrace("Storing of calibration file failed")
                                    WriteErrorInfo("Storing of calibration file failed")
                                    Close()
                                    Exit Sub
                                End If
                                If Not WriteResultValue(Result) Then
                                    WriteStatus(CompletionCode.ErrorOccurred)
                                    AppendTrace("Writing of result failed")
                                    WriteErrorInfo("Writing of result failed")
                                    Close()
                                    Exit Sub
                                End If
                            Else
                                ' TimeoutOccurred tells a call stopped by Timer1_Tick from an
                                ' ordinary failure. Either way the run closes here, and buffer 104
                                ' gets "timeout" or Calib's message.
                                If TimeoutOccurred Then
                                    AppendTrace("timeout")
                                    WriteErrorInfo("timeout")
                                    WriteStatus(CompletionCode.Timeout)
                                Else
                                    AppendTrace(Calib.ErrorMessage)
                                    WriteErrorInfo(Calib.ErrorMessage)
                                    WriteStatus(CompletionCode.ErrorOccurred)
                                End If
                                Close()
                                Exit Sub
                            End If

                        Case "encoder calibration"
                            ' The encoder result depends on DecoderCalValue from buffer 14 or
                            ' decoder.ccl. Without either, GetParameters fails and this call is
                            ' never reached.
                            Result = Calib.EncoderCal(SetupFile, DecoderCalValue)
                            If Result < NaN Then
                                If Not StoreCalFile(WorkingDir & "\encoder.ccl", Result, "encoder") Then
                                    WriteStatus(CompletionCode.ErrorOccurred)
                                    AppendTrace("Storing of calibration file failed")
                                    WriteErrorInfo("Storing of calibration file failed")
                                    Close()
                                    Exit Sub
                                End If
                                If Not WriteResultValue(Result) Then
                                    WriteStatus(CompletionCode.ErrorOccurred)
                                    AppendTrace("Writing of result failed")
                                    WriteErrorInfo("Writing of result failed")
                                    Close()
                                    Exit Sub
                                End If

                            Else
                                If TimeoutOccurred Then
                                    AppendTrace("timeout")
                                    WriteErrorInfo("timeout")
                                    WriteStatus(CompletionCode.Timeout)
                                Else
                                    AppendTrace(Calib.ErrorMessage)
                                    WriteErrorInfo(Calib.ErrorMessage)
                                    WriteStatus(CompletionCode.ErrorOccurred)
                                End If
                                Close()
                                Exit Sub
                            End If

                        Case "mobile input calibration"
                            ' Uses the decoder value and the network level from buffer 18. The
                            ' result is stored in mobile_in.ccl with GenFilterFile as the fourth
                            ' line and then posted to 105.
                            Result = Calib.MobileInputCal(SetupFile, DecoderCalValue, GenFilterFile, NetworkLevel)
                            If Result < NaN Then
                                ' The fourth line holds GenFilterFile, which GetParameters
                                ' compares before reusing this value.
                                If Not StoreCalFile(WorkingDir & "\mobile_in.ccl", Result, "mobile_in", GenFilterFile) Then
                                    WriteStatus(CompletionCode.ErrorOccurred)
                                    AppendTrace("Storing of calibration file failed")
                                    WriteErrorInfo("Storing of calibration file failed")
                                    Close()
                                    Exit Sub
                                End If
                                If Not WriteResultValue(Result) Then
                                    WriteStatus(CompletionCode.ErrorOccurred)
                                    AppendTrace("Writing of result failed")
                                    WriteErrorInfo("Writing of result failed")
                                    Close()
                                    Exit Sub
                                End If

                            Else
                                If TimeoutOccurred Then
                                    AppendTrace("timeout")
                                    WriteErrorInfo("timeout")
                                    WriteStatus(CompletionCode.Timeout)
                                Else
                                    AppendTrace(Calib.ErrorMessage)
                                    WriteErrorInfo(Calib.ErrorMessage)
                                    WriteStatus(CompletionCode.ErrorOccurred)
                                End If
                                Close()
                                Exit Sub
                            End If


                        Case "mobile input speech calibration"
                            ' Writes the same mobile_in.ccl as the non-speech variant, so
                            ' whichever of the two ran last supplies the stored mobile input
                            ' value.
                            Result = Calib.MobileInputSpeechCal(SetupFile, DecoderCalValue, GenFilterFile, NetworkLevel)
                            If Result < NaN Then
                                If Not StoreCalFile(WorkingDir & "\mobile_in.ccl", Result, "mobile_in", GenFilterFile) Then
                                    WriteStatus(CompletionCode.ErrorOccurred)
                                    AppendTrace("Storing of calibration file failed")
                                    WriteErrorInfo("Storing of calibration file failed")
                                    Close()
                                    Exit Sub
                                End If
                                If Not WriteResultValue(Result) Then
                                    WriteStatus(CompletionCode.ErrorOccurred)
                                    AppendTrace("Writing of result failed")
                                    WriteErrorInfo("Writing of result failed")
                                    Close()
                                    Exit Sub
                                End If

                            Else
                                If TimeoutOccurred Then
                                    AppendTrace("timeout")
                                    WriteErrorInfo("timeout")
                                    WriteStatus(CompletionCode.Timeout)
                                Else
                                    AppendTrace(Calib.ErrorMessage)
                                    WriteErrorInfo(Calib.ErrorMessage)
                                    WriteStatus(CompletionCode.ErrorOccurred)
                                End If
                                Close()
                                Exit Sub
                            End If


                        Case "mobile output calibration"
                            ' The mobile output result depends on EncoderCalValue from buffer 15
                            ' or encoder.ccl.
                            Result = Calib.MobileOutputCal(SetupFile, EncoderCalValue)
                            If Result < NaN Then
                                ' The fourth line holds AnaFilterFile, which GetParameters
                                ' compares before reusing this value.
                                If Not StoreCalFile(WorkingDir & "\mobile_out.ccl", Result, "mobile_out", AnaFilterFile) Then
                                    WriteStatus(CompletionCode.ErrorOccurred)
                                    AppendTrace("Storing of calibration file failed")
                                    WriteErrorInfo("Storing of calibration file failed")
                                    Close()
                                    Exit Sub
                                End If
                                If Not WriteResultValue(Result) Then
                                    WriteStatus(CompletionCode.ErrorOccurred)
                                    AppendTrace("Writing of result failed")
                                    WriteErrorInfo("Writing of result failed")
                                    Close()
                                    Exit Sub
                                End If
                            Else
                                If TimeoutOccurred Then
                                    AppendTrace("timeout")
                                    WriteErrorInfo("timeout")
                                    WriteStatus(CompletionCode.Timeout)
                                Else
                                    AppendTrace(Calib.ErrorMessage)
                                    WriteErrorInfo(Calib.ErrorMessage)
                                    WriteStatus(CompletionCode.ErrorOccurred)
                                End If
                                Close()
                                Exit Sub
                            End If

                        Case "in/out calibration"
                            ' InOutCal returns a ValuePair, and both values must be below the
                            ' sentinel before either is stored or posted.
                            Dim CalResult As ValuePair = Calib.InOutCal(SetupFile, GenChannel, AnaChannel, GenFilterFile, AnaFilterFile)
                            ' AValue is stored for the generator side and BValue for the analyzer
                            ' side. Channel 1 stores them as mobile_in or mobile_out together with
                            ' the filter name; channel 2 stores them as encoder or decoder without
                            ' one.
                            If CalResult.AValue < NaN And CalResult.BValue < NaN Then
                                Dim Stored As Boolean
                                ' For example, generator 2 and analyzer 1 store AValue in
                                ' encoder.ccl and BValue, together with AnaFilterFile, in
                                ' mobile_out.ccl.
                                If GenChannel = 1 Then
                                    Stored = StoreCalFile(WorkingDir & "\mobile_in.ccl", CalResult.AValue, "mobile_in", GenFilterFile)
                                Else
                                    Stored = StoreCalFile(WorkingDir & "\encoder.ccl", CalResult.AValue, "encoder")
                                End If
                                If AnaChannel = 1 Then
                                    ' And does not short-circuit, so the analyzer-side file is
                                    ' written even if the generator-side store failed; Stored
                                    ' still ends False.
                                    Stored = Stored And StoreCalFile(WorkingDir & "\mobile_out.ccl", CalResult.BValue, "mobile_out", AnaFilterFile)
                                Else
                                    Stored = Stored And StoreCalFile(WorkingDir & "\decoder.ccl", CalResult.BValue, "decoder")
                                End If
                                If Not Stored Then
                                    WriteStatus(CompletionCode.ErrorOccurred)
                                    AppendTrace("Storing of calibration file failed")
                                    WriteErrorInfo("Storing of calibration file failed")
                                    Close()
                                    Exit Sub
                                End If
                                If Not WriteResultValues(CalResult.AValue, CalResult.BValue) Then
                                    WriteStatus(CompletionCode.ErrorOccurred)
                                    AppendTrace("Writing of results failed")
                                    WriteErrorInfo("Writing of results failed")
                                    Close()
                                    Exit Sub
                                End If
                            Else
                                If TimeoutOccurred Then
                                    AppendTrace("timeout")
                                    WriteErrorInfo("timeout")
                                    WriteStatus(CompletionCode.Timeout)
                                Else
                                    AppendTrace(Calib.ErrorMessage)
                                    WriteErrorInfo(Calib.ErrorMessage)
                                    WriteStatus(CompletionCode.ErrorOccurred)
                                End If
                                Close()
                                Exit Sub
                            End If

                        Case "in/out speech calibration"
                            ' Stores and posts exactly like the in/out branch above, writing the
                            ' same files.
                            Dim CalResult As ValuePair = Calib.InOutSpeechCal(SetupFile, GenChannel, AnaChannel, GenFilterFile, AnaFilterFile)
                            If CalResult.AValue < NaN And CalResult.BValue < NaN Then
                                Dim Stored As Boolean
                                If GenChannel = 1 Then
                                    Stored = StoreCalFile(WorkingDir & "\mobile_in.ccl", CalResult.AValue, "mobile_in", GenFilterFile)
                                Else
                                    Stored = StoreCalFile(WorkingDir & "\encoder.ccl", CalResult.AValue, "encoder")
                                End If
                                If AnaChannel = 1 Then
                                    Stored = Stored And StoreCalFile(WorkingDir & "\mobile_out.ccl", CalResult.BValue, "mobile_out", AnaFilterFile)
                                Else
                                    Stored = Stored And StoreCalFile(WorkingDir & "\decoder.ccl", CalResult.BValue, "decoder")
                                End If
                                If Not Stored Then
                                    WriteStatus(CompletionCode.ErrorOccurred)
                                    AppendTrace("Storing of calibration file failed")
                                    WriteErrorInfo("Storing of calibration file failed")
                                    Close()
                                    Exit Sub
                                End If

                                If Not WriteResultValues(CalResult.AValue, CalResult.BValue) Then
                                    WriteStatus(CompletionCode.ErrorOccurred)
                                    AppendTrace("Writing of results failed")
                                    WriteErrorInfo("Writing of results failed")
                                    Close()
                                    Exit Sub
                                End If
                            Else
                                If TimeoutOccurred Then
                                    AppendTrace("timeout")
                                    WriteErrorInfo("timeout")
                                    WriteStatus(CompletionCode.Timeout)
                                Else
                                    AppendTrace(Calib.ErrorMessage)
                                    WriteErrorInfo(Calib.ErrorMessage)
                                    WriteStatus(CompletionCode.ErrorOccurred)
                                End If
                                Close()
                                Exit Sub
                            End If

                        Case "load setup"
                            Dim LocalMobInCal As Double
                            Dim LocalMobOutCal As Double
                            ' The generator-side value comes from mobile input on channel 1 or
                            ' from the encoder on channel 2. The analyzer side comes from mobile
                            ' output on channel 1 or from the decoder on channel 2. A missing
                            ' value ends the run with Aborted before anything is loaded.
                            If GenChannel = 1 Then
                                ' GetParameters checks only loaded values against the sentinel. A
                                ' buffer 17 of "1e39" passes there, because 1e39 is above the
                                ' sentinel, and ends here with Aborted.
                                If MobileInCalValue < NaN Then
                                    LocalMobInCal = MobileInCalValue
                                Else
                                    WriteErrorInfo("no valid mobile input calibration value found")
                                    AppendTrace("no valid mobile input calibration value found")
                                    WriteStatus(CompletionCode.Aborted)
                                    Close()
                                    Exit Sub
                                End If
                            Else
                                If EncoderCalValue < NaN Then
                                    LocalMobInCal = EncoderCalValue
                                Else
                                    WriteErrorInfo("no valid encoder calibration value found")
                                    AppendTrace("no valid encoder calibration value found")
                                    WriteStatus(CompletionCode.Aborted)
                                    Close()
                                    Exit Sub
                                End If
                            End If
                            If AnaChannel = 1 Then
                                If MobileOutCalValue < NaN Then
                                    LocalMobOutCal = MobileOutCalValue
                                Else
                                    WriteErrorInfo("no valid mobile output calibration value found")
                                    AppendTrace("no valid mobile output calibration value found")
                                    WriteStatus(CompletionCode.Aborted)
                                    Close()
                                    Exit Sub
                                End If
                            Else
                                If DecoderCalValue < NaN Then
                                    LocalMobOutCal = DecoderCalValue
                                Else
                                    WriteErrorInfo("no valid decoder calibration value found")
                                    AppendTrace("no valid decoder calibration value found")
                                    WriteStatus(CompletionCode.Aborted)
                                    Close()
                                    Exit Sub
                                End If
                            End If

                            ' Only this overload passes PlayModeSingle. Without buffer 25 starting
                            ' with "Sin" or "Con", the shorter call is used and no play mode is
                            ' passed.
                            If SpecifyPlayMode Then
                                ' On failure, UPVErrorMessage is traced when it is not empty, but
                                ' only Calib.ErrorMessage goes to buffer 104.
                                If Not Calib.LoadSetup(GenChannel, AnaChannel, LocalMobInCal, LocalMobOutCal, SetupFile, SignalFile, GenLevel, GenFilterFile, AnaFilterFile, ScalePkToFS, PlayModeSingle) Then
                                    If TimeoutOccurred Then
                                        AppendTrace("timeout")
                                        WriteErrorInfo("timeout")
                                        WriteStatus(CompletionCode.Timeout)
                                    Else
                                        If Calib.UPVErrorMessage <> String.Empty Then AppendTrace("UPV Error:" & Calib.UPVErrorMessage)
                                        AppendTrace(Calib.ErrorMessage)
                                        WriteErrorInfo(Calib.ErrorMessage)
                                        WriteStatus(CompletionCode.ErrorOccurred)
                                    End If
                                    Close()
                                    Exit Sub
                                End If
                            Else
                                ' The shorter overload, used when buffer 25 set no play mode; its
                                ' failure handling is the same.
                                If Not Calib.LoadSetup(GenChannel, AnaChannel, LocalMobInCal, LocalMobOutCal, SetupFile, SignalFile, GenLevel, GenFilterFile, AnaFilterFile, ScalePkToFS) Then
                                    If TimeoutOccurred Then
                                        AppendTrace("timeout")
                                        WriteErrorInfo("timeout")
                                        WriteStatus(CompletionCode.Timeout)
                                    Else
                                        If Calib.UPVErrorMessage <> String.Empty Then AppendTrace("UPV Error:" & Calib.UPVErrorMessage)
                                        AppendTrace(Calib.ErrorMessage)
                                        WriteErrorInfo(Calib.ErrorMessage)
                                        WriteStatus(CompletionCode.ErrorOccurred)
                                    End If
                                    Close()
                                    Exit Sub
                                End If
                            End If

                        Case "run single"

                            ' Each run gets a fresh ResultTable. Success is judged by an empty
                            ' ErrorMessage rather than by the returned row; WriteResultsRow
                            ' rejects a row that is Nothing.
                            Calib.ResultTable = New ResultDataTable
                            ' RunSingleTest receives Normalize from buffer 10, DegradedDir from
                            ' buffer 19 and AnaGain from buffer 9.
                            Dim Results As TableCollection.ResultRow = Calib.RunSingleTest(Normalize, DegradedDir, AnaGain)
                            If Calib.ErrorMessage = String.Empty Then
                                If Not WriteResultsRow(Results) Then
                                    WriteStatus(CompletionCode.ErrorOccurred)
                                    AppendTrace("results could not be written")
                                    WriteErrorInfo("results could not be written")
                                    Close()
                                    Exit Sub
                                End If
                            Else
                                If TimeoutOccurred Then
                                    AppendTrace("timeout")
                                    WriteErrorInfo("timeout")
                                    WriteStatus(CompletionCode.Timeout)
                                Else
                                    AppendTrace(Calib.ErrorMessage)
                                    WriteErrorInfo(Calib.ErrorMessage)
                                    WriteStatus(CompletionCode.ErrorOccurred)
                                End If
                                Close()
                                Exit Sub

                            End If

                        Case "load delay setup"
                            Dim LocalMobInCal As Double
                            Dim LocalMobOutCal As Double
                            ' Same channel-to-value selection as "load setup". Delay.LoadSetup
                            ' receives AnaChannel but not GenChannel, so the generator channel
                            ' here only chooses which calibration value is passed.
                            If GenChannel = 1 Then
                                If MobileInCalValue < NaN Then
                                    LocalMobInCal = MobileInCalValue
                                Else
                                    WriteErrorInfo("no valid mobile input calibration value found")
                                    AppendTrace("no valid mobile input calibration value found")
                                    WriteStatus(CompletionCode.Aborted)
                                    Close()
                                    Exit Sub
                                End If
                            Else
                                If EncoderCalValue < NaN Then
                                    LocalMobInCal = EncoderCalValue
                                Else
                                    WriteErrorInfo("no valid encoder calibration value found")
                                    AppendTrace("no valid encoder calibration value found")
                                    WriteStatus(CompletionCode.Aborted)
                                    Close()
                                    Exit Sub
                                End If
                            End If
                            If AnaChannel = 1 Then
                                If MobileOutCalValue < NaN Then
                                    LocalMobOutCal = MobileOutCalValue
                                Else
                                    WriteErrorInfo("no valid mobile output calibration value found")
                                    AppendTrace("no valid mobile output calibration value found")
                                    WriteStatus(CompletionCode.Aborted)
                                    Close()
                                    Exit Sub
                                End If
                            Else
                                If DecoderCalValue < NaN Then
                                    LocalMobOutCal = DecoderCalValue
                                Else
                                    WriteErrorInfo("no valid decoder calibration value found")
                                    AppendTrace("no valid decoder calibration value found")
                                    WriteStatus(CompletionCode.Aborted)
                                    Close()
                                    Exit Sub
                                End If
                            End If
                            ' With preconditioning, LoadSetupPrecondition replaces LoadSetup and
                            ' also takes the preconditioning file and level. Failures report
                            ' Delay.ErrorMessage instead of Calib's.
                            If Precondition Then
                                If Not Delay.LoadSetupPrecondition(AnaChannel, LocalMobInCal, LocalMobOutCal, SetupFile, SignalFile, GenLevel, GenFilterFile, AnaFilterFile, ScalePkToFS, PreconditionSignalFile, PreconditionGenLevel) Then
                                    If TimeoutOccurred Then
                                        AppendTrace("timeout")
                                        WriteErrorInfo("timeout")
                                        WriteStatus(CompletionCode.Timeout)
                                    Else
                                        AppendTrace(Delay.ErrorMessage)
                                        WriteErrorInfo(Delay.ErrorMessage)
                                        WriteStatus(CompletionCode.ErrorOccurred)
                                    End If
                                    Close()
                                    Exit Sub
                                End If
                            Else
                                If Not Delay.LoadSetup(AnaChannel, LocalMobInCal, LocalMobOutCal, SetupFile, SignalFile, GenLevel, GenFilterFile, AnaFilterFile, ScalePkToFS) Then
                                    If TimeoutOccurred Then
                                        AppendTrace("timeout")
                                        WriteErrorInfo("timeout")
                                        WriteStatus(CompletionCode.Timeout)
                                    Else
                                        AppendTrace(Delay.ErrorMessage)
                                        WriteErrorInfo(Delay.ErrorMessage)
                                        WriteStatus(CompletionCode.ErrorOccurred)
                                    End If
                                    Close()
                                    Exit Sub
                                End If
                            End If

                        Case "load burst delay setup"
                            Dim LocalMobInCal As Double
                            Dim LocalMobOutCal As Double
                            ' Same selection of calibration values; unlike "load delay setup",
                            ' GenChannel is also passed on, to LoadBurstSetup below.
                            If GenChannel = 1 Then
                                If MobileInCalValue < NaN Then
                                    LocalMobInCal = MobileInCalValue
                                Else
                                    WriteErrorInfo("no valid mobile input calibration value found")
                                    AppendTrace("no valid mobile input calibration value found")
                                    WriteStatus(CompletionCode.Aborted)
                                    Close()
                                    Exit Sub
                                End If
                            Else
                                If EncoderCalValue < NaN Then
                                    LocalMobInCal = EncoderCalValue
                                Else
                                    WriteErrorInfo("no valid encoder calibration value found")
                                    AppendTrace("no valid encoder calibration value found")
                                    WriteStatus(CompletionCode.Aborted)
                                    Close()
                                    Exit Sub
                                End If
                            End If
                            If AnaChannel = 1 Then
                                If MobileOutCalValue < NaN Then
                                    LocalMobOutCal = MobileOutCalValue
                                Else
                                    WriteErrorInfo("no valid mobile output calibration value found")
                                    AppendTrace("no valid mobile output calibration value found")
                                    WriteStatus(CompletionCode.Aborted)
                                    Close()
                                    Exit Sub
                                End If
                            Else
                                If DecoderCalValue < NaN Then
                                    LocalMobOutCal = DecoderCalValue
                                Else
                                    WriteErrorInfo("no valid decoder calibration value found")
                                    AppendTrace("no valid decoder calibration value found")
                                    WriteStatus(CompletionCode.Aborted)
                                    Close()
                                    Exit Sub
                                End If
                            End If
                            If Precondition Then
                                ' The precondition load here gets a fixed -90.0 instead of
                                ' GenLevel. LoadBurstSetup below runs whether or not
                                ' preconditioning was requested.
                                If Not Delay.LoadSetupPrecondition(AnaChannel, LocalMobInCal, LocalMobOutCal, SetupFile, SignalFile, -90.0, GenFilterFile, AnaFilterFile, ScalePkToFS, PreconditionSignalFile, PreconditionGenLevel) Then
                                    If TimeoutOccurred Then
                                        AppendTrace("timeout")
                                        WriteErrorInfo("timeout")
                                        WriteStatus(CompletionCode.Timeout)
                                    Else
                                        AppendTrace(Delay.ErrorMessage)
                                        WriteErrorInfo(Delay.ErrorMessage)
                                        WriteStatus(CompletionCode.ErrorOccurred)
                                    End If
                                    Close()
                                    Exit Sub
                                End If
                            End If
                            ' LoadBurstSetup takes BurstFrequency, GenLevel and BurstLength.
                            ' GenLevel is -10 here when buffer 7 was "empty".
                            If Not Delay.LoadBurstSetup(GenChannel, AnaChannel, LocalMobInCal, LocalMobOutCal, SetupFile, BurstFrequency, GenLevel, BurstLength) Then
                                If TimeoutOccurred Then
                                    AppendTrace("timeout")
                                    WriteErrorInfo("timeout")
                                    WriteStatus(CompletionCode.Timeout)
                                Else
                                    AppendTrace(Delay.ErrorMessage)
                                    WriteErrorInfo(Delay.ErrorMessage)
                                    WriteStatus(CompletionCode.ErrorOccurred)
                                End If
                                Close()
                                Exit Sub
                            End If


                        Case "delay measurement"
                            ' SpeedFactor goes to Delay before either variant runs; it is set only
                            ' for this command.
                            Delay.SpeedFactor = SpeedFactor
                            ' Buffer 26 is read for "delay measurement" and defaults to 1024, so
                            ' this variant runs only when the caller writes 0 there, or text that
                            ' Val reads as 0.
                            If CalculationLength = 0 Then
                                Do
                                    ' i counts failed attempts and is never reset. The loop stops
                                    ' on a value, on timeout, or once i exceeds MaxRetry, so
                                    ' MaxRetry 3 allows up to four attempts.
                                    If Delay.DelayMeasurement(MinimumDelay, CorrelationLength, AnalysisLength, MinSN, False, MinimumXValues, MinimumYValues, CorrelationDelay, PowerCorrelation) Then
                                        ' A True return with CorrelationDelay still at the
                                        ' sentinel counts as a failed attempt, the same as a False
                                        ' return.
                                        If CorrelationDelay < NaN Then
                                            ' A successful attempt writes the results, and the
                                            ' loop ends because CorrelationDelay is now below the
                                            ' sentinel.
                                            If Not WriteDelayResults(CorrelationDelay, PowerCorrelation, MinimumXValues, MinimumYValues, DegradedDir) Then
                                                WriteStatus(CompletionCode.ErrorOccurred)
                                                AppendTrace("results could not be written")
                                                WriteErrorInfo("results could not be written")
                                                Close()
                                                Exit Sub
                                            End If
                                        Else
                                            i = i + 1
                                        End If
                                    Else
                                        i = i + 1
                                    End If
                                Loop Until CorrelationDelay < NaN Or i > MaxRetry Or TimeoutOccurred

                            Else
                                Do
                                    ' The length variant passes CalculationLength after
                                    ' AnalysisLength; the retry handling is the same as in the
                                    ' loop above.
                                    If Delay.LengthDelayMeasurement(MinimumDelay, CorrelationLength, AnalysisLength, CalculationLength, MinSN, False, MinimumXValues, MinimumYValues, CorrelationDelay, PowerCorrelation) Then
                                        If CorrelationDelay < NaN Then
                                            If Not WriteDelayResults(CorrelationDelay, PowerCorrelation, MinimumXValues, MinimumYValues, DegradedDir) Then
                                                WriteStatus(CompletionCode.ErrorOccurred)
                                                AppendTrace("results could not be written")
                                                WriteErrorInfo("results could not be written")
                                                Close()
                                                Exit Sub
                                            End If
                                        Else
                                            i = i + 1
                                        End If
                                    Else
                                        i = i + 1
                                    End If
                                Loop Until CorrelationDelay < NaN Or i > MaxRetry Or TimeoutOccurred
                            End If

                            ' Exhausted retries are reported as Aborted, not ErrorOccurred. A
                            ' timeout instead falls through to the Timeout status after the
                            ' Select.
                            If i > MaxRetry And Not TimeoutOccurred Then
                                WriteStatus(CompletionCode.Aborted)
                                AppendTrace(Delay.ErrorMessage)
                                WriteErrorInfo(Delay.ErrorMessage)
                                Close()
                                Exit Sub
                            End If

                        Case "burst delay measurement"
                            ' There is no retry for the burst delay. A True return with BurstDelay
                            ' at the sentinel ends as ErrorOccurred with its own message.
                            If Delay.BurstDelayMeasurement(MinimumDelay, CorrelationXValues, CorrelationYValues, BurstDelay) Then
                                If BurstDelay < NaN Then
                                    If Not WriteBurstDelayResults(BurstDelay, CorrelationXValues, CorrelationYValues, DegradedDir) Then
                                        WriteStatus(CompletionCode.ErrorOccurred)
                                        AppendTrace("results could not be written")
                                        WriteErrorInfo("results could not be written")
                                        Close()
                                        Exit Sub
                                    End If
                                Else
                                    WriteStatus(CompletionCode.ErrorOccurred)
                                    AppendTrace("delay could not be determined")
                                    WriteErrorInfo("delay could not be determined")
                                    Close()
                                    Exit Sub
                                End If
                            Else
                                If TimeoutOccurred Then
                                    AppendTrace("timeout")
                                    WriteErrorInfo("timeout")
                                    WriteStatus(CompletionCode.Timeout)
                                Else
                                    AppendTrace(Delay.ErrorMessage)
                                    WriteErrorInfo(Delay.ErrorMessage)
                                    WriteStatus(CompletionCode.ErrorOccurred)
                                End If
                                Close()
                                Exit Sub
                            End If

                        Case "can average POLQA"
                            Dim AvgResult As String
                            ' The comparison is strict, so a firmware value of exactly 3003001
                            ' answers "no". The answer goes to buffer 126, and the status is set
                            ' to Completed here and again after the Select.
                            If Calib.FirmwareVersion > 3003001 Then
                                AvgResult = "yes"
                            Else
                                AvgResult = "no"
                            End If
                            WriteBuffer(126, AvgResult)
                            WriteStatus(CompletionCode.Completed)
                            AppendTrace(AvgResult)

                    End Select
                    ' A timeout that fired while a branch still returned normally ends as Timeout,
                    ' not Completed.
                    If TimeoutOccurred Then
                        WriteStatus(CompletionCode.Timeout)
                    Else
                        WriteStatus(CompletionCode.Completed)
                    End If
                Else
                    ' Covers every GetParameters failure, including a missing or unknown command
                    ' and an exception during reading.
                    WriteStatus(CompletionCode.Aborted)
                    AppendTrace("parameters insufficient")
                    WriteErrorInfo("parameters insufficient")
                End If
            Else
                ' This path writes no error text; only the trace records the failed connection.
                WriteStatus(CompletionCode.ErrorOccurred)
                AppendTrace("no UPx connection")
            End If

        Catch ex As Exception
            ' An exception in any branch ends here as ErrorOccurred, with the exception text in
            ' the trace and a fixed message in buffer 104.
            WriteStatus(CompletionCode.ErrorOccurred)
            AppendTrace(ex.ToString)
            WriteErrorInfo("Error in main routine")

        End Try
        ' Every path ends in Close, which leads to Form1_Closed: the trace is saved, buffer 103 is
        ' written and the connection is released. Close does not leave this handler, which is why
        ' each earlier Close is followed by Exit Sub.
        Close()
    End Sub

    ''' <summary>
    ''' Fires once Timeout milliseconds have passed since Form1_Load started the timer.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' The flag is set before the measurement is broken, so a routine returning from the break
        ' finds TimeoutOccurred set and the caller reports Timeout rather than an error.
        TimeoutOccurred = True
        ' The delay and burst delay commands stop through Delay; every other command stops
        ' through Calib.
        If CalCommand = "load delay setup" Or CalCommand = "delay measurement" Or _
            CalCommand = "load burst delay setup" Or CalCommand = "burst delay measurement" Then
            Delay.BreakMeasurement()
        Else
            Calib.BreakMeasurement()
        End If
        ' EndSweep is called after the break for every command, delay or not.
        UPVRemote.EndSweep()
        ' Posting Timeout here makes buffer 102 show "timeout" while the interrupted call is still
        ' returning; Form1_Load posts Timeout again afterwards.
        WriteStatus(CompletionCode.Timeout)
        AppendTrace("Timeout occurred")
    End Sub

    ''' <summary>
    ''' Runs after each Close in Form1_Load, whether the run succeeded, failed or was refused.
    ''' </summary>
    Private Sub Form1_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        ' The trace is saved first so it is written even if the closing steps below raise. Buffer
        ' 103 gets the end time while the link is still open.
        SaveTrace()
        ' The timer is stopped so that no further Tick fires while the form closes.
        Timer1.Stop()
        Timer1.Enabled = False
        If UPVRemote.UPVConnected Then
            ' Buffer 103 gets the closing time as Date.Now.ToString, in the current culture's
            ' format.
            WriteBuffer(103, Date.Now.ToString)
            CloseUPVRemote()
        End If
    End Sub


#End Region


End Class
