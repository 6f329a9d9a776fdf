' ChannelAttributes_MC keeps a per-depth table of sample counts. Get_BounceQuality rebuilds the
' table from MaxDepth, MinSamples, MaxSamples and BounceQuality whenever any of them changes, so
' GetSamplesNumber always reads a table for the current settings. ChannelAttributes_MC2 holds a
' single sample count and an enable flag, with no clamping and no table, and hides MaxDepth from
' the property grid.
Imports System.ComponentModel

Namespace Engine.Render
  ''' <summary>
  ''' Montecarlo Channel Attributes
  ''' </summary>
  <TypeConverter(GetType(ChannelAttributesConverter)), _
  Editor(GetType(System.Drawing.Design.UITypeEditor), GetType(System.Drawing.Design.UITypeEditor))> _
  Public Class ChannelAttributes_MC
    Inherits ChannelAttributes

    ''' <summary>
    ''' This is the per-depth sample table, indexed by depth. It starts empty and is filled only
    ''' through Refresh_Samples, which passes it to Get_BounceQuality as the last argument.
    ''' </summary>
    Private m_Samples() As Integer = {}
    Private m_MinSamples As Integer
    Private m_MaxSamples As Integer
    Private m_BounceQuality As Single = 0.25F

    ''' <summary>
    ''' The defaults are set before Refresh_Samples runs, so the table exists from construction on.
    ''' </summary>
    Public Sub New()
      m_MinSamples = 1
      m_MaxSamples = 9
      Refresh_Samples()
    End Sub
    Public Sub New(ByVal v_MaxDepth As Integer)
      ' MyBase.MaxDepth calls the base setter, not this class's override. That skips a refresh
      ' while MinSamples and MaxSamples are still 0, and the single refresh at the end sees all
      ' the values.
      MyBase.MaxDepth = v_MaxDepth
      m_MinSamples = 1
      m_MaxSamples = 9
      Refresh_Samples()
    End Sub

    Public Overrides Property MaxDepth() As Integer
      Get
        Return MyBase.MaxDepth
      End Get
      Set(ByVal Value As Integer)
        MyBase.MaxDepth = Value
        Refresh_Samples()
      End Set
    End Property
    Public Overridable Property MinSamples() As Integer
      Get
        Return m_MinSamples
      End Get
      Set(ByVal Value As Integer)
        ' MinSamples is clamped to 0–1024 and may be 0, while MaxSamples is clamped to 1–1024. For
        ' example, setting 2000 stores 1024.
        m_MinSamples = Clamp(Value, 0, 1024)
        Refresh_Samples()
      End Set
    End Property
    Public Overridable Property MaxSamples() As Integer
      Get
        Return m_MaxSamples
      End Get
      Set(ByVal Value As Integer)
        m_MaxSamples = Clamp(Value, 1, 1024)
        Refresh_Samples()
      End Set
    End Property
    Public Overridable Property BounceQuality() As Single
      Get
        Return m_BounceQuality
      End Get
      Set(ByVal Value As Single)
        ' BounceQuality is kept within 0.0001–1, so a value of 0 is stored as 0.0001.
        m_BounceQuality = Clamp(Value, 0.0001F, 1.0F)
        Refresh_Samples()
      End Set
    End Property

    Public Overridable Function GetSamplesNumber(ByVal Depth As Integer) As Integer
      ' A depth from 0 to MaxDepth reads the table, and any deeper depth returns 0. Callers must
      ' pass a depth that is not negative.
      If Depth <= MyBase.MaxDepth Then Return m_Samples(Depth) Else Return 0
    End Function
    Private Sub Refresh_Samples()
      Get_BounceQuality(MyBase.MaxDepth, m_MinSamples, m_MaxSamples, m_BounceQuality, m_Samples)
    End Sub

  End Class

  ''' <summary>
  ''' Montecarlo Channel Attributes ( versione 2 )
  ''' </summary>
  <TypeConverter(GetType(ChannelAttributesConverter)), _
  Editor(GetType(System.Drawing.Design.UITypeEditor), GetType(System.Drawing.Design.UITypeEditor))> _
  Public Class ChannelAttributes_MC2
    Inherits ChannelAttributes

    ''' <summary>
    ''' This class starts with 9 samples, disabled. Its setters store values as given, with no
    ''' clamping or recalculation.
    ''' </summary>
    Private m_Samples As Integer = 9
    Private m_bEnable As Boolean = False

    <Browsable(False)> _
    Public Overrides Property MaxDepth() As Integer
      Get
        Return MyBase.MaxDepth
      End Get
      Set(ByVal Value As Integer)
        MyBase.MaxDepth = Value
      End Set
    End Property
    Public Property Samples() As Integer
      Get
        Return m_Samples
      End Get
      Set(ByVal Value As Integer)
        m_Samples = Value
      End Set
    End Property
    Public Property Enable() As Boolean
      Get
        Return m_bEnable
      End Get
      Set(ByVal Value As Boolean)
        m_bEnable = Value
      End Set
    End Property

  End Class
End Namespace
