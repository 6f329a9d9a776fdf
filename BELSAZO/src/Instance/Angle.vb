' Folds each component of an angle triple into the range from -180 up to but not including 180
' before passing it to the base Point3D connection. Also declares an attribute that tags a method
' with a name and an optional request text.
Imports BELSAZO.Node
Imports BELSAZO.Node.Connection
Imports BELSAZO.Instance

Namespace Instance
    Public Class Angle : Inherits Connection.Point3D
#Region "Constructors"
        Public Sub New(ByVal v_Filter As BaseNode)
            MyBase.New(v_Filter)
        End Sub
#End Region

#Region "SetValue"
        ''' <summary>
        ''' Mod keeps the sign of the dividend, so each component first lands strictly between -360
        ''' and 360, and the branches below fold it into [-180, 180). For example 370 becomes 10,
        ''' 540 becomes 180 and then -180, and -190 becomes 170.
        ''' </summary>
        Public Overrides Sub SetValue(myValue As BELSAZO.Point3D)
            myValue.X = myValue.X Mod 360
            myValue.Y = myValue.Y Mod 360
            myValue.Z = myValue.Z Mod 360

            If myValue.X >= 180 And myValue.X <= 360 Then
                myValue.X = myValue.X - 360
            ElseIf myValue.X < -180 And myValue.X >= -360 Then
                myValue.X = myValue.X + 360
            End If

            If myValue.Y >= 180 And myValue.Y <= 360 Then
                myValue.Y = myValue.Y - 360
            ElseIf myValue.Y < -180 And myValue.Y >= -360 Then
                myValue.Y = myValue.Y + 360
            End If

            If myValue.Z >= 180 And myValue.Z <= 360 Then
                myValue.Z = myValue.Z - 360
            ElseIf myValue.Z < -180 And myValue.Z >= -360 Then
                myValue.Z = myValue.Z + 360
            End If

            MyBase.SetValue(myValue)
        End Sub
#End Region
    End Class

    ''' <summary>
    ''' Can be applied only to methods; Request is the empty string when no request text is given.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Method)> _
    Public Class CanExecAction : Inherits Attribute
        Private _Name As String
        Private _Request As String
        Public Sub New(ByVal methodName As String, Optional ByVal requestText As String = "")
            _Name = methodName
            _Request = requestText
        End Sub
        Public ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property
        Public ReadOnly Property Request() As String
            Get
                Return _Request
            End Get
        End Property
    End Class
End Namespace
