Option Compare Text
Option Explicit On

Namespace Global.PELLEVO

    ''' <summary>
    ''' Calibrations and POLQA tests on the analyzer. As in DelayMeasurementFunctions, all
    ''' instrument traffic goes through UPVCommand and UPVQuery, so errors and user breaks end up in
    ''' _BreakMeasurement, which each step checks before going on.
    ''' </summary>
    Public Class CMUCalFunctions

#Region "Public Type Declarations"

        Public Enum CompletionCode As Integer
            Idle = 0
            Running = 1
            ErrorOccurred = 2
            Completed = 3
            Aborted = 4
            Timeout = 5
        End Enum

        ''' <summary>
        ''' Result of an in/out calibration: AValue for the generator side, BValue for the analyzer
        ''' side.
        ''' </summary>
        Public Structure ValuePair
            Dim AValue As Double
            Dim BValue As Double
        End Structure

#End Region

        ''' <summary>
        ''' Sentinel for "no value", the same as in Form1 and DelayMeasurementFunctions.
        ''' </summary>
        Const NaN As Double = 3.402823466385E+38

        ''' <summary>
        ''' Generator voltage in V that the calibrations play.
        ''' </summary>
        Const CalibrationVoltage As Double = 0.5

        Private WithEvents MeasureBox As New POLQA_Cal_Macro.Measuring
        Private ResultBox As New POLQA_Cal_Macro.ResultDisplay
        Private _BreakMeasurement As Boolean = False
        Private _RemoteControlled As Boolean = False
        Private _ErrorMessage As String = String.Empty
        Private _UPVErrorMessage As String = String.Empty
        Private _Success As CompletionCode = CompletionCode.Idle
        Private _ResultTable As New TableCollection.ResultDataTable

#Region "Private Procedures"

        ''' <summary>
        ''' In remote mode the message is stored on one line, as the buffer holds it, and
        ''' CompletionCode.ErrorOccurred set; otherwise the progress window is hidden and a modal box
        ''' shows both texts.
        ''' </summary>
        Private Sub ProcessErrorMessage(ByVal Caption As String, ByVal MessageText1 As String, ByVal MessageText2 As String)
            If _RemoteControlled Then
                _ErrorMessage = MessageText1.Replace(vbCrLf, " ")
                _Success = CompletionCode.ErrorOccurred
            Else
                MeasureBox.Hide()
                MessageBox.Show(MessageText1 & vbCr & vbLf & MessageText2, Caption, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End Sub

        ''' <summary>
        ''' An instrument error is kept in UPVErrorMessage. In remote mode it becomes the error
        ''' message and requests a break; otherwise the error window asks whether to go on.
        ''' </summary>
        Private Sub CheckUPVError(ByVal Command As String)
            System.Windows.Forms.Application.DoEvents()
            If POLQA_Cal_Macro.UPVRemote.UPVError Then
                _UPVErrorMessage = POLQA_Cal_Macro.UPVRemote.UPVErrorString
                If _RemoteControlled Then
                    _ErrorMessage = _UPVErrorMessage
                    _BreakMeasurement = True
                Else
                    Dim ErrorMessage As New POLQA_Cal_Macro.UPVErrorMessage
                    ErrorMessage.CommandText = Command
                    ErrorMessage.MessageText = _UPVErrorMessage
                    If ErrorMessage.ShowDialog = Windows.Forms.DialogResult.Abort Then _BreakMeasurement = True
                    ErrorMessage = Nothing
                End If
            End If
        End Sub

        Private Sub UPVCommand(ByVal Command As String)
            POLQA_Cal_Macro.UPVRemote.UPVCommand2(Command)
            CheckUPVError(Command)
        End Sub

        Private Function UPVQuery(ByVal Command As String) As String
            Dim Result As String = POLQA_Cal_Macro.UPVRemote.UPVQuery2(Command)
            CheckUPVError(Command)
            Return Result
        End Function

        ''' <summary>
        ''' Stops the sweep, hides the progress window and clears the break flag, so the next call
        ''' does not end at its first check. An instrument error keeps its text; a user break or a
        ''' timeout leaves "Aborted".
        ''' </summary>
        Private Sub EndMeasuring()
            POLQA_Cal_Macro.UPVRemote.EndSweep()
            MeasureBox.Hide()
            If _ErrorMessage = String.Empty Then _ErrorMessage = "Aborted"
            _BreakMeasurement = False
        End Sub

        ''' <summary>
        ''' Sends the commands in turn and checks the break flag after each; a break ends the
        ''' measurement and returns False.
        ''' </summary>
        Private Function Send(ByVal ParamArray Commands() As String) As Boolean
            For Each Command As String In Commands
                UPVCommand(Command)
                If _BreakMeasurement Then EndMeasuring() : Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' Loads the set-up and the filters it is given, as DelayMeasurementFunctions.LoadSetup
        ''' does: the generator filter into user filter slot 9, the analyzer filter into slot 8.
        ''' </summary>
        Private Function LoadState(ByVal SetupFile As String, ByVal GenFiltFile As String, ByVal AnFiltFile As String) As Boolean
            If Not System.IO.File.Exists(SetupFile) Then
                ProcessErrorMessage("Load Setup", "Setup file" & vbCrLf & "'" & SetupFile & "'" & vbCrLf & "does not exist.", "Open existing setup file and re-try!")
                Return False
            End If
            If Not Send("MMEMory:LOAD:STATe '" & SetupFile & "'") Then Return False
            If GenFiltFile <> String.Empty Then
                If Not Send("SENSe:UFILter9 FILE", "SENSe:UFILter9:FNAMe '" & GenFiltFile & "'", "SOURce:FILTer UFIL9") Then Return False
            End If
            If AnFiltFile <> String.Empty Then
                If Not Send("SENSe:UFILter8 FILE", "SENSe:UFILter8:FNAMe '" & AnFiltFile & "'", "INPut:FILTer UFIL8") Then Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' One calibration measurement under the Measuring window: loads the set-up with its
        ''' filters, sends the Generator commands and switches the output on (off when Generator is
        ''' Nothing), measures once and returns the RMS level in V on analyzer channel AnaChannel,
        ''' or the NaN sentinel on a failure or break. Speech plays the set-up's speech signal once
        ''' with the RMS taken over its play time, as LoadSetupPrecondition does.
        ''' </summary>
        Private Function CalibrationLevel(ByVal Text As String, ByVal SetupFile As String, ByVal GenFiltFile As String, ByVal AnFiltFile As String, ByVal GenChannel As Byte, ByVal AnaChannel As Byte, ByVal Generator() As String, ByVal Speech As Boolean) As Double
            Try
                POLQA_Cal_Macro.UPVRemote.ResetUPVErrorInfo()
                _ErrorMessage = String.Empty
                _UPVErrorMessage = String.Empty
                MeasureBox.MeasurementText = Text
                MeasureBox.SignalText = SetupFile
                MeasureBox.Show()

                If Not LoadState(SetupFile, GenFiltFile, AnFiltFile) Then Return NaN
                If Not Send("OUTPut:CHANnel CH" & GenChannel.ToString, "INPut:CHANnel CH" & AnaChannel.ToString, "SENSe:FUNCtion RMS") Then Return NaN
                If Generator Is Nothing Then
                    If Not Send("OUTPut OFF") Then Return NaN
                Else
                    If Not Send(Generator) OrElse Not Send("OUTPUT ON; *WAI") Then Return NaN
                End If

                If Speech Then
                    If Not Send("SOUR:PLAY:REST OFF") Then Return NaN
                    Dim TotalTime As Double = Val(UPVQuery("SOUR:PLAY:TIME?"))
                    If _BreakMeasurement Then EndMeasuring() : Return NaN
                    If Not Send("SENSe:FUNCtion:APERture:MODE VALue", "SENSe:VOLTage:APERture " & TotalTime.ToString("0.00000") & " S") Then Return NaN
                    POLQA_Cal_Macro.UPVRemote.UPVStartRestart()
                Else
                    POLQA_Cal_Macro.UPVRemote.UPVStartSingle()
                End If
                CheckUPVError("INIT:CONT")
                If _BreakMeasurement Then EndMeasuring() : Return NaN

                Dim LevelText As String = UPVQuery("SENSe:DATA" & AnaChannel.ToString & "?")
                If _BreakMeasurement Then EndMeasuring() : Return NaN
                Return Val(LevelText)

            Catch Ex As Exception
                ProcessErrorMessage(Text, "Error during " & Text & ".", String.Empty)
                Return NaN
            Finally
                MeasureBox.Hide()
            End Try
        End Function

        Private Function Volts(ByVal Value As Double) As String()
            Return New String() {"SOURce:VOLTage " & Value.ToString("0.000000") & " V"}
        End Function

        ''' <summary>
        ''' Generator channel 1 through GenFilterFile, level on analyzer channel 2 (the decoder):
        ''' the generator voltage that gives the decoder's reference, raised by NetworkLevel dB.
        ''' </summary>
        Private Function MobileInput(ByVal Text As String, ByVal SetupFile As String, ByVal DecoderCalValue As Double, ByVal GenFilterFile As String, ByVal NetworkLevel As Double, ByVal Speech As Boolean) As Double
            Dim Level As Double = CalibrationLevel(Text, SetupFile, GenFilterFile, String.Empty, 1, 2, Volts(CalibrationVoltage), Speech)
            If Not (Level < NaN) Then Return NaN
            Return CalibrationVoltage * DecoderCalValue * 10 ^ (NetworkLevel / 20) / Level
        End Function

        ''' <summary>
        ''' AValue is the generator voltage played on GenChannel, BValue the level that arrives on
        ''' AnaChannel; both are the sentinel on failure.
        ''' </summary>
        Private Function InOut(ByVal Text As String, ByVal SetupFile As String, ByVal GenChannel As Byte, ByVal AnaChannel As Byte, ByVal GenFilterFile As String, ByVal AnaFilterFile As String, ByVal Speech As Boolean) As ValuePair
            Dim Result As ValuePair
            Result.BValue = CalibrationLevel(Text, SetupFile, GenFilterFile, AnaFilterFile, GenChannel, AnaChannel, Volts(CalibrationVoltage), Speech)
            Result.AValue = If(Result.BValue < NaN, CalibrationVoltage, NaN)
            Return Result
        End Function

        Private Function LoadPOLQASetup(ByVal GenChannel As Byte, ByVal AnaChannel As Byte, ByVal OutCal As Double, ByVal InCal As Double, ByVal SetupFile As String, ByVal SignalFile As String, ByVal Gain As Double, ByVal GenFiltFile As String, ByVal AnFiltFile As String, ByVal ScaleToFS As Boolean, ByVal PlayMode As String) As Boolean
            Try
                POLQA_Cal_Macro.UPVRemote.ResetUPVErrorInfo()
                _ErrorMessage = String.Empty
                _UPVErrorMessage = String.Empty
                If Not LoadState(SetupFile, GenFiltFile, AnFiltFile) Then Return False

                If SignalFile <> String.Empty Then
                    If System.IO.File.Exists(SignalFile) Then
                        If Not Send("MMEMory:LOAD:ARBitrary '" & SignalFile & "'") Then Return False
                        MeasureBox.MeasurementText = "POLQA"
                        MeasureBox.SignalText = SignalFile
                    Else
                        ProcessErrorMessage("Load Setup", "Wave file" & vbCrLf & "'" & SignalFile & "'" & vbCrLf & "does not exist.", "Open existing wave file and re-try!")
                    End If
                End If
                If PlayMode <> String.Empty Then
                    If Not Send("SOURce:PLAY:MODE " & PlayMode) Then Return False
                End If

                Return Send("OUTPut:CHANnel CH" & GenChannel.ToString, "INPut:CHANnel CH" & AnaChannel.ToString, _
                            "SOURce:VOLTage:REFerence " & OutCal.ToString("0.000000") & " V", _
                            "SOURce:VOLTage:TOTal " & Gain.ToString("0.###") & " DBR", _
                            "SENSe:VOLTage:RANGe" & AnaChannel.ToString & ":VALue " & (0.71 * InCal).ToString(), _
                            "SOURce:PLAY:SCALepktofs " & If(ScaleToFS, "ON", "OFF"), "OUTPUT ON; *WAI")
            Catch Ex As Exception
                ProcessErrorMessage("Load Setup", "Error while loading setup.", String.Empty)
                Return False
            End Try
        End Function

#End Region

#Region "Public Properties"

        Public Property RemoteControlled() As Boolean
            Get
                Return _RemoteControlled
            End Get
            Set(ByVal Value As Boolean)
                _RemoteControlled = Value
            End Set
        End Property

        Public ReadOnly Property ErrorMessage() As String
            Get
                Return _ErrorMessage
            End Get
        End Property

        ''' <summary>
        ''' The analyzer's own text for the last instrument error, empty when there was none.
        ''' </summary>
        Public ReadOnly Property UPVErrorMessage() As String
            Get
                Return _UPVErrorMessage
            End Get
        End Property

        ''' <summary>
        ''' RunSingleTest adds its rows here.
        ''' </summary>
        Public Property ResultTable() As TableCollection.ResultDataTable
            Get
                Return _ResultTable
            End Get
            Set(ByVal Value As TableCollection.ResultDataTable)
                _ResultTable = Value
            End Set
        End Property

        ''' <summary>
        ''' The firmware version from the last field of *IDN?, as major * 1000000 + minor * 1000 +
        ''' patch, e.g. 3.4.0 gives 3004000. 0 when it can't be read.
        ''' </summary>
        Public ReadOnly Property FirmwareVersion() As Integer
            Get
                POLQA_Cal_Macro.UPVRemote.ResetUPVErrorInfo()
                Dim Fields() As String = Split(UPVQuery("*IDN?"), ",")
                Dim Parts() As String = Split(Trim(Fields(Fields.Length - 1)), ".")
                If _BreakMeasurement Or Parts.Length <> 3 Then Return 0
                Return (Val(Parts(0)) * 1000000) + (Val(Parts(1)) * 1000) + Val(Parts(2))
            End Get
        End Property

#End Region

#Region "Public Procedures"

        ''' <summary>
        ''' Generator off; the radio tester plays its reference into the speech decoder, whose level
        ''' on analyzer channel 2 is the value.
        ''' </summary>
        Public Function DecoderCal(ByVal SetupFile As String) As Double
            Return CalibrationLevel("Decoder calibration", SetupFile, String.Empty, String.Empty, 2, 2, Nothing, False)
        End Function

        ''' <summary>
        ''' Generator channel 2 into the speech encoder, level on analyzer channel 2: the generator
        ''' voltage that gives the decoder's reference.
        ''' </summary>
        Public Function EncoderCal(ByVal SetupFile As String, ByVal DecoderCalValue As Double) As Double
            Dim Level As Double = CalibrationLevel("Encoder calibration", SetupFile, String.Empty, String.Empty, 2, 2, Volts(CalibrationVoltage), False)
            If Not (Level < NaN) Then Return NaN
            Return CalibrationVoltage * DecoderCalValue / Level
        End Function

        Public Function MobileInputCal(ByVal SetupFile As String, ByVal DecoderCalValue As Double, ByVal GenFilterFile As String, ByVal NetworkLevel As Double) As Double
            Return MobileInput("Mobile input calibration", SetupFile, DecoderCalValue, GenFilterFile, NetworkLevel, False)
        End Function

        Public Function MobileInputSpeechCal(ByVal SetupFile As String, ByVal DecoderCalValue As Double, ByVal GenFilterFile As String, ByVal NetworkLevel As Double) As Double
            Return MobileInput("Mobile input speech calibration", SetupFile, DecoderCalValue, GenFilterFile, NetworkLevel, True)
        End Function

        ''' <summary>
        ''' Generator channel 2 at 0 dBr against EncoderCalValue; the level the phone gives on
        ''' analyzer channel 1 is the value.
        ''' </summary>
        Public Function MobileOutputCal(ByVal SetupFile As String, ByVal EncoderCalValue As Double) As Double
            Return CalibrationLevel("Mobile output calibration", SetupFile, String.Empty, String.Empty, 2, 1, New String() {"SOURce:VOLTage:REFerence " & EncoderCalValue.ToString("0.000000") & " V", "SOURce:VOLTage 0 DBR"}, False)
        End Function

        Public Function InOutCal(ByVal SetupFile As String, ByVal GenChannel As Byte, ByVal AnaChannel As Byte, ByVal GenFilterFile As String, ByVal AnaFilterFile As String) As ValuePair
            Return InOut("In/out calibration", SetupFile, GenChannel, AnaChannel, GenFilterFile, AnaFilterFile, False)
        End Function

        Public Function InOutSpeechCal(ByVal SetupFile As String, ByVal GenChannel As Byte, ByVal AnaChannel As Byte, ByVal GenFilterFile As String, ByVal AnaFilterFile As String) As ValuePair
            Return InOut("In/out speech calibration", SetupFile, GenChannel, AnaChannel, GenFilterFile, AnaFilterFile, True)
        End Function

        ''' <summary>
        ''' Loads a POLQA set-up as DelayMeasurementFunctions.LoadSetup does (state, play signal,
        ''' reference OutCal, level Gain dBr, input range 0.71 x InCal, filters, peak-to-full-scale,
        ''' output on) and sets the generator and analyzer channels. False on failure.
        ''' </summary>
        Public Function LoadSetup(ByVal GenChannel As Byte, ByVal AnaChannel As Byte, ByVal OutCal As Double, ByVal InCal As Double, ByVal SetupFile As String, ByVal SignalFile As String, ByVal Gain As Double, ByVal GenFiltFile As String, ByVal AnFiltFile As String, ByVal ScaleToFS As Boolean) As Boolean
            Return LoadPOLQASetup(GenChannel, AnaChannel, OutCal, InCal, SetupFile, SignalFile, Gain, GenFiltFile, AnFiltFile, ScaleToFS, String.Empty)
        End Function

        ''' <summary>
        ''' The same, playing the signal once (PlayModeSingle) or continuously.
        ''' </summary>
        Public Function LoadSetup(ByVal GenChannel As Byte, ByVal AnaChannel As Byte, ByVal OutCal As Double, ByVal InCal As Double, ByVal SetupFile As String, ByVal SignalFile As String, ByVal Gain As Double, ByVal GenFiltFile As String, ByVal AnFiltFile As String, ByVal ScaleToFS As Boolean, ByVal PlayModeSingle As Boolean) As Boolean
            Return LoadPOLQASetup(GenChannel, AnaChannel, OutCal, InCal, SetupFile, SignalFile, Gain, GenFiltFile, AnFiltFile, ScaleToFS, If(PlayModeSingle, "SINGle", "CONTinuous"))
        End Function

        ''' <summary>
        ''' One POLQA test on the loaded set-up: AnaGain (dB) and Normalize go to the analyzer's
        ''' POLQA function, one measurement gives the score and the degraded level. Where
        ''' DegradedDir isn't empty the analyzer stores the degraded recording there, named by time
        ''' as the curve files are. The row is added to ResultTable and shown; Nothing on failure,
        ''' with ErrorMessage set.
        ''' </summary>
        Public Function RunSingleTest(ByVal Normalize As Boolean, ByVal DegradedDir As String, ByVal AnaGain As Double) As TableCollection.ResultRow
            Try
                POLQA_Cal_Macro.UPVRemote.ResetUPVErrorInfo()
                _ErrorMessage = String.Empty
                _UPVErrorMessage = String.Empty
                Dim Row As TableCollection.ResultRow = CType(_ResultTable.NewRow(), TableCollection.ResultRow)
                Row.Item("Time") = System.DateTime.Now

                Dim Signal As String = UPVQuery("MMEM:LOAD:ARB?")
                If _BreakMeasurement Then EndMeasuring() : Return Nothing
                Signal = Signal.Substring(Math.Max(Signal.LastIndexOf("\"c), Signal.LastIndexOf("/"c)) + 1).Trim("'"c)
                MeasureBox.MeasurementText = "POLQA"
                MeasureBox.SignalText = Signal
                MeasureBox.Show()

                If Not Send("SENSe:FUNCtion POLQa", "SENSe:FUNCtion:GAIN " & AnaGain.ToString("0.###") & " DB", "SENSe:FUNCtion:NORMalize " & If(Normalize, "ON", "OFF")) Then Return Nothing
                POLQA_Cal_Macro.UPVRemote.UPVStartSingle()
                CheckUPVError("INIT:CONT")
                If _BreakMeasurement Then EndMeasuring() : Return Nothing
                Dim MOS As Double = Val(UPVQuery("SENSe:DATA1?"))
                If _BreakMeasurement Then EndMeasuring() : Return Nothing
                Dim DegradedLevel As Double = Val(UPVQuery("SENSe:DATA2?"))
                If _BreakMeasurement Then EndMeasuring() : Return Nothing

                If DegradedDir <> String.Empty Then
                    Dim DegradedFile As String = DegradedDir & "\" & System.DateTime.Now.ToString("yyMMdd-hhmmss") & ".wav"
                    If Not Send("MMEMory:STORe:DEGRaded '" & DegradedFile & "'") Then Return Nothing
                    Row.Item("DegradedFile") = DegradedFile
                End If

                Row.Item("No") = _ResultTable.Rows.Count + 1
                Row.Item("Signal") = Signal
                Row.Item("Normalize") = Normalize
                Row.Item("AnalyzerGain") = AnaGain
                Row.Item("MOS") = MOS
                Row.Item("DegradedLevel") = DegradedLevel
                _ResultTable.Rows.Add(Row)

                ResultBox.ResultType = "MOS"
                ResultBox.Signal = Signal
                ResultBox.MainResult = MOS.ToString("0.000")
                ResultBox.SecondaryResult = DegradedLevel.ToString("0.00 dBV")
                ResultBox.Location = New Point(MeasureBox.Location.X + 46, MeasureBox.Location.Y + MeasureBox.Height + 10)
                ResultBox.Show()
                System.Windows.Forms.Application.DoEvents()
                Return Row

            Catch Ex As Exception
                ProcessErrorMessage("Run Single Test", "Error during POLQA test.", String.Empty)
                Return Nothing
            Finally
                MeasureBox.Hide() : ResultBox.Hide()
            End Try
        End Function

        ''' <summary>
        ''' Only sets the flag; the running measurement stops at its next check.
        ''' </summary>
        Public Sub BreakMeasurement()
            _BreakMeasurement = True
        End Sub

#End Region

#Region "Window Message Handlers"

        Private Sub MeasureBox_BreakMeasurement() Handles MeasureBox.BreakMeasurement
            _BreakMeasurement = True
            POLQA_Cal_Macro.UPVRemote.EndSweep()
        End Sub

#End Region

    End Class

End Namespace
