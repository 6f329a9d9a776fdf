Imports System.ComponentModel

''' <summary>
''' One flag per axis, e.g. which axes a map mirrors or which axes a move may change. The text
''' form is "X Y Z", each True or False.
''' </summary>
<TypeConverter(GetType(Flag3DConverter))> _
Public Structure Flag3D

    Dim X As Boolean
    Dim Y As Boolean
    Dim Z As Boolean

    Public Shared ReadOnly [False] As Flag3D = New Flag3D(False, False, False)

    Public Shared ReadOnly [True] As Flag3D = New Flag3D(True, True, True)

    Sub New(ByVal v_X As Boolean, ByVal v_Y As Boolean, ByVal v_Z As Boolean)
        X = v_X
        Y = v_Y
        Z = v_Z
    End Sub

    Public Shared Operator =(ByVal A As Flag3D, ByVal B As Flag3D) As Boolean
        Return A.X = B.X And A.Y = B.Y And A.Z = B.Z
    End Operator

    Public Shared Operator <>(ByVal A As Flag3D, ByVal B As Flag3D) As Boolean
        Return Not (A = B)
    End Operator

    Public Overrides Function ToString() As String
        Return X.ToString & " " & Y.ToString & " " & Z.ToString
    End Function

    ''' <summary>
    ''' Instance method whose current values are not read.
    ''' </summary>
    Public Function Parse(ByVal Value As String) As Flag3D
        Try
            Dim sVal() As String = Value.Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
            If sVal.Length = 3 Then
                Return New Flag3D(Boolean.Parse(sVal(0)), Boolean.Parse(sVal(1)), Boolean.Parse(sVal(2)))
            Else
                Throw New System.Exception("Wrong Flag3D format")
            End If
        Catch ex As System.Exception
            Throw New System.Exception("Flag3D type mismatch", ex)
        End Try
    End Function

End Structure
