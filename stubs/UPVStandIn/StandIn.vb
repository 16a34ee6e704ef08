' A plain stand-in for the audio analyzer, which can't be had here. It listens on 127.0.0.1 for
' the SCPI lines the macro sends, answers one line per query, and reads the same lines from its
' own console, where a person sets the memory-string buffers and reads the results.
' Options: --port (5025), --firmware (3.4.0, last field of *IDN?), --runtime (ms a measurement
' runs, 0), --gain (path gain from generator to analyzer, 0.5), --decoder (V the radio tester's
' speech decoder gives on analyzer channel 2 while the generator is off, 0.3), --score (the MOS
' the POLQA function gives, 4.2: the POLQA algorithm can't be had here, so the score is this
' option's and only the degraded level is modelled), --delay (ms from generator to analyzer, 100;
' a list such as 100,120,180 gives one delay a measurement in turn).
' The traces of a played signal are a deterministic noise-like signal (AY) and its copy (BY),
' delayed and scaled by the path gain. A burst set-up (SOURce:ONTime) is measured as a level
' waveform of 1 s at 1 ms a point: the burst at generator voltage x path gain from the delay on;
' --click (ms) adds one point at half the burst's level there, as a click on the line would.
Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module StandIn

    Private ReadOnly Options As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"port", "5025"}, {"firmware", "3.4.0"}, {"runtime", "0"}, {"gain", "0.5"}, {"decoder", "0.3"}, {"score", "4.2"}, {"delay", "100"}}

    ''' <summary>
    ''' Long forms of the header nodes the macro sends; the upper-case letters are the short form.
    ''' </summary>
    Private ReadOnly Mnemonics() As String = {"SYSTem", "MEMory", "STRing", "ERRor", "INITiate", "CONTinuous", "FORCe",
        "STATus", "OPERation", "CONDition", "MMEMory", "LOAD", "STATe", "ARBitrary", "SOURce", "VOLTage", "REFerence",
        "TOTal", "OUTPut", "CHANnel", "INPut", "SENSe", "FUNCtion", "APERture", "MODE", "DATA", "UFILter", "FNAMe", "FILTer",
        "RANGe", "VALue", "PLAY", "SCALepktofs", "RESTart", "TIME", "GAIN", "NORMalize", "STORe", "DEGRaded", "PASSb", "TRACe",
        "WAVeform", "COUNt", "AY", "BY", "AX", "ONTime", "FREQuency", "DISPlay", "A", "YSOurce", "LIMUpper",
        "DLISt", "LDList", "SWEep", "B", "X", "UNIT", "AUTO", "USER", "LABel", "SCALing", "HCOPy",
        "DESTination", "GSIZe", "PROFile", "CLIPboard"}

    ''' <summary>
    ''' Headers (short form, without suffix numbers) that are accepted; a setting is stored under
    ''' its header and answered by the same header with "?".
    ''' </summary>
    Private ReadOnly Accepted As New HashSet(Of String) From {
        "SYST:MEM:STR", "SYST:ERR", "INIT:CONT", "INIT:FORC", "STAT:OPER:COND", "MMEM:LOAD:STAT", "MMEM:LOAD:ARB",
        "SOUR:VOLT", "SOUR:VOLT:REF", "SOUR:VOLT:TOT", "OUTP", "OUTP:CHAN", "INP:CHAN", "SENS:FUNC", "SENS:FUNC:APER:MODE",
        "SENS:VOLT:APER", "SENS:DATA", "SENS:UFIL", "SENS:UFIL:FNAM", "SOUR:FILT", "INP:FILT", "SENS:VOLT:RANG:VAL",
        "SOUR:PLAY:SCAL", "SOUR:PLAY:REST", "SOUR:PLAY:TIME", "SOUR:PLAY:MODE", "SENS:FUNC:GAIN", "SENS:FUNC:NORM", "MMEM:STOR:DEGR", "SOUR:FUNC", "SENS:UFIL:PASS",
        "TRAC:WAV:LOAD:COUN:AY", "TRAC:WAV:LOAD:AY", "TRAC:WAV:LOAD:BY", "SOUR:ONT", "SOUR:FREQ", "DISP:WAV:A:YSO",
        "DISP:WAV:A:REF:VAL", "DISP:WAV:A:LIMU:SOUR:VAL", "DISP:WAV:DLIS:FILT", "TRAC:WAV:LOAD:AX", "TRAC:WAV:LDL:AX",
        "DISP:SWE:B:YSO", "DISP:SWE:X:SOUR", "DISP:SWE:A:UNIT:AUTO", "DISP:SWE:A:UNIT:USER", "DISP:SWE:A:LAB:AUTO",
        "DISP:SWE:A:LAB:USER", "DISP:SWE:X:UNIT:AUTO", "DISP:SWE:X:UNIT:USER", "DISP:SWE:X:LAB:AUTO", "DISP:SWE:X:LAB:USER",
        "DISP:SWE:X:SCAL", "HCOP:SOUR", "HCOP:DEST", "HCOP:GSIZ", "SYST:PROF:CLIP"}

    Private ReadOnly Lock As New Object
    Private ReadOnly Memory As New Dictionary(Of String, String)
    Private ReadOnly Errors As New Queue(Of String)
    Private Settings As New Dictionary(Of String, String)
    Private MeasurementEnd As DateTime = DateTime.MinValue
    Private Burst(999) As Double
    Private Measurements As Integer = 0
    Private Delay As Double

    Sub Main(ByVal Args() As String)
        For i As Integer = 0 To Args.Length - 2 Step 2
            Options(Args(i).TrimStart("-"c)) = Args(i + 1)
        Next
        Dim Listener As New TcpListener(IPAddress.Loopback, CInt(Options("port")))
        Listener.Start()
        Console.WriteLine("UPV stand-in listening on 127.0.0.1:" & Options("port"))
        Dim Acceptor As New Thread(Sub()
                                       Do
                                           Dim Client As TcpClient = Listener.AcceptTcpClient()
                                           Dim Worker As New Thread(Sub() Serve(Client))
                                           Worker.IsBackground = True
                                           Worker.Start()
                                       Loop
                                   End Sub)
        Acceptor.Start()
        Answer(Console.In, Console.Out)
    End Sub

    ''' <summary>
    ''' Runs each line read and writes its replies, until the reader ends.
    ''' </summary>
    Private Sub Answer(ByVal Reader As TextReader, ByVal Writer As TextWriter)
        Dim Line As String = Reader.ReadLine()
        Do While Line IsNot Nothing
            For Each Reply As String In Execute(Line)
                Writer.WriteLine(Reply)
            Next
            Line = Reader.ReadLine()
        Loop
    End Sub

    Private Sub Serve(ByVal Client As TcpClient)
        Using Client
            Dim Reader As New StreamReader(Client.GetStream())
            Dim Writer As New StreamWriter(Client.GetStream()) With {.NewLine = vbLf, .AutoFlush = True}
            Try
                Answer(Reader, Writer)
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Runs one line of commands separated by ";" and returns a reply for each query.
    ''' </summary>
    Public Function Execute(ByVal Line As String) As List(Of String)
        Dim Replies As New List(Of String)
        SyncLock Lock
            For Each Part As String In SplitOutsideQuotes(Line)
                Part = Part.Trim()
                If Part = String.Empty Then Continue For
                Dim Space As Integer = Part.IndexOf(" "c)
                Dim Header As String = If(Space < 0, Part, Part.Substring(0, Space))
                Dim Argument As String = If(Space < 0, String.Empty, Part.Substring(Space + 1).Trim())
                Dim IsQuery As Boolean = Header.EndsWith("?")
                Dim Key As String = Canonical(Header.TrimEnd("?"c))
                If Key Is Nothing Then
                    Errors.Enqueue("-113,""Undefined header;" & Part & """")
                    Continue For
                End If
                Dim Reply As String = Nothing
                Try
                    Reply = Run(Key, Argument, IsQuery)
                Catch ex As Exception
                    Errors.Enqueue("-200,""Execution error;" & ex.Message & """")
                End Try
                If IsQuery Then Replies.Add(If(Reply, String.Empty))
            Next
        End SyncLock
        Return Replies
    End Function

    Private Function SplitOutsideQuotes(ByVal Line As String) As List(Of String)
        Dim Parts As New List(Of String), Start As Integer = 0, Quoted As Boolean = False
        For i As Integer = 0 To Line.Length - 1
            If Line(i) = "'"c Then Quoted = Not Quoted
            If Line(i) = ";"c And Not Quoted Then Parts.Add(Line.Substring(Start, i - Start)) : Start = i + 1
        Next
        Parts.Add(Line.Substring(Start))
        Return Parts
    End Function

    ''' <summary>
    ''' The header in short form with its suffix numbers, e.g. "Sense:Data2" gives "SENS:DATA2";
    ''' Nothing for a header that isn't accepted.
    ''' </summary>
    Private Function Canonical(ByVal Header As String) As String
        If Header.StartsWith("*") Then Return Header.ToUpperInvariant()
        Dim Nodes() As String = Header.Split(":"c), Plain As New List(Of String), Full As New List(Of String)
        For Each Node As String In Nodes
            Dim Name As String = Node.TrimEnd("0123456789".ToCharArray())
            Dim Found As String = Array.Find(Mnemonics, Function(M) String.Equals(M, Name, StringComparison.OrdinalIgnoreCase) OrElse
                                                                     String.Equals(ShortForm(M), Name, StringComparison.OrdinalIgnoreCase))
            If Found Is Nothing Then Return Nothing
            Plain.Add(ShortForm(Found))
            Full.Add(ShortForm(Found) & Node.Substring(Name.Length))
        Next
        If Not Accepted.Contains(String.Join(":", Plain)) Then Return Nothing
        Return String.Join(":", Full)
    End Function

    Private Function ShortForm(ByVal Mnemonic As String) As String
        Dim Length As Integer = 0
        Do While Length < Mnemonic.Length AndAlso Char.IsUpper(Mnemonic(Length))
            Length += 1
        Loop
        Return Mnemonic.Substring(0, Length)
    End Function

    Private Function Unquote(ByVal Text As String) As String
        Return Text.Trim().Trim("'"c, """"c)
    End Function

    Private Function Running() As Boolean
        Return DateTime.Now < MeasurementEnd
    End Function

    Private Function FileMissing(ByVal Name As String) As Boolean
        If File.Exists(Unquote(Name)) Then Return False
        Errors.Enqueue("-256,""File name not found;" & Unquote(Name) & """")
        Return True
    End Function

    ''' <summary>
    ''' Carries out one accepted header and returns the answer of a query.
    ''' </summary>
    Private Function Run(ByVal Key As String, ByVal Argument As String, ByVal IsQuery As Boolean) As String
        Dim Plain As String = String.Join(":", Array.ConvertAll(Key.Split(":"c), Function(N) N.TrimEnd("0123456789".ToCharArray())))
        Select Case Plain
            Case "*IDN"
                Return "Stand-in,UPV,000000/000," & Options("firmware")
            Case "*CLS"
                Errors.Clear()
            Case "*ESE", "*OPC", "*WAI"
            Case "SYST:ERR"
                Return If(Errors.Count > 0, Errors.Dequeue(), "0,""No error""")
            Case "SYST:MEM:STR"
                If IsQuery Then
                    Dim Text As String = Nothing
                    If Memory.TryGetValue(Key, Text) AndAlso Text <> String.Empty Then Return Text
                    Return "empty"
                End If
                Memory(Key) = Unquote(Argument)
                Return Nothing
            Case "INIT:CONT"
                MeasurementEnd = DateTime.Now.AddMilliseconds(CDbl(Options("runtime")))
                Measure()
            Case "INIT:FORC"
                MeasurementEnd = DateTime.MinValue
            Case "STAT:OPER:COND"
                Return If(Running(), "16", "0")
            Case "MMEM:LOAD:STAT"
                If FileMissing(Argument) Then Return Nothing
                Settings = New Dictionary(Of String, String)
            Case "MMEM:LOAD:ARB", "SENS:UFIL:FNAM"
                If IsQuery Then Exit Select
                If FileMissing(Argument) Then Return Nothing
                Argument = Unquote(Argument)
            Case "SOUR:VOLT", "SOUR:VOLT:TOT"
                If Not IsQuery Then Settings("LEVEL") = Argument
            Case "SENS:DATA"
                If IsQuery And Setting("SENS:FUNC") = "RMS" Then Return Level(CInt(Key.Substring(9))).ToString("0.000000###", Globalization.CultureInfo.InvariantCulture) & " V"
                If IsQuery And Setting("SENS:FUNC").StartsWith("POLQ") Then
                    ' DATA1 the score, DATA2 the degraded level: the level model in dBV plus the analyzer gain.
                    If Key = "SENS:DATA1" Then Return Options("score")
                    Return (20 * Math.Log10(Level(2)) + Val(Setting("SENS:FUNC:GAIN"))).ToString("0.000", Globalization.CultureInfo.InvariantCulture) & " DBV"
                End If
            Case "SOUR:FUNC"
                If IsQuery Then Return If(Settings.ContainsKey("MMEM:LOAD:ARB"), "PLAY", "SIN")
            Case "SOUR:PLAY:TIME"
                Dim Wave As String = Nothing
                Settings.TryGetValue("MMEM:LOAD:ARB", Wave)
                Return PlayTime(Wave).ToString("0.000###", Globalization.CultureInfo.InvariantCulture)
            Case "TRAC:WAV:LOAD:COUN:AY"
                Return TraceLength.ToString()
            Case "SOUR:ONT"
                If IsQuery Then Return Val(Setting(Key)).ToString(Globalization.CultureInfo.InvariantCulture)
            Case "TRAC:WAV:LOAD:AX", "TRAC:WAV:LDL:AX"
                Dim Limit As Double = If(Key.Contains("LDL"), Val(Setting("DISP:WAV:A:LIMU:SOUR:VAL")), Double.MinValue)
                Dim Times As New List(Of String)
                For i As Integer = 0 To Burst.Length - 1
                    If Burst(i) > Limit Then Times.Add((i / 1000).ToString(Globalization.CultureInfo.InvariantCulture))
                Next
                Return If(Times.Count > 0, String.Join(",", Times), "9.91E37")
            Case "TRAC:WAV:LOAD:AY", "TRAC:WAV:LOAD:BY"
                If Settings.ContainsKey("SOUR:ONT") Then Return String.Join(",", Array.ConvertAll(Burst, Function(V) V.ToString(Globalization.CultureInfo.InvariantCulture)))
                Return String.Join(",", Array.ConvertAll(Trace(Key.EndsWith("BY")), Function(V) V.ToString("0.######", Globalization.CultureInfo.InvariantCulture)))
            Case "MMEM:STOR:DEGR"
                WriteWave(Unquote(Argument), New Short(4799) {})
                Return Nothing
            Case Else
                If Key.StartsWith("*") Then Errors.Enqueue("-113,""Undefined header;" & Key & """") : Return Nothing
        End Select
        Dim Value As String = Nothing
        If IsQuery Then Return If(Settings.TryGetValue(Key, Value), Value, "0")
        Settings(Key) = Argument
        Return Nothing
    End Function

    Private Function Setting(ByVal Key As String) As String
        Dim Value As String = Nothing
        If Settings.TryGetValue(Key, Value) Then Return Value.ToUpperInvariant()
        Return String.Empty
    End Function

    Private Function Number(ByVal Name As String) As Double
        Return Double.Parse(Options(Name), Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The generator's voltage in V: its level in V, or in DBR against the reference.
    ''' </summary>
    Private Function GeneratorVoltage() As Double
        Dim Level As String = Setting("LEVEL")
        If Level.EndsWith("DBR") Then Return Val(Setting("SOUR:VOLT:REF")) * 10 ^ (Val(Level) / 20)
        Return Val(Level)
    End Function

    ''' <summary>
    ''' RMS level in V on an analyzer channel: the generator voltage times the path gain while the
    ''' output is on; else the tester's decoder reference on channel 2 and a floor on channel 1.
    ''' </summary>
    Private Function Level(ByVal Channel As Integer) As Double
        If Setting("OUTP") = "ON" Then Return GeneratorVoltage() * Number("gain")
        Return If(Channel = 2, Number("decoder"), 0.000001)
    End Function

    ''' <summary>
    ''' Play time in s of a WAV file from its header; 0 for a file that is no WAV.
    ''' </summary>
    Private Function PlayTime(ByVal Name As String) As Double
        Try
            Using Reader As New BinaryReader(File.OpenRead(Name))
                If New String(Reader.ReadChars(4)) <> "RIFF" Then Return 0
                Reader.ReadBytes(8)
                Dim BytesPerSecond As Integer = 0
                Do
                    Dim Chunk As New String(Reader.ReadChars(4)), Size As Integer = Reader.ReadInt32()
                    If Chunk = "data" Then Return Size / BytesPerSecond
                    Dim Body() As Byte = Reader.ReadBytes(Size)
                    If Chunk = "fmt " Then BytesPerSecond = BitConverter.ToInt32(Body, 8)
                Loop
            End Using
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Samples at 48 kHz in a waveform trace: the 49 ms before the analysis window and the longest
    ''' window of 1450 ms.
    ''' </summary>
    Private Const TraceLength As Integer = 72000

    ''' <summary>
    ''' The reference trace (AY): white noise through a 1 ms moving average, the same on every
    ''' call; or the degraded trace (BY): the reference delayed and scaled, with a little noise.
    ''' </summary>
    Private Function Trace(ByVal Degraded As Boolean) As Double()
        Dim Shift As Integer = CInt(Delay * 48), Width As Integer = 48
        Dim Source As New Random(1), Noise As New Random(2)
        Dim White(TraceLength + Shift + Width) As Double, Result(TraceLength - 1) As Double
        For i As Integer = 0 To White.Length - 1
            White(i) = Source.NextDouble() - 0.5
        Next
        For n As Integer = 0 To TraceLength - 1
            Dim Start As Integer = If(Degraded, n, n + Shift), Sum As Double = 0
            For j As Integer = Start To Start + Width - 1
                Sum += White(j)
            Next
            Result(n) = Sum / Width
            If Degraded Then Result(n) = Result(n) * Number("gain") + 0.002 * (Noise.NextDouble() - 0.5)
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Writes a mono 16-bit WAV file at 48 kHz.
    ''' </summary>
    Private Sub WriteWave(ByVal Name As String, ByVal Samples() As Short)
        Using Writer As New BinaryWriter(File.Create(Name))
            Writer.Write("RIFF".ToCharArray()) : Writer.Write(36 + 2 * Samples.Length) : Writer.Write("WAVEfmt ".ToCharArray())
            Writer.Write(16) : Writer.Write(1S) : Writer.Write(1S) : Writer.Write(48000) : Writer.Write(96000) : Writer.Write(2S) : Writer.Write(16S)
            Writer.Write("data".ToCharArray()) : Writer.Write(2 * Samples.Length)
            For Each Sample As Short In Samples
                Writer.Write(Sample)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Takes the results of a measurement from the settings at its start.
    ''' </summary>
    Private Sub Measure()
        Dim Delays() As String = Options("delay").Split(","c)
        Delay = Val(Delays(Measurements Mod Delays.Length))
        Measurements += 1
        If Not Settings.ContainsKey("SOUR:ONT") Then Return
        Dim Level As Double = If(Setting("OUTP") = "ON", GeneratorVoltage() * Number("gain"), 0)
        Dim Start As Integer = CInt(Delay), OnTime As Integer = CInt(Val(Setting("SOUR:ONT")))
        For i As Integer = 0 To Burst.Length - 1
            Burst(i) = If(i >= Start And i < Start + OnTime, Level, 0) + 0.0001
        Next
        If Options.ContainsKey("click") Then Burst(CInt(Options("click"))) += Level / 2
    End Sub

End Module
