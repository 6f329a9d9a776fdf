Option Compare Text

Namespace Constraint.Instance
    ''' <summary>
    ''' Elenco delle costrizioni di istanza
    ''' </summary>
    ''' <remarks></remarks>
    Public NotInheritable Class Constraints
        Inherits Element.BaseElements

        ''' <summary>
        ''' Instance that owns this list. Every constraint added here is bound to it through
        ''' Instance, which runs that constraint's SetInstance.
        ''' </summary>
        Protected m_ParentInstance As BELSAZO.Instance.BaseInstance

#Region " costruttore "

        ''' <summary>
        ''' costruttore
        ''' </summary>
        ''' <param name="v_ParentInstance">Instance che ha il pannello di costruzione</param>
        ''' <remarks>costruttore</remarks>
        Public Sub New(ByVal v_ParentInstance As BELSAZO.Instance.BaseInstance)
            m_ParentInstance = v_ParentInstance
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
                ' Child constraints are disposed before the collection is dropped. This happens
                ' only when disposing is True.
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
                    Return CType(m_colElement.Item(strKey), BaseConstraint)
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

        ''' <summary>
        ''' restituisce il singolo elemento della collection in funzione dell'
        ''' HashCode Affient
        ''' </summary>
        ''' <value></value>
        ''' <returns>elemento della collection</returns>
        ''' <remarks></remarks>
        Default Public Overloads ReadOnly Property Item(ByVal HashCode As Element.HashCodeType) As Element.BaseElement
            Get
                ' Returns a BaseElement, not a BaseConstraint, so callers must cast the result.
                Return MyBase.Item(HashCode)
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
                    sKey = "InstanceConstraint"
                End If
                ' Binding happens before the base Add. A Blocker's handlers are attached to the
                ' owner's links at this point, even if the Add that follows fails.
                objConstraint.Instance = m_ParentInstance
                Return CType(MyBase.Add(objConstraint, sKey), BaseConstraint)
            Catch ex As System.Exception
                ' Any failure is rethrown wrapped in the engine's own Exception type.
                Throw New Exception.Exception(ex)
            End Try
        End Function

    End Class
End Namespace
