''' <summary>
''' Holds a Value under a four-part key, TK1 to TK4, with a comparer that treats two entries as
''' equal when all four key parts match, whatever their Value.
''' </summary>
Public Class BL_ValueTranslation
    Public Property TK1 As String
    Public Property TK2 As String
    Public Property TK3 As String
    Public Property TK4 As String
    Public Property Value As String
End Class

Friend Class MyItemEqualityComparer
    Implements IEqualityComparer(Of BL_ValueTranslation)

    Public Overloads Function Equals(ByVal x As BL_ValueTranslation, ByVal y As BL_ValueTranslation) As Boolean Implements IEqualityComparer(Of BL_ValueTranslation).Equals
        Return x.TK1 = y.TK1 And x.TK2 = y.TK2 And x.TK3 = y.TK3 And x.TK4 = y.TK4
    End Function

    Public Overloads Function GetHashCode(ByVal obj As BL_ValueTranslation) As Integer Implements IEqualityComparer(Of BL_ValueTranslation).GetHashCode
        ' Equal keys give equal concatenations and so equal hashes; splits such as "ab","c" and
        ' "a","bc" share a hash but still compare unequal.
        Return (obj.TK1 & obj.TK2 & obj.TK3 & obj.TK4).GetHashCode()
    End Function

End Class
