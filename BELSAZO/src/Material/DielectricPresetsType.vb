' Keeps a dielectric's refractive index as a single value and a named spectrum, tied together by a
' preset choice. Setting Presets loads both from fixed per-preset data and raises a change event.
' Editing Eta or EtaSpectrum runs the reverse path: GetFresnelPresets maps the current pair back
' to a preset, or to Custom. The three fields form one shared state that every property reads and
' writes. At render time getSpectralEta reads the spectrum at the session's first wavelength, or
' falls back to the single value.
Imports System.ComponentModel
Imports BELSAZO.Properties

Namespace Material
Partial Public Class DielectricPresetsType
    Inherits FresnelPresetsType

#Region "Declarations"
    ''' <summary>
    ''' The current preset, which always reflects the pair below. Custom means the pair belongs to
    ''' no preset and was written through Eta or EtaSpectrum.
    ''' </summary>
    Private m_Presets As Dielectric.DielectricPresetsEnum
    Private m_Eta As Single
    ''' <summary>
    ''' Can be Nothing, for example after construction with Custom, so getSpectralEta checks for it
    ''' before reading.
    ''' </summary>
    Private m_eta_spectrum As PiecewiseLinearSpectrum

    <Browsable(False)>
    Public Property Eta As Single
        Get
            Return m_Eta
        End Get

        Set
            ' The field is written before matching because GetFresnelPresets reads the fields, not
            ' the incoming value.
            m_Eta = Value
            ' The new value is matched back to a preset, which needs the spectrum to be that
            ' preset's too. Otherwise the preset becomes Custom and keeps the value.
            Presets = GetFresnelPresets()
        End Set
    End Property

    <Browsable(False)>
    Public Property EtaSpectrum As PiecewiseLinearSpectrum
        Get
            Return m_eta_spectrum
        End Get

        Set
            m_eta_spectrum = Value
            ' Matched back to a preset as Eta is: value and spectrum must both be the preset's.
            Presets = GetFresnelPresets()
        End Set
    End Property
