''' <summary>
''' The chart data that a DiskDescription carries. Each chart is kept as the text it was read
''' from, so New(String) reads back exactly what ToString writes.
''' </summary>
Friend Module Connection

    <Serializable()> _
    Friend Class ChartA
        Private Text As String
        Public Sub New(ByVal s As String)
            Text = s
        End Sub
        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    <Serializable()> _
    Friend NotInheritable Class ChartB
        Inherits ChartA
        Public Sub New(ByVal s As String)
            MyBase.New(s)
        End Sub
    End Class

End Module
