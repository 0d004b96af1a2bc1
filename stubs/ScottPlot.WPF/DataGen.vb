' Stand-in for ScottPlot 4 DataGen (RandomWalk, Random), used by UCTabDashboard's test-data path.
Namespace ScottPlot

    Public Class DataGen

        ''' <summary>Values that start at offset and move by a random step of up to +/- mult each point.</summary>
        Public Shared Function RandomWalk(rand As System.Random, pointCount As Integer, Optional mult As Double = 1, Optional offset As Double = 0) As Double()
            Dim values(pointCount - 1) As Double
            Dim current As Double = offset
            For i As Integer = 0 To pointCount - 1
                current += (rand.NextDouble() * 2 - 1) * mult
                values(i) = current
            Next
            Return values
        End Function

        ''' <summary>Independent random values between offset and offset + multiplier.</summary>
        Public Shared Function Random(rand As System.Random, pointCount As Integer, Optional multiplier As Double = 1, Optional offset As Double = 0) As Double()
            Dim values(pointCount - 1) As Double
            For i As Integer = 0 To pointCount - 1
                values(i) = rand.NextDouble() * multiplier + offset
            Next
            Return values
        End Function

    End Class

End Namespace
