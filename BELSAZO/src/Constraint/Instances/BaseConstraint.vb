' Base for constraints that hold a keyed, ordered set of instances and let a subclass vet or
' prepare each instance before it is stored.
Namespace Constraint.Instances
    Public MustInherit Class BaseConstraint
        Inherits Element.BaseElements

        Protected MustOverride Sub BeforeAddInstance(ByRef objInstance As BELSAZO.Instance.BaseInstance, ByRef Cancel As Boolean)

        Public Overloads Function Add(ByRef objInstance As BELSAZO.Instance.BaseInstance) As BELSAZO.Instance.BaseInstance
            Dim canc As Boolean = False
            ' If the hook sets Cancel, Add returns Nothing without storing; otherwise the instance
            ' is stored under its own Key.
            BeforeAddInstance(objInstance, canc)
            If canc Then
                Return Nothing
            Else
                Return CType(MyBase.Add(objInstance, objInstance.Key), BELSAZO.Instance.BaseInstance)
            End If
        End Function


    End Class

End Namespace
