' Wraps a hash value, taken directly or from an object's GetHashCode, and reports it as its own
' hash.
Namespace Element
Public Structure HashCodeType
    Public HashCode As Integer

    Public Sub New(ByVal v_HashCode As Integer)
        HashCode = v_HashCode
    End Sub

    Public Sub New(ByVal v_Object As Object)
        HashCode = v_Object.GetHashCode
    End Sub

    Public Overrides Function GetHashCode() As Integer
        Return HashCode
    End Function
End Structure
End Namespace
