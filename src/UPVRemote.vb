' Drives a device over TCP through the UPx library with SCPI-style text commands, keeping all
' state in shared fields so every caller works on one connection. InitiateUpx must succeed first;
' commands, queries and sweeps then write a string and poll "SYST:ERR?" until a reply arrives.
' Failures are not thrown but recorded in _UPVError and _UPVErrorMessage, which stay set until
' ResetUPVErrorInfo, so callers check UPVError after a sequence. The waits pump the Windows
' message loop, which lets an EndSweep call from a UI event break a running sweep. Option Compare
' Text makes the = and <> string tests case-insensitive.
Option Compare Text
Imports System.Threading.Thread
Imports System.Environment

Imports UPx

Public Class UPVRemote
  ''' <summary>
  ''' Last recorded error text; each later failure overwrites it.
  ''' </summary>
  Private Shared _UPVErrorMessage As String
  Private Shared UPV As New UPx.Application()
  ''' <summary>
  ''' Passed to UPV.Timeout and, plus 1000, used as the millisecond bound of each polling round:
  ''' 50000 gives 51000 ms.
  ''' </summary>
  Private Shared _UPVTimeout As Integer = 50000
  Private Shared _UPVError As Boolean = False
  Private Shared _UPVConnected As Boolean = False
  ''' <summary>
  ''' Set by EndSweep and cleared at the start of each sweep method, whose status loop exits when it
  ''' is True.
  ''' </summary>
  Private Shared _EndSweep As Boolean = False
  Private Shared _DebugLog As Boolean = False
  ''' <summary>
  ''' Each write opens this path in append mode; if the folder is missing, the write fails inside a
  ''' Try and nothing is logged.
  ''' </summary>
  Private Shared _DebugFile As String = "D:\UPV\Debug.txt"

  ''' <summary>
  ''' Busy-waits for DelayTime milliseconds while pumping window messages, so the UI and EndSweep
  ''' can still run; it keeps a CPU core busy meanwhile.
  ''' </summary>
  Private Shared Sub Delay(ByVal DelayTime As Long)
    Dim StartTime As Long
    StartTime = System.Environment.TickCount 'Sets the start time

    Do
      System.Windows.Forms.Application.DoEvents() 'Allows other events (other statements) to process 
      '(without this statement the program would go into an infinite loop

    Loop Until System.Environment.TickCount - StartTime > DelayTime
    '^ Program stays in the loop making Application.DoEvents() execute 
    'until the specified time is up

  End Sub

  ''' <summary>
  ''' Like Delay but sleeps 50 ms per pass, so it uses little CPU and may overshoot by up to about
  ''' 50 ms; Snooze(200) takes four or five passes.
  ''' </summary>
  Private Shared Sub Snooze(ByVal DelayTime As Long)
    Dim StartTime As Long
    StartTime = System.Environment.TickCount 'Sets the start time

    Do
      System.Threading.Thread.Sleep(50)
      System.Windows.Forms.Application.DoEvents() 'Allows other events (other statements) to process 
      '(without this statement the program would go into an infinite loop

    Loop Until System.Environment.TickCount - StartTime > DelayTime
    '^ Program stays in the loop making Application.DoEvents() execute 
    'until the specified time is up

  End Sub

  ''' <summary>
  ''' Opens the TCP link to the address in Input and reads the error queue until an entry starts
  ''' with "0", which also drains older entries; True means such an entry was seen.
  ''' </summary>
  Public Shared Function InitiateUpx(ByVal Input As String) As Boolean
    Dim Count As Integer
    Dim Buf As String
    Dim Initialized As Boolean = False
    Count = 0
    Try
      If _UPVConnected = True Then
        Delay(1000)
      End If

      If _DebugLog Then WriteDebugLog("Trying to initialize UPV remote control...")

      UPV.InitTCP(Input)
      UPV.Timeout = _UPVTimeout

      ' Each read removes one queue entry; the loop gives up after 10001 reads.
      Do
        UPV.Write("SYST:ERR?")
        Buf = UPV.Read()
        If Buf.StartsWith("0") Then
          If _DebugLog Then WriteLineDebugLog(" succeeded")
          Initialized = True
        End If
        Count = Count + 1
      Loop Until Initialized Or Count > 10000
      ' Set once the loop ends, whether or not a "0" entry came; only the return value tells the
      ' two apart.
      _UPVConnected = True
    Catch Ex As Exception
      If _DebugLog Then WriteLineDebugLog(Ex.ToString)
      _UPVError = True
      _UPVErrorMessage = "Initialization of UPV remote control failed."
    End Try
    Return Initialized
  End Function


  ''' <summary>
  ''' Waits 200 ms after closing before clearing _UPVConnected, so the next InitiateUpx skips its
  ''' own 1 s wait.
  ''' </summary>
  Public Shared Sub CloseUpx()
    If _DebugLog Then WriteDebugLog("Closing UPx server ...")
    UPV.Close()
    If _DebugLog Then WriteLineDebugLog(" closed")
    Delay(200)

    _UPVConnected = False
  End Sub

  ''' <summary>
  ''' Reads queue entries until one starts with "0"; an empty reply is asked again. There is no
  ''' count or time limit.
  ''' </summary>
  Public Shared Sub ClearErrorQueue()
    Dim Answer As String 'UPV Error answer

    If _DebugLog Then WriteLineDebugLog("Clearing error queue ...")
    Do
      UPV.Write("SYST:ERR?") 'Query error state

      Answer = UPV.Read() 'Read error string
    Loop Until Answer.StartsWith("0")
  End Sub

  ''' <summary>
  ''' Sends the command once, then asks for the error queue up to four times; each round re-sends
  ''' the error query and reads until a non-empty reply or _UPVTimeout + 1000 ms pass.
  ''' </summary>
  Public Shared Sub UPVCommand2(ByVal CommandString As String)
    Dim CommandErrorString As String 'UPV Error answer
    Dim Count As Integer

    Count = 0

    UPV.Write(CommandString)
    If _DebugLog Then WriteDebugLog("UPV Command = " & CommandString)
    Do
      Count += 1
      Dim WaitTime As Long
      WaitTime = System.Environment.TickCount + _UPVTimeout + 1000
      UPV.Write("Syst:Err?") 'Query error state
      Do
        CommandErrorString = UPV.Read() 'Read error string
        If CommandErrorString = String.Empty Then
          If _DebugLog Then WriteDebugLog(Date.Now.ToString() & " Empty answer string received: ")
          If _DebugLog Then WriteLineDebugLog(UPV.ErrorString)
        End If
      Loop Until CommandErrorString <> String.Empty Or System.Environment.TickCount > WaitTime
      If System.Environment.TickCount > WaitTime Then
        If _DebugLog Then WriteLineDebugLog(Date.Now.ToString() & " Timeout waiting for error info in UPVCommand")
      End If
    Loop Until CommandErrorString <> String.Empty Or Count > 3
    ' Count reaches 4 only after four rounds with no reply at all.
    If Count > 3 Then
      _UPVError = True
      _UPVErrorMessage = "TCP Connection Fail"
      Exit Sub
    End If

    ' Accepts a reply that starts with "0" or ends in "No error" in quotes: 0,"No error" passes,
    ' while -113,"Undefined header" records the whole reply as the error.
    If CommandErrorString.StartsWith("0") = False And CommandErrorString.EndsWith(Chr(34) & "No error" & Chr(34)) = False Then
      If _DebugLog Then WriteDebugLog(Date.Now.ToString() & " UPV Error: " & CommandErrorString)
      _UPVError = True
      _UPVErrorMessage = CommandErrorString
    End If
    If _DebugLog Then WriteLineDebugLog("   Err = " & CommandErrorString)
  End Sub

  ''' <summary>
  ''' Stops continuous mode, then polls the operation status every 200 ms until the mask-24 bits are
  ''' clear in two readings in a row, or EndSweep is called. LastState starts at 24 so a single
  ''' first idle reading cannot end the loop: readings 24, 0, 0 end it on the third poll.
  ''' </summary>
  Public Shared Sub UPVStartSingle()
    Dim CommandErrorString As String 'UPV Error answer
    Dim MeasStatus As String
    Dim LastState As Integer = 24

    _EndSweep = False
    If _DebugLog Then WriteLineDebugLog("UPVStartSingle")

    UPV.Write("*CLS") 'Clear Status Command
    UPV.Write("INIT:CONT OFF")
    Do
      Snooze(200)
      ' On the first pass MeasStatus is still Nothing, which equals String.Empty, so LastState
      ' keeps its initial 24.
      If MeasStatus <> String.Empty Then
        LastState = Val(MeasStatus)
      End If
      UPV.Write("STAT:OPER:COND?") 'Query Status
      If _DebugLog Then WriteDebugLog("STAT:OPER:COND = ")
      MeasStatus = UPV.Read()
      If _DebugLog Then WriteLineDebugLog(" " & MeasStatus & "  LastState = " & LastState.ToString)
    Loop Until ((Val(MeasStatus) And 24) = 0 And (LastState And 24) = 0) Or _EndSweep = True

    UPV.Write("Syst:Err?") 'Query error state
    ' Waits for a reply up to _UPVTimeout + 1000 ms, as UPVCommand2 does; none is an error.
    Dim WaitTime As Long = System.Environment.TickCount + _UPVTimeout + 1000
    Do
      CommandErrorString = UPV.Read() 'Read error string
      If CommandErrorString = String.Empty Then
        If _DebugLog Then WriteDebugLog("Empty answer string received: ")
        If _DebugLog Then WriteLineDebugLog(UPV.ErrorString)
      End If
    Loop Until CommandErrorString <> String.Empty Or System.Environment.TickCount > WaitTime
    If _DebugLog Then WriteLineDebugLog("ERR = " & CommandErrorString)

    ' Only a "0" prefix counts as success here; a timed-out empty reply also sets the error, with
    ' an empty message.
    If CommandErrorString.StartsWith("0") = False Then
      _UPVError = True
      _UPVErrorMessage = CommandErrorString
    End If
    If _DebugLog Then WriteLineDebugLog("   Err = " & CommandErrorString)
  End Sub

  ''' <summary>
  ''' Same status and error polling as UPVStartSingle, but starts the measurement with INIT:CONT RST
  ''' and *OPC after enabling bit 0 of the event status enable register.
  ''' </summary>
  Public Shared Sub UPVStartRestart()
    Dim CommandErrorString As String 'UPV Error answer
    Dim MeasStatus As String
    Dim LastState As Integer = 24

    _EndSweep = False
    If _DebugLog Then WriteLineDebugLog("UPVStartPlayMeas")

    UPV.Write("*CLS") 'Clear Status Command
    UPV.Write("*ESE 1")
    UPV.Write("INIT:CONT RST;*OPC") 'Start single sweep
    Do
      Snooze(200)
      If MeasStatus <> String.Empty Then
        LastState = Val(MeasStatus)
      End If
      UPV.Write("STAT:OPER:COND?") 'Query Status
      If _DebugLog Then WriteDebugLog("STAT:OPER:COND = ")
      MeasStatus = UPV.Read()
      If _DebugLog Then WriteLineDebugLog(" " & MeasStatus & "  LastState = " & LastState.ToString)
    Loop Until ((Val(MeasStatus) And 24) = 0 And (LastState And 24) = 0) Or _EndSweep = True

    UPV.Write("Syst:Err?") 'Query error state
    Dim WaitTime As Long = System.Environment.TickCount + _UPVTimeout + 1000
    Do
      CommandErrorString = UPV.Read() 'Read error string
      If CommandErrorString = String.Empty Then
        If _DebugLog Then WriteDebugLog("Empty answer string received: ")
        If _DebugLog Then WriteLineDebugLog(UPV.ErrorString)
      End If
    Loop Until CommandErrorString <> String.Empty Or System.Environment.TickCount > WaitTime
    If _DebugLog Then WriteLineDebugLog("ERR = " & CommandErrorString)

    If CommandErrorString.StartsWith("0") = False Then
      _UPVError = True
      _UPVErrorMessage = CommandErrorString
    End If
    If _DebugLog Then WriteLineDebugLog("   Err = " & CommandErrorString)
  End Sub


  ''' <summary>
  ''' Two phases: read the answer, then read the error queue, each in up to four rounds bounded by
  ''' _UPVTimeout + 1000 ms. On a connection failure or exception it returns Nothing, so callers
  ''' must check UPVError before using the result.
  ''' </summary>
  Public Shared Function UPVQuery2(ByVal QueryString As String) As String
    'Sends a string command to the UPV and gives back the result
    Dim Answer As String 'UPV Answer
    Dim ErrorAnswer As String 'UPV Error answer
    Dim Count As Integer

    Count = 0
    Try
      Do
        Count += 1
        Dim WaitTime As Long
        WaitTime = System.Environment.TickCount + _UPVTimeout + 1000
        UPV.Write(QueryString)
        If _DebugLog Then WriteDebugLog("UPV Query = " & QueryString)
        Delay(50)
        Do
          Answer = UPV.Read()
          ' An empty read re-sends the query and reads again within the same round.
          If Answer = String.Empty Then
            If _DebugLog Then WriteLineDebugLog("   Empty answer string received " & " UPV.ErrorString = " & UPV.ErrorString)
            UPV.Write(QueryString)
            If _DebugLog Then WriteDebugLog("UPV Query = " & QueryString)
          End If
        Loop Until Answer <> String.Empty Or System.Environment.TickCount > WaitTime
        If System.Environment.TickCount > WaitTime Then
          If _DebugLog Then WriteLineDebugLog("Timeout waiting for query answer")
        End If
      Loop Until Answer <> String.Empty Or Count > 3
      If Count > 3 Then
        _UPVError = True
        _UPVErrorMessage = "TCP Connection Fail"
        Exit Function
      End If
      If _DebugLog Then WriteDebugLog("   Answer = " & Answer)
      ' Reset so the error phase gets its own four rounds.
      Count = 0
      Do
        Count += 1
        Dim WaitTime As Long
        WaitTime = System.Environment.TickCount + _UPVTimeout + 1000

        UPV.Write("Syst:Err?") 'Query error state
        Do
          ErrorAnswer = UPV.Read() 'Read error string
          If ErrorAnswer = String.Empty Then If _DebugLog Then WriteLineDebugLog(" Empty answer string received")
        Loop Until ErrorAnswer <> String.Empty Or System.Environment.TickCount > WaitTime
        If System.Environment.TickCount > WaitTime Then
          If _DebugLog Then WriteLineDebugLog("Timeout waiting for error info in UPVQuery")
        End If
      Loop Until ErrorAnswer <> String.Empty Or Count > 3
      If Count > 3 Then
        _UPVError = True
        _UPVErrorMessage = "TCP Connection Fail"
        Exit Function
      End If
      If _DebugLog Then WriteLineDebugLog("   Err = " & ErrorAnswer)
      ' The answer is still returned when the error queue reports a fault; only the flags show it.
      If ErrorAnswer.StartsWith("0") = False Then
        _UPVError = True
        _UPVErrorMessage = ErrorAnswer
      End If

      Return Answer
    Catch ex As Exception
      If _DebugLog Then WriteLineDebugLog(ex.ToString)
      _UPVError = True
      _UPVErrorMessage = "UPV query error"
    End Try

  End Function

  ''' <summary>
  ''' Count only sizes the array used on failure; on success the array is resized to the number of
  ''' comma-separated fields in the reply. "1.5,2,abc" gives {1.5, 2, 0}, since Val reads text that
  ''' is not a number as 0, and an empty reply gives {0}.
  ''' </summary>
  Public Shared Function UPVRealQuery(ByVal QueryString As String, ByVal Count As Integer) As Single()
    'Sends a string command to the UPV and gives back the Real result
    Dim Answer As String 'UPV Error answer
    Dim i As Integer
    Dim InString As String
    Dim ErrorCount As Integer
    Dim result(Count - 1) As Single


    ErrorCount = 0
    Try
      UPV.Write(QueryString)
      If _DebugLog Then WriteDebugLog("UPV Query = " & QueryString)
      Delay(50)
      InString = UPV.Read
      If _DebugLog Then WriteLineDebugLog("Instring.Length = " & InString.Length.ToString)

      UPV.Write("Syst:Err?") 'Query error state
      ' Up to 101 reads of the error queue without re-sending the query or a time bound of its
      ' own.
      Do
        Answer = UPV.Read() 'Read error string
        If Answer = String.Empty Then If _DebugLog Then WriteLineDebugLog(" Empty answer string received")
        ErrorCount += 1
      Loop Until Answer <> String.Empty Or ErrorCount > 100
      ' An empty reply after all reads is recorded as a connection failure rather than as an empty
      ' message.
      If Answer.StartsWith("0") = False Then
        _UPVError = True
        If Answer = String.Empty Then
          _UPVErrorMessage = "TCP Connection Fail"
        Else
          _UPVErrorMessage = Answer
        End If
      End If
      If _DebugLog Then WriteLineDebugLog("   Err = " & Answer)

      Dim Splitted() As String = InString.Split(",")
      If _DebugLog Then WriteLineDebugLog("Count = " & Count.ToString & _
                                          ", Splitted.Length = " & _
                                          Splitted.Length.ToString)
      ReDim result(Splitted.Length - 1)
      For i = 0 To Splitted.Length - 1
        result(i) = Val(Splitted(i))
      Next

      Return result
    Catch ex As Exception
      If _DebugLog Then WriteLineDebugLog(ex.ToString)
      _UPVError = True
      _UPVErrorMessage = "UPVRealQuery Error"
    End Try
    Return result
  End Function

  ''' <summary>
  ''' The error flags are sticky; call this before a sequence whose errors are to be checked.
  ''' </summary>
  Public Shared Sub ResetUPVErrorInfo()
    _UPVError = False
    _UPVErrorMessage = String.Empty
  End Sub

  ''' <summary>
  ''' The stop command is sent only while connected, but the flag is always set, so a sweep loop
  ''' already polling exits on its next pass.
  ''' </summary>
  Public Shared Sub EndSweep()
    If _UPVConnected = True Then UPV.Write("INIT:FORCE STOP")
    _EndSweep = True
  End Sub

  ''' <summary>
  ''' Print adds no line break, so this is paired with WriteLineDebugLog to build one log line. File
  ''' number 99 is opened and closed on each call; on failure the parameterless FileClose closes
  ''' every file this assembly opened with FileOpen.
  ''' </summary>
  Public Shared Sub WriteDebugLog(ByVal Content As String)
    Try
      If _DebugLog = True Then
        FileOpen(99, _DebugFile, OpenMode.Append)
        Print(99, Content)
        FileClose(99)
      End If
    Catch ex As Exception
      FileClose()
    End Try
  End Sub

  ''' <summary>
  ''' Same as WriteDebugLog but PrintLine ends the line.
  ''' </summary>
  Public Shared Sub WriteLineDebugLog(ByVal Content As String)
    Try
      If _DebugLog = True Then
        FileOpen(99, _DebugFile, OpenMode.Append)
        PrintLine(99, Content)
        FileClose(99)
      End If
    Catch ex As Exception
      FileClose()
    End Try
  End Sub

  ''' <summary>
  ''' Stays True from the first failure until ResetUPVErrorInfo.
  ''' </summary>
  Public Shared ReadOnly Property [UPVError]() As Boolean
    Get
      Return _UPVError
    End Get
  End Property

  Public Shared ReadOnly Property [UPVErrorString]() As String
    Get
      Return _UPVErrorMessage
    End Get
  End Property

  Public Shared ReadOnly Property [UPVConnected]() As Boolean
    Get
      Return _UPVConnected
    End Get
  End Property

  Public Shared Property [DebugLog]() As Boolean
    Get
      Return _DebugLog
    End Get
    Set(ByVal Value As Boolean)
      _DebugLog = Value
    End Set
  End Property

  ''' <summary>
  ''' Takes effect on the next write, as the file is opened anew for each call.
  ''' </summary>
  Public Shared Property [DebugFile]() As String
    Get
      Return _DebugFile
    End Get
    Set(ByVal Value As String)
      _DebugFile = Value
    End Set
  End Property

End Class
