' Shows the progress of a measurement in a panel whose labels switch between one info message and
' up to three detail lines (measurement, signal and iteration). It also lets the user cancel with
' the break button, which only raises BreakMeasurement for whichever code handles it.
Option Compare Text

Public Class Measuring

    Public Event BreakMeasurement()

#Region "Properties"
#End Region

#Region "constructor"
    Private _SequenceControl As Boolean = False

    Public Sub New()
        ' This call is required by Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

#End Region

#Region "Texts"
    ''' <summary>
    ''' Setting an info message hides all three detail labels. An empty string hides the info label
    ''' as well, which leaves the panel blank.
    ''' </summary>
    Property InfoText() As String
        Set(ByVal Value As String)
            InfoLabel.Text = Value
            MeasurementLabel.Visible = False
            SignalLabel.Visible = False
            IterationLabel.Visible = False
            InfoLabel.Visible = (Value <> String.Empty)
        End Set
        Get
            InfoText = InfoLabel.Text
        End Get
    End Property
    ''' <summary>
    ''' Each detail setter hides the info label and shows its own label only when the text is
    ''' non-empty. The other detail labels keep their visibility, so several detail lines can show
    ''' together.
    ''' </summary>
    Property MeasurementText() As String
        Set(ByVal Value As String)
            MeasurementLabel.Text = Value
            InfoLabel.Visible = False
            MeasurementLabel.Visible = (Value <> String.Empty)
        End Set
        Get
            MeasurementText = MeasurementLabel.Text
        End Get
    End Property
    Property SignalText() As String
        Set(ByVal Value As String)
            SignalLabel.Text = Value
            InfoLabel.Visible = False
            SignalLabel.Visible = (Value <> String.Empty)
        End Set
        Get
            SignalText = SignalLabel.Text
        End Get
    End Property
    Property IterationText() As String
        Set(ByVal Value As String)
            IterationLabel.Text = Value
            InfoLabel.Visible = False
            IterationLabel.Visible = (Value <> String.Empty)
        End Set
        Get
            IterationText = IterationLabel.Text
        End Get
    End Property
#End Region

    Private Sub BreakButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BreakButton.Click
        RaiseEvent BreakMeasurement()
    End Sub

End Class
