Option Compare Text
Option Explicit On

''' <summary>
''' Cross-correlation of a reference stream x and a degraded stream y, fed one sample pair at a
''' time. Index k of CorrelationResult stands for y lagging x by k fed pairs, or by k - Lags / 2
''' pairs when Bidirectional. Values are normalised by the signals' energy, so a delayed copy of
''' the reference peaks near 1 at its lag.
''' </summary>
Public Class FastCorrelator

    Private _Lags As Integer
    Private _Offset As Integer = 0
    Private _CalcLength As Integer
    Private _ByBlocks As Boolean = False
    Private _X As System.Collections.Generic.List(Of Double)
    Private _Y As System.Collections.Generic.List(Of Double)

    Public Sub New(ByVal Lags As Integer, ByVal Length As Integer, ByVal Bidirectional As Boolean, Optional ByVal CalcLength As Integer = 0)
        _Lags = Lags
        _CalcLength = CalcLength
        If Bidirectional Then _Offset = Lags \ 2
        _X = New System.Collections.Generic.List(Of Double)(Length)
        _Y = New System.Collections.Generic.List(Of Double)(Length)
    End Sub

    ''' <summary>
    ''' Feeds one pair; the whole stream is normalised by its total energy.
    ''' </summary>
    Public Sub Update(ByVal X As Double, ByVal Y As Double)
        _X.Add(X)
        _Y.Add(Y)
    End Sub

    ''' <summary>
    ''' Feeds one pair; the stream is cut into blocks of CalcLength pairs, each block is normalised by
    ''' its own energy and the blocks' correlations are averaged.
    ''' </summary>
    Public Sub LengthUpdate(ByVal X As Double, ByVal Y As Double)
        _ByBlocks = True
        Update(X, Y)
    End Sub

    Public ReadOnly Property CorrelationResult() As Single()
        Get
            Dim X() As Double = _X.ToArray(), Y() As Double = _Y.ToArray()
            Dim Result(_Lags - 1) As Single
            ' Only whole blocks count; a stream shorter than one block is one block.
            Dim BlockLength As Integer = Y.Length
            If _ByBlocks And _CalcLength > 0 And _CalcLength < Y.Length Then BlockLength = _CalcLength
            If BlockLength = 0 Then Return Result
            Dim BlockCount As Integer = Y.Length \ BlockLength

            For Block As Integer = 0 To BlockCount - 1
                Dim First As Integer = Block * BlockLength, Last As Integer = First + BlockLength - 1
                Dim EnergyX As Double = 0, EnergyY As Double = 0
                For n As Integer = First To Last
                    EnergyX += X(n) * X(n)
                    EnergyY += Y(n) * Y(n)
                Next
                Dim Norm As Double = Math.Sqrt(EnergyX * EnergyY) * BlockCount
                If Norm = 0 Then Continue For
                For k As Integer = 0 To _Lags - 1
                    Dim Lag As Integer = k - _Offset, Sum As Double = 0
                    For n As Integer = Math.Max(First, Lag) To Math.Min(Last, X.Length - 1 + Lag)
                        Sum += X(n - Lag) * Y(n)
                    Next
                    Result(k) += CSng(Sum / Norm)
                Next
            Next
            Return Result
        End Get
    End Property

End Class