#End Region

    ''' <summary>
    ''' The field starts as Custom, so any named preset passed here loads its value and spectrum.
    ''' </summary>
    Public Sub New(ByVal v_Presets As Dielectric.DielectricPresetsEnum)
        m_Presets = Dielectric.DielectricPresetsEnum.Custom
        ' Passing Custom here hits the early exit in the setter, so no event fires. The object
        ' then keeps the default Eta of 0 and a spectrum of Nothing.
        Presets = v_Presets
    End Sub

#Region "Properties"
    <Browsable(False)>
    <PresetsEnum>
    Public Property Presets As Dielectric.DielectricPresetsEnum
        Get
            Return m_Presets
        End Get

        Set
            ' The same preset neither reloads nor fires. So an Eta edit that stays Custom, such as
            ' 1.2 to 1.3, raises no change event.
            If m_Presets = Value Then Exit Property
            m_Presets = Value
            ' Each named case writes the value and spectrum as a pair, using the same constants
            ' and names that GetFresnelPresets tests, so a loaded preset maps back to itself.
            Select Case m_Presets
                Case Dielectric.DielectricPresetsEnum.Air
                    m_Eta = 1.0F
                    m_eta_spectrum = GetNamedSpectrum("air")
                Case Dielectric.DielectricPresetsEnum.Diamond
                    m_Eta = 2.418F
                    m_eta_spectrum = GetNamedSpectrum("diamond")
                Case Dielectric.DielectricPresetsEnum.Glass_BK7_Crown
                    m_Eta = 1.5103F
                    m_eta_spectrum = GetNamedSpectrum("glass-BK7")
                Case Dielectric.DielectricPresetsEnum.Glass_BAF10_Flint
                    m_Eta = 1.6592F
                    m_eta_spectrum = GetNamedSpectrum("glass-BAF10")
                Case Dielectric.DielectricPresetsEnum.Glass_FK51A
                    m_Eta = 1.475F
                    m_eta_spectrum = GetNamedSpectrum("glass-FK51A")
                Case Dielectric.DielectricPresetsEnum.Glass_LASF9
                    m_Eta = 1.8112F
                    m_eta_spectrum = GetNamedSpectrum("glass-LASF9")
                Case Dielectric.DielectricPresetsEnum.Glass_SF5
                    m_Eta = 1.6402F
                    m_eta_spectrum = GetNamedSpectrum("glass-F5")
                Case Dielectric.DielectricPresetsEnum.Glass_SF10
                    m_Eta = 1.6907F
                    m_eta_spectrum = GetNamedSpectrum("glass-F10")
                Case Dielectric.DielectricPresetsEnum.Glass_SF11
                    m_Eta = 1.7411F
                    m_eta_spectrum = GetNamedSpectrum("glass-F11")
                Case Dielectric.DielectricPresetsEnum.Glass_soda_lime
                    m_Eta = 1.5166F
                    m_eta_spectrum = GetNamedSpectrum("glass_soda_lime")
                Case Dielectric.DielectricPresetsEnum.Ice
                    m_Eta = 1.309F
                    m_eta_spectrum = GetNamedSpectrum("ice")
                Case Dielectric.DielectricPresetsEnum.Quartz
                    m_Eta = 1.544F
                    m_eta_spectrum = GetNamedSpectrum("quartz")
                Case Dielectric.DielectricPresetsEnum.Plastic
                    m_Eta = 1.46F
                    m_eta_spectrum = GetNamedSpectrum("plastic")
                Case Dielectric.DielectricPresetsEnum.Sapphire
                    m_Eta = 1.757F
                    m_eta_spectrum = GetNamedSpectrum("sapphire")
                Case Dielectric.DielectricPresetsEnum.Silicon
                    m_Eta = 3.678F
                    m_eta_spectrum = GetNamedSpectrum("silicon")
                Case Dielectric.DielectricPresetsEnum.Water
                    m_Eta = 1.329F
                    m_eta_spectrum = GetNamedSpectrum("water")
                ' Custom keeps whatever pair is already in the fields, which is how an edit
                ' through Eta survives the fall back to Custom.
                Case Dielectric.DielectricPresetsEnum.Custom
                    'do nothing
                Case Else
                    'do nothing
            End Select
            ' Raised only after both fields are set, so listeners read the new pair rather than a
            ' mix of old and new.
            Fire_onChanged()
        End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' This changes the preset on this instance as well as building the returned one.
    ''' </summary>
    Public Overrides Function GetPresetsByEnum(ByVal v_Valore As Object) As Object
        Presets = CType(v_Valore, Dielectric.DielectricPresetsEnum)

        ' The new instance loads its own pair from the preset. When the preset is Custom, it gets
        ' Eta 0 and no spectrum, not this instance's custom values.
        Return New DielectricPresetsType(m_Presets)
    End Function

    ''' <summary>
    ''' A preset matches only when both the value and the spectrum are its own. For example, 1.0
    ''' gives Air only with the air spectrum. With no match the result is Custom.
    ''' </summary>
    Private Function GetFresnelPresets() As Dielectric.DielectricPresetsEnum
        ' And does not short-circuit, so every named spectrum is looked up on each call.
        If SingleisEqual(m_Eta, 1.0F) And m_eta_spectrum = GetNamedSpectrum("air") Then Return Dielectric.DielectricPresetsEnum.Air
        ' The checks run top to bottom and the first match wins. Both the value and the spectrum
        ' name must equal those used in the Presets setter.
        If SingleisEqual(m_Eta, 2.418F) And m_eta_spectrum = GetNamedSpectrum("diamond") Then Return Dielectric.DielectricPresetsEnum.Diamond
        If SingleisEqual(m_Eta, 1.5103F) And m_eta_spectrum = GetNamedSpectrum("glass-BK7") Then Return Dielectric.DielectricPresetsEnum.Glass_BK7_Crown
        If SingleisEqual(m_Eta, 1.6592F) And m_eta_spectrum = GetNamedSpectrum("glass-BAF10") Then Return Dielectric.DielectricPresetsEnum.Glass_BAF10_Flint
        If SingleisEqual(m_Eta, 1.475F) And m_eta_spectrum = GetNamedSpectrum("glass-FK51A") Then Return Dielectric.DielectricPresetsEnum.Glass_FK51A
        If SingleisEqual(m_Eta, 1.8112F) And m_eta_spectrum = GetNamedSpectrum("glass-LASF9") Then Return Dielectric.DielectricPresetsEnum.Glass_LASF9
        If SingleisEqual(m_Eta, 1.6402F) And m_eta_spectrum = GetNamedSpectrum("glass-F5") Then Return Dielectric.DielectricPresetsEnum.Glass_SF5
        If SingleisEqual(m_Eta, 1.6907F) And m_eta_spectrum = GetNamedSpectrum("glass-F10") Then Return Dielectric.DielectricPresetsEnum.Glass_SF10
        If SingleisEqual(m_Eta, 1.7411F) And m_eta_spectrum = GetNamedSpectrum("glass-F11") Then Return Dielectric.DielectricPresetsEnum.Glass_SF11
        If SingleisEqual(m_Eta, 1.5166F) And m_eta_spectrum = GetNamedSpectrum("glass_soda_lime") Then Return Dielectric.DielectricPresetsEnum.Glass_soda_lime
        If SingleisEqual(m_Eta, 1.309F) And m_eta_spectrum = GetNamedSpectrum("ice") Then Return Dielectric.DielectricPresetsEnum.Ice
        If SingleisEqual(m_Eta, 1.544F) And m_eta_spectrum = GetNamedSpectrum("quartz") Then Return Dielectric.DielectricPresetsEnum.Quartz
        If SingleisEqual(m_Eta, 1.46F) And m_eta_spectrum = GetNamedSpectrum("plastic") Then Return Dielectric.DielectricPresetsEnum.Plastic
        If SingleisEqual(m_Eta, 1.757F) And m_eta_spectrum = GetNamedSpectrum("sapphire") Then Return Dielectric.DielectricPresetsEnum.Sapphire
        If SingleisEqual(m_Eta, 3.678F) And m_eta_spectrum = GetNamedSpectrum("silicon") Then Return Dielectric.DielectricPresetsEnum.Silicon
        If SingleisEqual(m_Eta, 1.329F) And m_eta_spectrum = GetNamedSpectrum("water") Then Return Dielectric.DielectricPresetsEnum.Water

        ' Reached whenever no pair matches, including a preset value paired with another preset's
        ' spectrum, such as 2.418 with the water spectrum.
        Return Dielectric.DielectricPresetsEnum.Custom
    End Function

    Public Overrides Function ToString() As String
        ' Shows only the preset name, so every custom pair displays as Custom whatever its value.
        Return m_Presets.ToString()
    End Function


    ''' <summary>
    ''' Returns the spectral value at the first wavelength being rendered. It uses the single value
    ''' when the session has no wavelengths or there is no spectrum or it has no points.
    ''' </summary>
    Public Function getSpectralEta(ByRef r_RenderSession As RenderSession) As Single
        ' Falls back to the single value, which is also what a Custom object without a spectrum
        ' uses.
        Dim l_m As Single = m_Eta

        ' Both must be present, since the lookup below needs the session's wavelengths and the
        ' spectrum's items.
        If Not IsNothing(r_RenderSession.lambda) AndAlso Not IsNothing(m_eta_spectrum) Then
            With m_eta_spectrum
                ' The point count is checked on lambdas, while the lookup uses items.
                If .lambdas.Length > 0 Then
                    ' Only the first entry of the session's wavelengths is read; any further
                    ' wavelengths in the session do not affect the result.
                    l_m = .items(r_RenderSession.lambda.lambda(0))
                End If
            End With
        End If

        ' Returns either the spectral lookup or the untouched single value.
        Return l_m
    End Function

#End Region

End Class
End Namespace
