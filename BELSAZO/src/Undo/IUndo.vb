Namespace Undo
''' <summary>
''' PushActionStart queues a new undo operation and returns an Integer.
''' </summary>
Public Interface IUndo(Of UndoAction)

    ''' <summary>
    ''' Mette in coda una nuova operazione di undo
    ''' </summary>
    Function PushActionStart(v_UndoAction As UndoAction) As Integer
End Interface
End Namespace
