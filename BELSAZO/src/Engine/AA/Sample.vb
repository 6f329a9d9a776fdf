' Carries one sample through rendering: its position, its color as traced and as adjusted, and its
' weights. Constructors given only a position set Elab to True and leave Color at zero;
' constructors given colors set Elab to False.
Imports BELSAZO.Color

Namespace Engine.AA

    Public Structure Sample
        Public Position As PointF2D
        Public OriginalColor As RTColor
        Public Color As RTColor
        Public Weight As Single
        Public Samples As Integer
        Public Elab As Boolean
        Public Weight2 As Single

        ''' <summary>
        ''' Null differs from Zero only in its position, (-1, -1).
        ''' </summary>
        Public Shared Zero As Sample = New Sample(PointF2D.Zero, RTColor.Zero, 0, RTColor.Zero)
        Public Shared Null As Sample = New Sample(New PointF2D(-1, -1), RTColor.Zero, 0, RTColor.Zero)

        ''' <summary>
        ''' Color and OriginalColor start out equal, and so do Weight and Weight2.
        ''' </summary>
        Public Sub New(ByVal v_Position As PointF2D, ByVal v_Color As RTColor, ByVal v_Weight As Single)
            Position = v_Position
            Me.Color = v_Color
            OriginalColor = v_Color
            Weight = v_Weight
            Weight2 = v_Weight
            Samples = 0
            Elab = True
        End Sub

        ''' <summary>
        ''' OriginalColor and Weight2 are not assigned here, so they keep their default values.
        ''' Weight starts at 1, which is what every per-pixel sample from PrecalcSamples carries.
        ''' </summary>
        Public Sub New(ByVal v_Position As PointF2D)
            Position = v_Position
            Me.Color = RTColor.Zero
            Weight = 1
            Samples = 0
            Elab = True
        End Sub

        Public Sub New(ByVal v_Position As PointF2D, ByVal v_Weight As Single)
            Position = v_Position
            Me.Color = RTColor.Zero
            Weight = v_Weight
            Samples = 0
            Elab = True
        End Sub

        Public Sub New(ByVal v_Position As PointF2D, ByVal v_OriginalColor As RTColor, ByVal v_Weight As Single, ByVal v_Color As RTColor)
            Position = v_Position
            OriginalColor = v_OriginalColor
            Weight = v_Weight
            Me.Color = v_Color
            Samples = 0
            Elab = False
        End Sub

        Public Sub New(ByVal v_Position As PointF2D, ByVal v_OriginalColor As RTColor, ByVal v_Weight As Single, ByVal v_Weight2 As Single, ByVal v_Color As RTColor)
            Position = v_Position
            OriginalColor = v_OriginalColor
            Weight = v_Weight
            Weight2 = v_Weight2
            Me.Color = v_Color
            Samples = 0
            Elab = False
        End Sub
    End Structure

End Namespace
