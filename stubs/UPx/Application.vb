' Stand-in for the analyzer's remote-control library, which can't be had here: a plain SCPI line
' client over TCP with only the members UPVRemote calls.
Imports System.Net.Sockets
Imports System.Text

Public Class Application
    Private Client As TcpClient
    Private Stream As NetworkStream
    Private Pending As String = String.Empty
    Private Buffer(65535) As Byte

    ''' <summary>
    ''' Milliseconds that each Read waits for a reply line.
    ''' </summary>
    Public Property Timeout As Integer = 5000
    Public Property ErrorString As String = String.Empty

    ''' <summary>
    ''' Connects to Host on port 5025, or on the port the environment variable UPX_PORT names.
    ''' </summary>
    Public Sub InitTCP(ByVal Host As String)
        Dim Port As String = Environment.GetEnvironmentVariable("UPX_PORT")
        Close()
        Client = New TcpClient(Host, If(String.IsNullOrEmpty(Port), 5025, CInt(Port)))
        Client.NoDelay = True
        Stream = Client.GetStream()
        Pending = String.Empty
    End Sub

    Public Sub Write(ByVal Command As String)
        Dim Bytes() As Byte = Encoding.ASCII.GetBytes(Command & vbLf)
        Stream.Write(Bytes, 0, Bytes.Length)
    End Sub

    ''' <summary>
    ''' Returns the next reply line, or an empty string with ErrorString set once Timeout has passed.
    ''' </summary>
    Public Function Read() As String
        Dim Deadline As Long = Environment.TickCount + Timeout
        Dim Searched As Integer = 0
        Do
            Dim LineEnd As Integer = Pending.IndexOf(vbLf, Searched)
            If LineEnd >= 0 Then
                Dim Line As String = Pending.Substring(0, LineEnd).TrimEnd(vbCr)
                Pending = Pending.Substring(LineEnd + 1)
                Return Line
            End If
            Searched = Pending.Length
            Dim Left As Long = Deadline - Environment.TickCount
            If Left <= 0 OrElse Not Client.Client.Poll(CInt(Left * 1000), SelectMode.SelectRead) Then
                ErrorString = "Timeout while waiting for an answer"
                Return String.Empty
            End If
            Dim Count As Integer = Stream.Read(Buffer, 0, Buffer.Length)
            If Count = 0 Then
                ErrorString = "Connection closed"
                Return String.Empty
            End If
            Pending &= Encoding.ASCII.GetString(Buffer, 0, Count)
        Loop
    End Function

    Public Sub Close()
        If Client IsNot Nothing Then Client.Close()
        Client = Nothing
    End Sub
End Class
