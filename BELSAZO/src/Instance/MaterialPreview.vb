Namespace Instance
  ''' <summary>
  ''' Object with a Material for Material Preview
  ''' </summary>
  ''' <remarks>Developer class.</remarks>
  <ComponentModel.Browsable(False)> _
  Public Class MaterialPreview
    Inherits BaseObject

#Region "Constructors"
    ''' <summary>
    ''' Initializes a new instance of the <see cref="MaterialPreview" /> class.
    ''' </summary>
    Public Sub New()
      Initialize()
    End Sub
#End Region

#Region "Initialize"
    Private Sub Initialize()
      ' We don't want the Material be deleted
      m_EnableUndo = False
    End Sub
#End Region

#Region "Functions"
    ''' <summary>
    ''' Clears this instance.
    ''' </summary>
    Public Overrides Sub Clear()
      Try
        MyBase.Clear()
        ' Initialize runs again after the base reset, so undo is off again after Clear.
        Initialize()
      Catch e As System.Exception
        Throw New Exception.Exception(e)
      End Try
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Gets or sets the material.
    ''' </summary>
    ''' <value>The material.</value>
    Public Overrides Property Material() As Material.BaseMaterial
      Get
        Return m_Material
      End Get
      Set(ByVal v_Value As Material.BaseMaterial)
        ' Stores the field directly and does not go through the base Material setter.
        m_Material = v_Value
      End Set
    End Property

#End Region
  End Class
End Namespace
