' Base for images sampled by texture coordinates: it keeps the picture size, the file name and the
' Bifilter, Exposure and Gamma settings, and leaves pixel storage and access to derived classes
' through the MustOverride members. GetPixel maps a 0..1 coordinate onto pixel positions and
' either takes the nearest pixel or blends four neighbours, reading each through GetValue. Each
' settings change calls AttributesChanged and then raises onChanged, while FileName loads the
' picture before raising the event. The constructor runs modNow3D.Initialize and then the
' defaults, so AttributesChanged reaches the derived class before that class's own constructor
' body has run.
Option Compare Text
Option Explicit On 
Option Strict On 

Namespace Drawing
Public MustInherit Class ImageBase : Inherits DisposableBase

    Public Sub New()
        MyBase.New()
        modNow3D.Initialize()
        Initialize()
    End Sub

    ''' <summary>
    ''' Exposure and Gamma go through their properties. Their fields start at -1 and 0, so on first
    ''' use both setters see a change and set ExposurePrecalc to 2^0 = 1 and GammaPrecalc to 1/1 =
    ''' 1. m_bBifilter is set directly and raises no event.
    ''' </summary>
    Private Sub Initialize()
        Try
            m_bBifilter = True
            Exposure = 0
            Gamma = 1
            m_strFileName = ""
        Catch ex As System.Exception
            Throw New BELSAZO.Exception.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only the defaults are restored: the file name is blanked without calling LoadPicture, so
    ''' pixel data stays, and onChanged fires only for Exposure or Gamma values that were not
    ''' already 0 and 1.
    ''' </summary>
    Public Overridable Sub Clear()
        Try
            Initialize()
        Catch ex As System.Exception
            Throw New BELSAZO.Exception.Exception(ex)
        End Try
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not (m_Disposed) Then

        End If
        MyBase.Dispose(disposing)
        m_Disposed = True
    End Sub

    Protected m_bBifilter As Boolean

    Protected m_Exposure As Single = -1
    Protected m_Gamma As Single = 0
    Protected m_strFileName As String
    ''' <summary>
    ''' Kept in step by the Gamma and Exposure setters: the reciprocal of Gamma and two raised to
    ''' Exposure.
    ''' </summary>
    Public GammaPrecalc As Single
    Public ExposurePrecalc As Single

    Protected m_PicSize As System.Drawing.Size


    Public Overridable Property Bifilter() As Boolean
        Get
            Return m_bBifilter
        End Get
        Set(ByVal Value As Boolean)
            ' AttributesChanged and onChanged run only when the value actually changes.
            If m_bBifilter <> Value Then
                m_bBifilter = Value
                AttributesChanged()
                RaiseEvent onChanged()
            End If
        End Set
    End Property

    Public Property Exposure() As Single
        Get
            Return m_Exposure
        End Get
        Set(ByVal Value As Single)
            If m_Exposure <> Value Then
                m_Exposure = Value
                ' For example, Exposure 1 gives a factor of 2 and -1 gives 0.5.
                ExposurePrecalc = CSng(2.0 ^ m_Exposure)
                AttributesChanged()
                RaiseEvent onChanged()
            End If
        End Set
    End Property


    Public Property Gamma() As Single
        Get
            Return m_Gamma
        End Get
        Set(ByVal Value As Single)
            If m_Gamma <> Value Then
                m_Gamma = Value
                ' Gamma 2.2 gives about 0.4545; Gamma 0 gives positive infinity, because Single
                ' division does not throw.
                GammaPrecalc = 1 / m_Gamma
                AttributesChanged()
                RaiseEvent onChanged()
            End If
        End Set
    End Property

    Public Overridable Property FileName() As String
        Get
            Return m_strFileName
        End Get
        Set(ByVal Value As String)
            ' Under Option Compare Text a name differing only in case counts as unchanged and is
            ' not reloaded. If LoadPicture throws, the setter stops before onChanged is raised.
            If Value <> m_strFileName Then
                LoadPicture(Value)
                m_strFileName = Value
                RaiseEvent onChanged()
            End If
        End Set
    End Property

    Public Overridable ReadOnly Property Size() As System.Drawing.Size
        Get
            Return m_PicSize
        End Get
    End Property

    Public Delegate Sub onChangedEventHandler()
    Public Event onChanged As onChangedEventHandler

    Public MustOverride Sub LoadPicture(ByVal strFileName As String)
    Public MustOverride Sub SavePicture(ByVal strFileName As String)
    Public MustOverride Function GetValue(ByVal TX As Integer, ByVal TY As Integer) As Color.ColorF
    Public MustOverride Sub SetValue(ByVal TX As Integer, ByVal TY As Integer, ByVal v_Color As Color.ColorF)
    Public MustOverride Sub CreateBuffer(ByVal v_PicSize As System.Drawing.Size)
    Public MustOverride Sub ResetBuffer(ByVal v_PicSize As System.Drawing.Size, ByVal v_BackColor As Color.ColorF)

    Protected MustOverride Sub AttributesChanged()

    ''' <summary>
    ''' pUV components are expected in 0..1 and are scaled to 0..Width-1 and 0..Height-1, so u = 1
    ''' lands exactly on the last column.
    ''' </summary>
    Public Function GetPixel(ByRef pUV As PointF2D) As Color.ColorF
        Dim TX As Single = pUV.X * (m_PicSize.Width - 1)
        Dim TY As Single = pUV.Y * (m_PicSize.Height - 1)

        ' The nearest-pixel branch rounds without Clamp, so coordinates outside 0..1 reach
        ' GetValue as pixel indices outside the image.
        If m_bBifilter = True Then
            TX = Clamp(TX, 0, m_PicSize.Width - 1)
            TY = Clamp(TY, 0, m_PicSize.Height - 1)

            Dim coef1 As Single
            Dim coef2 As Single
            Dim coef3 As Single
            Dim coef4 As Single

            ' CInt rounds to nearest, with halves going to even, so the offset dx1 lies in
            ' -0.5..0.5 and its sign picks the neighbour on that side; with no offset, tx2 equals
            ' tx1. For example, TX = 2.7 gives tx1 = 3, dx1 = -0.3 and tx2 = 2, weighting column 3
            ' by 0.7 and column 2 by 0.3.
            Dim tx1 As Integer = CInt(TX)
            Dim tx2 As Integer
            Dim ty1 As Integer
            Dim ty2 As Integer

            Dim dx1 As Single = TX - tx1
            tx2 = tx1 + System.Math.Sign(dx1)
            dx1 = Math.Abs(dx1)
            Dim dx2 As Single = 1 - dx1

            ty1 = CInt(TY)
            Dim dy1 As Single = TY - ty1
            ty2 = ty1 + System.Math.Sign(dy1)
            dy1 = Math.Abs(dy1)
            Dim dy2 As Single = 1 - dy1

            ' The special cases yield the same weights as the general products, since dx1 = 0
            ' already zeroes coef2 and coef4. coef1 to coef4 belong to (tx1,ty1), (tx2,ty1),
            ' (tx1,ty2) and (tx2,ty2) and always sum to 1.
            If dx1 = 0 Or dy1 = 0 Then
                If dx1 = 0 And dy1 <> 0 Then
                    coef4 = 0
                    coef3 = dy1
                    coef2 = 0
                    coef1 = dy2
                ElseIf dx1 <> 0 And dy1 = 0 Then
                    coef4 = 0
                    coef3 = 0
                    coef2 = dx1
                    coef1 = dx2
                Else
                    coef4 = 0
                    coef3 = 0
                    coef2 = 0
                    coef1 = 1
                End If
            Else
                coef4 = dx1 * dy1
                coef3 = dx2 * dy1
                coef2 = dx1 * dy2
                coef1 = dx2 * dy2
            End If

            Return (coef1 * GetValue(tx1, ty1)) + (coef2 * GetValue(tx2, ty1)) + (coef3 * GetValue(tx1, ty2)) + (coef4 * GetValue(tx2, ty2))
        Else
            'get the nearest pixel
            Return GetValue(CInt(TX), CInt(TY))
        End If
    End Function


    ''' <summary>
    ''' Repeats the bilinear branch of GetPixel on pixel coordinates; GetPixel does not call it, so
    ''' an override such as Bitmap's affects only code that calls this function.
    ''' </summary>
    Protected Overridable Function GetBifilterValue(ByVal TX As Single, ByVal TY As Single) As Color.ColorF
        TX = Clamp(TX, 0, m_PicSize.Width - 1)
        TY = Clamp(TY, 0, m_PicSize.Height - 1)

        Dim coef1 As Single
        Dim coef2 As Single
        Dim coef3 As Single
        Dim coef4 As Single

        Dim tx1 As Integer = CInt(TX)
        Dim tx2 As Integer
        Dim ty1 As Integer
        Dim ty2 As Integer

        Dim dx1 As Single = TX - tx1
        tx2 = tx1 + System.Math.Sign(dx1)
        dx1 = Math.Abs(dx1)
        Dim dx2 As Single = 1 - dx1

        ty1 = CInt(TY)
        Dim dy1 As Single = TY - ty1
        ty2 = ty1 + System.Math.Sign(dy1)
        dy1 = Math.Abs(dy1)
        Dim dy2 As Single = 1 - dy1

        If dx1 = 0 Or dy1 = 0 Then
            If dx1 = 0 And dy1 <> 0 Then
                coef4 = 0
                coef3 = dy1
                coef2 = 0
                coef1 = dy2
            ElseIf dx1 <> 0 And dy1 = 0 Then
                coef4 = 0
                coef3 = 0
                coef2 = dx1
                coef1 = dx2
            Else
                coef4 = 0
                coef3 = 0
                coef2 = 0
                coef1 = 1
            End If
        Else
            coef4 = dx1 * dy1
            coef3 = dx2 * dy1
            coef2 = dx1 * dy2
            coef1 = dx2 * dy2
        End If

        Return (coef1 * GetValue(tx1, ty1)) + (coef2 * GetValue(tx2, ty1)) + (coef3 * GetValue(tx1, ty2)) + (coef4 * GetValue(tx2, ty2))
    End Function

End Class
End Namespace
