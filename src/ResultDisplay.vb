' Displays one result: a direction, a signal, and a main and a secondary value in text boxes.
' ResultType chooses the caption pair for the two values, and a curve picture is shown by making
' the control taller. Because Option Compare Text is on, the ResultType cases match regardless of
' letter case.
Option Compare Text

Public Class ResultDisplay

    ''' <summary>
    ''' Starts as "MOS", but the constructor does not apply it to the captions.
    ''' </summary>
    Private _ResultType As String = "MOS"

    Public Sub New()
        ' This call is required by Windows Form Designer.
        InitializeComponent()
    End Sub

#Region "texts"

    Property Direction() As String
        Set(ByVal Value As String)
            DirectionTextBox.Text = Value
        End Set
        Get
            Direction = DirectionTextBox.Text
        End Get
    End Property
    Property Signal() As String
        Set(ByVal Value As String)
            SignalTextBox.Text = Value
        End Set
        Get
            Signal = SignalTextBox.Text
        End Get
    End Property
    Property MainResult() As String
        Set(ByVal Value As String)
            MOSTextBox.Text = Value
        End Set
        Get
            MainResult = MOSTextBox.Text
        End Get
    End Property
    Property SecondaryResult() As String
        Set(ByVal Value As String)
            LevelTextBox.Text = Value
        End Set
        Get
            SecondaryResult = LevelTextBox.Text
        End Get
    End Property
    ''' <summary>
    ''' "MOS" labels the values MOS and Deg. Level, and "Delay" labels them Delay and S/N Factor.
    ''' Any other type hides the whole control while still being stored, and setting a known type
    ''' afterwards does not show the control again.
    ''' </summary>
    Property ResultType() As String
        Set(ByVal Value As String)
            _ResultType = Value
            Select Case _ResultType
                Case "MOS"
                    Label3.Text = "MOS"
                    Label4.Text = "Deg. Level"
                Case "Delay"
                    Label3.Text = "Delay"
                    Label4.Text = "S/N Factor"
                Case Else
                    Me.Visible = False
            End Select
        End Set
        Get
            ResultType = _ResultType
        End Get
    End Property
    ''' <summary>
    ''' Assigning an image also sets the height to 336, the same height PictureVisible treats as the
    ''' picture being shown.
    ''' </summary>
    Property CurvePicture() As Image
        Set(ByVal Value As Image)
            CurvePictureBox.Image = Value
            Me.Size = New System.Drawing.Size(Me.Width, 336)
        End Set
        Get
            CurvePicture = CurvePictureBox.Image
        End Get
    End Property
    ''' <summary>
    ''' The picture area is shown or hidden only through the height, 336 or 136. The getter returns
    ''' true only at exactly 336, so any other height reads as hidden.
    ''' </summary>
    Property PictureVisible() As Boolean
        Set(ByVal Value As Boolean)
            If Value Then
                Me.Height = 336
            Else
                Me.Height = 136
            End If
        End Set
        Get
            PictureVisible = (Me.Height = 336)
        End Get
    End Property

#End Region

End Class
