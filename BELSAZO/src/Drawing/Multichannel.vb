' Stores a rendered image as separate HDR layers (diffuse, specular, emission, transmission,
' opacity, alpha, anti-aliasing and four direct-light layers) plus a composed display layer, and
' keeps the display layer in step with them. Samples arrive either directly through the SetValue
' overloads or by accumulation through AddValue into per-pixel sum arrays. RefreshAllValues or
' RefreshValue later scale those sums and write them into the layers. Every write path ends by
' recomposing the affected display pixel through GetColorChannel, whose result depends on
' MainChannel and on the per-layer enable flags; changing either redraws the whole display layer
' through RecalcBuffer. CreateBuffer or ResetBuffer must run before any pixel access, and only the
' ResetBuffer overload taking a byte array gives ToBitmapBuffer a target.
Imports System.Drawing

Namespace Drawing

    ''' <summary>
    ''' ExpandableObjectConverter lets a property grid show this object as an expandable node with
    ''' its browsable properties as children. The members marked Browsable(False) below stay out of
    ''' that view.
    ''' </summary>
    <System.ComponentModel.Editor(GetType(System.Drawing.Design.UITypeEditor), _
                                  GetType(System.Drawing.Design.UITypeEditor)), _
     System.ComponentModel.TypeConverterAttribute(GetType(System.ComponentModel.ExpandableObjectConverter))> _
      Public Class Multichannel
        Inherits ImageBase

#Region "Private"
        ''' <summary>
        ''' Chooses what the display layer (m_BufferChannel) shows. Color composes the enabled
        ''' layers, while the other three copy one layer unchanged. Color has value 0, which the
        ''' exposure and gamma checks compare against directly.
        ''' </summary>
        Public Enum MainChannels
            Color
            Opacity
            Alpha
            AntiAliasing
        End Enum

        ''' <summary>
        ''' Chooses which layer the single-channel GetValue and SetValue act on. Buffer is 0, so a
        ''' new instance reads the display layer until another channel is selected.
        ''' </summary>
        Public Enum RTChannels
            Buffer = 0
            Diffuse = 1
            Specular = 2
            Emission = 3
            Transmission = 4
            Opacity = 5
            Alpha = 6
            AntiAliasing = 7
        End Enum

        ''' <summary>
        ''' Per-pixel result layers written by SetValue and the Refresh methods. m_BufferChannel is
        ''' the composed display layer and is only ever written through GetColorChannel.
        ''' </summary>
        Private m_BufferChannel As HDR
        Private m_DiffuseChannel As HDR
        Private m_SpecularChannel As HDR
        Private m_EmissionChannel As HDR
        Private m_TransmissionChannel As HDR
        Private m_OpacityChannel As HDR

        Private m_AlphaChannel As HDR
        Private m_AntiAliasingChannel As HDR

        ''' <summary>
        ''' Direct-light layers. They are read only in Color mode and are filled only through
        ''' SetDirectLightChannels or through HDR objects obtained elsewhere, since no method here
        ''' writes pixels into them.
        ''' </summary>
        Private m_DirectDiffuseChannel As HDR
        Private m_DirectSpecularChannel As HDR
        Private m_DirectEmissionChannel As HDR
        Private m_DirectTransmissionChannel As HDR

        ''' <summary>
        ''' Running sums filled by AddValue and turned into layer values by the Refresh methods.
        ''' They are sized by CreateBuffer and ResetBuffer, and nothing else clears them, so sums
        ''' keep growing across Refresh calls.
        ''' </summary>
        Private m_arAlphaChannel As Single(,)
        Private m_arAntiAliasingChannel As Single(,)
        Private m_arDiffuseChannel As Color.ColorF(,)
        Private m_arSpecularChannel As Color.ColorF(,)
        Private m_arEmissionChannel As Color.ColorF(,)
        Private m_arTransmissionChannel As Color.ColorF(,)
        Private m_arOpacityChannel As Color.ColorF(,)

        ''' <summary>
        ''' Enable flags for the Color composition. A disabled layer contributes ColorF.Zero. Every
        ''' setter triggers a full RecalcBuffer.
        ''' </summary>
        Private m_bDirectDiffuseChannel As Boolean
        Private m_bDirectSpecularChannel As Boolean
        Private m_bDirectEmissionChannel As Boolean
        Private m_bDirectTransmissionChannel As Boolean
        Private m_bDiffuseChannel As Boolean
        Private m_bSpecularChannel As Boolean
        Private m_bEmissionChannel As Boolean
        Private m_bTransmissionChannel As Boolean

        ''' <summary>
        ''' True only while the RTColor SetValue overload or the integer AddValue runs; both put it
        ''' back to False before returning. When True, the single-channel SetValue skips recomposing
        ''' the display pixel.
        ''' </summary>
        Private m_bNoColor As Boolean = False
        Private m_strNote As String
        ''' <summary>
        ''' Layer chosen for GetValue/SetValue. It persists between calls, so a selection made by
        ''' GetValue_Ex or the four-argument SetValue affects later plain calls.
        ''' </summary>
        Private m_RTChannel As RTChannels
        Private m_MainChannel As MainChannels
        ''' <summary>
        ''' Caller-supplied byte array that ToBitmapBuffer writes into. Only the three-argument
        ''' ResetBuffer sets it, and because arrays are references, the caller sees every write.
        ''' </summary>
        Private m_Buffer As Byte()
#End Region

        '-------------------------------------------------------------------------------------------
        ' Constructor:
        '-------------------------------------------------------------------------------------------
        '''<summary>Constructor.</summary>
        Sub New()
            ' Base construction runs first; VB then runs field initializers such as BMPKey before
            ' Initialize, so the lock object exists when AttributesChanged reaches ToBitmapBuffer.
            MyBase.New()
            Initialize()
        End Sub

        '-------------------------------------------------------------------------------------------
        'Initialize
        '-------------------------------------------------------------------------------------------
        Private Sub Initialize()
            Try
                ' Every layer gets a fresh HDR. Pixel storage is allocated later by CreateBuffer
                ' or ResetBuffer, so pixel calls before that have no buffer to work on.
                m_BufferChannel = New HDR()
                m_DiffuseChannel = New HDR()
                m_SpecularChannel = New HDR()
                m_EmissionChannel = New HDR()
                m_TransmissionChannel = New HDR()
                m_OpacityChannel = New HDR()

                m_AlphaChannel = New HDR()
                m_AntiAliasingChannel = New HDR()

                m_DirectDiffuseChannel = New HDR()
                m_DirectSpecularChannel = New HDR()
                m_DirectEmissionChannel = New HDR()
                m_DirectTransmissionChannel = New HDR()

                ' All eight composition toggles start enabled, so a new instance composes every
                ' layer in Color mode.
                m_bDiffuseChannel = True
                m_bSpecularChannel = True
                m_bEmissionChannel = True
                m_bTransmissionChannel = True
                m_bDirectDiffuseChannel = True
                m_bDirectSpecularChannel = True
                m_bDirectEmissionChannel = True
                m_bDirectTransmissionChannel = True

                ' Applies exposure and gamma to the display layer now that it exists. At
                ' construction m_Buffer is still Nothing, so no bitmap copy happens here.
                AttributesChanged()

                m_bNoColor = False
                m_strNote = ""
            Catch ex As System.Exception
                ' Wraps any failure in the project's exception type, keeping the original as the
                ' inner cause.
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        Public Overrides Sub Clear()
            Try
                ' Base state is cleared first, then Initialize replaces all layer objects with new
                ' empty ones and restores the default toggles and note.
                MyBase.Clear()

                Initialize()
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        '-------------------------------------------------------------------------------------------
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Check to see if Dispose has already been called.
            If Not (m_Disposed) Then
                ' If disposing equals True, dispose of all managed
                ' and unmanaged resources.
                If disposing Then
                    ' Dispose managed resources.
                    m_BufferChannel.Dispose()
                    ' The twelve layers are disposed only on an explicit Dispose. On the finalizer
                    ' path (disposing False), only the references are dropped.
                    m_DiffuseChannel.Dispose()
                    m_SpecularChannel.Dispose()
                    m_EmissionChannel.Dispose()
                    m_TransmissionChannel.Dispose()
                    m_OpacityChannel.Dispose()

                    m_AlphaChannel.Dispose()
                    m_AntiAliasingChannel.Dispose()

                    m_DirectDiffuseChannel.Dispose()
                    m_DirectSpecularChannel.Dispose()
                    m_DirectEmissionChannel.Dispose()
                    m_DirectTransmissionChannel.Dispose()
                End If

                ' References are cleared on both paths. Any later call that touches a layer,
                ' including the property setters that run RecalcBuffer, then has no object to work
                ' with.
                m_BufferChannel = Nothing
                m_DiffuseChannel = Nothing
                m_SpecularChannel = Nothing
                m_EmissionChannel = Nothing
                m_TransmissionChannel = Nothing
                m_OpacityChannel = Nothing

                m_AlphaChannel = Nothing
                m_AntiAliasingChannel = Nothing

                m_DirectDiffuseChannel = Nothing
                m_DirectSpecularChannel = Nothing
                m_DirectEmissionChannel = Nothing
                m_DirectTransmissionChannel = Nothing
            End If

            ' Base resources are released after the layers, and m_Disposed is set last so a second
            ' call skips the layer work.
            MyBase.Dispose(disposing)

            m_Disposed = True
        End Sub


