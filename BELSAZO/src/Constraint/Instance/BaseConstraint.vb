' Base for constraints bound to a single instance: assigning Instance stores it and then calls
' SetInstance so a subclass can hook into it.
Namespace Constraint.Instance
    Public MustInherit Class BaseConstraint
        Inherits Element.BaseElement

        Protected m_Instance As BELSAZO.Instance.BaseInstance

        ''' <summary>
        ''' Runs after m_Instance has been set, so implementations can read it.
        ''' </summary>
        Protected MustOverride Sub SetInstance()

#Region " costruttori "

        ''' <summary>
        ''' costruttore nullo
        ''' </summary>
        ''' <remarks></remarks>
        Protected Sub New()
        End Sub

#End Region

        Public Property Instance() As BELSAZO.Instance.BaseInstance
            Get
                Return m_Instance
            End Get
            Set(ByVal value As BELSAZO.Instance.BaseInstance)
                m_Instance = value
                SetInstance()
            End Set
        End Property

    End Class
End Namespace
