''' <summary>
''' Counts right shifts until the value reaches zero, so 8 gives 4.
''' </summary>
Public Module HelperMath
    Public Function Log2(ByVal Number As Integer) As Integer
        Dim Result As Integer
        Do While Number
            Number >>= 1
            Result += 1
        Loop
        Return Result
    End Function
End Module
