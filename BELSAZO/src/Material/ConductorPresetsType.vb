' Holds a conductor's Fresnel parameters in two forms: an RGB pair (Eta, K) and a pair of named
' piecewise-linear spectra. Setting Presets to a metal loads all four values from a fixed table
' and raises the change event. Editing any one of the four calls GetFresnelPresets, which compares
' the current values against that same table. The result is written back to Presets, so edits
' yield Custom unless they exactly restore a metal. getSpectralEta and getSpectralK return the
' spectrum sampled at the render session's wavelengths when one is usable, and otherwise the RGB
' value.
Imports System.ComponentModel
Imports BELSAZO.Color
Imports BELSAZO.XML

Namespace Material
Partial Public Class ConductorPresetsType
    Inherits FresnelPresetsType

#Region "Attributes Presets"
    ''' <summary>
    ''' Current preset. The Presets setter is the only code that loads the table values into the
    ''' four fields below.
    ''' </summary>
    Private m_Presets As Conductor.ConductorPresetsEnum
    ''' <summary>
    ''' The RGB pair and the spectrum pair below are loaded together by the Presets setter. Each can
    ''' still be Nothing if the constructor's preset equals the field's default enum value, since
    ''' the setter then skips loading.
    ''' </summary>
    Private m_Eta As ColorF
    Private m_K As ColorF
    Private m_eta_spectrum As PiecewiseLinearSpectrum
    Private m_k_spectrum As PiecewiseLinearSpectrum
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Goes through the Presets setter, so a metal preset fills all four fields and fires the
    ''' change event during construction.
    ''' </summary>
    Public Sub New(ByVal v_Presets As Conductor.ConductorPresetsEnum)
        Me.Presets = v_Presets
    End Sub
#End Region

#Region "Overrides Properties"

    <Browsable(False)> Public Property Eta As ColorF
        Get
            Return Me.m_Eta
        End Get
        Set(ByVal value As ColorF)
            Me.m_Eta = value
            ' Re-derives the preset from the edited value: a metal only when all four values are
            ' still its own, else Custom, which keeps them.
            Me.Presets = GetFresnelPresets()
        End Set
    End Property

    ''' <summary>
    ''' A spectrum that does not compare equal to the current metal's named spectrum makes the
    ''' preset Custom, while the RGB values stay as they were.
    ''' </summary>
    <Browsable(False)> Public Property EtaSpectrum As PiecewiseLinearSpectrum
        Get
            Return Me.m_eta_spectrum
        End Get
        Set(ByVal value As PiecewiseLinearSpectrum)
            Me.m_eta_spectrum = value
            ' If the match finds the same preset already set, the setter's change check makes this
            ' a no-op, so no change event is raised.
            Me.Presets = GetFresnelPresets()
        End Set
    End Property

    ''' <summary>
    ''' Hidden from property grids like the other three values; edits re-derive the preset in the
    ''' same way as Eta.
    ''' </summary>
    <Browsable(False)> Public Property K As ColorF
        Get
            Return Me.m_K
        End Get
        Set(ByVal value As ColorF)
            Me.m_K = value
            Me.Presets = GetFresnelPresets()
        End Set
    End Property

    ''' <summary>
    ''' Same re-derivation as EtaSpectrum, for the K spectrum.
    ''' </summary>
    <Browsable(False)> Public Property KSpectrum As PiecewiseLinearSpectrum
        Get
            Return Me.m_k_spectrum
        End Get
        Set(ByVal value As PiecewiseLinearSpectrum)
            Me.m_k_spectrum = value
            Me.Presets = GetFresnelPresets()
        End Set
    End Property
#End Region

