' Measures signal delay through a device using an audio analyzer driven by UPVRemote. It works in
' one of two ways: by cross-correlating two recorded channels of a played test file, or by timing
' when a tone burst first crosses an amplitude threshold. The Load methods put the instrument into
' a known state. DelayMeasurement and LengthDelayMeasurement then fetch both channels, normalize
' them, feed a FastCorrelator, smooth the result and keep the two highest peaks, returning a lag
' in ms, an S/N ratio and a curve of about 300 points. RunMultiple and LengthRunMultiple repeat
' these with retries and fill result DataTable rows, and Statistics condenses the new rows. Every
' instrument call passes through UPVCommand or UPVQuery, which raise the shared _BreakMeasurement
' flag on error; callers test it after each call and leave through EndMeasuring, which stores
' "Aborted" and clears the flag.
Option Compare Text
Option Explicit On 

Imports System.Threading

''' <summary>
''' One instance keeps the progress and result windows, the abort flag and the working settings for
''' its whole life, so setup, measurement and statistics calls made on it share that state.
''' </summary>
Public Class DelayMeasurementFunctions

#Region "Public Type Declarations"

    ''' <summary>
    ''' Status values for _Success, which starts at Idle; ProcessErrorMessage sets ErrorOccurred
    ''' when the object is remote-controlled.
    ''' </summary>
    Public Enum CompletionCode As Integer
        Idle = 0
        Running = 1
        ErrorOccurred = 2
        Completed = 3
        Aborted = 4
        Timeout = 5
    End Enum

    ''' <summary>
    ''' The X and Y arrays are paired by index: AbsoluteMaxima fills them with peak lag and peak
    ''' height, Compress with group position and group maximum.
    ''' </summary>
    Structure Curve
        Dim XArray() As Double
        Dim YArray() As Double
    End Structure

#End Region

#Region "Private Constant Declarations"

    ''' <summary>
    ''' Sentinel for "no result": DelayResult is preset to it, Average returns it for an invalid
    ''' index range, and the run loops treat any Delay below it as a found delay.
    ''' </summary>
    Const NaN As Double = 3.402823466385E+38

#End Region

#Region "Private Variable Declarations"

    ''' <summary>
    ''' Declared WithEvents so that the window's BreakMeasurement event reaches
    ''' MeasureBox_BreakMeasurement; measurement methods hide it only if they showed it themselves.
    ''' </summary>
    Private WithEvents MeasureBox As New Measuring
    ''' <summary>
    ''' Shows the latest delay and S/N, plus the curve picture when ShowCurve is set.
    ''' </summary>
    Private ResultBox As New ResultDisplay
    ''' <summary>
    ''' Abort flag shared by every instrument call. UPVCommand and UPVQuery set it on an instrument
    ''' error (always in remote mode, or when the user answers Abort), and so do BreakMeasurement
    ''' and the progress window's event. EndMeasuring clears it, as does the start of each run.
    ''' </summary>
    Private _BreakMeasurement As Boolean = False
    Private _RemoteControlled As Boolean = False
    Private _ErrorMessage As String
    Private _Success As CompletionCode = CompletionCode.Idle
    Private _TestDateTime As DateTime
    ''' <summary>
    ''' Working count that each correlation method overwrites: first with the number of samples
    ''' reported by the instrument, then with the length of the correlation result.
    ''' </summary>
    Private PointCount As Integer

    'Working variables used to transfer values to and from methods
    Private _SpeedFactor As Byte = 2
    ''' <summary>
    ''' Start of the correlated window in milliseconds; it is multiplied by 48 to give a sample
    ''' index, so the default 49 starts at sample 2352.
    ''' </summary>
    Private _StartDelay As Double = 49
    Private _XField() As Double
    Private _YField() As Double
    ''' <summary>
    ''' Number of failed attempts allowed per iteration. The retry loop ends once the count exceeds
    ''' this value, so the default 3 permits four attempts before a run stops.
    ''' </summary>
    Private _MaxRetry As Integer = 3
    ''' <summary>
    ''' When True, each accepted result is drawn on the instrument by CurveDiagram and the
    ''' screenshot is placed in ResultBox.
    ''' </summary>
    Private _ShowCurve As Boolean = False

#End Region

