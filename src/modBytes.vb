Namespace Utils.Bytes
    Public Module modBytes
        ''' <summary>
        ''' Each unit's value is its power of 1024.
        ''' </summary>
        Public Enum Unit
            [Byte] = 0
            Megabyte = 2
        End Enum

        ''' <summary>
        ''' Converts a size from one unit to another, 1024 to a step.
        ''' </summary>
        Public Function FromTo(fromUnit As Unit, value As Double, toUnit As Unit) As Double
            Return value * Math.Pow(1024, fromUnit - toUnit)
        End Function
    End Module
End Namespace
