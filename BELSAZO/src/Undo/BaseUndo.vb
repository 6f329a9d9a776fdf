Namespace Undo
    ''' <summary>
    ''' Base for objects that record undo steps. Subclasses override PushUndo to capture state and
    ''' PopUndo to restore it.
    ''' </summary>
    Public MustInherit Class BaseUndo
        Inherits DisposableBase

        ''' <summary>
        ''' Only a placeholder value. The methods take [Enum], so each subclass passes its own
        ''' enumeration.
        ''' </summary>
        Public Enum UndoAction As Integer
            OverrideThis = 0
        End Enum

        Protected m_EnableUndo As Boolean

        Sub New()
            Initialize()
        End Sub

        Private Sub Initialize()
            ' Undo is on for every new instance until EnableUndo is cleared.
            m_EnableUndo = True 'Attivo Undo in tutti gli oggetti
        End Sub

        <ComponentModel.Browsable(False)> _
        Property EnableUndo() As Boolean
            Get
                Return m_EnableUndo
            End Get
            Set(ByVal Value As Boolean)
                m_EnableUndo = Value
            End Set
        End Property

        ''' <summary>
        ''' Ridefinibile: ripristina lo stato descritto dall'oggetto UndoValue tolto dallo stack.
        ''' </summary>
        Protected Overridable Sub PopUndo(ByRef r_UndoValue As UndoValue)

        End Sub

        ''' <summary>
        ''' Friend entry point so code elsewhere in the assembly can reach the protected PopUndo.
        ''' </summary>
        Friend Sub PopUndo_Friend(ByRef r_UndoValue As UndoValue)

            Call PopUndo(r_UndoValue)

        End Sub

        ''' <summary>
        ''' Quando esegue un'azione fai anche il push per il suo undo - Questo deve essere fatto
        ''' restituendo un oggetto che estende UndoValue che identifica univovamente l'azione da mettere nello stack.
        ''' </summary>
        Protected Overridable Function PushUndo(ByVal v_UndoAction As [Enum]) As UndoValue

            ' The base captures nothing, so a subclass that does not override this still pushes an
            ' UndoValue wrapping Nothing.
            Return Nothing

        End Function

        Friend Function GetUndoValue(ByVal v_UndoAction As [Enum]) As UndoValue

            ' Pairs the captured state with this object and the action.
            Return New UndoValue(PushUndo(v_UndoAction), Me, v_UndoAction)

        End Function

        ''' <summary>
        ''' Prima della modifica aggiungi sullo stack.
        ''' Deve essere fatto così:    If (i_HandleStart = ...PushStart()
        ''' sebbene già c'è l'if nel chiamante a far si che tu non vada a rompere tutto.
        ''' </summary>
        ''' <param name="v_UndoAction">Operazione che deve essere annullata dall'undo stesso</param>
        ''' <returns>Ritorna il puntatore allo stack Undo da ripristinare al momento del'End </returns>
        Public Function PushActionStart(ByVal v_UndoAction As [Enum]) As Integer

            ' -1 means nothing was pushed. Pass the handle to PushActionEnd unchanged.
            If m_EnableUndo = False Then
                Return -1
            End If

            If g_UndoManager Is Nothing Then
                Return -1
            End If

            ' Nothing is recorded while the manager is Stopping.
            If g_UndoManager.State = UndoManager.StateEnum.Stopping Then
                Return -1
            End If

            ' PushUndo runs here, so the subclass captures its state before the change is applied.
            ' Start must come before the modification.
            Return g_UndoManager.PushActionStart(GetUndoValue(v_UndoAction))

        End Function

        ''' <summary>
        ''' QUESTO DEVE ESSERE CHIAMATO PER RIDEFINIRE L'ALGORITMO IN MODO CORRETTO QUANDO SI AGISCE NELL'UNDO/REDO
        ''' ALTRIMENTI NON C'E MODO CHE SIA AUTOMATICO A FARE IN BUON SENSO ALCUNE OPERAZIONI
        ''' </summary>
        ''' <param name="v_UndoAction">Azione da annullare</param>
        ''' <param name="v_Key">Key dell'oggetto coinvolto nell'azione</param>
        Protected Overridable Function PushUndo(ByVal v_UndoAction As [Enum], ByVal v_Key As String) As UndoValue

            Return Nothing

        End Function

        Friend Function GetUndoValue(ByVal v_UndoAction As [Enum], ByVal v_Key As String) As UndoValue

            Return New UndoValue(Me.PushUndo(v_UndoAction, v_Key), Me, v_UndoAction)

        End Function

        ''' <summary>
        ''' Prima della modifica aggiungi sullo stack. Deve essere fatto così:    If (i_HandleStart = ...PushStart()
        ''' sebbene già c'è l'if nel chiamante a far si che tu non vada a rompere tutto. (vedi commento nell'overload senza Key)
        ''' Passa anche la key dell'oggetto che subirà l'azione
        ''' </summary>
        ''' <param name="v_UndoAction">Azione da annullare</param>
        ''' <param name="v_Key">Key dell'oggetto coinvolto nell'azione</param>
        ''' <returns> Ritorna il puntatore allo stack Undo da ripristinare al momento del'End </returns>
        Public Overridable Function PushActionStart(ByVal v_UndoAction As [Enum], ByVal v_Key As String) As Integer

            ' Same guards as the unkeyed overload. Only this keyed version can be overridden.
            If m_EnableUndo = False Then
                Return -1
            End If

            If g_UndoManager Is Nothing Then
                Return -1
            End If

            If g_UndoManager.State = UndoManager.StateEnum.Stopping Then
                Return -1
            End If

            Return g_UndoManager.PushActionStart(GetUndoValue(v_UndoAction, v_Key))

        End Function

        ''' <summary>
        ''' Quello appeso allo stack numerico prima della modifica a questo oggetto. Vedi commento in PushStart
        ''' </summary>
        ''' <param name="v_PushStartHandle">il valore ritornato dalla PushStart del relativo inizio</param>
        Public Sub PushActionEnd(ByVal v_PushStartHandle As Integer)

            ' These guards match PushActionStart's. Keep EnableUndo and the manager state stable
            ' between a Start and its End, or the End is skipped or receives -1.
            If m_EnableUndo = False Then Exit Sub

            If g_UndoManager Is Nothing Then Exit Sub

            If g_UndoManager.State = UndoManager.StateEnum.Stopping Then Exit Sub

            g_UndoManager.PushActionEnd(v_PushStartHandle)

        End Sub
    End Class
End Namespace
