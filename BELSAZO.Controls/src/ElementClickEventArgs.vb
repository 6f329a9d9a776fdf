''' <summary>
''' Bundles a clicked object, its selection category of the caller-chosen type SelectionEnum, and
''' the original event arguments, all fixed in the constructor and exposed read-only.
''' </summary>
Public Class ElementClickEventArgs(Of SelectionEnum)
    Inherits EventArgs

    Private m_EventArgs As EventArgs
    Private m_SelectionType As SelectionEnum
    Private m_SelectionObject As Object

    Public Sub New(ByVal v_SelectionObject As Object, ByVal v_SelectionType As SelectionEnum, ByVal e As EventArgs)
        m_SelectionObject = v_SelectionObject
        m_SelectionType = v_SelectionType
        ' No argument is checked, so Nothing passed for any parameter comes back unchanged from
        ' its property.
        m_EventArgs = e
    End Sub

    Public ReadOnly Property EventArgs As EventArgs
        Get
            Return m_EventArgs
        End Get
    End Property

    Public ReadOnly Property SelectionType As SelectionEnum
        Get
            Return m_SelectionType
        End Get
    End Property

    Public ReadOnly Property SelectionObject As Object
        Get
            Return m_SelectionObject
        End Get
    End Property
End Class
