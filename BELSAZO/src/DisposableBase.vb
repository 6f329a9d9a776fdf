Imports System.ComponentModel

Public MustInherit Class DisposableBase
    Implements IDisposable

    ''' <summary>
    ''' Flag variable to block CallBefore .
    ''' </summary>
    ''' <remarks></remarks>
    Private m_Disposing As Boolean = False
    ''' <summary>
    ''' A handler that sets bCancel to True vetoes Dispose. Neither Dispose(True) nor
    ''' GC.SuppressFinalize runs, and the object stays as it was.
    ''' </summary>
    Public Delegate Sub BeforeDisposeEventHandler(ByVal source As DisposableBase, ByRef bCancel As Boolean)
    Public Event BeforeDispose As BeforeDisposeEventHandler
    ''' <summary>
    ''' Returns True if we are disposing the object
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    <Browsable(False)>
    Public ReadOnly Property Disposing() As Boolean
        Get
            Return m_Disposing
        End Get
    End Property
    Protected m_Disposed As Boolean = False

    Public Sub Dispose() Implements System.IDisposable.Dispose
        'Do Dispose Management here, if requested, 
        Dim l_bCancel As Boolean = False
        RaiseEvent BeforeDispose(Me, l_bCancel)
        If Not l_bCancel Then
            'Manage Dispose process
            Dispose(True)
            GC.SuppressFinalize(Me)
        End If
    End Sub

    ''' <summary>
    ''' Overrides release resources only while m_Disposed is False, then call this base. Once
    ''' any dispose starts, even a repeated one, m_Disposing stays True for good.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        'Set to True BEFORE calling the base Dispose member since we are in  the midle of managing dispose process
        ' This to avoid recursive call by an Nspace.Dispose() inside item base Dispose management
        m_Disposing = True
        'Manage Free resources here
        If Not m_Disposed Then
            'dispose here (false from Finalize(), true 
            'from Dispose(). Check disposing to manage 
            'managed ressource here 
        End If
        m_Disposed = True

    End Sub


End Class
