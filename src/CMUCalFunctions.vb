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
        ''' In remote mode the message is stored and CompletionCode.ErrorOccurred set; otherwise the
        ''' progress window is hidden and a modal box shows both texts.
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

        Private Function NotAvailable() As Double
            _ErrorMessage = "not available yet"
            Return NaN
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

        Public Function DecoderCal(ByVal SetupFile As String) As Double
            Return NotAvailable()
        End Function

        Public Function EncoderCal(ByVal SetupFile As String, ByVal DecoderCalValue As Double) As Double
            Return NotAvailable()
        End Function

        Public Function MobileInputCal(ByVal SetupFile As String, ByVal DecoderCalValue As Double, ByVal GenFilterFile As String, ByVal NetworkLevel As Double) As Double
            Return NotAvailable()
        End Function

        Public Function MobileInputSpeechCal(ByVal SetupFile As String, ByVal DecoderCalValue As Double, ByVal GenFilterFile As String, ByVal NetworkLevel As Double) As Double
            Return NotAvailable()
        End Function

        Public Function MobileOutputCal(ByVal SetupFile As String, ByVal EncoderCalValue As Double) As Double
            Return NotAvailable()
        End Function

        Public Function InOutCal(ByVal SetupFile As String, ByVal GenChannel As Byte, ByVal AnaChannel As Byte, ByVal GenFilterFile As String, ByVal AnaFilterFile As String) As ValuePair
            Dim Result As ValuePair
            Result.AValue = NotAvailable()
            Result.BValue = NaN
            Return Result
        End Function

        Public Function InOutSpeechCal(ByVal SetupFile As String, ByVal GenChannel As Byte, ByVal AnaChannel As Byte, ByVal GenFilterFile As String, ByVal AnaFilterFile As String) As ValuePair
            Return InOutCal(SetupFile, GenChannel, AnaChannel, GenFilterFile, AnaFilterFile)
        End Function

        Public Function LoadSetup(ByVal GenChannel As Byte, ByVal AnaChannel As Byte, ByVal OutCal As Double, ByVal InCal As Double, ByVal SetupFile As String, ByVal SignalFile As String, ByVal Gain As Double, ByVal GenFiltFile As String, ByVal AnFiltFile As String, ByVal ScaleToFS As Boolean) As Boolean
            NotAvailable()
            Return False
        End Function

        Public Function LoadSetup(ByVal GenChannel As Byte, ByVal AnaChannel As Byte, ByVal OutCal As Double, ByVal InCal As Double, ByVal SetupFile As String, ByVal SignalFile As String, ByVal Gain As Double, ByVal GenFiltFile As String, ByVal AnFiltFile As String, ByVal ScaleToFS As Boolean, ByVal PlayModeSingle As Boolean) As Boolean
            NotAvailable()
            Return False
        End Function

        Public Function RunSingleTest(ByVal Normalize As Boolean, ByVal DegradedDir As String, ByVal AnaGain As Double) As TableCollection.ResultRow
            NotAvailable()
            Return Nothing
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
