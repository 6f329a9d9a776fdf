' Dummy is a placeholder instance that opts out of selection, saving, every render mode and undo.
' Initialize sets those flags. The constructor applies them, and Clear applies them again after
' the base reset. Assigning a material registers the instance with that material.
Imports BELSAZO.Exception
Imports BELSAZO.Material

Namespace Instance
    ''' <summary>
    ''' Classe Dummy non deve, rendere, salvare selezionare viene usato come sempio
    ''' </summary>
    ''' <remarks></remarks>
    <ComponentModel.Browsable(False)>
    Friend Class Dummy
        Inherits BaseInstance
        Public Sub New()
            Initialize()
        End Sub
        Private Sub Initialize()
            Try
                m_CanSelect = False
                m_CanSave = False
                m_CanRender = False
                m_CanRenderScanline = False
                m_CanRenderWireframe = False

                m_EnableUndo = False
            Catch ex As System.Exception
                ' Any failure is rethrown wrapped in BELSAZO.Exception.Exception.
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

        Public Overrides Sub Clear()
            Try
                MyBase.Clear()
                ' Initialize runs after MyBase.Clear so the disabled flags are the final state,
                ' whatever the base reset assigns to them.
                Initialize()
            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

        Public Overrides Sub SetMaterialNoConnection(ByVal value As BaseMaterial)
            If m_Material IsNot Nothing AndAlso Not m_Material.Equals(value) Then
                m_Material = Nothing
            End If

            If value IsNot Nothing Then
                ' A non-Nothing material is stored and told about this instance through
                ' AddDummyInstance; with Nothing, the instance is left with no material.
                m_Material = value
                m_Material.AddDummyInstance(Me)
            Else
                m_Material = Nothing
            End If
        End Sub

    End Class
End Namespace