#Region "Private Procedures"

    ''' <summary>
    ''' Busy-waits while pumping window messages, so the interface and the abort button keep
    ''' responding. It returns once more than DelayTime ms of Environment.TickCount have passed, and
    ''' the loop body always runs at least once.
    ''' </summary>
    Private Sub Delay(ByVal DelayTime As Long)
        ' Pause for a certain number of milliseconds.
        Dim StartTime As Long = Environment.TickCount

        Do
            System.Windows.Forms.Application.DoEvents()
        Loop While Environment.TickCount - StartTime <= DelayTime
    End Sub

    ''' <summary>
    ''' Same wait as Delay, but the thread yields in 50 ms steps between message pumps, so the pause
    ''' can overshoot by up to about 50 ms; CurveDiagram uses it to poll the clipboard.
    ''' </summary>
    Private Sub Sleep(ByVal DelayTime As Long)
        ' Pause for a certain number of milliseconds.
        Dim StartTime As Long = Environment.TickCount

        Do
            System.Threading.Thread.Sleep(50)
            System.Windows.Forms.Application.DoEvents()
        Loop While Environment.TickCount - StartTime <= DelayTime
    End Sub

    ''' <summary>
    ''' Returns the Length highest local maxima of YArray in descending order of height, each with
    ''' its XArray value. A point qualifies if it is strictly above every point within Interval
    ''' samples before it, at least equal to every point within Interval samples after it, and not
    ''' directly next to the previous qualifying point. Slots that stay empty keep Y of -1E20 and X
    ''' of 0. With Length of 0 or less, a single zeroed slot is returned.
    ''' </summary>
    Private Function AbsoluteMaxima(ByVal XArray() As Single, ByVal YArray() As Single, ByVal Interval As Integer, ByVal Length As Integer) As Curve

        Dim Candidate As Integer, WindowStart As Integer, WindowEnd As Integer, Index As Integer, IsMaximum As Boolean
        Dim LastMaximum As Integer
        Dim Maxima As New Curve
        Maxima.XArray = New Double(0) {}
        Maxima.YArray = New Double(0) {}

        If Length > 0 Then
            'Prepare result field
            Maxima.XArray = New Double(Length - 1) {}
            Maxima.YArray = New Double(Length - 1) {}
            Dim i As Integer
            For i = 0 To Length - 1
                Maxima.YArray(i) = -1.0E+20
            Next

            ' The first and last samples are never candidates, so a peak sitting at either end of
            ' the curve is not reported.
            For Candidate = 1 To YArray.Length - 2

                ' The window is clipped at both array ends; for example, candidate 5 with Interval
                ' 20 is compared with indices 0 to 25.
                If Candidate - Interval >= 0 Then WindowStart = Candidate - Interval Else WindowStart = 0
                If Candidate + Interval <= YArray.Length - 1 Then WindowEnd = Candidate + Interval Else WindowEnd = YArray.Length - 1

                ' LastMaximum starts at 0, which also rules out candidate 1. On a flat top of
                ' equal values only the first point qualifies, because the earlier side needs
                ' strictly greater values; in [0,1,5,5,1] index 2 is a maximum and index 3 is not.
                IsMaximum = Candidate - LastMaximum > 1

                If WindowStart < Candidate Then
                    For Index = WindowStart To Candidate - 1
                        IsMaximum = IsMaximum And YArray(Candidate) > YArray(Index)
                    Next
                End If

                If WindowEnd > Candidate Then
                    For Index = Candidate + 1 To WindowEnd
                        IsMaximum = IsMaximum And YArray(Candidate) >= YArray(Index)
                    Next
                End If

                If IsMaximum Then
                    LastMaximum = Candidate
                    ' Inserts into the descending list: the new value goes into the first slot it
                    ' beats, lower entries shift down by one and the smallest drops off. Example
                    ' with Y [5,3]: a peak of 4 replaces slot 1, giving [5,4]; a peak of 6 then
                    ' shifts 5 down, giving [6,5].
                    For Index = 0 To Maxima.YArray.Length - 1
                        If YArray(Candidate) > Maxima.YArray(Index) Then
                            'YArray(Candidate) greater than one of the result array members: Because array is sorted, it is greater than the smallest
                            'Do not bother if already greatest member
                            If Not Index = Maxima.YArray.Length - 1 Then
                                'Move smaller members one down
                                For Position As Integer = Maxima.YArray.Length - 2 To Index Step -1
                                    Maxima.YArray(Position + 1) = Maxima.YArray(Position)
                                    Maxima.XArray(Position + 1) = Maxima.XArray(Position)
                                Next
                            End If
                            'Fill the empty position
                            Maxima.XArray(Index) = XArray(Candidate)
                            Maxima.YArray(Index) = YArray(Candidate)
                            'Exit For- pattern
                            Exit For
                        End If
                    Next
                End If

            Next
        End If

        Return Maxima

    End Function

    ''' <summary>
    ''' Largest magnitude in the array, starting from 0, so the sign is dropped and an empty array
    ''' gives 0; for example, [2,-4,1] gives 4.
    ''' </summary>
    Private Function AbsoluteMax(ByVal Array() As Single) As Single

        Dim Value As Single, Temp As Single, Counter As Integer
        Value = 0

        For Counter = 0 To Array.Length - 1
            Temp = System.Math.Abs(Array(Counter))
            If Temp > Value Then Value = Temp
        Next

        Return Value

    End Function

    ''' <summary>
    ''' Largest value, with -1E20 as the floor, so an empty array returns the floor.
    ''' </summary>
    Private Function CurveMax(ByVal Array() As Double) As Double

        Dim Value As Double, Counter As Integer
        Value = -1.0E+20

        For Counter = 0 To Array.Length - 1
            If Array(Counter) > Value Then Value = Array(Counter)
        Next

        Return Value

    End Function

    ''' <summary>
    ''' Moving average taken in the linear domain. Each value is treated as a decibel level, turned
    ''' into 10^(v/20), averaged over up to 2*Interval+1 points and converted back with 20*log10.
    ''' Near the ends the window shrinks symmetrically instead of being cut on one side, so it stays
    ''' centred on each point, and the first and last values come back unchanged.
    ''' </summary>
    Private Function Smooth(ByVal Values() As Single, ByVal Interval As Byte) As Single()

        Dim Counter1 As Integer, Counter2 As Integer
        Dim Result(Values.Length - 1) As Single
        Dim Count As Single, Sum As Single, Start As Short, Finish As Integer

        For Counter1 = 0 To Values.Length - 1
            Start = -Interval
            Finish = Interval
            ' Example with Interval 5 and 100 values: index 2 averages indices 0 to 4, and index
            ' 98 averages indices 97 to 99.
            If Counter1 + Start < 0 Then
                Start = -Counter1
                Finish = -Start
            End If
            If Counter1 + Finish > Values.Length - 1 Then
                Finish = Values.Length - 1 - Counter1
                Start = -Finish
            End If
            Sum = 0.0F : Count = 0.0F
            For Counter2 = Start To Finish
                Sum += 10 ^ (Values(Counter1 + Counter2) / 20.0!)
                Count += 1
            Next
            Result(Counter1) = 20 * System.Math.Log10(Sum / Count)
        Next

        Return Result

    End Function

    ''' <summary>
    ''' Scales a copy so that the largest magnitude becomes 1 while signs are kept; [2,-4,1] becomes
    ''' [0.5,-1,0.25]. The two recorded channels thus reach the correlator at the same scale
    ''' whatever their levels.
    ''' </summary>
    Private Function Normalize(ByVal Array() As Single) As Single()

        Dim Counter As Integer, Norm As Single
        Dim Result(Array.Length - 1) As Single

        ' Maximum value should appear at zero level
        Norm = AbsoluteMax(Array)

        For Counter = 0 To Array.Length - 1
            Result(Counter) = Array(Counter) / Norm
        Next

        Return Result

    End Function

    ''' <summary>
    ''' In remote mode only the first text is kept, in _ErrorMessage, and the status becomes
    ''' ErrorOccurred. Interactively, the progress window is hidden so it does not cover the warning
    ''' box, and both texts are shown on separate lines.
    ''' </summary>
    Private Sub ProcessErrorMessage(ByVal Caption As String, ByVal MessageText1 As String, ByVal MessageText2 As String)
        If _RemoteControlled Then
            _ErrorMessage = MessageText1
            _Success = CompletionCode.ErrorOccurred
        Else
            MeasureBox.Hide()
            MessageBox.Show(MessageText1 & vbCr & vbLf & MessageText2, Caption, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' In-place bubble sort: after pass i, the i largest values sit at the end. Arrays with 0 or 1
    ''' elements are left unchanged.
    ''' </summary>
    Private Sub SortAscending(ByRef Values() As Double)

        Dim i As Integer, j As Integer, Temp As Double

        For i = 1 To Values.Length - 1
            For j = 1 To Values.Length - i
                If Values(j) < Values(j - 1) Then
                    Temp = Values(j) : Values(j) = Values(j - 1) : Values(j - 1) = Temp
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' DateTime overload of the same sort; Statistics uses it to find the first and last
    ''' measurement time.
    ''' </summary>
    Private Sub SortAscending(ByRef Values() As System.DateTime)

        Dim i As Integer, j As Integer, Temp As DateTime

        For i = 1 To Values.Length - 1
            For j = 1 To Values.Length - i
                If Values(j) < Values(j - 1) Then
                    Temp = Values(j) : Values(j) = Values(j - 1) : Values(j - 1) = Temp
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Mean of Values(MinIndex) through Values(MaxIndex) inclusive. It returns the NaN sentinel if
    ''' the range is reversed or runs outside the array. Example: [1,2,3,4,5] with 1 and 3 gives
    ''' (2+3+4)/3 = 3.
    ''' </summary>
    Private Function Average(ByVal Values() As Double, ByVal MinIndex As Integer, ByVal MaxIndex As Integer) As Double

        Dim Counter As Integer
        Average = NaN
        If MaxIndex >= MinIndex And Values.Length > MaxIndex And MinIndex >= 0 Then
            Average = 0
            For Counter = MinIndex To MaxIndex
                Average += Values(Counter)
            Next
            Average /= MaxIndex - MinIndex + 1
        End If

    End Function

    ''' <summary>
    ''' Sends one command and pumps messages. On an instrument error in remote mode, it stores the
    ''' error text and raises the abort flag. Otherwise it shows UPVErrorMessage, where only an
    ''' Abort answer raises the flag and any other answer lets the sequence go on. Callers test
    ''' _BreakMeasurement after each call.
    ''' </summary>
    Private Sub UPVCommand(ByVal Command As String)

        UPVRemote.UPVCommand2(Command)

        System.Windows.Forms.Application.DoEvents()

        If UPVRemote.UPVError Then
            If _RemoteControlled Then
                _ErrorMessage = UPVRemote.UPVErrorString
                _BreakMeasurement = True
            Else
                Dim ErrorMessage As New UPVErrorMessage
                ErrorMessage.CommandText = Command
                ErrorMessage.MessageText = UPVRemote.UPVErrorString

                If ErrorMessage.ShowDialog = Windows.Forms.DialogResult.Abort Then
                    _BreakMeasurement = True
                End If
                ErrorMessage = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Error handling is the same as in UPVCommand, but the reply is returned even when an error
    ''' was flagged, so callers check _BreakMeasurement before using it.
    ''' </summary>
    Private Function UPVQuery(ByVal Command As String) As String

        Dim Result As String

        Result = UPVRemote.UPVQuery2(Command)

        System.Windows.Forms.Application.DoEvents()

        If UPVRemote.UPVError Then
            If _RemoteControlled Then
                _ErrorMessage = UPVRemote.UPVErrorString
                _BreakMeasurement = True
            Else
                Dim ErrorMessage As New UPVErrorMessage
                ErrorMessage.CommandText = Command
                ErrorMessage.MessageText = UPVRemote.UPVErrorString

                If ErrorMessage.ShowDialog = Windows.Forms.DialogResult.Abort Then _BreakMeasurement = True
                ErrorMessage = Nothing
            End If
        End If

        Return Result

    End Function

    ''' <summary>
    ''' Common abort path: it stops the instrument sweep, hides the progress window and clears the
    ''' flag so that the next call is not stopped at once. It also sets the text "Aborted", which
    ''' the run loops test to tell an abort apart from an ordinary failed attempt. In remote mode
    ''' this replaces the instrument error text that UPVCommand stored.
    ''' </summary>
    Private Sub EndMeasuring()

        UPVRemote.EndSweep()
        MeasureBox.Hide()
        _ErrorMessage = "Aborted"
        _BreakMeasurement = False

    End Sub

    ''' <summary>
    ''' Reduces a curve to roughly one point per CompressionFactor inputs: each full group yields
    ''' its largest Y and the X at offset Math.Round(factor/2). OutputLength is Round(n/factor +
    ''' 0.5). For 10 points and factor 3 that is Round(3.83) = 4; groups start at 0, 3 and 6 with X
    ''' from indices 2, 5 and 8, and the last point takes X and Y from index 9.
    ''' </summary>
    Private Function Compress(ByVal XValues() As Double, ByVal YValues() As Double, ByVal CompressionFactor As Byte) As Curve

        Dim Counter1 As Integer, Counter2 As Integer, OutputLength As Integer
        Dim Result As New Curve

        OutputLength = Math.Round(XValues.Length / CompressionFactor + 0.5)
        Result.XArray = New Double(OutputLength - 1) {}
        Result.YArray = New Double(OutputLength - 1) {}

        For Counter1 = 0 To OutputLength - 2
            Result.XArray(Counter1) = XValues(CompressionFactor * Counter1 + Math.Round(CompressionFactor / 2))
            Result.YArray(Counter1) = YValues(CompressionFactor * Counter1)
            For Counter2 = 1 To CompressionFactor - 1
                If YValues(CompressionFactor * Counter1 + Counter2) > Result.YArray(Counter1) Then
                    Result.YArray(Counter1) = YValues(CompressionFactor * Counter1 + Counter2)
                End If
            Next
        Next

        ' The last output point takes the final X value rather than a group position.
        Result.XArray(OutputLength - 1) = XValues(XValues.Length - 1)
        Result.YArray(OutputLength - 1) = YValues((OutputLength - 1) * CompressionFactor)
        'If array length is not a multiple of 'CompressionFactor' additional elements don't fit in the last full set
        If Result.YArray.Length - 1 > (OutputLength - 1) * CompressionFactor Then
            For Counter2 = (OutputLength - 1) * CompressionFactor + 1 To Result.YArray.Length - 1
                If YValues(Counter2) > Result.YArray(OutputLength - 1) Then
                    Result.YArray(OutputLength - 1) = YValues(Counter2)
                End If
            Next
        End If

        Return Result

    End Function

    ''' <summary>
    ''' Joins the values into one comma-separated list for the trace store commands. The first value
    ''' uses the default ToString form and the rest use at least one and at most seven decimals, so
    ''' {1, 2} gives "1,2.0". An empty array throws at index 0 and yields an empty string.
    ''' </summary>
    Private Function Assemble(ByVal ValueArray() As Double) As String
        Dim Counter As Integer, Length As Integer
        Dim Result As String = String.Empty

        Length = ValueArray.Length - 1

        Try
            Result = ValueArray(0).ToString

            For Counter = 1 To Length
                If Counter < ValueArray.Length Then Result &= "," & ValueArray(Counter).ToString("0.0######")
            Next

            Return Result
        Catch Ex As Exception
            Return String.Empty
        End Try

    End Function

    ''' <summary>
    ''' Largest value, with -1E10 as the floor; CurveDiagram uses it for the top of the display
    ''' scale.
    ''' </summary>
    Private Function Maximum(ByVal Array() As Double) As Double
        Dim Counter As Integer
        Maximum = -1.0E+10 'Choose negligibly low value
        For Counter = 0 To Array.Length - 1
            If Array(Counter) > Maximum Then Maximum = Array(Counter)
        Next
    End Function

    ''' <summary>
    ''' Splits an instrument reply at commas and parses each part with Val, which reads the leading
    ''' number and gives 0 for text that is not numeric. An empty reply yields a one-element array
    ''' holding 0.
    ''' </summary>
    Private Function ToValField(ByVal valuelist As String) As Double()

        Dim Parts() As String = Split(valuelist, ",")
        Dim i As Long
        Dim Result(Parts.Length - 1) As Double

        For i = LBound(Parts) To UBound(Parts)

            Result(i) = Val(Parts(i))

        Next i

        ToValField = Result

    End Function

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Decimation step. The correlation methods feed only every SpeedFactor-th sample pair and
    ''' build the correlator with CorrLength/SpeedFactor. When the step is above 1, they first set
    ''' an input low-pass at 22000/SpeedFactor Hz, so 2 gives 11000 Hz. RunMultiple and
    ''' LengthRunMultiple overwrite this value from their argument.
    ''' </summary>
    Public Property SpeedFactor() As Byte
        Get
            SpeedFactor = _SpeedFactor
        End Get
        Set(ByVal Value As Byte)
            _SpeedFactor = Value
        End Set
    End Property

    Public Property StartDelay() As Double
        Get
            StartDelay = _StartDelay
        End Get
        Set(ByVal Value As Double)
            _StartDelay = Value
        End Set
    End Property

    Public Property MaxRetry() As Integer
        Get
            MaxRetry = _MaxRetry
        End Get
        Set(ByVal Value As Integer)
            _MaxRetry = Value
        End Set
    End Property

    Public Property ShowCurve() As Boolean
        Get
            ShowCurve = _ShowCurve
        End Get
        Set(ByVal Value As Boolean)
            _ShowCurve = Value
        End Set
    End Property

    Public ReadOnly Property CrossCorrXValues() As Double()
        Get
            CrossCorrXValues = _XField
        End Get
    End Property

    Public ReadOnly Property CrossCorrYValues() As Double()
        Get
            CrossCorrYValues = _YField
        End Get
    End Property

    ''' <summary>
    ''' Holds the last text set by an instrument error, by ProcessErrorMessage in remote mode, by
    ''' EndMeasuring or by a measurement method; it keeps that text until the next of these
    ''' assignments.
    ''' </summary>
    Public ReadOnly Property ErrorMessage() As String
        Get
            Return _ErrorMessage
        End Get
    End Property

    ''' <summary>
    ''' True when the analyzer runs the macro: errors are then kept in ErrorMessage instead of
    ''' being shown in a window.
    ''' </summary>
    Public Property RemoteControlled() As Boolean
        Get
            RemoteControlled = _RemoteControlled
        End Get
        Set(ByVal Value As Boolean)
            _RemoteControlled = Value
        End Set
    End Property

#End Region

#Region "Public Procedures"

    ''' <summary>
    ''' Prepares the instrument for a correlation measurement. It loads the saved state and the
    ''' optional signal file, then sets the output reference and gain, the input range, optional
    ''' generator and analyzer filter files and peak-to-full-scale scaling, and finally switches the
    ''' output on. An abort after any command returns False through EndMeasuring. A missing signal
    ''' file is reported but setup continues; a missing setup file or any exception returns False.
    ''' </summary>
    Public Function LoadSetup(ByVal Input As Byte, ByVal OutCal As Double, ByVal InCal As Double, ByVal SetupFile As String, ByVal SignalFile As String, ByVal Gain As Double, ByVal GenFiltFile As String, ByVal AnFiltFile As String, ByVal ScaleToFS As Boolean) As Boolean

        Dim Result As Boolean = False

        Try
            If System.IO.File.Exists(SetupFile) Then

                UPVCommand("MMEMory:LOAD:STATe '" & SetupFile & "'")
                If _BreakMeasurement Then EndMeasuring() : Return False

                If Not SignalFile = "" Then
                    If System.IO.File.Exists(SignalFile) Then
                        UPVCommand("MMEMory:LOAD:ARBitrary '" & SignalFile & "'")
                        If _BreakMeasurement Then EndMeasuring() : Return False
                        MeasureBox.MeasurementText = "Delay"
                        MeasureBox.SignalText = SignalFile
                    Else
                        ProcessErrorMessage("Load Setup", "Wave file" & vbCrLf & "'" & SignalFile & "'" & vbCrLf & "does not exist.", "Open existing wave file and re-try!")
                    End If
                End If

                UPVCommand("SOURce:VOLTage:REFerence " & OutCal.ToString("0.000000") & " V")
                If _BreakMeasurement Then EndMeasuring() : Return False
                UPVCommand("SOURce:VOLTage:TOTal " & Gain.ToString("0.###") & " DBR")
                If _BreakMeasurement Then EndMeasuring() : Return False
                ' The Input digit becomes part of the range command, and the range value is 0.71
                ' times InCal; Input 2 with InCal 2 gives "SENSe:VOLTage:RANGe2:VALue 1.42".
                UPVCommand("SENSe:VOLTage:RANGe" & Input.ToString & ":VALue " & (0.71 * InCal).ToString())
                If _BreakMeasurement Then EndMeasuring() : Return False

                ' The generator filter file goes through user filter 9 and the analyzer filter
                ' file through user filter 8; an empty name sends no filter commands, leaving what
                ' the loaded state set.
                If GenFiltFile <> String.Empty Then
                    UPVCommand("SENSe:UFILter9 FILE")
                    If _BreakMeasurement Then EndMeasuring() : Return False
                    UPVCommand("SENSe:UFILter9:FNAMe '" & GenFiltFile & "'")
                    If _BreakMeasurement Then EndMeasuring() : Return False
                    UPVCommand("SOURce:FILTer UFIL9")
                    If _BreakMeasurement Then EndMeasuring() : Return False
                End If
                If AnFiltFile <> String.Empty Then
                    UPVCommand("SENSe:UFILter8 FILE")
                    If _BreakMeasurement Then EndMeasuring() : Return False
                    UPVCommand("SENSe:UFILter8:FNAMe '" & AnFiltFile & "'")
                    If _BreakMeasurement Then EndMeasuring() : Return False
                    UPVCommand("INPut:FILTer UFIL8")
                    If _BreakMeasurement Then EndMeasuring() : Return False
                End If

                If ScaleToFS Then
                    UPVCommand("SOURce:PLAY:SCALepktofs ON")
                    If _BreakMeasurement Then EndMeasuring() : Return False
                Else
                    UPVCommand("SOURce:PLAY:SCALepktofs OFF")
                    If _BreakMeasurement Then EndMeasuring() : Return False
                End If

                ' *WAI makes the instrument finish the preceding commands before it executes the
                ' ones that follow.
                UPVCommand("OUTPUT ON; *WAI")
                If _BreakMeasurement Then EndMeasuring() : Return False
                Result = True

            Else
                ProcessErrorMessage("Load Setup", "Setup file" & vbCrLf & "'" & SetupFile & "'" & vbCrLf & "does not exist.", "Open existing setup file and re-try!")
                Result = False

            End If

        Catch Ex As Exception

            ProcessErrorMessage("Load Setup", "Error while loading setup.", String.Empty)
            Result = False

        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Variant of LoadSetup that first plays a preconditioning file at PreconditionGain, with an
    ''' RMS measurement whose aperture equals that file's play time. It then sets the output to 0 V,
    ''' switches the measurement function off, loads SignalFile and restores Gain, leaving the
    ''' instrument ready for a delay measurement. Abort and missing-file handling follow LoadSetup.
    ''' </summary>
    Public Function LoadSetupPrecondition(ByVal Input As Byte, ByVal OutCal As Double, ByVal InCal As Double, ByVal SetupFile As String, ByVal SignalFile As String, ByVal Gain As Double, ByVal GenFiltFile As String, ByVal AnFiltFile As String, ByVal ScaleToFS As Boolean, ByVal PreconditionSignalFile As String, ByVal PreconditionGain As Double) As Boolean

        Dim Result As Boolean = False
        Dim TotalTimeText As String, TotalTime As Double

        Try
            If System.IO.File.Exists(SetupFile) Then

                UPVCommand("MMEMory:LOAD:STATe '" & SetupFile & "'")
                If _BreakMeasurement Then EndMeasuring() : Return False
                UPVCommand("SOUR:PLAY:REST OFF")
                If _BreakMeasurement Then EndMeasuring() : Return False

                'Load Preconditioning wavefile and determine pre-recording time for delay measurement
                If Not PreconditionSignalFile = "" Then
                    If System.IO.File.Exists(PreconditionSignalFile) Then
                        UPVCommand("MMEMory:LOAD:ARBitrary '" & PreconditionSignalFile & "'")
                        If _BreakMeasurement Then EndMeasuring() : Return False
                        TotalTimeText = UPVQuery("SOUR:PLAY:TIME?")
                        If _BreakMeasurement Then EndMeasuring() : Return False
                        ' Val reads the leading number of the reply. If PreconditionSignalFile is
                        ' empty or missing, TotalTime stays 0 and the aperture is sent as "0.00000
                        ' S".
                        TotalTime = Val(TotalTimeText)
                        MeasureBox.MeasurementText = "Preconditioning"
                        MeasureBox.SignalText = PreconditionSignalFile
                    Else
                        ProcessErrorMessage("Load Setup", "Wave file" & vbCrLf & "'" & PreconditionSignalFile & "'" & vbCrLf & "does not exist.", "Open existing wave file and re-try!")
                    End If
                End If

                'Adjust measuring range
                UPVCommand("SOURce:VOLTage:REFerence " & OutCal.ToString("0.000000") & " V")
                If _BreakMeasurement Then EndMeasuring() : Return False
                UPVCommand("SOURce:VOLTage:TOTal " & PreconditionGain.ToString("0.###") & " DBR")
                If _BreakMeasurement Then EndMeasuring() : Return False
                UPVCommand("SENSe:VOLTage:RANGe" & Input.ToString & ":VALue " & (0.71 * InCal).ToString())
                If _BreakMeasurement Then EndMeasuring() : Return False

                If GenFiltFile <> String.Empty Then
                    UPVCommand("SENSe:UFILter9 FILE")
                    If _BreakMeasurement Then EndMeasuring() : Return False
                    UPVCommand("SENSe:UFILter9:FNAMe '" & GenFiltFile & "'")
                    If _BreakMeasurement Then EndMeasuring() : Return False
                    UPVCommand("SOURce:FILTer UFIL9")
                    If _BreakMeasurement Then EndMeasuring() : Return False
                End If
                If AnFiltFile <> String.Empty Then
                    UPVCommand("SENSe:UFILter8 FILE")
                    If _BreakMeasurement Then EndMeasuring() : Return False
                    UPVCommand("SENSe:UFILter8:FNAMe '" & AnFiltFile & "'")
                    If _BreakMeasurement Then EndMeasuring() : Return False
                    UPVCommand("INPut:FILTer UFIL8")
                    If _BreakMeasurement Then EndMeasuring() : Return False
                End If

                If ScaleToFS Then
                    UPVCommand("SOURce:PLAY:SCALepktofs ON")
                    If _BreakMeasurement Then EndMeasuring() : Return False
                Else
                    UPVCommand("SOURce:PLAY:SCALepktofs OFF")
                    If _BreakMeasurement Then EndMeasuring() : Return False
                End If

                UPVCommand("SENSe:FUNCtion RMS")
                If _BreakMeasurement Then EndMeasuring() : Return False

                'Time-Control reference signal measurement                    
                UPVCommand("SENSe:FUNCtion:APERture:MODE VALue")
                If _BreakMeasurement Then EndMeasuring() : Return False
                UPVCommand("SENSe:VOLTage:APERture " & TotalTime.ToString("0.00000") & " S")
                If _BreakMeasurement Then EndMeasuring() : Return False
                UPVCommand("OUTPUT ON; *WAI")
                If _BreakMeasurement Then EndMeasuring() : Return False
                UPVRemote.UPVStartRestart()

                'Reset output and measurement
                UPVCommand("SOURce:VOLTage:TOTal 0V")
                If _BreakMeasurement Then EndMeasuring() : Return False
                UPVCommand("SENSe:FUNCtion OFF")
                If _BreakMeasurement Then EndMeasuring() : Return False

                'Load signal file for measurement
                If System.IO.File.Exists(SignalFile) Then
                    UPVCommand("MMEMory:LOAD:ARBitrary '" & SignalFile & "'")
                    If _BreakMeasurement Then EndMeasuring() : Return False
                    MeasureBox.MeasurementText = "Delay"
                    MeasureBox.SignalText = SignalFile
                Else
                    ProcessErrorMessage("Load Setup", "Wave file" & vbCrLf & "'" & SignalFile & "'" & vbCrLf & "does not exist.", "Open existing wave file and re-try!")
                End If

                'Restore original level
                UPVCommand("SOURce:VOLTage:TOTal " & Gain.ToString("0.###") & " DBR")
                If _BreakMeasurement Then EndMeasuring() : Return False

                Result = True

            Else
                ProcessErrorMessage("Load Setup", "Setup file" & vbCrLf & "'" & SetupFile & "'" & vbCrLf & "does not exist.", "Open existing setup file and re-try!")
                Result = False

            End If

        Catch Ex As Exception

            ProcessErrorMessage("Load Setup", "Error while loading setup.", String.Empty)
            Result = False

        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Prepares a burst measurement. It loads the state, selects the output and input channels and
    ''' the waveform display source, and sets the output and display references and the input range
    ''' (0.71 times InCal, as in LoadSetup). It then sets the burst frequency in Hz, level in dBr
    ''' and on-time in ms before switching the output on; BurstDelayMeasurement later reads the
    ''' on-time back.
    ''' </summary>
    Public Function LoadBurstSetup(ByVal Output As Byte, ByVal Input As Byte, ByVal OutCal As Double, ByVal InCal As Double, ByVal SetupFile As String, ByVal Frequency As Double, ByVal Level As Double, ByVal OnTime As Double) As Boolean

        Dim Result As Boolean = False

        Try
            If System.IO.File.Exists(SetupFile) Then

                UPVCommand("MMEMory:LOAD:STATe '" & SetupFile & "'")
                If _BreakMeasurement Then EndMeasuring() : Return False

                UPVCommand("OUTPut:CHANnel CH" & Output.ToString)
                If _BreakMeasurement Then EndMeasuring() : Return False
                UPVCommand("INPut:CHANnel CH" & Input.ToString)
                If _BreakMeasurement Then EndMeasuring() : Return False
                UPVCommand("DISPlay:WAVeform:A:YSOurce LEV" & Input.ToString)
                If _BreakMeasurement Then EndMeasuring() : Return False

                'Adjust measuring range
                UPVCommand("SOURce:VOLTage:REFerence " & OutCal.ToString("0.000000") & " V")
                If _BreakMeasurement Then EndMeasuring() : Return False
                UPVCommand("DISPlay:WAVeform:A:REFerence:VALue " & InCal.ToString("0.000000") & " V")
                If _BreakMeasurement Then EndMeasuring() : Return False
                UPVCommand("SENSe:VOLTage:RANGe" & Input.ToString & ":VALue " & (0.71 * InCal).ToString)
                If _BreakMeasurement Then EndMeasuring() : Return False

                UPVCommand("SOURce:FREQuency " & Frequency.ToString("0.###") & " HZ")
                If _BreakMeasurement Then EndMeasuring() : Return False
                UPVCommand("SOURce:VOLTage " & Level.ToString("0.###") & " DBR")
                If _BreakMeasurement Then EndMeasuring() : Return False
                UPVCommand("SOURce:ONTime " & OnTime.ToString("0.###") & " MS")
                If _BreakMeasurement Then EndMeasuring() : Return False

                UPVCommand("OUTPUT ON; *WAI")
                If _BreakMeasurement Then EndMeasuring() : Return False
                Result = True

            Else
                ProcessErrorMessage("LoadBurstSetup", "Setup file" & vbCrLf & "'" & SetupFile & "'" & vbCrLf & "does not exist.", "Open existing setup file and re-try!")
                Result = False

            End If

        Catch Ex As Exception

            ProcessErrorMessage("LoadBurstSetup", "Error while loading setup.", String.Empty)
            Result = False

        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Prepares the sweep display and hardcopy for CurveDiagram: trace A only, a manual X axis with
    ''' user labels for a curve over time in ms, and hardcopies of the given pixel size sent to the
    ''' clipboard with a profile file in WorkingDirectory. No abort checks are made here; an error
    ''' still raises _BreakMeasurement, which the caller's next checked call sees.
    ''' </summary>
    Public Sub SetScreenshot(ByVal WorkingDirectory As String, ByVal Width As Integer, ByVal Height As Integer)

        '   Turn off Trace-A scaling
        UPVCommand("DISPlay:SWEep:B:YSOurce OFF")  'Turn off display of trace B
        UPVCommand("DISPlay:SWEep:X:SOURce MANual")
        UPVCommand("DISPlay:SWEep:A:UNIT:AUTO OFF")
        UPVCommand("DISPlay:SWEep:A:UNIT:USER ''")
        UPVCommand("DISPlay:SWEep:A:LABel:AUTO OFF")
        UPVCommand("DISPlay:SWEep:A:LABel:USER 'Cross Correlation'")

        UPVCommand("DISPlay:SWEep:X:UNIT:AUTO OFF")
        UPVCommand("DISPlay:SWEep:X:UNIT:USER 'ms'")
        UPVCommand("DISPlay:SWEep:X:LABel:AUTO OFF")
        UPVCommand("DISPlay:SWEep:X:LABel:USER 'Time'")
        UPVCommand("DISPlay:SWEep:X:SCALing MANual")

        UPVCommand("HCOPy:SOURce GRAPhics")
        UPVCommand("HCOPy:DESTination CLIPboard")
        UPVCommand("HCOPy:GSIZe '" & Width.ToString & " x " & Height.ToString & "'")
        UPVCommand("SYSTem:PROFile:CLIPboard '" & WorkingDirectory & "/SmallHardcopy.gpf'")

    End Sub

    ''' <summary>
    ''' Draws a curve on the instrument display and returns a screenshot of it. It scales the Y top
    ''' to the curve maximum and the X right edge to the last X value, stores both arrays as trace
    ''' A, toggles the sweep display so it redraws, then requests a hardcopy. SetScreenshot must
    ''' first have sent hardcopies to the clipboard. Display updates over the remote link are
    ''' switched on only for the duration of this call.
    ''' </summary>
    Public Function CurveDiagram(ByVal XValues() As Double, ByVal YValues() As Double) As System.Drawing.Image

        Dim ValueText As String, MaxDisplay As Double, MaxTime As Double, Dat As IDataObject

        'Evaluate and output values to UPV.
        MaxDisplay = Maximum(YValues)
        MaxTime = XValues(XValues.Length - 1)

        UPVCommand("DISPlay:SWEep:A:TOP " & MaxDisplay.ToString("0.0####") & " V")
        UPVCommand("DISPlay:SWEep:X:RIGHt " & MaxTime.ToString("0.0####") & " Hz")

        ValueText = Assemble(XValues)

        UPVCommand("TRAC:SWEep:STORE:AX " & ValueText)

        ValueText = Assemble(YValues)

        UPVCommand("TRAC:SWEep:STORE:AY " & ValueText)

        UPVCommand("SYSTem:DISPlay:SCPiupdate ON")
        UPVCommand("DISPlay:SWEep:SHOW OFF")
        UPVCommand("DISPlay:SWEep:SHOW ON;*WAI")

        'Take screenshot and save in clipboard
        Clipboard.SetDataObject(String.Empty)
        UPVCommand("HCOP:IMM")

        'Read screenshot to image
        Do
            Sleep(200)
            Dat = Clipboard.GetDataObject
            CurveDiagram = Dat.GetData(DataFormats.Bitmap)
        Loop Until Not CurveDiagram Is Nothing

        UPVCommand("SYSTem:DISPlay:SCPiupdate OFF")

    End Function

    ''' <summary>
    ''' Measures one delay. It starts playback, reads the two recorded channels, normalizes them,
    ''' correlates a window of AnaLength ms starting StartDelay ms in, smooths the result and keeps
    ''' the two highest peaks. The chosen peak's lag in ms becomes DelayResult, the ratio of the two
    ''' peak heights becomes SN, and XValues/YValues receive about 300 points of the magnitude
    ''' curve. It returns True with DelayResult still at NaN when the S/N check fails, and False on
    ''' abort or exception.
    ''' </summary>
    Public Function DelayMeasurement(ByVal MinDelay As Double, ByVal CorrLength As Integer, ByVal AnaLength As Integer, ByVal MinSN As Double, ByVal Bidirectional As Boolean, ByRef XValues() As Double, ByRef YValues() As Double, ByRef DelayResult As Double, ByRef SN As Double) As Boolean

        Dim DelayIteration As Integer, SubIteration As Integer
        Dim CorrelationInterval As Double
        ' CorrLength is divided by SpeedFactor because the loop below feeds only every
        ' SpeedFactor-th sample pair.
        Dim Correlator As New FastCorrelator(CorrLength / _SpeedFactor, AnaLength * 48, Bidirectional)
        Dim OpenedWindow As Boolean = True

        Try
            'Going through the entire sweep with the speedfactor would be too long.
            'Therefore look for approx. delay in coarse screen

            OpenedWindow = Not MeasureBox.Visible

            If OpenedWindow Then
                MeasureBox.InfoText = "Delay"
                MeasureBox.Show()
            End If

            DelayResult = NaN

            ' Low-passes the analyzer input to 22000/SpeedFactor Hz before samples are skipped; at
            ' SpeedFactor 4 this is 5500 Hz.
            If _SpeedFactor > 1 Then
                UPVCommand("SENSe:UFILter:PASSb " & (22000 / _SpeedFactor).ToString("0.##") & " HZ")
                If _BreakMeasurement Then EndMeasuring() : Return False
                UPVCommand("INPut:FILTer UFIL1")
                If _BreakMeasurement Then EndMeasuring() : Return False
            End If

            UPVCommand("SOUR:PLAY:REST OFF")
            If _BreakMeasurement Then EndMeasuring() : Return False
            UPVRemote.UPVStartRestart()

            Dim PointCountString As String = UPVQuery("TRAC:WAV:LOAD:COUNt:AY?")
            If _BreakMeasurement Then EndMeasuring() : Return False

            ' Val of the count reply; the same count sizes both channel reads below.
            PointCount = Val(PointCountString)

            Dim XArry() As Single = UPVRemote.UPVRealQuery("TRAC:WAV:LOAD:AY?", PointCount)
            If _BreakMeasurement Then EndMeasuring() : Return False
            Dim YArry() As Single = UPVRemote.UPVRealQuery("TRAC:WAV:LOAD:BY?", PointCount)
            If _BreakMeasurement Then EndMeasuring() : Return False

            ' Normalize input arrays
            XArry = Normalize(XArry)
            YArry = Normalize(YArry)

            'Define interval for detailed correlation
            Dim CorrelationStart As Integer = System.Convert.ToInt32(_StartDelay * 48)
            Dim CorrelationStop As Integer = CorrelationStart + AnaLength * 48
            If CorrelationStop > XArry.Length - 1 Then CorrelationStop = XArry.Length - 1

            ' Stepping by SpeedFactor skips samples in both channels together; at SpeedFactor 2,
            ' every other sample pair reaches the correlator.
            For DelayIteration = CorrelationStart To CorrelationStop Step _SpeedFactor
                Correlator.Update(XArry(DelayIteration), YArry(DelayIteration))
            Next

            Dim CrossCorrelation() As Single = Correlator.CorrelationResult
            PointCount = CrossCorrelation.Length

            ' Smooth with Interval 5 averages up to 11 neighbouring points before the peak search.
            CrossCorrelation = Smooth(CrossCorrelation, 5)

            Dim LagTimes(PointCount - 1) As Single

            ' For a bidirectional correlation, the zero lag sits at half the correlation length.
            ' Subtracting 0.001 before rounding keeps a .5 case from rounding up: 32769 gives
            ' 16384.499 and thus 16384, and 32768 gives 16384 as well.
            If Bidirectional Then CorrelationInterval = Math.Round(0.5 * CorrLength - 0.001)

            ' The lag in ms of result index i is i*SpeedFactor/48, minus the centre when
            ' bidirectional; index 100 at SpeedFactor 2 is 200/48 = 4.167 ms.
            For DelayIteration = 0 To PointCount - 1
                If Bidirectional Then
                    LagTimes(DelayIteration) = ((DelayIteration * _SpeedFactor) - CorrelationInterval) / 48
                Else
                    LagTimes(DelayIteration) = (DelayIteration * _SpeedFactor) / 48
                End If
            Next

            If _BreakMeasurement Then EndMeasuring() : Return False

            ' A peak must dominate 20 result points on each side; two are kept, with index 0
            ' holding the highest and index 1 the second highest.
            Dim ResultArray As Curve = AbsoluteMaxima(LagTimes, CrossCorrelation, 20, 2)
            If _BreakMeasurement Then EndMeasuring() : Return False

            'Maximum length of result field
            Dim AppCompressionFactor As Integer = Math.Round((LagTimes.Length / 300) - 0.5)

            'Dimension and clear result field
            ReDim YValues(Math.Round(CInt(PointCount / AppCompressionFactor) - 0.5))
            ReDim XValues(YValues.Length - 1)

            Dim DummyY As Double, DummyX As Double

            'Define maxmimum of raw data in 3 msec intervals
            For DelayIteration = 0 To YValues.Length - 2
                YValues(DelayIteration) = -1.0E+20
                For SubIteration = 1 To AppCompressionFactor - 1
                    DummyY = Math.Abs(CrossCorrelation(AppCompressionFactor * DelayIteration + SubIteration))
                    DummyX = LagTimes(AppCompressionFactor * DelayIteration + SubIteration)
                    If DummyY > YValues(DelayIteration) Then
                        YValues(DelayIteration) = DummyY : XValues(DelayIteration) = DummyX
                    End If
                Next
            Next

            ' The last display point takes the maximum of the remaining tail. Its time is
            ' computed from the group position rather than read from LagTimes.
            If CrossCorrelation.Length > AppCompressionFactor * (YValues.Length - 2) + AppCompressionFactor Then
                ' With the numbers above: 16384 > 54*301 + 54 = 16308, so the last point gets the
                ' time 54*302.5*2/48 = 680.625 ms at SpeedFactor 2, and the largest magnitude from
                ' index 16254 to the end.
                XValues(YValues.Length - 1) = (AppCompressionFactor * (YValues.Length - 0.5)) * _SpeedFactor / 48.0!
                YValues(YValues.Length - 1) = Math.Abs(CrossCorrelation(AppCompressionFactor * (YValues.Length - 2)))
                For SubIteration = AppCompressionFactor * (YValues.Length - 2) + 1 To CrossCorrelation.Length - 1
                    DummyY = Math.Abs(CrossCorrelation(SubIteration))
                    If DummyY > YValues(YValues.Length - 1) Then
                        YValues(YValues.Length - 1) = DummyY
                    End If
                Next
            End If

            If _BreakMeasurement Then EndMeasuring() : Return False

            'Find first maximum beyond the minimum delay and check s/n
            DelayIteration = -1
            ' ResultArray is ordered by height, not by lag. This loop therefore takes the highest
            ' peak if its lag exceeds MinDelay and otherwise stops at the last slot. With heights
            ' [0.9, 0.3] at lags [12.5, 3.0] ms and MinDelay 1, index 0 is chosen and SN = 3.
            Do
                DelayIteration += 1
            Loop Until ResultArray.XArray(DelayIteration) > MinDelay Or DelayIteration = ResultArray.XArray.Length - 1

            ' When the search ends at the last slot there is no lower peak to compare with, so SN
            ' is 1.0 and that slot's lag becomes the result even if it does not exceed MinDelay.
            If DelayIteration < ResultArray.XArray.Length - 1 Then
                SN = ResultArray.YArray(DelayIteration) / ResultArray.YArray(DelayIteration + 1)
            Else
                SN = 1.0
            End If

            If OpenedWindow Then MeasureBox.Hide()

            ' An S/N below the minimum still returns True but leaves DelayResult at the NaN
            ' sentinel, which the run loops count as a failed attempt and retry.
            If SN < MinSN Then
                _ErrorMessage = "S/N in delay measurement below specified minimum."
                Return True
            End If

            DelayResult = ResultArray.XArray(DelayIteration)

            If _BreakMeasurement Then EndMeasuring() : Return False

            Return True

        Catch Ex As Exception
            _ErrorMessage = "Exception in DelayMeasurement"
        End Try

        ' An exception ends here with False. The progress window stays open if this call showed
        ' it.
        Return False

    End Function

    ''' <summary>
    ''' Same sequence as DelayMeasurement, except that the correlator also receives CalcLength and
    ''' is fed through LengthUpdate. Ranges, display compression, peak choice and the S/N rule are
    ''' identical, so the worked numbers there apply here too.
    ''' </summary>
    Public Function LengthDelayMeasurement(ByVal MinDelay As Double, ByVal CorrLength As Integer, ByVal AnaLength As Integer, ByVal CalcLength As Integer, ByVal MinSN As Double, ByVal Bidirectional As Boolean, ByRef XValues() As Double, ByRef YValues() As Double, ByRef DelayResult As Double, ByRef SN As Double) As Boolean

        Dim Delayiteration As Integer, SubIteration As Integer
        Dim CorrelationInterval As Double
        Dim Correlator As New FastCorrelator(CorrLength / _SpeedFactor, AnaLength * 48, Bidirectional, CalcLength)
        Dim OpenedWindow As Boolean = True

        Try
            'Going through the entire sweep with the speedfactor would be too long.
            'Therefore look for approx. delay in coarse screen

            OpenedWindow = Not MeasureBox.Visible

            If OpenedWindow Then
                MeasureBox.InfoText = "Delay"
                MeasureBox.Show()
            End If

            DelayResult = NaN

            If _SpeedFactor > 1 Then
                UPVCommand("SENSe:UFILter:PASSb " & (22000 / _SpeedFactor).ToString("0.##") & " HZ")
                If _BreakMeasurement Then EndMeasuring() : Return False
                UPVCommand("INPut:FILTer UFIL1")
                If _BreakMeasurement Then EndMeasuring() : Return False
            End If

            UPVCommand("SOUR:PLAY:REST OFF")
            If _BreakMeasurement Then EndMeasuring() : Return False
            UPVRemote.UPVStartRestart()

            Dim PointCountString As String = UPVQuery("TRAC:WAV:LOAD:COUNt:AY?")
            If _BreakMeasurement Then EndMeasuring() : Return False

            PointCount = Val(PointCountString)

            Dim XArry() As Single = UPVRemote.UPVRealQuery("TRAC:WAV:LOAD:AY?", PointCount)
            If _BreakMeasurement Then EndMeasuring() : Return False
            Dim YArry() As Single = UPVRemote.UPVRealQuery("TRAC:WAV:LOAD:BY?", PointCount)
            If _BreakMeasurement Then EndMeasuring() : Return False

            ' Normalize input arrays
            XArry = Normalize(XArry)
            YArry = Normalize(YArry)

            'Define interval for detailed correlation
            Dim CorrelationStart As Integer = System.Convert.ToInt32(_StartDelay * 48)
            Dim CorrelationStop As Integer = CorrelationStart + AnaLength * 48
            If CorrelationStop > XArry.Length - 1 Then CorrelationStop = XArry.Length - 1

            For Delayiteration = CorrelationStart To CorrelationStop Step _SpeedFactor
                Correlator.LengthUpdate(XArry(Delayiteration), YArry(Delayiteration))
            Next

            Dim CrossCorrelation() As Single = Correlator.CorrelationResult
            PointCount = CrossCorrelation.Length

            CrossCorrelation = Smooth(CrossCorrelation, 5)

            Dim LagTimes(PointCount - 1) As Single

            If Bidirectional Then CorrelationInterval = Math.Round(0.5 * CorrLength - 0.001)

            For Delayiteration = 0 To PointCount - 1
                If Bidirectional Then
                    LagTimes(Delayiteration) = ((Delayiteration * _SpeedFactor) - CorrelationInterval) / 48
                Else
                    LagTimes(Delayiteration) = (Delayiteration * _SpeedFactor) / 48
                End If
            Next

            If _BreakMeasurement Then EndMeasuring() : Return False

            Dim ResultArray As Curve = AbsoluteMaxima(LagTimes, CrossCorrelation, 20, 2)
            If _BreakMeasurement Then EndMeasuring() : Return False

            'Maximum length of result field
            Dim AppCompressionFactor As Integer = Math.Round((LagTimes.Length / 300) - 0.5)

            'Dimension and clear result field
            ReDim YValues(Math.Round(CInt(PointCount / AppCompressionFactor) - 0.5))
            ReDim XValues(YValues.Length - 1)

            Dim DummyY As Double, DummyX As Double

            'Define maxmimum of raw data in 3 msec intervals
            For Delayiteration = 0 To YValues.Length - 2
                YValues(Delayiteration) = -1.0E+20
                For SubIteration = 1 To AppCompressionFactor - 1
                    DummyY = Math.Abs(CrossCorrelation(AppCompressionFactor * Delayiteration + SubIteration))
                    DummyX = LagTimes(AppCompressionFactor * Delayiteration + SubIteration)
                    If DummyY > YValues(Delayiteration) Then
                        YValues(Delayiteration) = DummyY : XValues(Delayiteration) = DummyX
                    End If
                Next
            Next

            ' The tail point is handled as in DelayMeasurement: its time comes from the group
            ' position, and its height is the largest magnitude in the rest of the curve.
            If CrossCorrelation.Length > AppCompressionFactor * (YValues.Length - 2) + AppCompressionFactor Then
                XValues(YValues.Length - 1) = (AppCompressionFactor * (YValues.Length - 0.5)) * _SpeedFactor / 48.0!
                YValues(YValues.Length - 1) = Math.Abs(CrossCorrelation(AppCompressionFactor * (YValues.Length - 2)))
                For SubIteration = AppCompressionFactor * (YValues.Length - 2) + 1 To CrossCorrelation.Length - 1
                    DummyY = Math.Abs(CrossCorrelation(SubIteration))
                    If DummyY > YValues(YValues.Length - 1) Then
                        YValues(YValues.Length - 1) = DummyY
                    End If
                Next
            End If

            If _BreakMeasurement Then EndMeasuring() : Return False

            'Find first maximum beyond the minimum delay and check s/n
            Delayiteration = -1
            ' Peak choice is the same as in DelayMeasurement: the highest peak if it lies beyond
            ' MinDelay, otherwise the last slot with SN fixed at 1.0.
            Do
                Delayiteration += 1
            Loop Until ResultArray.XArray(Delayiteration) > MinDelay Or _
                Delayiteration = ResultArray.XArray.Length - 1

            If Delayiteration < ResultArray.XArray.Length - 1 Then
                SN = ResultArray.YArray(Delayiteration) / ResultArray.YArray(Delayiteration + 1)
            Else
                SN = 1.0
            End If

            If OpenedWindow Then MeasureBox.Hide()

            ' When the S/N is too low this returns True with DelayResult left at NaN, and the
            ' caller retries.
            If SN < MinSN Then
                _ErrorMessage = "S/N in delay measurement below specified minimum."
                Return True
            End If

            DelayResult = ResultArray.XArray(Delayiteration)

            If _BreakMeasurement Then EndMeasuring() : Return False

            Return True

        Catch Ex As Exception
            _ErrorMessage = "Exception in LengthDelayMeasurement"
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Measures the delay of a tone burst. It raises or lowers an amplitude threshold until the
    ''' list of times above it holds 80 to 120 percent of TotalTime points and spans less than
    ''' TotalTime/1000 + 0.005. It then reports the first listed time as DelayResult and compresses
    ''' the full amplitude waveform to about 300 points in XValues/YValues. If no threshold passes
    ''' both checks, it returns False with "No signal.".
    ''' </summary>
    Public Function BurstDelayMeasurement(ByVal MinAmplitude As Double, ByRef XValues() As Double, ByRef YValues() As Double, ByRef DelayResult As Double) As Boolean

        Dim Result As Boolean = False, TotalTimeText As String, DelayIteration As Integer
        Dim PointsText As String, MaxStep As Integer
        Dim TotalTime As Double
        Dim OpenedWindow As Boolean = True

        Try
            OpenedWindow = Not MeasureBox.Visible
            If OpenedWindow Then
                MeasureBox.InfoText = "Delay"
                MeasureBox.Show()
            End If

            DelayResult = NaN
            ' The search starts at 0.03 V whatever MinAmplitude value was passed.
            MinAmplitude = 0.03

            'Determine number of points for delay measurement
            TotalTimeText = UPVQuery("SOURce:ONTime?")
            If _BreakMeasurement Then EndMeasuring() : Return False
            TotalTime = Val(TotalTimeText)

            UPVCommand("OUTPUT ON")
            If _BreakMeasurement Then EndMeasuring() : Return False

            Dim ArrayError As Boolean = False
            Dim Doubled As Boolean = False, Halved As Boolean = False
            Dim PointsArray() As Double
            Dim TimeArray() As Double, AmpArray() As Double

            ' Each pass sets the limit, filters the waveform list to points above it, runs one
            ' single measurement and reads the X values of those points. Too few points halve the
            ' threshold, and too many points or too wide a span double it. The flags allow
            ' movement in one direction only, so a needed reversal sets ArrayError; both tests can
            ' fire in the same pass.
            Do

                UPVCommand("DISPlay:WAVeform:A:LIMUpper:SOURce:VALue " & MinAmplitude.ToString("0.0000") & " V")
                If _BreakMeasurement Then EndMeasuring() : Return False
                UPVCommand("DISPlay:WAVeform:DLISt:FILTer LIMUpper")
                If _BreakMeasurement Then EndMeasuring() : Return False
                UPVRemote.UPVStartSingle()
                If _BreakMeasurement Then EndMeasuring() : Return False

                PointsText = UPVQuery("TRACe:WAVeform:LDList:AX?")
                If _BreakMeasurement Then EndMeasuring() : Return False
                PointsArray = ToValField(PointsText)
                ' Example with TotalTime 100 and a weak signal: the threshold goes 0.03, 0.015,
                ' 0.0075, 0.00375 and 0.001875, then 0.0009375 falls below 0.001 and the loop ends
                ' without success.
                If PointsArray.Length < 0.8 * TotalTime Then
                    If Not Doubled Then
                        MinAmplitude = 0.5 * MinAmplitude
                        Halved = True
                    Else
                        ArrayError = True
                    End If
                End If
                ' PointsArray(0) is always available here, because even an empty reply gives one
                ' element from ToValField.
                If PointsArray.Length > 1.2 * TotalTime Or (PointsArray(PointsArray.Length - 1) - PointsArray(0)) > (TotalTime / 1000.0 + 0.005) Then
                    If Not Halved Then
                        MinAmplitude = 2 * MinAmplitude
                        Doubled = True
                    Else
                        ArrayError = True
                    End If
                End If

            Loop Until (PointsArray.Length >= 0.8 * TotalTime And (PointsArray(PointsArray.Length - 1) - PointsArray(0)) < (TotalTime / 1000.0 + 0.005)) Or _
                       MinAmplitude < 0.001 Or MinAmplitude > 0.5 Or ArrayError

            'Read out amplitude versus data field
            UPVCommand("OUTPUT OFF")
            If _BreakMeasurement Then EndMeasuring() : Return False

            PointsText = UPVQuery("TRACe:WAVeform:LOAD:AX?")
            If _BreakMeasurement Then EndMeasuring() : Return False
            TimeArray = ToValField(PointsText)
            PointsText = UPVQuery("TRACe:WAVeform:LOAD:AY?")
            If _BreakMeasurement Then EndMeasuring() : Return False
            AmpArray = ToValField(PointsText)

            Dim SubIteration As Integer

            'Maximum length of delay field for graphic output
            MaxStep = Math.Round((TimeArray.Length / 300) - 0.5)

            'Dimension and clear result field
            ReDim YValues(Math.Round(CInt(TimeArray.Length / MaxStep) - 0.5) - 1)
            ReDim XValues(YValues.Length - 1)

            Dim DummyY As Double, DummyX As Double

            'Define maxmimum of raw data in MaxStep intervals
            For DelayIteration = 0 To YValues.Length - 2
                YValues(DelayIteration) = -1.0E+20
                For SubIteration = 1 To MaxStep - 1
                    DummyY = Math.Abs(AmpArray(MaxStep * DelayIteration + SubIteration))
                    DummyX = TimeArray(MaxStep * DelayIteration + SubIteration)
                    If DummyY > YValues(DelayIteration) Then
                        YValues(DelayIteration) = DummyY : XValues(DelayIteration) = DummyX
                    End If
                Next
            Next

            ' The tail point keeps the time of its own largest value from TimeArray instead of a
            ' computed time.
            If AmpArray.Length > MaxStep * (YValues.Length - 2) + MaxStep Then
                XValues(YValues.Length - 1) = TimeArray(MaxStep * (YValues.Length - 2))
                YValues(YValues.Length - 1) = Math.Abs(AmpArray(MaxStep * (YValues.Length - 2)))
                For SubIteration = MaxStep * (YValues.Length - 2) + 1 To AmpArray.Length - 1
                    DummyY = Math.Abs(AmpArray(SubIteration))
                    If DummyY > YValues(YValues.Length - 1) Then
                        YValues(YValues.Length - 1) = DummyY : XValues(YValues.Length - 1) = TimeArray(SubIteration)
                    End If
                Next
            End If

            ' Success is decided again from the last pass rather than from the reason the loop
            ' ended, so leaving on a threshold limit or ArrayError reports "No signal.". On
            ' success the progress window is left open.
            If PointsArray.Length >= 0.8 * TotalTime And (PointsArray(PointsArray.Length - 1) - PointsArray(0)) < (TotalTime / 1000.0 + 0.005) And Not ArrayError Then
                DelayResult = Val(PointsArray(0))
                Result = True
            Else
                If OpenedWindow Then MeasureBox.Hide()
                _ErrorMessage = "No signal."
            End If

        Catch Ex As Exception
            _ErrorMessage = "Exception in BurstDelayMeasurement"
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Runs Count delay measurements in one direction. It checks that the generator plays a file
    ''' and picks correlation and analysis lengths from the file name. For each iteration it retries
    ''' DelayMeasurement until a delay is found or MaxRetry is exceeded. Each result becomes a row
    ''' in Result and NewRows, is shown in ResultBox and can be written to a text file in
    ''' CurveDirectory. It returns True only after every iteration has succeeded.
    ''' </summary>
    Public Function RunMultiple(ByVal Direction As String, ByVal SpeedFactor As Byte, ByVal MinSN As Double, ByVal MinDelay As Double, ByVal Subtract As Double, ByVal Count As Integer, ByVal CurveDirectory As String, ByVal Identifier As String, ByRef Result As TableCollection.DelayResultDataTable, ByRef NewRows() As System.Data.DataRow, ByRef Break As Boolean) As Boolean

        Dim CorrelationLength As Integer = 32768, AnalysisLength As Integer = 725
        Dim Curve() As Double, Amplitude() As Double, SN As Double, Delay As Double, CurveFileName As String
        Dim DelayIteration As Integer, CurveIt As Integer
        Dim SourceFunction As String

        Try

            ' Clears any abort left over from earlier so that this run is not stopped at once; the
            ' SpeedFactor argument applies to every iteration.
            _BreakMeasurement = False

            _SpeedFactor = SpeedFactor

            MeasureBox.MeasurementText = "Delay " & Direction
            MeasureBox.IterationText = String.Empty
            MeasureBox.Show()

            ResultBox.ResultType = "Delay"

            System.Windows.Forms.Application.DoEvents()

            SourceFunction = UPVQuery("SOUR:FUNC?")
            If _BreakMeasurement Then EndMeasuring() : Return False
            ' Under Option Compare Text, this comparison and the Select Case on the file name
            ' ignore letter case.
            If SourceFunction = "PLAY" Then

                Dim SignalPath As String = UPVQuery("MMEM:LOAD:ARB?")
                If _BreakMeasurement Then EndMeasuring() : Return False
                ' The name is the part after the last backslash, with a trailing quote removed; if
                ' neither step changed the text, the last forward slash is tried instead. A reply
                ' of 'C:\x\a.wav' gives a.wav.
                Dim RawSignal As String = SignalPath.Substring(SignalPath.LastIndexOf("\"c) + 1)

                Dim SignalName As String = RawSignal.TrimEnd("'"c)
                If SignalName.Length = SignalPath.Length Then
                    RawSignal = SignalPath.Substring(SignalPath.LastIndexOf("/"c) + 1)
                    SignalName = RawSignal.TrimEnd("'"c)
                End If

                ' Names not listed here keep the defaults 32768 and 725, the same values as the
                ' 32k file.
                Select Case SignalName
                    Case "CSS_32k_48kHz.wav"
                        CorrelationLength = 32768
                        AnalysisLength = 725
                    Case "CSS_64k_48kHz.wav"
                        CorrelationLength = 65536
                        AnalysisLength = 1450
                End Select

                ' NewRows gets one slot per iteration, and iteration CurveIt stores its row at
                ' index CurveIt-1.
                ReDim NewRows(Count - 1)

                For CurveIt = 1 To Count
                    Dim ErrorRetry As Integer = 0

                    MeasureBox.IterationText = "Iteration " & CurveIt.ToString
                    System.Windows.Forms.Application.DoEvents()
                    ' An abort noticed between iterations hides only the progress window and
                    ' returns without calling EndMeasuring.
                    If _BreakMeasurement Then MeasureBox.Hide() : Return False

                    Dim RowExt As TableCollection.DelayResultRow = Result.NewDelayResultRow()
                    ' The row's Time is taken before the first attempt, so retries do not move it.
                    RowExt.Item("Time") = System.DateTime.Now

                    Do
                        ' Correlation here is always unidirectional. A True result with Delay
                        ' still at NaN means the S/N check failed.
                        If DelayMeasurement(MinDelay, CorrelationLength, AnalysisLength, MinSN, False, Curve, Amplitude, Delay, SN) Then
                            If Delay < NaN Then
                                ' Successfully found a peak >=  variable Minimum above a 1 us zero interval.
                                Dim DelayValue As Double = Delay - Subtract

                                RowExt.Item("No") = CurveIt
                                RowExt.Item("Direction") = Direction
                                RowExt.Item("Signal") = SignalName
                                RowExt.Item("SpeedFactor") = SpeedFactor
                                RowExt.Item("SubtractDelay") = Subtract
                                RowExt.Item("Delay") = DelayValue
                                RowExt.Item("SignalToNoise") = SN

                                ResultBox.Direction = Direction
                                ResultBox.Signal = SignalName
                                ResultBox.MainResult = DelayValue.ToString("0.000 ms")
                                ResultBox.SecondaryResult = SN.ToString("0.000")

                                If _ShowCurve Then ResultBox.CurvePicture = CurveDiagram(Curve, Amplitude)
                                ' Places the result window 46 px to the right of the progress
                                ' window and 10 px below its bottom edge.
                                ResultBox.Location = New Point(MeasureBox.Location.X + 46, MeasureBox.Location.Y + MeasureBox.Height + 10)
                                ResultBox.Show()

                                If CurveDirectory <> String.Empty Then
                                    If Not System.IO.Directory.Exists(CurveDirectory) Then System.IO.Directory.CreateDirectory(CurveDirectory)
                                    ' File names come from the current time in 12-hour form with
                                    ' one-second resolution. An existing file of the same name is
                                    ' deleted first, so a second result within the same second
                                    ' replaces the earlier file.
                                    CurveFileName = CurveDirectory & "\" & System.DateTime.Now.ToString("yyMMdd-hhmmss") & ".txt"
                                    RowExt.Item("CrossCorrelationFile") = CurveFileName
                                    If System.IO.File.Exists(CurveFileName) Then System.IO.File.Delete(CurveFileName)
                                    ' Uses file number 1; if writing fails, the Catch block calls
                                    ' FileClose() without arguments, which closes it.
                                    FileOpen(1, CurveFileName, OpenMode.Output)

                                    For DelayIteration = 0 To Curve.Length - 1
                                        ' Writes one line per display point: time and magnitude,
                                        ' each with six decimals, separated by a tab.
                                        PrintLine(1, Curve(DelayIteration).ToString("0.000000") & vbTab & Amplitude(DelayIteration).ToString("0.000000"))
                                    Next
                                    FileClose(1)
                                End If

                                Result.Rows.Add(RowExt)
                                NewRows(CurveIt - 1) = RowExt

                            Else
                                ' "Aborted" is set only by EndMeasuring, so this check separates
                                ' an abort from an ordinary failed attempt, which is counted and
                                ' retried.
                                If _ErrorMessage = "Aborted" Then
                                    MeasureBox.Hide() : ResultBox.Hide()
                                    Return False
                                End If
                                ErrorRetry += 1
                            End If
                        Else
                            If _ErrorMessage = "Aborted" Then
                                MeasureBox.Hide() : ResultBox.Hide()
                                Return False
                            End If
                            ErrorRetry += 1
                        End If
                    Loop Until Delay < NaN Or ErrorRetry > _MaxRetry

                    ' After more than MaxRetry failures, the last error text is passed to
                    ' ProcessErrorMessage and the run stops; rows from earlier iterations stay in
                    ' Result.
                    If ErrorRetry > _MaxRetry Then
                        ProcessErrorMessage(String.Empty, ErrorMessage, String.Empty)
                        MeasureBox.Hide() : ResultBox.Hide()
                        Return False
                    End If

                Next CurveIt

            Else
                ' A generator that is not in play mode is refused without any measurement.
                _ErrorMessage = "Inappropriate Setup"
                MeasureBox.Hide() : ResultBox.Hide()
                Return False
            End If

            MeasureBox.Hide() : ResultBox.Hide()
            Return True

        Catch Ex As Exception

            MeasureBox.Hide()
            FileClose()
            ProcessErrorMessage(String.Empty, "Error in DelayMeasurementFunctions.RunMultiple", String.Empty)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Same flow as RunMultiple, but it uses LengthDelayMeasurement with CalcLength, which is also
    ''' stored in each row's Length column. It prepares screenshots once with SetScreenshot at 280
    ''' by 200 before the first query. When curves are shown, the result window goes beside the
    ''' progress window instead of below it.
    ''' </summary>
    Public Function LengthRunMultiple(ByVal Direction As String, ByVal SpeedFactor As Byte, ByVal CalcLength As Integer, ByVal MinSN As Double, ByVal MinDelay As Double, ByVal Subtract As Double, ByVal Count As Integer, ByVal CurveDirectory As String, ByVal WorkingDirectory As String, ByVal Identifier As String, ByRef Result As TableCollection.DelayResultDataTable, ByRef NewRows() As System.Data.DataRow, ByRef Break As Boolean) As Boolean

        Dim CorrelationLength As Integer = 32768, AnalysisLength As Integer = 725
        Dim Curve() As Double, Amplitude() As Double, SN As Double, Delay As Double, CurveFileName As String
        Dim DelayIteration As Integer, CurveIt As Integer, CurveImage As System.Drawing.Image
        Dim SourceFunction As String

        Try

            _BreakMeasurement = False

            _SpeedFactor = SpeedFactor

            MeasureBox.MeasurementText = "Delay " & Direction
            MeasureBox.IterationText = String.Empty
            MeasureBox.Show()

            ResultBox.ResultType = "Delay"

            System.Windows.Forms.Application.DoEvents()

            SetScreenshot(WorkingDirectory, 280, 200)

            SourceFunction = UPVQuery("SOUR:FUNC?")
            ' This check after the first query also catches an error raised by SetScreenshot's
            ' commands; it hides both windows without calling EndMeasuring.
            If _BreakMeasurement Then MeasureBox.Hide() : ResultBox.Hide() : Return False
            If SourceFunction = "PLAY" Then

                Dim SignalPath As String = UPVQuery("MMEM:LOAD:ARB?")
                If _BreakMeasurement Then EndMeasuring() : Return False
                Dim RawSignal As String = SignalPath.Substring(SignalPath.LastIndexOf("\"c) + 1)

                Dim SignalName As String = RawSignal.TrimEnd("'"c)

                If SignalName.Length = SignalPath.Length Then
                    RawSignal = SignalPath.Substring(SignalPath.LastIndexOf("/"c) + 1)
                    SignalName = RawSignal.TrimEnd("'"c)
                End If

                Select Case SignalName
                    Case "CSS_32k_48kHz.wav"
                        CorrelationLength = 32768
                        AnalysisLength = 725
                    Case "CSS_64k_48kHz.wav"
                        CorrelationLength = 65536
                        AnalysisLength = 1450
                End Select

                ReDim NewRows(Count - 1)

                For CurveIt = 1 To Count
                    Dim ErrorRetry As Integer = 0

                    MeasureBox.IterationText = "Iteration " & CurveIt.ToString
                    System.Windows.Forms.Application.DoEvents()
                    If _BreakMeasurement Then MeasureBox.Hide() : ResultBox.Hide() : Return False

                    Dim RowExt As TableCollection.DelayResultRow = Result.NewDelayResultRow()
                    RowExt.Item("Time") = System.DateTime.Now
                    Do

                        If LengthDelayMeasurement(MinDelay, CorrelationLength, AnalysisLength, CalcLength, MinSN, False, Curve, Amplitude, Delay, SN) Then
                            If Delay < NaN Then
                                ' Successfully found a peak >=  variable Minimum above a 1 us zero interval.
                                Dim DelayValue As Double = Delay - Subtract

                                RowExt.Item("No") = CurveIt
                                RowExt.Item("Direction") = Direction
                                RowExt.Item("Signal") = SignalName
                                RowExt.Item("SpeedFactor") = SpeedFactor
                                RowExt.Item("SubtractDelay") = Subtract
                                RowExt.Item("Length") = CalcLength
                                RowExt.Item("Delay") = DelayValue
                                RowExt.Item("SignalToNoise") = SN

                                ResultBox.Direction = Direction
                                ResultBox.Signal = SignalName
                                ResultBox.MainResult = DelayValue.ToString("0.000 ms")
                                ResultBox.SecondaryResult = SN.ToString("0.000")
                                If _ShowCurve Then
                                    CurveImage = CurveDiagram(Curve, Amplitude)
                                    ' A Nothing image leaves the previous picture in the result
                                    ' window.
                                    If Not CurveImage Is Nothing Then ResultBox.CurvePicture = CurveImage
                                    ' Offsets of 210 right and 75 up place the result box beside
                                    ' the progress window when it carries a curve picture.
                                    ResultBox.Location = New Point(MeasureBox.Location.X + 210, MeasureBox.Location.Y - 75)
                                Else
                                    ResultBox.Location = New Point(MeasureBox.Location.X + 46, MeasureBox.Location.Y + MeasureBox.Height + 10)
                                End If
                                ResultBox.Show()

                                If CurveDirectory <> String.Empty Then
                                    If Not System.IO.Directory.Exists(CurveDirectory) Then System.IO.Directory.CreateDirectory(CurveDirectory)
                                    CurveFileName = CurveDirectory & "\" & System.DateTime.Now.ToString("yyMMdd-hhmmss") & ".txt"
                                    RowExt.Item("CrossCorrelationFile") = CurveFileName
                                    If System.IO.File.Exists(CurveFileName) Then System.IO.File.Delete(CurveFileName)
                                    FileOpen(1, CurveFileName, OpenMode.Output)
                                    For DelayIteration = 0 To Curve.Length - 1
                                        PrintLine(1, Curve(DelayIteration).ToString("0.000000") & vbTab & Amplitude(DelayIteration).ToString("0.000000"))
                                    Next
                                    FileClose(1)
                                End If

                                Result.Rows.Add(RowExt)
                                NewRows(CurveIt - 1) = RowExt
                            Else
                                If _ErrorMessage = "Aborted" Then
                                    MeasureBox.Hide() : ResultBox.Hide()
                                    Return False
                                End If
                                ErrorRetry += 1
                            End If
                        Else
                            If _ErrorMessage = "Aborted" Then
                                MeasureBox.Hide() : ResultBox.Hide()
                                Return False
                            End If
                            ErrorRetry += 1
                        End If
                    Loop Until Delay < NaN Or ErrorRetry > _MaxRetry

                    If ErrorRetry > _MaxRetry Then
                        ProcessErrorMessage(String.Empty, ErrorMessage, String.Empty)
                        MeasureBox.Hide() : ResultBox.Hide()
                        Return False
                    End If

                Next CurveIt

            Else
                _ErrorMessage = "Inappropriate Setup"
                MeasureBox.Hide() : ResultBox.Hide()
                Return False
            End If

            MeasureBox.Hide() : ResultBox.Hide()
            Return True

        Catch Ex As Exception

            MeasureBox.Hide()
            FileClose()
            ProcessErrorMessage(String.Empty, "Error in DelayMeasurementFunctions.RunMultiple", String.Empty)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Summarizes only the rows of the latest run, taken from NewRows, into one new StatisticsTable
    ''' row, then tags those rows with Identifier. The row holds the smallest and largest delay and
    ''' S/N, the first and last time, and a trimmed mean of the delays. Delays, S/N values and times
    ''' are each sorted separately, so the minimum and maximum come from the array ends and need not
    ''' belong to the same row. It returns the new row, or Nothing when NewRows is empty.
    ''' </summary>
    Public Function Statistics(ByVal Direction As String, ByVal IgnoreHighest As Integer, ByVal IgnoreLowest As Integer, ByVal Identifier As String, ByRef ResultsTable As TableCollection.DelayResultDataTable, ByRef StatisticsTable As TableCollection.DelayStatisticsDataTable, ByRef NewRows() As System.Data.DataRow) As System.Data.DataRow

        Dim RowIt As Integer, NewRowCount As Integer, SN() As Double, Delays() As Double, Time() As System.DateTime
        Dim Calculation As TableCollection.DelayStatisticsRow

        Try

            'New Calculations are executed only on NewRows
            NewRowCount = NewRows.Length

            If NewRowCount > 0 Then
                ReDim Delays(NewRowCount - 1) : ReDim SN(NewRowCount - 1) : ReDim Time(NewRowCount - 1)
                'Get values
                Dim i As Integer
                For i = 0 To NewRowCount - 1
                    Delays(i) = NewRows(i).Item("Delay")
                    SN(i) = NewRows(i).Item("SignalToNoise")
                    Time(i) = NewRows(i).Item("Time")
                Next i
                'Sort
                SortAscending(Delays)
                SortAscending(SN)
                SortAscending(Time)
                'Output
                Calculation = CType(StatisticsTable.NewRow(), TableCollection.DelayStatisticsRow)
                ' The No column continues the table's numbering from its current row count.
                Calculation.Item("No") = StatisticsTable.Rows.Count + 1
                Calculation.Item("Select") = True
                Calculation.Item("Direction") = Direction
                ' Signal, SpeedFactor and SubtractDelay have the same value in every row written
                ' by one run; Length is written only by LengthRunMultiple.
                Calculation.Item("Signal") = NewRows(0).Item("Signal")
                Calculation.Item("Length") = NewRows(0).Item("Length")
                Calculation.Item("SpeedFactor") = NewRows(0).Item("SpeedFactor")
                Calculation.Item("SubtractDelay") = NewRows(0).Item("SubtractDelay")
                Calculation.Item("StartTime") = Time(0)
                Calculation.Item("EndTime") = Time(Time.Length - 1)
                ' Trimmed mean over indices IgnoreLowest to Length-IgnoreHighest-1 of the sorted
                ' delays. With 5 delays and 1 ignored at each end, indices 1 to 3 are averaged;
                ' trimming everything gives a reversed range and thus the NaN sentinel.
                Calculation.Item("DelayAverage") = Average(Delays, IgnoreLowest, Delays.Length - IgnoreHighest - 1)
                Calculation.Item("DelayMax") = Delays(Delays.Length - 1)
                Calculation.Item("DelayMin") = Delays(0)
                Calculation.Item("SNMax") = SN(SN.Length - 1)
                Calculation.Item("SNMin") = SN(0)
                Calculation.Item("AverageIdentifier") = Identifier
                StatisticsTable.Rows.Add(Calculation)

                For RowIt = 0 To NewRowCount - 1
                    NewRows(RowIt).Item("AverageIdentifier") = Identifier
                Next

            End If

            Return Calculation

        Catch Ex As Exception
            ' Returns Calculation as far as it was built, which is Nothing if the failure came
            ' before the row was created.
            ProcessErrorMessage(String.Empty, "Error in DelayMeasurementFunctions.RunMultiple", String.Empty)
            Return Calculation

        End Try

    End Function

    ''' <summary>
    ''' Requests an abort from outside. A running measurement sees the flag at its next check and
    ''' ends through EndMeasuring; the run loops also test it at the start of each iteration.
    ''' </summary>
    Public Sub BreakMeasurement()

        _BreakMeasurement = True

    End Sub

#End Region

#Region "Window Message Handlers"

    ''' <summary>
    ''' Abort button of the progress window: besides setting the flag, it ends the instrument sweep
    ''' at once instead of waiting for the next flag check.
    ''' </summary>
    Private Sub MeasureBox_BreakMeasurement() Handles MeasureBox.BreakMeasurement
        _BreakMeasurement = True
        UPVRemote.EndSweep()
    End Sub

#End Region

End Class
