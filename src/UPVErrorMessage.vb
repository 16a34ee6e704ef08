''' <summary>
''' Shows a message and a command string in two text boxes; MessageText and CommandText read and
''' write those boxes' Text directly, storing nothing themselves.
''' </summary>
Public Class UPVErrorMessage

  Public Sub New()
    InitializeComponent()
  End Sub

  Public Property MessageText() As String
    Get
      Return Me.TextBox1.Text
    End Get

    Set(ByVal Value As String)
      Me.TextBox1.Text = Value
    End Set
  End Property

  Public Property CommandText() As String
    Get
      Return Me.TextBox2.Text
    End Get

    Set(ByVal Value As String)
      Me.TextBox2.Text = Value
    End Set
  End Property

End Class
