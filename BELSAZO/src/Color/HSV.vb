' Converts colours between RGB (ColorF) and hue-saturation-value form, with hue in degrees from 0
' up to 360 and saturation and value on the scale of the RGB channels. BuildByColorF builds a new
' HSV from a ColorF, and ToColorF maps the structure's own fields back. A grey input gets hue -1,
' which ToColorF never reads because zero saturation takes its grey branch.
Namespace Color
    Public Structure HSV
        Public Hue As Single
        Public Saturation As Single
        Public Value As Single

        Public Sub New(ByVal v_Hue As Single, ByVal v_Saturation As Single, ByVal v_Value As Single)
            Me.Hue = v_Hue
            Me.Saturation = v_Saturation
            Me.Value = v_Value
        End Sub

        ''' <summary>
        ''' Indexed write-only property that sets all three fields in one assignment: Values(h, s) =
        ''' v.
        ''' </summary>
        Public WriteOnly Property Values(ByVal v_Hue As Single, ByVal v_Saturation As Single) As Single
            Set(ByVal v_Value As Single)
                Me.Hue = v_Hue
                Me.Saturation = v_Saturation
                Me.Value = v_Value
            End Set
        End Property

        ''' <summary>
        ''' Old M2_SetByRGB
        ''' </summary>
        ''' <param name="v_Color"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function BuildByColorF(ByRef v_Color As ColorF) As HSV
            ' Works only on its argument and the new HSV; the instance it is called on is not
            ' changed.
            Dim hs As New HSV
            Dim max As Single = modCommons.MAX3(v_Color.R, v_Color.G, v_Color.B)
            Dim min As Single = modCommons.MIN3(v_Color.R, v_Color.G, v_Color.B)

            hs.Value = max

            If max <> 0 Then
                hs.Saturation = (max - min) / max
            Else
                hs.Saturation = 0
            End If

            If hs.Saturation = 0 Then
                hs.Hue = -1
            Else
                Dim dcm As Single = max - min
                If v_Color.R = max Then
                    ' Hue starts as an offset within a sector: R=1, G=0.5, B=0 gives S=1 and
                    ' (0.5-0)/1 = 0.5, which times 60 is 30 degrees.
                    hs.Hue = (v_Color.G - v_Color.B) / dcm
                ElseIf v_Color.G = max Then
                    hs.Hue = 2 + (v_Color.B - v_Color.R) / dcm
                ElseIf v_Color.B = max Then
                    hs.Hue = 4 + (v_Color.R - v_Color.G) / dcm
                End If
                hs.Hue *= 60
                ' R=1, G=0, B=0.5 gives -0.5*60 = -30, which wraps to 330.
                If hs.Hue < 0 Then
                    hs.Hue += 360
                End If
            End If
            Return hs
        End Function

        ''' <summary>
        ''' old M1_FromM2
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ToColorF() As ColorF

            Dim i As Single
            Dim f As Single
            Dim p, q, t As Single
            Dim r, g, b As Single


            If Me.Saturation = 0 Then
                r = Me.Value
                g = Me.Value
                b = Me.Value
            Else
                Dim h As Single = Me.Hue
                ' 360 is the same hue as 0, and mapping it keeps the sector in 0..5.
                If h = 360 Then
                    h = 0
                End If
                h /= 60
                i = CSng(Math.Floor(h))
                f = h - i
                p = Me.Value * (1 - Me.Saturation)
                q = Me.Value * (1 - Me.Saturation * f)
                t = Me.Value * (1 - Me.Saturation * (1 - f))

                ' Sector i picks which of V, p, q and t goes to each channel: hue 30 with S=V=1
                ' gives i=0, f=0.5, p=0, t=0.5, so (1, 0.5, 0).
                Select Case i
                    Case Is = 0 : r = Me.Value : g = t : b = p
                    Case Is = 1 : r = q : g = Me.Value : b = p
                    Case Is = 2 : r = p : g = Me.Value : b = t
                    Case Is = 3 : r = p : g = q : b = Me.Value
                    Case Is = 4 : r = t : g = p : b = Me.Value
                    Case Is = 5 : r = Me.Value : g = p : b = q
                End Select
            End If

            Return New ColorF(r, g, b)
        End Function

    End Structure
End Namespace
