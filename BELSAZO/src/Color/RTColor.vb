Imports BELSAZO.Element.Enumerator.Value
Imports BELSAZO.Element.Enumerator

Namespace Color
''' <summary>
''' This structure holds always the information of the rendering algorithm and is transferred from one node to the next
''' </summary>
''' <remarks></remarks>
    Public Structure RTColor

#Region " Types "

#Region "ChannelType"

        ''' <summary>
        ''' Chooses the channel the single-colour constructor fills. That constructor also picks the
        ''' matching ray type, and the ray type decides what Multiply scales later.
        ''' </summary>
        Public Enum ChannelType
            Opacity
            Diffuse
            Specular
            Emission
            Refraction
        End Enum

#End Region


#End Region

#Region " Attributes "

        ''' <summary>
        ''' Cached result of ToColorF. ColorF.Null means not yet computed. Every constructor and
        ''' Multiply set it back to Null, so the next ToColorF blends again.
        ''' </summary>
        Private Color As ColorF
        ''' <summary>
        ''' ToColorF treats an average opacity at or above this as fully opaque and skips the
        ''' opacity blend. 0.99999994 is the largest Single below 1, so an average that misses 1
        ''' only by rounding still counts as opaque.
        ''' </summary>
        Public Const OpacityThreashold As Single = 0.99999994
        ''' <summary>
        ''' All channels zero; RTType keeps its enum default.
        ''' </summary>
        Public Shared ReadOnly Zero As New RTColor(ColorF.Zero, ColorF.Zero, ColorF.Zero, ColorF.Zero, ColorF.Zero, 0, 0)
        ''' <summary>
        ''' Marks "no colour". isNull tests only the diffuse channel against ColorF.NegOne, so the
        ''' other values here do not affect that check.
        ''' </summary>
        Public Shared ReadOnly Null As New RTColor(ColorF.NegOne, ColorF.Zero, ColorF.Zero, ColorF.Zero, ColorF.Zero, 1, 0, Ray.RayType.Screen)
        Public Alpha As Single
        Public Depth As Single
        ''' <summary>
        ''' Summed by + but copied unscaled by *.
        ''' </summary>
        Public AA As Single
        Public OpacityChannel As ColorF
        Public DiffuseChannel As ColorF
        Public SpecularChannel As ColorF
        Public EmissionChannel As ColorF
        Public RefractionChannel As ColorF
        ''' <summary>
        ''' Direct channels are added on top in ToColorF. Only DirectRefraction goes through the
        ''' opacity blend, and it is dropped when the colour is opaque. + and * rebuild through a
        ''' constructor that sets all four to zero.
        ''' </summary>
        Public DirectDiffuseChannel As ColorF
        Public DirectSpecularChannel As ColorF
        Public DirectEmissionChannel As ColorF
        Public DirectRefractionChannel As ColorF
        ''' <summary>
        ''' Decides which channel Multiply scales. + takes it from the right-hand operand.
        ''' </summary>
        Public RTType As Ray.RayType
#End Region

#Region " Constructors "

        ''' <summary>
        ''' Constructor with Color only 
        ''' </summary>
        ''' <param name="v_Color"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal v_Color As ColorF)
            ' Only diffuse and opacity come from arguments. RTType, AA and the other main channels
            ' keep their default values.
            Color = ColorF.Null
            DiffuseChannel = v_Color
            OpacityChannel = ColorF.One
            Alpha = 0
            DirectDiffuseChannel = ColorF.Zero
            DirectSpecularChannel = ColorF.Zero
            DirectEmissionChannel = ColorF.Zero
            DirectRefractionChannel = ColorF.Zero
        End Sub

        ''' <summary>
        ''' Constructor with color and channel type
        ''' </summary>
        ''' <param name="v_Color"></param>
        ''' <param name="v_ColorType">Type of Color / Channel</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal v_Color As ColorF, ByVal v_ColorType As ChannelType)

            Color = ColorF.Null
            ' Each ray type set here is the one Multiply uses to find the same channel again:
            ' Diffuse for diffuse, Reflect for specular, Environment for emission, Refraction for
            ' refraction.
            Select Case v_ColorType

                Case ChannelType.Diffuse
                    DiffuseChannel = v_Color
                    OpacityChannel = ColorF.One
                    RTType = Ray.RayType.Diffuse
                Case ChannelType.Emission
                    EmissionChannel = v_Color
                    OpacityChannel = ColorF.One
                    RTType = Ray.RayType.Environment
                Case ChannelType.Opacity
                    OpacityChannel = v_Color
                    RTType = Ray.RayType.Refraction
                Case ChannelType.Refraction
                    RefractionChannel = v_Color
                    OpacityChannel = ColorF.One
                    RTType = Ray.RayType.Refraction
                Case ChannelType.Specular
                    SpecularChannel = v_Color
                    OpacityChannel = ColorF.One
                    RTType = Ray.RayType.Reflect
            End Select

            Alpha = 0
            DirectDiffuseChannel = ColorF.Zero
            DirectSpecularChannel = ColorF.Zero
            DirectEmissionChannel = ColorF.Zero
            DirectRefractionChannel = ColorF.Zero
        End Sub

        ''' <summary>
        ''' Constructor with all channels, see Description
        ''' </summary>
        ''' <param name="v_DiffuseChannel"></param>
        ''' <param name="v_SpecularChannel"></param>
        ''' <param name="v_EmissionChannel"></param>
        ''' <param name="v_RefractionChannel"></param>
        ''' <param name="v_OpacityChannel"></param>
        ''' <param name="v_Alpha"></param>
        ''' <param name="v_AA"></param>
        ''' <remarks></remarks>
        Public Sub New( _
                    ByVal v_DiffuseChannel As ColorF, _
                    ByVal v_SpecularChannel As ColorF, _
                    ByVal v_EmissionChannel As ColorF, _
                    ByVal v_RefractionChannel As ColorF, _
                    ByVal v_OpacityChannel As ColorF, _
                    ByVal v_Alpha As Single, _
                    ByVal v_AA As Single)
            ' RTType is not set here and keeps its default. Use the overload with v_RTType when
            ' Multiply must find a channel.
            Color = ColorF.Null
            DiffuseChannel = v_DiffuseChannel
            SpecularChannel = v_SpecularChannel
            EmissionChannel = v_EmissionChannel
            RefractionChannel = v_RefractionChannel
            OpacityChannel = v_OpacityChannel
            Alpha = v_Alpha
            AA = v_AA
            DirectDiffuseChannel = ColorF.Zero
            DirectSpecularChannel = ColorF.Zero
            DirectEmissionChannel = ColorF.Zero
            DirectRefractionChannel = ColorF.Zero
        End Sub

        ''' <summary>
        ''' Constructor with all channels and a color and the ray type. The ray type replaces the channeltype and the color will be written into the channel by the v_RTType, All other channels will be set to a default value. 
        ''' </summary>
        ''' <param name="v_Color"></param>
        ''' <param name="v_OpacityChannel"></param>
        ''' <param name="v_Alpha"></param>
        ''' <param name="v_AA"></param>
        ''' <param name="v_RTType">Ray Tyoe, for the Color channel information</param>
        ''' <remarks></remarks>
        Public Sub New( _
                    ByVal v_Color As ColorF, _
                    ByVal v_OpacityChannel As ColorF, _
                    ByVal v_Alpha As Single, _
                    ByVal v_AA As Single, _
                    ByVal v_RTType As Ray.RayType)
            Color = ColorF.Null
            ' Direct and Environment both land in emission. Any other type, including Screen,
            ' fills diffuse.
            Select Case v_RTType
                Case Ray.RayType.Reflect
                    SpecularChannel = v_Color
                Case Ray.RayType.Direct, Ray.RayType.Environment
                    EmissionChannel = v_Color
                Case Ray.RayType.Refraction
                    RefractionChannel = v_Color
                Case Else
                    DiffuseChannel = v_Color
            End Select
            ' v_OpacityChannel is ignored for Refraction. With zero opacity, ToColorF always takes
            ' the blend branch.
            If v_RTType = Ray.RayType.Refraction Then
                'Dont need to write color in opacity always clear it
                OpacityChannel = New ColorF(0)
            Else : OpacityChannel = v_OpacityChannel
            End If

            Alpha = v_Alpha
            AA = v_AA
            RTType = v_RTType
            DirectDiffuseChannel = ColorF.Zero
            DirectSpecularChannel = ColorF.Zero
            DirectEmissionChannel = ColorF.Zero
            DirectRefractionChannel = ColorF.Zero
        End Sub


        ''' <summary>
        ''' Constructor with all channels and a ray type. The ray type replaces the channeltype. 
        ''' </summary>
        ''' <param name="v_DiffuseChannel"></param>
        ''' <param name="v_SpecularChannel"></param>
        ''' <param name="v_EmissionChannel"></param>
        ''' <param name="v_RefractionChannel"></param>
        ''' <param name="v_OpacityChannel"></param>
        ''' <param name="v_Alpha"></param>
        ''' <param name="v_AA"></param>
        ''' <param name="v_RTType">Ray Tyoe, for the Color channel information</param>
        ''' <remarks></remarks>
        Public Sub New( _
            ByVal v_DiffuseChannel As ColorF, _
            ByVal v_SpecularChannel As ColorF, _
            ByVal v_EmissionChannel As ColorF, _
            ByVal v_RefractionChannel As ColorF, _
            ByVal v_OpacityChannel As ColorF, _
            ByVal v_Alpha As Single, _
            ByVal v_AA As Single, _
            ByVal v_RTType As Ray.RayType)
            Color = ColorF.Null
            DiffuseChannel = v_DiffuseChannel
            SpecularChannel = v_SpecularChannel
            EmissionChannel = v_EmissionChannel
            RefractionChannel = v_RefractionChannel
            OpacityChannel = v_OpacityChannel
            Alpha = v_Alpha
            AA = v_AA
            RTType = v_RTType
            DirectDiffuseChannel = ColorF.Zero
            DirectSpecularChannel = ColorF.Zero
            DirectEmissionChannel = ColorF.Zero
            DirectRefractionChannel = ColorF.Zero
        End Sub

        ''' <summary>
        ''' Constructor with all channels including the direct channels
        ''' </summary>
        ''' <param name="v_DiffuseChannel"></param>
        ''' <param name="v_SpecularChannel"></param>
        ''' <param name="v_EmissionChannel"></param>
        ''' <param name="v_RefractionChannel"></param>
        ''' <param name="v_OpacityChannel"></param>
        ''' <param name="v_DirectDiffuseChannel"></param>
        ''' <param name="v_DirectSpecularChannel"></param>
        ''' <param name="v_DirectEmissionChannel"></param>
        ''' <param name="v_DirectRefractionChannel"></param>
        ''' <param name="v_Alpha"></param>
        ''' <param name="v_AA"></param>
        ''' <remarks></remarks>
        Public Sub New( _
            ByVal v_DiffuseChannel As ColorF, _
            ByVal v_SpecularChannel As ColorF, _
            ByVal v_EmissionChannel As ColorF, _
            ByVal v_RefractionChannel As ColorF, _
            ByVal v_OpacityChannel As ColorF, _
            ByVal v_DirectDiffuseChannel As ColorF, _
            ByVal v_DirectSpecularChannel As ColorF, _
            ByVal v_DirectEmissionChannel As ColorF, _
            ByVal v_DirectRefractionChannel As ColorF, _
            ByVal v_Alpha As Single, _
            ByVal v_AA As Single)
            Color = ColorF.Null
            DiffuseChannel = v_DiffuseChannel
            SpecularChannel = v_SpecularChannel
            EmissionChannel = v_EmissionChannel
            RefractionChannel = v_RefractionChannel
            OpacityChannel = v_OpacityChannel
            Alpha = v_Alpha
            AA = v_AA
            DirectDiffuseChannel = v_DirectDiffuseChannel
            DirectSpecularChannel = v_DirectSpecularChannel
            DirectEmissionChannel = v_DirectEmissionChannel
            DirectRefractionChannel = v_DirectRefractionChannel
        End Sub
#End Region

#Region " Methods "

        ''' <summary>
        ''' overloading of simple addition of RTColors
        ''' </summary>
        ''' <param name="A"></param>
        ''' <param name="B"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Operator +(ByVal A As RTColor, ByVal B As RTColor) As RTColor
            ' The sum takes B's RTType, so A + B and B + A can differ in which channel Multiply
            ' later scales. Direct channels are not summed: the result has them at zero and its
            ' cache empty.
            Return New RTColor( _
                A.DiffuseChannel + B.DiffuseChannel, _
                A.SpecularChannel + B.SpecularChannel, _
                A.EmissionChannel + B.EmissionChannel, _
                A.RefractionChannel + B.RefractionChannel, _
                A.OpacityChannel + B.OpacityChannel, _
                A.Alpha + B.Alpha, _
                A.AA + B.AA, _
                B.RTType)
        End Operator

        ''' <summary>
        ''' logic of multiplying RTColors and float
        ''' </summary>
        ''' <param name="A"></param>
        ''' <param name="k"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Operator *(ByVal A As RTColor, ByVal k As Single) As RTColor
            ' Alpha is scaled with the channels, but AA is copied unchanged. Example: k = 0.5 on
            ' diffuse (0.8, 0.4, 0.2), Alpha 1, AA 4 gives (0.4, 0.2, 0.1), Alpha 0.5, AA 4.
            ' Direct channels come back zero.
            Return New RTColor(k * A.DiffuseChannel, k * A.SpecularChannel, k * A.EmissionChannel, k * A.RefractionChannel, k * A.OpacityChannel, k * A.Alpha, A.AA, A.RTType)
        End Operator

        ''' <summary>
        ''' Old Multiply M1_Multiply
        ''' </summary>
        ''' <param name="k"></param>
        ''' <remarks></remarks>
        Public Sub Multiply(ByVal k As Single)
            ' The cache is cleared first because the channel below changes in place.
            Color = ColorF.Null
            ' Only the channel matching RTType is scaled. For Direct, Screen or any other type
            ' nothing changes. Alpha, opacity and the direct channels are never touched here.
            Select Case RTType
                Case Ray.RayType.Diffuse
                    DiffuseChannel *= k
                Case Ray.RayType.Reflect
                    SpecularChannel *= k
                Case Ray.RayType.Refraction
                    RefractionChannel *= k
                Case Ray.RayType.Environment
                    EmissionChannel *= k
            End Select
        End Sub

        ''' <summary>
        ''' Returns the color of the RTColor structure by blending the different channels together using some exceptions. So only the diffuse goes through the opacity channel and refraction otherwise it shines through the opacity channel. 
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ToColorF() As ColorF
            ' Blends only while the cache is empty. Assigning the public channel fields directly
            ' does not empty it.
            If Color = ColorF.Null Then
                If OpacityChannel.Average < OpacityThreashold Then  'Some numbers are not 1 but very close to 1, for example .99999994
                    ' Only diffuse and refraction are weighted by opacity. Specular and emission
                    ' are added at full strength.
                    Color = ColorF.Blend(DiffuseChannel, RefractionChannel + DirectRefractionChannel, OpacityChannel) + SpecularChannel + EmissionChannel
                    Color += DirectDiffuseChannel + DirectSpecularChannel + DirectEmissionChannel
                Else
                    ' Opaque: refraction and direct refraction are left out entirely.
                    Color = DiffuseChannel + SpecularChannel + EmissionChannel
                    Color += DirectDiffuseChannel + DirectSpecularChannel + DirectEmissionChannel
                End If
            End If
            Return Color
        End Function

        ''' <summary>
        ''' Checks if the diffuse channel is negative
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function isNull() As Boolean
            ' Any RTColor whose diffuse equals ColorF.NegOne reads as null, whatever its other
            ' channels hold.
            Return Me.DiffuseChannel = ColorF.NegOne
        End Function

#End Region

    End Structure

End Namespace
