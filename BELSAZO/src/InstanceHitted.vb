''' <summary>
''' One instance under the mouse, as BaseCamera.HitTest returns it. Distance is the camera-space Z
''' of the hit, which is negative in front of the camera, so a larger value is nearer.
''' </summary>
Public Class InstanceHitted
    Public Distance As Single
    Public ZOrder As Byte
    Public Instance As BELSAZO.Instance.BaseInstance

    Public Sub New(ByVal v_Distance As Single, ByVal v_ZOrder As Byte, ByVal v_Instance As BELSAZO.Instance.BaseInstance)
        Distance = v_Distance
        ZOrder = v_ZOrder
        Instance = v_Instance
    End Sub

    ''' <summary>
    ''' Nearest first.
    ''' </summary>
    Public Class InstanceHittedCompar_Distance
        Implements IComparer(Of InstanceHitted)

        Public Function Compare(ByVal x As InstanceHitted, ByVal y As InstanceHitted) As Integer Implements IComparer(Of InstanceHitted).Compare
            Return y.Distance.CompareTo(x.Distance)
        End Function
    End Class

    ''' <summary>
    ''' Highest ZOrder first (editors before objects), nearest first within one ZOrder, since
    ''' List.Sort does not keep the order of an earlier sort.
    ''' </summary>
    Public Class InstanceHittedCompar_ZOrder
        Implements IComparer(Of InstanceHitted)

        Public Function Compare(ByVal x As InstanceHitted, ByVal y As InstanceHitted) As Integer Implements IComparer(Of InstanceHitted).Compare
            If x.ZOrder <> y.ZOrder Then Return y.ZOrder.CompareTo(x.ZOrder)
            Return y.Distance.CompareTo(x.Distance)
        End Function
    End Class
End Class
