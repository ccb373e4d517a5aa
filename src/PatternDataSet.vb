''' <summary>
''' The typed DataSet that Form1 holds as PatternDataSet1.
''' </summary>
Partial Public Class PatternDataSet
    Inherits DataSet
End Class