#Region "Properties"

        Public Property Note() As String
            Get
                Return m_strNote
            End Get
            Set(ByVal value As String)
                m_strNote = value
            End Set
        End Property

        ''' <summary>
        ''' Selects what the display layer shows and rebuilds all of it at once.
        ''' </summary>
        Public Property MainChannel() As MainChannels
            Get
                Return m_MainChannel
            End Get
            Set(ByVal _Value As MainChannels)
                m_MainChannel = _Value
                If m_BufferChannel IsNot Nothing Then
                    ' Color mode applies the inherited m_Exposure and m_Gamma to the display. The
                    ' data views use exposure 0 and gamma 1 so their stored values reach the
                    ' bitmap without tone adjustment. The same rule is repeated in
                    ' AttributesChanged, so both places must be kept alike.
                    If m_MainChannel = 0 Then
                        m_BufferChannel.Exposure = m_Exposure
                        m_BufferChannel.Gamma = m_Gamma
                    Else
                        m_BufferChannel.Exposure = 0
                        m_BufferChannel.Gamma = 1.0!
                    End If
                End If
                ' Recomposes every pixel for the new mode and pushes the result to the bitmap
                ' buffer.
                RecalcBuffer()
            End Set
        End Property

        ''' <summary>
        ''' Each toggle below changes only the Color composition, yet always triggers a full-image
        ''' RecalcBuffer, even when MainChannel is not Color.
        ''' </summary>
        Public Property DiffuseChannel() As Boolean
            Get
                Return m_bDiffuseChannel
            End Get
            Set(ByVal _Value As Boolean)
                m_bDiffuseChannel = _Value
                RecalcBuffer()
            End Set
        End Property

        Public Property SpecularChannel() As Boolean
            Get
                Return m_bSpecularChannel
            End Get
            Set(ByVal _Value As Boolean)
                m_bSpecularChannel = _Value
                RecalcBuffer()
            End Set
        End Property

        Public Property EmissionChannel() As Boolean
            Get
                Return m_bEmissionChannel
            End Get
            Set(ByVal _Value As Boolean)
                m_bEmissionChannel = _Value
                RecalcBuffer()
            End Set
        End Property

        Public Property TransmissionChannel() As Boolean
            Get
                Return m_bTransmissionChannel
            End Get
            Set(ByVal _Value As Boolean)
                m_bTransmissionChannel = _Value
                RecalcBuffer()
            End Set
        End Property

        '--------------------------------------------------------
        Public Property DirectDiffuseChannel() As Boolean
            Get
                Return m_bDirectDiffuseChannel
            End Get
            Set(ByVal _Value As Boolean)
                ' The Direct* toggles gate the m_Direct* layers in the layer-based composition and
                ' the matching direct fields of an RTColor in the RTColor-based composition.
                m_bDirectDiffuseChannel = _Value
                RecalcBuffer()
            End Set
        End Property

        Public Property DirectSpecularChannel() As Boolean
            Get
                Return m_bDirectSpecularChannel
            End Get
            Set(ByVal _Value As Boolean)
                m_bDirectSpecularChannel = _Value
                RecalcBuffer()
            End Set
        End Property

        Public Property DirectEmissionChannel() As Boolean
            Get
                Return m_bDirectEmissionChannel
            End Get
            Set(ByVal _Value As Boolean)
                m_bDirectEmissionChannel = _Value
                RecalcBuffer()
            End Set
        End Property

        Public Property DirectTransmissionChannel() As Boolean
            Get
                Return m_bDirectTransmissionChannel
            End Get
            Set(ByVal _Value As Boolean)
                m_bDirectTransmissionChannel = _Value
                RecalcBuffer()
            End Set
        End Property

        ''' <summary>
        ''' Returns the live layer object itself, so writes made through it bypass the display
        ''' recomposition until something recomposes those pixels.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property DiffuseChannelHDR() As HDR
            Get
                Return m_DiffuseChannel
            End Get
        End Property

        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property SpecularChannelHDR() As HDR
            Get
                Return m_SpecularChannel
            End Get
        End Property

        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property EmissionChannelHDR() As HDR
            Get
                Return m_EmissionChannel
            End Get
        End Property

        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property TransmissionChannelHDR() As HDR
            Get
                Return m_TransmissionChannel
            End Get
        End Property

        ''' <summary>
        ''' OpacityChannelHDR returns whatever object SetDirectLightChannels last installed, which
        ''' may be the caller's own HDR.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property OpacityChannelHDR() As HDR
            Get
                Return m_OpacityChannel
            End Get
        End Property
#End Region

#Region "INTERNAL PROPERTIES"

        ''' <summary>
        ''' Overridden only to add Browsable(False), hiding the inherited property from a property
        ''' grid; the behaviour is the base class's.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> _
        Public Overrides Property Bifilter() As Boolean
            Get
                Return MyBase.Bifilter
            End Get
            Set(ByVal Value As Boolean)
                MyBase.Bifilter = Value
            End Set
        End Property

        <System.ComponentModel.Browsable(False)> _
        Public Overrides Property FileName() As System.String
            Get
                Return MyBase.FileName
            End Get
            Set(ByVal Value As System.String)
                MyBase.FileName = Value
            End Set
        End Property

        <System.ComponentModel.Browsable(False)> _
        Public Overrides ReadOnly Property Size() As System.Drawing.Size
            Get
                Return MyBase.Size
            End Get
        End Property

        ''' <summary>
        ''' The composed display layer. Its exposure and gamma are managed by MainChannel and
        ''' AttributesChanged.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property BufferChannel() As HDR
            Get
                Return m_BufferChannel
            End Get
        End Property

#End Region

        '-------------------------------------------------------------------------------------------
        'LoadPicture
        '-------------------------------------------------------------------------------------------
        Public Overrides Sub LoadPicture(ByVal strFileName As String)
        End Sub

        '-------------------------------------------------------------------------------------------
        'SavePicture
        '-------------------------------------------------------------------------------------------
        Public Overrides Sub SavePicture(ByVal strFileName As String)
        End Sub

        '-------------------------------------------------------------------------------------------
        'GetValue
        '-------------------------------------------------------------------------------------------
        Public Overrides Function GetValue(ByVal TX As Int32, _
                                           ByVal TY As Int32) As BELSAZO.Color.ColorF

            Dim tmpValue As Color.ColorF
            ' Reads from the layer chosen by m_RTChannel. All eight enum values are handled; any
            ' other value leaves tmpValue at its default.
            Select Case m_RTChannel
                Case RTChannels.Buffer
                    tmpValue = m_BufferChannel.GetValue(TX, TY)
                Case RTChannels.Alpha
                    tmpValue = m_AlphaChannel.GetValue(TX, TY)
                Case RTChannels.AntiAliasing
                    tmpValue = m_AntiAliasingChannel.GetValue(TX, TY)
                Case RTChannels.Diffuse
                    tmpValue = m_DiffuseChannel.GetValue(TX, TY)
                Case RTChannels.Emission
                    tmpValue = m_EmissionChannel.GetValue(TX, TY)
                Case RTChannels.Opacity
                    tmpValue = m_OpacityChannel.GetValue(TX, TY)
                Case RTChannels.Specular
                    tmpValue = m_SpecularChannel.GetValue(TX, TY)
                Case RTChannels.Transmission
                    tmpValue = m_TransmissionChannel.GetValue(TX, TY)
            End Select
            Return tmpValue
        End Function
        Public Function GetValue_Ex(ByVal TX As Int32, _
                                    ByVal TY As Int32, _
                                    ByVal v_Channel As RTChannels) As BELSAZO.Color.ColorF

            ' Selects the channel and keeps it selected, so later plain GetValue and SetValue
            ' calls use the same layer.
            m_RTChannel = v_Channel
            Return GetValue(TX, TY)
        End Function
        Public Function GetValue_Ex(ByVal TX As Int32, _
                                    ByVal TY As Int32) As Color.RTColor

            ' Packs the seven layers of one pixel into an RTColor. Alpha and anti-aliasing are
            ' stored as colours built from one number, so Average recovers that number. The
            ' direct-light layers are not included.
            Return New Color.RTColor(m_DiffuseChannel.GetValue(TX, TY), _
                                     m_SpecularChannel.GetValue(TX, TY), _
                                     m_EmissionChannel.GetValue(TX, TY), _
                                     m_TransmissionChannel.GetValue(TX, TY), _
                                     m_OpacityChannel.GetValue(TX, TY), _
                                     m_AlphaChannel.GetValue(TX, TY).Average, _
                                     m_AntiAliasingChannel.GetValue(TX, TY).Average)
        End Function

        '-------------------------------------------------------------------------------------------
        'SetValue
        '-------------------------------------------------------------------------------------------
        Public Overrides Sub SetValue(ByVal TX As Int32, _
                                      ByVal TY As Int32, _
                                      ByVal v_Color As Color.ColorF)

            ' Buffer has no case, so with Buffer selected nothing is written and the call only
            ' recomposes the display pixel from the layers.
            Select Case m_RTChannel
                Case RTChannels.Alpha
                    m_AlphaChannel.SetValue(TX, TY, v_Color)
                Case RTChannels.AntiAliasing
                    m_AntiAliasingChannel.SetValue(TX, TY, v_Color)
                Case RTChannels.Diffuse
                    m_DiffuseChannel.SetValue(TX, TY, v_Color)
                Case RTChannels.Emission
                    m_EmissionChannel.SetValue(TX, TY, v_Color)
                Case RTChannels.Opacity
                    m_OpacityChannel.SetValue(TX, TY, v_Color)
                Case RTChannels.Specular
                    m_SpecularChannel.SetValue(TX, TY, v_Color)
                Case RTChannels.Transmission
                    m_TransmissionChannel.SetValue(TX, TY, v_Color)
            End Select
            ' Recomposes this pixel so the display layer reflects the layer just written.
            If Not m_bNoColor Then
                m_BufferChannel.SetValue(TX, TY, GetColorChannel(TX, TY))
            End If
        End Sub

        Public Overloads Sub SetValue(ByVal TX As Int32, _
                            ByVal TY As Int32, _
                            ByVal v_Color As Color.ColorF, _
                            ByVal v_Channel As RTChannels)

            ' Stores the channel before delegating, so the choice outlasts this call (see
            ' GetValue_Ex).
            m_RTChannel = v_Channel
            SetValue(TX, TY, v_Color)
        End Sub

        Public Overloads Sub SetValue(ByVal TX As Int32, _
                            ByVal TY As Int32, _
                            ByVal v_Color As Color.RTColor)
            ' The flag is raised while the seven layers are written and lowered before the display
            ' is composed. The display pixel is built from v_Color itself, so its direct-light
            ' parts come from v_Color and not from the m_Direct* layers.
            m_bNoColor = True
            m_AntiAliasingChannel.SetValue(TX, TY, New Color.ColorF(v_Color.AA))
            m_AlphaChannel.SetValue(TX, TY, New Color.ColorF(v_Color.Alpha))
            m_DiffuseChannel.SetValue(TX, TY, v_Color.DiffuseChannel)
            m_EmissionChannel.SetValue(TX, TY, v_Color.EmissionChannel)
            m_OpacityChannel.SetValue(TX, TY, v_Color.OpacityChannel)
            m_SpecularChannel.SetValue(TX, TY, v_Color.SpecularChannel)
            m_TransmissionChannel.SetValue(TX, TY, v_Color.RefractionChannel)
            m_bNoColor = False
            m_BufferChannel.SetValue(TX, TY, GetColorChannel(TX, TY, v_Color))
        End Sub

        '-------------------------------------------------------------------------------------------
        'SetDirectLightChannels
        '-------------------------------------------------------------------------------------------
        Public Sub SetDirectLightChannels(ByVal v_OpacityChannel As HDR, _
                                          ByVal v_DirectDiffuseChannel As HDR, _
                                          ByVal v_DirectSpecularChannel As HDR, _
                                          ByVal v_DirectEmissionChannel As HDR, _
                                          ByVal v_DirectTransmissionChannel As HDR)

            ' Stores the caller's HDR objects by reference, replacing the current opacity and
            ' direct layers. Later opacity writes here change the caller's object, and Dispose
            ' will dispose them. They must match the size used by CreateBuffer or ResetBuffer,
            ' because composition reads them at the same coordinates.
            m_OpacityChannel = v_OpacityChannel
            m_DirectDiffuseChannel = v_DirectDiffuseChannel
            m_DirectSpecularChannel = v_DirectSpecularChannel
            m_DirectEmissionChannel = v_DirectEmissionChannel
            m_DirectTransmissionChannel = v_DirectTransmissionChannel
        End Sub

        '-------------------------------------------------------------------------------------------
        'AddValue Bicubic Filored
        '-------------------------------------------------------------------------------------------

        Public Sub AddValue(ByVal TX As Single, _
                            ByVal TY As Single, _
                            ByVal v_Color As Color.RTColor, _
                            ByVal arFilter As Single(), _
                            ByVal LocalWeight As Single, _
                            Optional ByVal Weight2 As Single = 1.0!)

            ' Splits the sample position into the pixel it falls in and the offset inside that
            ' pixel. Example: TX = 10.25 gives locTX = 10 and rx = 0.25.
            Dim locTX As Int32 = Math.Floor(TX)
            Dim locTY As Int32 = Math.Floor(TY)
            Dim rx As Single = TX - locTX
            Dim ry As Single = TY - locTY

            ' Spreads the sample over the 3×3 block centred on that pixel. Neighbours outside the
            ' image are skipped, and their share of the weight is not passed to the others.
            For yy As Int32 = -1 To 1
                For xx As Int32 = -1 To 1
                    If (locTX + xx >= 0) And
                    (locTX + xx < m_BufferChannel.Size.Width) And
                    (locTY + yy >= 0) And
                    (locTY + yy < m_BufferChannel.Size.Height) Then
                        ' Distance from the sample to the centre of pixel locTX+xx (at xx + 0.5),
                        ' scaled by the 1.5-pixel radius into 0..1. With rx = 0.25: xx = -1 gives
                        ' 0.75/1.5 = 0.5, xx = 0 gives 0.25/1.5 ≈ 0.167, and xx = 1 gives 1.25/1.5
                        ' ≈ 0.833. The maximum possible value is 1.
                        Dim xdif As Double = Math.Abs(rx - xx - 0.5) / 1.5
                        Dim ydif As Double = Math.Abs(ry - yy - 0.5) / 1.5

                        ' arFilter is a lookup table read at distance × 10000, so it needs entries
                        ' 0 through 10000. The example above reads entries 5000, 1667 and 8333 for
                        ' x. The weight is the product of the x and y lookups, and Clamp keeps
                        ' rounded indices within the table.
                        Dim u As Single = arFilter(Clamp(CInt(xdif * 10000), 0, 10000)) * arFilter(Clamp(CInt(ydif * 10000), 0, 10000))
                        ' Filter weight u scales both weights: LocalWeight drives the colour sums,
                        ' and Weight2 drives the filter-weight and opacity sums.
                        Me.AddValue(locTX + xx, locTY + yy, v_Color, u * LocalWeight, u * Weight2)
                    End If
                Next
            Next
        End Sub

        '-------------------------------------------------------------------------------------------
        'AddValue
        '-------------------------------------------------------------------------------------------
        Public Sub AddValue(ByVal TX As Int32, _
                            ByVal TY As Int32, _
                            ByVal v_Color As Color.RTColor, _
                            ByVal Weight As Single, _
                            Optional ByVal wFilter As Single = 1.0!)

            ' Adds one weighted sample to the running sums. Requires the arrays from CreateBuffer
            ' or ResetBuffer and in-range integer coordinates. Only sums change here; no layer or
            ' display pixel is touched until a Refresh method runs.
            m_bNoColor = True
            ' The anti-aliasing sum collects filter weight, and opacity is summed with the same
            ' weight, so RefreshAllValues can divide one by the other to get a filter-weighted
            ' mean opacity.
            m_arAntiAliasingChannel(TX, TY) += wFilter
            m_arOpacityChannel(TX, TY) += v_Color.OpacityChannel * wFilter
            ' Colour components and alpha use Weight rather than wFilter and are later scaled by
            ' ToneWeight instead of being divided by the filter sum.
            m_arAlphaChannel(TX, TY) += v_Color.Alpha * Weight
            m_arDiffuseChannel(TX, TY) += v_Color.DiffuseChannel * Weight
            m_arEmissionChannel(TX, TY) += v_Color.EmissionChannel * Weight
            m_arTransmissionChannel(TX, TY) += v_Color.RefractionChannel * Weight
            m_arSpecularChannel(TX, TY) += v_Color.SpecularChannel * Weight
            m_bNoColor = False
        End Sub

        '-------------------------------------------------------------------------------------------
        'RefreshAllValues
        '-------------------------------------------------------------------------------------------
        Public Sub RefreshAllValues(ByVal ToneWeight As Single, _
                                    ByVal AvgSamplePerPixel As Int32, _
                                    Optional ByVal bRefreshOpacity As Boolean = True)

            ' Converts every accumulated sum into layer values and recomposes the display. The
            ' sums are left in place, so later calls with more samples and a new ToneWeight refine
            ' the same image.
            For ky As Int32 = 0 To Size.Height - 1
                For kx As Int32 = 0 To Size.Width - 1
                    ' The anti-aliasing layer shows filter weight per average sample: a pixel with
                    ' 3.2 accumulated weight and AvgSamplePerPixel = 4 gets 0.8. This is
                    ' single-precision division, so AvgSamplePerPixel = 0 gives Infinity or NaN
                    ' rather than an exception.
                    m_AntiAliasingChannel.SetValue(kx, ky, New Color.ColorF(m_arAntiAliasingChannel(kx, ky) / AvgSamplePerPixel))
                    ' The colour and alpha sums are multiplied by ToneWeight. For example,
                    ' ToneWeight 0.25 turns the sum of four unit-weight samples into their mean.
                    m_AlphaChannel.SetValue(kx, ky, New Color.ColorF(m_arAlphaChannel(kx, ky) * ToneWeight))
                    m_DiffuseChannel.SetValue(kx, ky, m_arDiffuseChannel(kx, ky) * ToneWeight)
                    m_EmissionChannel.SetValue(kx, ky, m_arEmissionChannel(kx, ky) * ToneWeight)
                    If bRefreshOpacity AndAlso m_arAntiAliasingChannel(kx, ky) > 0 Then
                        ' Filter-weighted average of the accumulated opacity. A pixel that
                        ' received no filter weight keeps its opacity. Pass bRefreshOpacity
                        ' False to keep the opacity layer as it is, for instance one supplied
                        ' through SetDirectLightChannels.
                        m_OpacityChannel.SetValue(kx, ky, m_arOpacityChannel(kx, ky) / m_arAntiAliasingChannel(kx, ky))
                    End If
                    ' Transmission and specular follow the same ToneWeight scaling as diffuse and
                    ' emission.
                    m_TransmissionChannel.SetValue(kx, ky, m_arTransmissionChannel(kx, ky) * ToneWeight)
                    m_SpecularChannel.SetValue(kx, ky, m_arSpecularChannel(kx, ky) * ToneWeight)
                    ' Composed after all layers of this pixel are updated, because GetColorChannel
                    ' reads them back.
                    m_BufferChannel.SetValue(kx, ky, Me.GetColorChannel(kx, ky))
                Next kx
            Next ky
        End Sub

        ''' <summary>
        ''' Per-pixel form of RefreshAllValues, for refreshing single pixels progressively.
        ''' </summary>
        Public Sub RefreshValue(ByVal TX As Int32, _
                                ByVal TY As Int32, _
                                ByVal ToneWeight As Single, _
                                ByVal AvgSamplePerPixel As Int32, _
                                Optional ByVal bRefreshOpacity As Boolean = True)

            m_AntiAliasingChannel.SetValue(TX, TY, New Color.ColorF(m_arAntiAliasingChannel(TX, TY) / AvgSamplePerPixel))
            m_AlphaChannel.SetValue(TX, TY, New Color.ColorF(m_arAlphaChannel(TX, TY) * ToneWeight))
            m_DiffuseChannel.SetValue(TX, TY, m_arDiffuseChannel(TX, TY) * ToneWeight)
            m_EmissionChannel.SetValue(TX, TY, m_arEmissionChannel(TX, TY) * ToneWeight)
            ' Unlike RefreshAllValues, the accumulated filter weight is not checked first, so this
            ' should only be called with bRefreshOpacity True for pixels that have received weight
            ' through AddValue.
            If bRefreshOpacity Then
                m_OpacityChannel.SetValue(TX, TY, m_arOpacityChannel(TX, TY) / m_arAntiAliasingChannel(TX, TY))
            End If
            m_TransmissionChannel.SetValue(TX, TY, m_arTransmissionChannel(TX, TY) * ToneWeight)
            m_SpecularChannel.SetValue(TX, TY, m_arSpecularChannel(TX, TY) * ToneWeight)
            m_BufferChannel.SetValue(TX, TY, Me.GetColorChannel(TX, TY))

        End Sub

        '-------------------------------------------------------------------------------------------
        'CreateBuffer
        '-------------------------------------------------------------------------------------------
        Public Overrides Sub CreateBuffer(ByVal v_PicSize As System.Drawing.Size)

            ' Sizes every layer, including the direct-light ones, to the same picture size so
            ' composition can read them at the same coordinates.
            m_PicSize = v_PicSize

            m_BufferChannel.CreateBuffer(v_PicSize)

            m_AlphaChannel.CreateBuffer(v_PicSize)
            m_AntiAliasingChannel.CreateBuffer(v_PicSize)

            m_DiffuseChannel.CreateBuffer(v_PicSize)
            m_EmissionChannel.CreateBuffer(v_PicSize)
            m_OpacityChannel.CreateBuffer(v_PicSize)
            m_SpecularChannel.CreateBuffer(v_PicSize)
            m_TransmissionChannel.CreateBuffer(v_PicSize)

            m_DirectDiffuseChannel.CreateBuffer(v_PicSize)
            m_DirectSpecularChannel.CreateBuffer(v_PicSize)
            m_DirectEmissionChannel.CreateBuffer(v_PicSize)
            m_DirectTransmissionChannel.CreateBuffer(v_PicSize)

            ' ReDim takes upper bounds, so each sum array holds Width+1 by Height+1 zeroed
            ' entries. Any previous sums are discarded.
            ReDim m_arAlphaChannel(v_PicSize.Width, v_PicSize.Height)
            ReDim m_arAntiAliasingChannel(v_PicSize.Width, v_PicSize.Height)
            ReDim m_arDiffuseChannel(v_PicSize.Width, v_PicSize.Height)
            ReDim m_arSpecularChannel(v_PicSize.Width, v_PicSize.Height)
            ReDim m_arEmissionChannel(v_PicSize.Width, v_PicSize.Height)
            ReDim m_arTransmissionChannel(v_PicSize.Width, v_PicSize.Height)
            ReDim m_arOpacityChannel(v_PicSize.Width, v_PicSize.Height)
        End Sub

        '-------------------------------------------------------------------------------------------
        'ResetBuffer
        '-------------------------------------------------------------------------------------------
        Public Overrides Sub ResetBuffer(ByVal v_PicSize As System.Drawing.Size, _
                                         ByVal v_BackColor As Color.ColorF)
            ' Like CreateBuffer, but also fills the layers: every layer starts at zero except
            ' opacity, which starts at one.
            m_PicSize = v_PicSize
            m_BufferChannel.ResetBuffer(v_PicSize, Color.ColorF.Zero)

            m_AlphaChannel.ResetBuffer(v_PicSize, Color.ColorF.Zero)
            m_AntiAliasingChannel.ResetBuffer(v_PicSize, Color.ColorF.Zero)

            m_DiffuseChannel.ResetBuffer(v_PicSize, Color.ColorF.Zero)
            m_EmissionChannel.ResetBuffer(v_PicSize, Color.ColorF.Zero)
            m_OpacityChannel.ResetBuffer(v_PicSize, Color.ColorF.One)
            m_SpecularChannel.ResetBuffer(v_PicSize, Color.ColorF.Zero)
            m_TransmissionChannel.ResetBuffer(v_PicSize, Color.ColorF.Zero)

            m_DirectDiffuseChannel.ResetBuffer(v_PicSize, Color.ColorF.Zero)
            m_DirectSpecularChannel.ResetBuffer(v_PicSize, Color.ColorF.Zero)
            m_DirectEmissionChannel.ResetBuffer(v_PicSize, Color.ColorF.Zero)
            m_DirectTransmissionChannel.ResetBuffer(v_PicSize, Color.ColorF.Zero)

            ' Sum arrays are recreated empty, so accumulation restarts from zero after a reset.
            ReDim m_arAlphaChannel(v_PicSize.Width, v_PicSize.Height)
            ReDim m_arAntiAliasingChannel(v_PicSize.Width, v_PicSize.Height)
            ReDim m_arDiffuseChannel(v_PicSize.Width, v_PicSize.Height)
            ReDim m_arSpecularChannel(v_PicSize.Width, v_PicSize.Height)
            ReDim m_arEmissionChannel(v_PicSize.Width, v_PicSize.Height)
            ReDim m_arTransmissionChannel(v_PicSize.Width, v_PicSize.Height)
            ReDim m_arOpacityChannel(v_PicSize.Width, v_PicSize.Height)

        End Sub

        Public Overloads Sub ResetBuffer(ByVal v_PicSize As System.Drawing.Size, _
                               ByVal v_BackColor As Color.ColorF, _
                               ByRef r_Buffer As Byte())

            ' Resets first, then keeps the caller's byte array as the target for ToBitmapBuffer.
            ResetBuffer(v_PicSize, v_BackColor)
            m_Buffer = r_Buffer
        End Sub

        '-------------------------------------------------------------------------------------------
        'AttributesChanged
        '-------------------------------------------------------------------------------------------
        Protected Overrides Sub AttributesChanged()
            ' Reapplies the exposure/gamma rule used by the MainChannel setter: tone settings
            ' apply only in Color mode, and neutral values are used otherwise.
            If m_BufferChannel IsNot Nothing Then
                If m_MainChannel = 0 Then
                    m_BufferChannel.Exposure = m_Exposure
                    m_BufferChannel.Gamma = m_Gamma
                Else
                    m_BufferChannel.Exposure = 0
                    m_BufferChannel.Gamma = 1.0!
                End If
            End If
            ' Pushes the whole display layer to the byte buffer, if one is set, and notifies
            ' listeners even when none is set.
            If m_BufferChannel IsNot Nothing Then
                ToBitmapBuffer(New Point2D(0, 0))
                RaiseEvent onRefreshChannelBuffer()
            End If
        End Sub

        '-------------------------------------------------------------------------------------------
        'ReDraw
        '-------------------------------------------------------------------------------------------
        Public Sub ReDraw()
            ' Copies the display layer to the byte buffer from the origin and raises
            ' onRefreshChannelBuffer. Pixel values are not recomposed here.
            ToBitmapBuffer(New Point2D(0, 0))
            RaiseEvent onRefreshChannelBuffer()
        End Sub

        '-------------------------------------------------------------------------------------------
        'ToBitmapBuffer
        '-------------------------------------------------------------------------------------------
        Public Sub ToBitmapBuffer(ByVal StartPoint As Point2D, Optional ByVal NumPixels As Int32 = 0)
            ' Does nothing until a byte array has been supplied through the three-argument
            ' ResetBuffer.
            If Not IsNothing(m_Buffer) Then
                ' Locked to avoid access exceptions when used with progressive rendering.
                SyncLock BMPKey
                    m_BufferChannel.ToBitmapBuffer(StartPoint, m_Buffer, NumPixels)
                End SyncLock
            End If
        End Sub
        ''' <summary>
        ''' Per-instance lock used only around the bitmap copy.
        ''' </summary>
        Private BMPKey As Object = New Object


        '-------------------------------------------------------------------------------------------
        'GetColorChannel
        '-------------------------------------------------------------------------------------------
        Private Function GetColorChannel(ByVal TX As Int32, _
                                         ByVal TY As Int32) As Color.ColorF

            Dim tmpColor As Color.ColorF
            ' Builds the display value of one pixel from the stored layers. The three data modes
            ' return a layer unchanged, while Color mode mixes only the enabled layers. The return
            ' value of ToColorF decides the final colour.
            Select Case m_MainChannel
                Case MainChannels.Alpha
                    tmpColor = m_AlphaChannel.GetValue(TX, TY)

                Case MainChannels.AntiAliasing
                    tmpColor = m_AntiAliasingChannel.GetValue(TX, TY)

                Case MainChannels.Opacity
                    tmpColor = m_OpacityChannel.GetValue(TX, TY)

                Case MainChannels.Color
                    Dim tmpDiffuseColor As Color.ColorF = Color.ColorF.Zero
                    Dim tmpSpecularColor As Color.ColorF = Color.ColorF.Zero
                    Dim tmpEmissionColor As Color.ColorF = Color.ColorF.Zero
                    Dim tmpOflowColor As Color.ColorF = Color.ColorF.Zero
                    ' Transmission opacity defaults to One, so with transmission disabled the
                    ' composition sees a fully opaque surface.
                    Dim tmpOflowOpacity As Color.ColorF = Color.ColorF.One

                    If m_bDiffuseChannel Then
                        tmpDiffuseColor = m_DiffuseChannel.GetValue(TX, TY)
                    End If

                    Dim tmpDirectDiffuseColor As Color.ColorF = Color.ColorF.Zero
                    Dim tmpDirectSpecularColor As Color.ColorF = Color.ColorF.Zero
                    Dim tmpDirectEmissionColor As Color.ColorF = Color.ColorF.Zero
                    Dim tmpDirectOflowColor As Color.ColorF = Color.ColorF.Zero

                    If m_bDirectDiffuseChannel Then
                        tmpDirectDiffuseColor = m_DirectDiffuseChannel.GetValue(TX, TY)
                    End If
                    If m_bDirectSpecularChannel Then
                        tmpDirectSpecularColor = m_DirectSpecularChannel.GetValue(TX, TY)
                    End If
                    If m_bDirectEmissionChannel Then
                        tmpDirectEmissionColor = m_DirectEmissionChannel.GetValue(TX, TY)
                    End If
                    If m_bDirectTransmissionChannel Then
                        tmpDirectOflowColor = m_DirectTransmissionChannel.GetValue(TX, TY)
                    End If


                    If m_bSpecularChannel Then
                        tmpSpecularColor = m_SpecularChannel.GetValue(TX, TY)
                    End If
                    If m_bEmissionChannel Then
                        tmpEmissionColor = m_EmissionChannel.GetValue(TX, TY)
                    End If
                    ' One toggle controls both the transmission colour and the opacity read, so
                    ' disabling transmission also stops the opacity layer from affecting Color
                    ' mode.
                    If m_bTransmissionChannel Then
                        tmpOflowColor = m_TransmissionChannel.GetValue(TX, TY)
                        tmpOflowOpacity = m_OpacityChannel.GetValue(TX, TY)
                    End If
                    ' Alpha and anti-aliasing are passed as 0, so they never influence the
                    ' composed colour.
                    Dim tmpRTColor As New Color.RTColor(tmpDiffuseColor, _
                                                        tmpSpecularColor, _
                                                        tmpEmissionColor, _
                                                        tmpOflowColor, _
                                                        tmpOflowOpacity, _
                                                        tmpDirectDiffuseColor, _
                                                        tmpDirectSpecularColor, _
                                                        tmpDirectEmissionColor, _
                                                        tmpDirectOflowColor, _
                                                        0.0, _
                                                        0.0)
                    tmpColor = tmpRTColor.ToColorF
            End Select
            Return tmpColor
        End Function

        ''' <summary>
        ''' Same composition as the layer-based overload, but reads every component from v_RTColor.
        ''' It is used when the caller already holds the full pixel, which avoids reading back the
        ''' layers just written.
        ''' </summary>
        Private Function GetColorChannel(ByVal TX As Int32, _
                                         ByVal TY As Int32, _
                                         ByVal v_RTColor As Color.RTColor) As Color.ColorF

            Dim tmpColor As Color.ColorF
            Select Case m_MainChannel
                Case MainChannels.Alpha
                    tmpColor = New Color.ColorF(v_RTColor.Alpha)

                Case MainChannels.AntiAliasing
                    tmpColor = New Color.ColorF(v_RTColor.AA)

                Case MainChannels.Opacity
                    tmpColor = v_RTColor.OpacityChannel

                Case MainChannels.Color
                    Dim tmpDiffuseColor As Color.ColorF = Color.ColorF.Zero
                    Dim tmpSpecularColor As Color.ColorF = Color.ColorF.Zero
                    Dim tmpEmissionColor As Color.ColorF = Color.ColorF.Zero
                    Dim tmpOflowColor As Color.ColorF = Color.ColorF.Zero
                    Dim tmpOflowOpacity As Color.ColorF = Color.ColorF.One

                    If m_bDiffuseChannel Then
                        tmpDiffuseColor = v_RTColor.DiffuseChannel
                    End If

                    Dim tmpDirectDiffuseColor As Color.ColorF = Color.ColorF.Zero
                    Dim tmpDirectSpecularColor As Color.ColorF = Color.ColorF.Zero
                    Dim tmpDirectEmissionColor As Color.ColorF = Color.ColorF.Zero
                    Dim tmpDirectOflowColor As Color.ColorF = Color.ColorF.Zero

                    If m_bDirectDiffuseChannel Then
                        tmpDirectDiffuseColor = v_RTColor.DirectDiffuseChannel
                    End If
                    If m_bDirectSpecularChannel Then
                        tmpDirectSpecularColor = v_RTColor.DirectSpecularChannel
                    End If
                    If m_bDirectEmissionChannel Then
                        tmpDirectEmissionColor = v_RTColor.DirectEmissionChannel
                    End If
                    If m_bDirectTransmissionChannel Then
                        tmpDirectOflowColor = v_RTColor.DirectRefractionChannel
                    End If

                    If m_bSpecularChannel Then
                        tmpSpecularColor = v_RTColor.SpecularChannel
                    End If
                    If m_bEmissionChannel Then
                        tmpEmissionColor = v_RTColor.EmissionChannel
                    End If
                    If m_bTransmissionChannel Then
                        ' Takes the transmission colour from RefractionChannel, matching where the
                        ' RTColor SetValue overload stored it.
                        tmpOflowColor = v_RTColor.RefractionChannel
                        tmpOflowOpacity = v_RTColor.OpacityChannel
                    End If
                    Dim tmpRTColor As New Color.RTColor(tmpDiffuseColor, _
                                                        tmpSpecularColor, _
                                                        tmpEmissionColor, _
                                                        tmpOflowColor, _
                                                        tmpOflowOpacity, _
                                                        tmpDirectDiffuseColor, _
                                                        tmpDirectSpecularColor, _
                                                        tmpDirectEmissionColor, _
                                                        tmpDirectOflowColor, _
                                                        0.0, _
                                                        0.0)
                    tmpColor = tmpRTColor.ToColorF
            End Select
            Return tmpColor
        End Function


        '-------------------------------------------------------------------------------------------
        'RecalcBuffer
        '-------------------------------------------------------------------------------------------
        Private Sub RecalcBuffer()
            ' Recomposes the display layer pixel by pixel from the stored layers, then pushes it
            ' to the bitmap and notifies listeners. It runs on every toggle or MainChannel change,
            ' so each change costs a full-image pass.
            For kx As Int32 = 0 To m_BufferChannel.Size.Width
                For ky As Int32 = 0 To m_BufferChannel.Size.Height
                    m_BufferChannel.SetValue(kx, ky, GetColorChannel(kx, ky))
                Next ky
            Next kx
            ' Layers must already be sized, because the loop reads them through GetColorChannel
            ' before ReDraw copies the result out.
            ReDraw()
        End Sub

        '-------------------------------------------------------------------------------------------
        'Events
        '-------------------------------------------------------------------------------------------
        Public Event onRefreshChannelBuffer()

    End Class

End Namespace
