Option Compare Text
Option Explicit On

Imports System.Data

Namespace Global

    ''' <summary>
    ''' Typed DataSet of the measurement results: POLQA test rows, delay rows and delay statistics.
    ''' Each table's NewRow gives its typed row.
    ''' </summary>
    Public Class TableCollection
        Inherits DataSet

        ''' <summary>
        ''' Each property's table is created when the TableCollection is built, before the
        ''' constructor body runs, so the instance the constructor adds to Tables is the same one
        ''' these properties return.
        ''' </summary>
        Public ReadOnly Property Result As New ResultDataTable
        Public ReadOnly Property DelayResult As New DelayResultDataTable
        Public ReadOnly Property DelayStatistics As New DelayStatisticsDataTable

        ''' <summary>
        ''' Adds the tables in a fixed order, so Tables(0) is Result, Tables(1) DelayResult and
        ''' Tables(2) DelayStatistics; the three table names differ, as the collection requires.
        ''' </summary>
        Public Sub New()
            Tables.Add(Result)
            Tables.Add(DelayResult)
            Tables.Add(DelayStatistics)
        End Sub

        ''' <summary>
        ''' Adds the columns given as "Name:Type" pairs, Type a System type such as Double.
        ''' </summary>
        Private Shared Sub AddColumns(ByVal Table As DataTable, ByVal Columns As String)
            ' Neither part of a pair is trimmed, so the column lists must keep no spaces around
            ' commas or colons; a pair without a colon makes Parts(1) throw
            ' IndexOutOfRangeException.
            For Each Column As String In Columns.Split(","c)
                Dim Parts() As String = Column.Split(":"c)
                ' The type name is prefixed with "System.", so "MOS:Double" gives a column named
                ' MOS of type System.Double, and "Time:DateTime" one of type System.DateTime.
                Table.Columns.Add(Parts(0), Type.GetType("System." & Parts(1)))
            Next
        End Sub

        Public Class ResultDataTable
            Inherits DataTable

            Public Sub New()
                ' The base constructor names the table Result, the name it is found under in the
                ' DataSet's Tables.
                MyBase.New("Result")
                ' MOS stands at column 6; Form1 writes columns 1 to 20 to buffers 107 to 126.
                AddColumns(Me, "No:Int32,Time:DateTime,Signal:String,Normalize:Boolean,AnalyzerGain:Double,Direction:String," & _
                               "MOS:Double,DegradedLevel:Double,ReferenceLevel:Double,Delay:Double,DelayMin:Double,DelayMax:Double," & _
                               "Attenuation:Double,NoiseLevel:Double,SignalToNoise:Double,Bandwidth:String,Mode:String," & _
                               "Iteration:Int32,AverageIdentifier:String,Comment:String,DegradedFile:String")
            End Sub

            ''' <summary>
            ''' GetRowType and NewRowFromBuilder together make NewRow build a ResultRow, which
            ''' callers such as RunSingleTest rely on when they cast NewRow's DataRow to ResultRow;
            ''' without them that cast fails.
            ''' </summary>
            Protected Overrides Function GetRowType() As Type
                Return GetType(ResultRow)
            End Function

            Protected Overrides Function NewRowFromBuilder(ByVal Builder As DataRowBuilder) As DataRow
                Return New ResultRow(Builder)
            End Function
        End Class

        Public Class ResultRow
            Inherits DataRow

            ''' <summary>
            ''' Friend, so outside this assembly a row comes only from the table's NewRow, which
            ''' supplies the builder.
            ''' </summary>
            Friend Sub New(ByVal Builder As DataRowBuilder)
                MyBase.New(Builder)
            End Sub
        End Class

        Public Class DelayResultDataTable
            Inherits DataTable

            Public Sub New()
                MyBase.New("DelayResult")
                AddColumns(Me, "No:Int32,Time:DateTime,Direction:String,Signal:String,SpeedFactor:Int32,SubtractDelay:Double," & _
                               "Length:Int32,Delay:Double,SignalToNoise:Double,CrossCorrelationFile:String,AverageIdentifier:String")
            End Sub

            ''' <summary>
            ''' Only this table offers a typed wrapper; for the other two tables the caller casts
            ''' the result of NewRow itself.
            ''' </summary>
            Public Function NewDelayResultRow() As DelayResultRow
                Return CType(NewRow(), DelayResultRow)
            End Function

            Protected Overrides Function GetRowType() As Type
                Return GetType(DelayResultRow)
            End Function

            Protected Overrides Function NewRowFromBuilder(ByVal Builder As DataRowBuilder) As DataRow
                Return New DelayResultRow(Builder)
            End Function
        End Class

        Public Class DelayResultRow
            Inherits DataRow

            Friend Sub New(ByVal Builder As DataRowBuilder)
                MyBase.New(Builder)
            End Sub
        End Class

        Public Class DelayStatisticsDataTable
            Inherits DataTable

            Public Sub New()
                MyBase.New("DelayStatistics")
                ' The column order differs from DelayResult after Signal: here Length comes before
                ' SpeedFactor and SubtractDelay. Only No, Direction and Signal sit at the same
                ' indices (0, 2, 3) in both tables, so code that reads columns by index can't
                ' share indices between the two.
                AddColumns(Me, "No:Int32,Select:Boolean,Direction:String,Signal:String,Length:Int32,SpeedFactor:Int32,SubtractDelay:Double," & _
                               "StartTime:DateTime,EndTime:DateTime,DelayAverage:Double,DelayMax:Double,DelayMin:Double," & _
                               "SNMax:Double,SNMin:Double,AverageIdentifier:String")
            End Sub

            Protected Overrides Function GetRowType() As Type
                Return GetType(DelayStatisticsRow)
            End Function

            Protected Overrides Function NewRowFromBuilder(ByVal Builder As DataRowBuilder) As DataRow
                Return New DelayStatisticsRow(Builder)
            End Function
        End Class

        Public Class DelayStatisticsRow
            Inherits DataRow

            Friend Sub New(ByVal Builder As DataRowBuilder)
                MyBase.New(Builder)
            End Sub
        End Class

    End Class

End Namespace