#Region "Attributes"
    <Browsable(False), Properties.PresetsEnum()>
    Public Property Presets As Conductor.ConductorPresetsEnum
        Get
            Return Me.m_Presets
        End Get
        Set(ByVal value As Conductor.ConductorPresetsEnum)
            ' Assigning the current value does nothing: no reload and no event. So setting Custom
            ' while already Custom does not reset edited values.
            If Me.m_Presets <> value Then
                Me.m_Presets = value

                ' Each metal sets both colours and both spectra at once, so the RGB and spectral
                ' forms always describe the same metal. For example, Copper loads Eta (0.27105,
                ' 0.67693, 1.3164) with "metal-Cu-eta".
                Select Case Me.m_Presets
                    Case Conductor.ConductorPresetsEnum.Aluminium
                        Me.m_Eta = New ColorF(1.3456, 0.96521, 0.61722)
                        Me.m_eta_spectrum = DirectCast(GetNamedSpectrum("metal-Al-eta"), PiecewiseLinearSpectrum)
                        Me.m_K = New ColorF(7.4746, 6.3995, 5.3031)
                        Me.m_k_spectrum = DirectCast(GetNamedSpectrum("metal-Al-k"), PiecewiseLinearSpectrum)
                    Case Conductor.ConductorPresetsEnum.Brass
                        Me.m_Eta = New ColorF(0.444, 0.527, 1.094)
                        Me.m_eta_spectrum = DirectCast(GetNamedSpectrum("metal-CuZn-eta"), PiecewiseLinearSpectrum)
                        Me.m_K = New ColorF(3.695, 2.765, 1.829)
                        Me.m_k_spectrum = DirectCast(GetNamedSpectrum("metal-CuZn-k"), PiecewiseLinearSpectrum)
                    Case Conductor.ConductorPresetsEnum.Copper
                        Me.m_Eta = New ColorF(0.27105, 0.67693, 1.3164)
                        Me.m_eta_spectrum = DirectCast(GetNamedSpectrum("metal-Cu-eta"), PiecewiseLinearSpectrum)
                        Me.m_K = New ColorF(3.6092, 2.6248, 2.2921)
                        Me.m_k_spectrum = DirectCast(GetNamedSpectrum("metal-Cu-k"), PiecewiseLinearSpectrum)
                    Case Conductor.ConductorPresetsEnum.Gold
                        Me.m_Eta = New ColorF(0.18299, 0.42108, 1.3734)
                        Me.m_eta_spectrum = DirectCast(GetNamedSpectrum("metal-Au-eta"), PiecewiseLinearSpectrum)
                        Me.m_K = New ColorF(3.4242, 2.3459, 1.7704)
                        Me.m_k_spectrum = DirectCast(GetNamedSpectrum("metal-Au-k"), PiecewiseLinearSpectrum)
                    Case Conductor.ConductorPresetsEnum.Iron
                        Me.m_Eta = New ColorF(2.9114, 2.9497, 2.5845)
                        Me.m_eta_spectrum = DirectCast(GetNamedSpectrum("iron_eta"), PiecewiseLinearSpectrum)
                        Me.m_K = New ColorF(3.0893, 2.9318, 2.767)
                        Me.m_k_spectrum = DirectCast(GetNamedSpectrum("iron_k"), PiecewiseLinearSpectrum)
                    Case Conductor.ConductorPresetsEnum.Lead
                        Me.m_Eta = New ColorF(1.91, 1.83, 1.44)
                        Me.m_eta_spectrum = DirectCast(GetNamedSpectrum("lead_eta"), PiecewiseLinearSpectrum)
                        Me.m_K = New ColorF(3.51, 3.4, 3.18)
                        Me.m_k_spectrum = DirectCast(GetNamedSpectrum("lead_k"), PiecewiseLinearSpectrum)
                    Case Conductor.ConductorPresetsEnum.Mercury
                        Me.m_Eta = New ColorF(2.0733, 1.5523, 1.0606)
                        Me.m_eta_spectrum = DirectCast(GetNamedSpectrum("mercury_eta"), PiecewiseLinearSpectrum)
                        Me.m_K = New ColorF(5.3383, 4.651, 3.8628)
                        Me.m_k_spectrum = DirectCast(GetNamedSpectrum("mercury_k"), PiecewiseLinearSpectrum)
                    Case Conductor.ConductorPresetsEnum.Platinum
                        Me.m_Eta = New ColorF(2.3757, 2.0847, 1.8453)
                        Me.m_eta_spectrum = DirectCast(GetNamedSpectrum("platinum_eta"), PiecewiseLinearSpectrum)
                        Me.m_K = New ColorF(4.2655, 3.7153, 3.1365)
                        Me.m_k_spectrum = DirectCast(GetNamedSpectrum("platinum_k"), PiecewiseLinearSpectrum)
                    Case Conductor.ConductorPresetsEnum.Silver
                        Me.m_Eta = New ColorF(0.15943, 0.14512, 0.13547)
                        Me.m_eta_spectrum = DirectCast(GetNamedSpectrum("metal-Ag-eta"), PiecewiseLinearSpectrum)
                        Me.m_K = New ColorF(3.9291, 3.19, 2.3808)
                        Me.m_k_spectrum = DirectCast(GetNamedSpectrum("metal-Ag-k"), PiecewiseLinearSpectrum)
                    Case Conductor.ConductorPresetsEnum.Titanium
                        Me.m_Eta = New ColorF(2.7407, 2.5418, 2.267)
                        Me.m_eta_spectrum = DirectCast(GetNamedSpectrum("metal-TiO2-eta"), PiecewiseLinearSpectrum)
                        Me.m_K = New ColorF(3.8143, 3.4345, 3.0385)
                        Me.m_k_spectrum = DirectCast(GetNamedSpectrum("metal-TiO2-k"), PiecewiseLinearSpectrum)
                    Case Conductor.ConductorPresetsEnum.Magnesium
                        Me.m_Eta = New ColorF(1.73101, 1.74077, 1.75471)
                        Me.m_eta_spectrum = DirectCast(GetNamedSpectrum("metal-MgO-eta"), PiecewiseLinearSpectrum)
                        ' Magnesium is the one preset whose K colour is all zero; its K spectrum
                        ' is still looked up by name.
                        Me.m_K = New ColorF(0.0, 0.0, 0.0)
                        Me.m_k_spectrum = DirectCast(GetNamedSpectrum("metal-MgO-k"), PiecewiseLinearSpectrum)
                    ' Custom loads nothing, which is how values edited through the Eta, K and
                    ' spectrum setters survive the write-back to Presets.
                    Case Conductor.ConductorPresetsEnum.Custom
                    ' In VB, Nothing for an enum is its zero value, so this matches that value
                    ' only when no earlier case did, and also leaves the fields unchanged.
                    Case Nothing
                End Select

                ' Raised only on a real preset change, and only after all four fields are loaded,
                ' so listeners read a consistent set.
                Fire_onChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Changes this instance's preset, reloading values and firing the event, and also returns a
    ''' separate new object built from the same preset.
    ''' </summary>
    Public Overrides Function GetPresetsByEnum(ByVal v_Valore As Object) As Object
        Me.Presets = CType(v_Valore, Conductor.ConductorPresetsEnum)
        ' The returned object runs its own constructor, so it has its own freshly loaded values
        ' rather than sharing this instance's fields.
        Return New ConductorPresetsType(Me.m_Presets)
    End Function

    ''' <summary>
    ''' Mirrors the table in the Presets setter value for value and name for name. If the two tables
    ''' differ, a loaded metal reads back as Custom on the next edit. Example: with Gold loaded,
    ''' setting K to (3.5, 2.3459, 1.7704) gives Custom; setting it back to (3.4242, 2.3459, 1.7704)
    ''' matches Gold again.
    ''' </summary>
    Private Function GetFresnelPresets() As Conductor.ConductorPresetsEnum
        Dim l_Presets As Conductor.ConductorPresetsEnum

        ' A metal matches only when both its colour pair and its spectrum pair do, so an edited
        ' value gives Custom. VB's And evaluates both operands, so every branch looks up both of
        ' its named spectra even when the colours already decide it.
        If (Me.m_Eta = New ColorF(1.3456, 0.96521, 0.61722) And Me.m_K = New ColorF(7.4746, 6.3995, 5.3031)) And
            (Me.m_eta_spectrum = DirectCast(GetNamedSpectrum("metal-Al-eta"), PiecewiseLinearSpectrum) And Me.m_k_spectrum = DirectCast(GetNamedSpectrum("metal-Al-k"), PiecewiseLinearSpectrum)) Then
            l_Presets = Conductor.ConductorPresetsEnum.Aluminium
        ElseIf (Me.m_Eta = New ColorF(0.444, 0.527, 1.094) And Me.m_K = New ColorF(3.695, 2.765, 1.829)) And
            (Me.m_eta_spectrum = DirectCast(GetNamedSpectrum("metal-CuZn-eta"), PiecewiseLinearSpectrum) And Me.m_k_spectrum = DirectCast(GetNamedSpectrum("metal-CuZn-k"), PiecewiseLinearSpectrum)) Then
            l_Presets = Conductor.ConductorPresetsEnum.Brass
        ElseIf (Me.m_Eta = New ColorF(0.27105, 0.67693, 1.3164) And Me.m_K = New ColorF(3.6092, 2.6248, 2.2921)) And
            (Me.m_eta_spectrum = DirectCast(GetNamedSpectrum("metal-Cu-eta"), PiecewiseLinearSpectrum) And Me.m_k_spectrum = DirectCast(GetNamedSpectrum("metal-Cu-k"), PiecewiseLinearSpectrum)) Then
            l_Presets = Conductor.ConductorPresetsEnum.Copper
        ElseIf (Me.m_Eta = New ColorF(0.18299, 0.42108, 1.3734) And Me.m_K = New ColorF(3.4242, 2.3459, 1.7704)) And
            (Me.m_eta_spectrum = DirectCast(GetNamedSpectrum("metal-Au-eta"), PiecewiseLinearSpectrum) And Me.m_k_spectrum = DirectCast(GetNamedSpectrum("metal-Au-k"), PiecewiseLinearSpectrum)) Then
            l_Presets = Conductor.ConductorPresetsEnum.Gold
        ElseIf (Me.m_Eta = New ColorF(2.9114, 2.9497, 2.5845) And Me.m_K = New ColorF(3.0893, 2.9318, 2.767)) And
            (Me.m_eta_spectrum = DirectCast(GetNamedSpectrum("iron_eta"), PiecewiseLinearSpectrum) And Me.m_k_spectrum = DirectCast(GetNamedSpectrum("iron_k"), PiecewiseLinearSpectrum)) Then
            l_Presets = Conductor.ConductorPresetsEnum.Iron
        ElseIf (Me.m_Eta = New ColorF(1.91, 1.83, 1.44) And Me.m_K = New ColorF(3.51, 3.4, 3.18)) And
            (Me.m_eta_spectrum = DirectCast(GetNamedSpectrum("lead_eta"), PiecewiseLinearSpectrum) And Me.m_k_spectrum = DirectCast(GetNamedSpectrum("lead_k"), PiecewiseLinearSpectrum)) Then
            l_Presets = Conductor.ConductorPresetsEnum.Lead
        ElseIf (Me.m_Eta = New ColorF(2.0733, 1.5523, 1.0606) And Me.m_K = New ColorF(5.3383, 4.651, 3.8628)) And
            (Me.m_eta_spectrum = DirectCast(GetNamedSpectrum("mercury_eta"), PiecewiseLinearSpectrum) And Me.m_k_spectrum = DirectCast(GetNamedSpectrum("mercury_k"), PiecewiseLinearSpectrum)) Then
            l_Presets = Conductor.ConductorPresetsEnum.Mercury
        ElseIf (Me.m_Eta = New ColorF(2.3757, 2.0847, 1.8453) And Me.m_K = New ColorF(4.2655, 3.7153, 3.1365)) And
            (Me.m_eta_spectrum = DirectCast(GetNamedSpectrum("platinum_eta"), PiecewiseLinearSpectrum) And Me.m_k_spectrum = DirectCast(GetNamedSpectrum("platinum_k"), PiecewiseLinearSpectrum)) Then
            l_Presets = Conductor.ConductorPresetsEnum.Platinum
        ElseIf (Me.m_Eta = New ColorF(0.15943, 0.14512, 0.13547) And Me.m_K = New ColorF(3.9291, 3.19, 2.3808)) And
            (Me.m_eta_spectrum = DirectCast(GetNamedSpectrum("metal-Ag-eta"), PiecewiseLinearSpectrum) And Me.m_k_spectrum = DirectCast(GetNamedSpectrum("metal-Ag-k"), PiecewiseLinearSpectrum)) Then
            l_Presets = Conductor.ConductorPresetsEnum.Silver
        ElseIf (Me.m_Eta = New ColorF(2.7407, 2.5418, 2.267) And Me.m_K = New ColorF(3.8143, 3.4345, 3.0385)) And
            (Me.m_eta_spectrum = DirectCast(GetNamedSpectrum("metal-TiO2-eta"), PiecewiseLinearSpectrum) And Me.m_k_spectrum = DirectCast(GetNamedSpectrum("metal-TiO2-k"), PiecewiseLinearSpectrum)) Then
            l_Presets = Conductor.ConductorPresetsEnum.Titanium
        ElseIf (Me.m_Eta = New ColorF(1.73101, 1.74077, 1.75471) And Me.m_K = New ColorF(0.0, 0.0, 0.0)) And
            (Me.m_eta_spectrum = DirectCast(GetNamedSpectrum("metal-MgO-eta"), PiecewiseLinearSpectrum) And Me.m_k_spectrum = DirectCast(GetNamedSpectrum("metal-MgO-k"), PiecewiseLinearSpectrum)) Then
            l_Presets = Conductor.ConductorPresetsEnum.Magnesium
        Else
            ' Any combination that matches no metal, including Nothing spectra for metals whose
            ' named lookup returns a value.
            l_Presets = Conductor.ConductorPresetsEnum.Custom
        End If

        Return l_Presets
    End Function
