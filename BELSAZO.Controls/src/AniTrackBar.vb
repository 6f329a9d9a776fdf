Imports BELSAZO.Animation

''' <summary>
''' The animation timeline: one step per frame of g_AniManager at FramesPerSecond, one tick per
''' second, up to ten seconds past the last key. Moving it animates the scene to that frame.
''' </summary>
Public Class AniTrackBar
    Inherits System.Windows.Forms.TrackBar

    Private WithEvents m_AniManager As AniManager = AniModule.g_AniManager
    Private m_FramesPerSecond As Integer = 25

    Public Sub New()
        ReBuild()
    End Sub

    Public Property FramesPerSecond() As Integer
        Get
            Return m_FramesPerSecond
        End Get
        Set(ByVal Value As Integer)
            m_FramesPerSecond = Value
            ReBuild()
        End Set
    End Property

    Public Sub ReBuild()
        Me.TickFrequency = m_FramesPerSecond
        Me.Maximum = m_AniManager.TotalFrames(m_FramesPerSecond) + 10 * m_FramesPerSecond
        Me.Value = Math.Min(CInt(m_AniManager.Frame * m_FramesPerSecond), Me.Maximum)
    End Sub

    Private Sub AniTrackBar_Scroll(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Scroll
        m_AniManager.Animate(CSng(Me.Value / m_FramesPerSecond))
    End Sub

    Private Sub m_AniManager_onChangeFrames() Handles m_AniManager.onChangeFrames
        ReBuild()
    End Sub

    Private Sub m_AniManager_onAnimate(ByVal Frame As Single) Handles m_AniManager.onAnimate
        Me.Value = Math.Min(CInt(Frame * m_FramesPerSecond), Me.Maximum)
    End Sub

End Class
