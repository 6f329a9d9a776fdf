Option Compare Text

Namespace Constraint.Instances

    ''' <summary>
    ''' Scene-level list of constraints. Each constraint added here gets the owning scene as its
    ''' Parent.
    ''' </summary>
    Public NotInheritable Class Constraints
        Inherits Element.BaseElements

#Region " costruttore "

        ''' <summary>
        ''' elenco delle costrizioni
        ''' </summary>
        ''' <param name="v_ParentScene"> scena contenitore</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal v_ParentScene As Scene)
            m_Parent = v_ParentScene
        End Sub

#End Region

#Region " Distruttore "

        ''' <summary>
        ''' Dispose del messaggio
        ''' </summary>
        ''' <param name="disposing"></param>
        ''' <remarks></remarks>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Verifica che non sia già stato eliminato
            If Not m_Disposed Then
                ' Child constraints are disposed before the collection reference is dropped. The
                ' scene link is cleared even when disposing is False.
                If disposing AndAlso (m_colElement IsNot Nothing) Then
                    ' Dealloca tutte le risorse
                    For Each el As BaseConstraint In m_colElement
                        ' Mi sgancio da me stesso (preventivo)
                        el.Dispose()
                    Next
                    m_colElement = Nothing
                End If
                m_Parent = Nothing
            End If
            MyBase.Dispose(disposing)
            ' Set only after the base Dispose, so any later call skips the child loop and the
            ' parent reset.
            m_Disposed = True
        End Sub

#End Region

#Region " Item "

        ''' <summary>
        ''' restituisce la funzione tramite la chiave
        ''' </summary>
        ''' <param name="strKey">chiave</param>
        ''' <value></value>
        ''' <returns>costrizioni</returns>
        ''' <remarks></remarks>
        Default Public Overloads ReadOnly Property Item(ByVal strKey As String) As BaseConstraint
            Get
                ' A missing key returns Nothing instead of throwing.
                If m_colElement.Contains(strKey) Then
                    Return CType(m_colElement(strKey), BaseConstraint)
                End If
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' restituisce il singolo item della collection
        ''' </summary>
        ''' <param name="iIndex">indice dell'item</param>
        ''' <value></value>
        ''' <returns>costrizioni</returns>
        ''' <remarks></remarks>
        Default Public Overloads ReadOnly Property Item(ByVal iIndex As Integer) As BaseConstraint
            Get
                If iIndex >= 1 And iIndex <= m_colElement.Count Then
                    Return CType(m_colElement.Item(iIndex), BaseConstraint)
                End If
                Return Nothing
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Aggiunta di una costrizione all'elenco 
        ''' </summary>
        ''' <param name="objConstraint">Elemento da inserire</param>
        ''' <param name="sKey">chiave dell'elemento</param>
        ''' <returns>l'elemento stesso</returns>
        ''' <remarks></remarks>
        Public Overloads Function Add(ByRef objConstraint As BaseConstraint, Optional ByRef sKey As String = "") As BaseConstraint
            Try
                ' Every constraint added without a key gets this same fixed key.
                If sKey = "" Then
                    sKey = "InstancesConstraint"
                End If
                ' Parent is assigned before the base Add runs.
                objConstraint.Parent = m_Parent
                Return CType(MyBase.Add(objConstraint, sKey), BaseConstraint)
            Catch ex As System.Exception
                ' Any failure, including one from the base Add, is rethrown wrapped in the
                ' engine's own Exception type.
                Throw New Exception.Exception(ex)
            End Try
        End Function

    End Class

End Namespace