#End Region

#Region "Methods"
    ''' <summary>
    ''' Returns the same text for every preset, including the metals.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "Custom"
    End Function

    ''' <summary>
    ''' r_RenderSession must not be Nothing, because its lambda is read first. The RGB Eta is the
    ''' fallback whenever the session has no wavelengths, no spectrum is set, or the spectrum has no
    ''' lambdas.
    ''' </summary>
    Public Function getSpectralEta(ByRef r_RenderSession As RenderSession) As ColorF
        Dim l_Eta As ColorF = Me.m_Eta
        If Not IsNothing(r_RenderSession.lambda) AndAlso Not IsNothing(Me.m_eta_spectrum) Then
            With Me.m_eta_spectrum
                If Not IsNothing(.lambdas) Then
                    ' Samples the piecewise-linear spectrum at the session's wavelengths; the
                    ' sampled result is turned into a ColorF.
                    Dim S As SampledSpectrum = .Sample(r_RenderSession.lambda)
                    l_Eta = New ColorF(S)
                End If
            End With
        End If
        Return l_Eta
    End Function

    ''' <summary>
    ''' Same fallback rules as getSpectralEta, but uses the K colour and the K spectrum.
    ''' </summary>
    Public Function getSpectralK(ByRef r_RenderSession As RenderSession) As ColorF
        Dim l_K As ColorF = Me.m_K
        If Not IsNothing(r_RenderSession.lambda) AndAlso Not IsNothing(Me.m_k_spectrum) Then
            With Me.m_k_spectrum
                If Not IsNothing(.lambdas) Then
                    Dim S As SampledSpectrum = .Sample(r_RenderSession.lambda)
                    l_K = New ColorF(S)
                End If
            End With
        End If
        Return l_K
    End Function
#End Region

End Class
End Namespace
