''' <summary>
''' NextLongBelow floors maxValue times NextDouble from one shared Random, and NextLongInRange
''' shifts that by minValue to span from minValue toward maxValue.
''' </summary>
Module RandomUtil

    Private generator As New Random()

    Friend Function NextLongBelow(ByVal maxValue As Long) As Long
        Return CLng(Math.Floor(maxValue * generator.NextDouble()))
    End Function

    Friend Function NextLongInRange(ByVal minValue As Long, ByVal maxValue As Long) As Long
        Return NextLongBelow(maxValue - minValue) + minValue
    End Function

End Module
