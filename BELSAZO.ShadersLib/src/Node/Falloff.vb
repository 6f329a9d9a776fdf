' Implements a shader node that turns the angle between a surface normal and a direction into one
' scalar. It reads the Normal and Direction inputs, normalizes them, and takes the absolute dot
' product. That value is mapped through one of four curves chosen by a FalloffPresetsType: a
' cosine ramp, a fixed Fresnel approximation, a dielectric Fresnel driven by a refraction index,
' or a conductor Fresnel driven by refraction and absorption indices. The nested preset classes
' keep named presets and numeric values in step and forward their change events up to the node's
' changed notification. The node also saves and loads mode and material values as XML attributes,
' converting files of version 1.1 or lower, and registers its XML schemas.
Option Compare Text
Imports BELSAZO.File
Imports BELSAZO.Properties.Presets
Imports System.ComponentModel
Imports System.Drawing.Design

#Region "Node"
Namespace Node
#Region "Falloff"
  ''' <summary>
  ''' Nodo Falloff
  ''' </summary>
  Public NotInheritable Class Falloff
    Inherits BELSAZO.Node.SingleUnit

    ''' <summary>
    ''' Declared WithEvents, so m_Falloff_onChange follows whichever instance is assigned here,
    ''' including one assigned through FalloffType or Initialize.
    ''' </summary>
    Dim WithEvents m_Falloff As FalloffPresetsType
    ''' <summary>
    ''' Numbering starts at 1, so the default value 0 of an unassigned field of this type is not a
    ''' member; Get_Value returns 0 for it.
    ''' </summary>
    Public Enum FallOffTypeEnum
      Cosine = 1
      FresnelStandard = 2
      FresnelDielectric = 3
      FresnelConductor = 4
    End Enum
#Region "Fresnel"
    ''' <summary>
    ''' Custom is -1 and the named members are numbered implicitly from 0, so Ice is 0 and Crystal
    ''' is 8.
    ''' </summary>
    Public Enum FresnelDielectricPresetsEnum
      Custom = -1
      Ice
      Water
      Glass
      Sapphire
      Diamond
      Plastic
      Ruby
      Ivory
      Crystal
    End Enum
    ''' <summary>
    ''' Gold is 5 and the following members are 6, 7 and 8; 0 is not a member, so a new instance's
    ''' field never equals a named preset.
    ''' </summary>
    Public Enum FresnelConductorPresetsEnum
      Custom = -1
      Gold = 5
      Silver
      Copper
      Steel
    End Enum

    ''' <summary>
    ''' Base of the two Fresnel parameter sets, which also stands for "no Fresnel parameters". It
    ''' owns the onChange event that the subclasses raise through Fire_onChanged.
    ''' </summary>
    Public Class FresnelPresetsType
      Implements iPresets
      Public Event onChange()
      'Internal Copper Ior 0.617 Absorption Index 2.63 
      'Gold Ior 0.370 Absorption Index 2.82 
      'Mirror Silver Ior 0.177 Absorption Index 3.638

      Public Overridable Function GetPresetsByEnum(ByVal v_Valore As Object) As Object Implements iPresets.GetPresetsByEnum
        ' Ignores the argument and returns a fresh base instance.
        Return New FresnelPresetsType
      End Function
      Public Overrides Function ToString() As String Implements iPresets.ToString
        Return "No Fresnel"
      End Function
      ''' <summary>
      ''' None of the three Fresnel classes here overrides Equals, so this compares references: two
      ''' separate Glass instances are unequal.
      ''' </summary>
      Public Shared Operator =(ByVal A As FresnelPresetsType, ByVal B As FresnelPresetsType) As Boolean
        ' When either operand is Nothing the result is False, even when both are Nothing.
        If A Is Nothing Or B Is Nothing Then Return False
        Return A.Equals(B)
      End Operator
      Public Shared Operator <>(ByVal A As FresnelPresetsType, ByVal B As FresnelPresetsType) As Boolean
        ' Mirrors the = operator, so Nothing <> Nothing is True; setters that use <> as a guard
        ' therefore always assign when either side is Nothing.
        If A Is Nothing Or B Is Nothing Then Return True
        Return Not A.Equals(B)
      End Operator
      ''' <summary>
      ''' A VB event can only be raised from the class that declares it, so subclasses call this to
      ''' raise onChange.
      ''' </summary>
      Protected Sub Fire_onChanged()
        RaiseEvent onChange()
      End Sub
    End Class
    Public Class FresnelDielectricPresetsType
      Inherits FresnelPresetsType
      Dim m_Presets As FresnelDielectricPresetsEnum
      Dim m_RefractionIndex As Single
      ''' <summary>
      ''' Goes through the Presets setter rather than the field, so the setter's table supplies the
      ''' index and onChange is raised. The setter acts only when the value differs from the field's
      ''' current value.
      ''' </summary>
      Public Sub New(ByVal v_Presets As FresnelDielectricPresetsEnum)
        Me.Presets = v_Presets
      End Sub
      Public Sub New(ByVal v_Presets As FresnelDielectricPresetsEnum, ByVal v_RefractionIndex As Single)
        m_Presets = v_Presets
        m_RefractionIndex = v_RefractionIndex
        m_Presets = GetFresnelPresets()
      End Sub
      <Browsable(False)>
      <BELSAZO.Properties.PresetsEnum()>
      Public Property Presets() As FresnelDielectricPresetsEnum
        Get
          Return m_Presets
        End Get
        Set(ByVal value As FresnelDielectricPresetsEnum)
          ' Re-assigning the current preset changes nothing and raises no event.
          If m_Presets <> value Then
            m_Presets = value
            Select Case m_Presets
              Case Is = FresnelDielectricPresetsEnum.Diamond
                m_RefractionIndex = 2.42F
              Case Is = FresnelDielectricPresetsEnum.Glass
                m_RefractionIndex = 1.55F
              Case Is = FresnelDielectricPresetsEnum.Ice
                m_RefractionIndex = 1.31F
              Case Is = FresnelDielectricPresetsEnum.Sapphire
                m_RefractionIndex = 1.77F
              Case Is = FresnelDielectricPresetsEnum.Water
                m_RefractionIndex = 1.333F
              Case Is = FresnelDielectricPresetsEnum.Plastic
                m_RefractionIndex = 1.46F
              Case Is = FresnelDielectricPresetsEnum.Ruby
                m_RefractionIndex = 1.76F
              Case Is = FresnelDielectricPresetsEnum.Ivory
                m_RefractionIndex = 1.54F
              Case Is = FresnelDielectricPresetsEnum.Crystal
                m_RefractionIndex = 2.0F
              ' Custom keeps whatever index is already stored.
              Case Is = FresnelDielectricPresetsEnum.Custom
            End Select
            ' Reaches FalloffPresetsType.m_Fresnel_onChange and from there the node's changed
            ' notification.
            Me.Fire_onChanged()
          End If
        End Set
      End Property

      Public Property RefractionIndex() As Single
        Get
          Return m_RefractionIndex
        End Get
        Set(ByVal value As Single)
          If m_RefractionIndex <> value Then
            m_RefractionIndex = value
            ' Keeps the preset consistent with the number: typing 2.42 turns the preset into
            ' Diamond, and any value not in the table turns it into Custom.
            m_Presets = GetFresnelPresets()
            Me.Fire_onChanged()
          End If
        End Set
      End Property
      Public Overrides Function GetPresetsByEnum(ByVal v_Valore As Object) As Object
        ' Changes this instance first, which can raise onChange, and then returns a separate copy.
        Me.Presets = CType(v_Valore, FresnelDielectricPresetsEnum)
        ' The copy goes through the index-based constructor. Choosing Custom while the index is
        ' 1.55 therefore yields a copy whose preset is Glass.
        Return New FresnelDielectricPresetsType(Me.m_Presets, Me.m_RefractionIndex)
      End Function
      ''' <summary>
      ''' Exact Single comparisons against the same literals the Presets setter writes, so table
      ''' values round-trip. A value differing in any bit, such as one produced by arithmetic, gives
      ''' Custom.
      ''' </summary>
      Private Function GetFresnelPresets() As FresnelDielectricPresetsEnum
        If m_RefractionIndex = 1.31F Then Return FresnelDielectricPresetsEnum.Ice
        If m_RefractionIndex = 1.333F Then Return FresnelDielectricPresetsEnum.Water
        If m_RefractionIndex = 1.55F Then Return FresnelDielectricPresetsEnum.Glass
        If m_RefractionIndex = 1.77F Then Return FresnelDielectricPresetsEnum.Sapphire
        If m_RefractionIndex = 2.42F Then Return FresnelDielectricPresetsEnum.Diamond
        If m_RefractionIndex = 1.46F Then Return FresnelDielectricPresetsEnum.Plastic
        If m_RefractionIndex = 1.76F Then Return FresnelDielectricPresetsEnum.Ruby
        If m_RefractionIndex = 1.54F Then Return FresnelDielectricPresetsEnum.Ivory
        If m_RefractionIndex = 2.0F Then Return FresnelDielectricPresetsEnum.Crystal
        Return FresnelDielectricPresetsEnum.Custom
      End Function
      Public Overrides Function ToString() As String
        ' The index is formatted with FileManager.EngCultureInfo, not the current culture, and the
        ' text always starts with "Custom" whatever the preset.
        Return "Custom " & m_RefractionIndex.ToString(File.FileManager.EngCultureInfo)
      End Function
    End Class
    Public Class FresnelConductorPresetsType : Inherits FresnelPresetsType
      Dim m_Presets As FresnelConductorPresetsEnum
      Dim m_RefractionIndex As Single
      Dim m_AbsorptionIndex As Single
      ''' <summary>
      ''' Field starts at 0, which is not a member, so passing any named preset runs the setter and
      ''' fills both indices.
      ''' </summary>
      Public Sub New(ByVal v_Presets As FresnelConductorPresetsEnum)
        Me.Presets = v_Presets
      End Sub
      ''' <summary>
      ''' Both numbers decide the final preset through GetFresnelPresets, overriding v_Presets. The
      ''' values 0.177 and 3.638 give Silver whatever preset was passed.
      ''' </summary>
      Public Sub New(ByVal v_Presets As FresnelConductorPresetsEnum, ByVal v_RefractionIndex As Single, ByVal v_AbsorptionIndex As Single)
        m_Presets = v_Presets
        m_RefractionIndex = v_RefractionIndex
        m_AbsorptionIndex = v_AbsorptionIndex
        m_Presets = GetFresnelPresets()

      End Sub
      <Browsable(False)>
      <BELSAZO.Properties.PresetsEnum>
      Public Property Presets() As FresnelConductorPresetsEnum
        Get
          Return m_Presets
        End Get
        Set(ByVal value As FresnelConductorPresetsEnum)
          If m_Presets <> value Then
            m_Presets = value
            ' Custom has no case, so both stored indices are kept unchanged.
            Select Case m_Presets
              Case Is = FresnelConductorPresetsEnum.Gold
                m_RefractionIndex = 0.37F
                m_AbsorptionIndex = 2.82F
              Case Is = FresnelConductorPresetsEnum.Silver
                m_RefractionIndex = 0.177F
                m_AbsorptionIndex = 3.638F
              Case Is = FresnelConductorPresetsEnum.Copper
                m_RefractionIndex = 0.617F
                m_AbsorptionIndex = 2.63F
              Case Is = FresnelConductorPresetsEnum.Steel
                m_RefractionIndex = 2.485F
                m_AbsorptionIndex = 3.433F

            End Select
            Me.Fire_onChanged()
          End If
        End Set
      End Property

      Public Property RefractionIndex() As Single
        Get
          Return m_RefractionIndex
        End Get
        Set(ByVal value As Single)
          If m_RefractionIndex <> value Then
            m_RefractionIndex = value
            ' Re-derives the preset from the current pair, so changing only one index of a named
            ' preset turns it into Custom.
            m_Presets = GetFresnelPresets()
            Me.Fire_onChanged()
          End If
        End Set
      End Property

      Public Property AbsorptionIndex() As Single
        Get
          Return m_AbsorptionIndex
        End Get
        Set(ByVal value As Single)
          If m_AbsorptionIndex <> value Then
            m_AbsorptionIndex = value
            ' Same rule as RefractionIndex: both values must still match a table row to keep a
            ' named preset.
            m_Presets = GetFresnelPresets()
            Me.Fire_onChanged()
          End If
        End Set
      End Property

      Public Overrides Function GetPresetsByEnum(ByVal v_Valore As Object) As Object
        Me.Presets = CType(v_Valore, FresnelConductorPresetsEnum)
        ' Copy built from the numbers, so its preset is re-derived just as in the three-argument
        ' constructor.
        Return New FresnelConductorPresetsType(m_Presets, m_RefractionIndex, m_AbsorptionIndex)

      End Function
      Private Function GetFresnelPresets() As FresnelConductorPresetsEnum
        ' A named preset needs both values to equal its table row exactly; matching only one value
        ' gives Custom.
        If m_RefractionIndex = 0.617F And m_AbsorptionIndex = 2.63F Then Return FresnelConductorPresetsEnum.Copper
        If m_RefractionIndex = 0.37F And m_AbsorptionIndex = 2.82F Then Return FresnelConductorPresetsEnum.Gold
        If m_RefractionIndex = 0.177F And m_AbsorptionIndex = 3.638F Then Return FresnelConductorPresetsEnum.Silver
        If m_RefractionIndex = 2.485F And m_AbsorptionIndex = 3.433F Then Return FresnelConductorPresetsEnum.Steel
        Return FresnelConductorPresetsEnum.Custom
      End Function
      Public Overrides Function ToString() As String
        ' Produces "Custom" followed by the refraction index, "; " and the absorption index, both
        ' formatted with EngCultureInfo.
        Return "Custom " & m_RefractionIndex.ToString(File.FileManager.EngCultureInfo) & "; " & m_AbsorptionIndex.ToString(File.FileManager.EngCultureInfo)
      End Function
    End Class



#End Region
    '-----------------------------------------------------------------------------------------------------------------------------
    Public Class FalloffPresetsType : Implements iPresets
      Public Event onChange()
      ''' <summary>
      ''' Starts at 0, which is not a FallOffTypeEnum member, so the constructor's call to the
      ''' Presets setter always runs and builds the Fresnel sub-preset.
      ''' </summary>
      Private m_Presets As FallOffTypeEnum
      <BELSAZO.Properties.PresetsEnum>
      <Browsable(False)>
      Public Property Presets() As FallOffTypeEnum
        Get
          Return m_Presets
        End Get
        Set(ByVal value As FallOffTypeEnum)
          If m_Presets <> value Then
            m_Presets = value
            ' Every mode change replaces m_Fresnel, so earlier Fresnel values are lost. Dielectric
            ' starts as Glass (1.55), conductor as Silver (0.177; 3.638), and the other modes have
            ' no sub-preset.
            If m_Presets = FallOffTypeEnum.FresnelDielectric Then
              Me.m_Fresnel = New FresnelDielectricPresetsType(FresnelDielectricPresetsEnum.Glass)
            ElseIf m_Presets = FallOffTypeEnum.FresnelConductor Then
              Me.m_Fresnel = New FresnelConductorPresetsType(FresnelConductorPresetsEnum.Silver)

            Else
              m_Fresnel = Nothing
            End If
            RaiseEvent onChange()
          End If
        End Set
      End Property
      ''' <summary>
      ''' WithEvents, so assigning a new sub-preset moves the m_Fresnel_onChange handler to that
      ''' instance.
      ''' </summary>
      WithEvents m_Fresnel As FresnelPresetsType
      <TypeConverter(GetType(PresetsConverter))>
      <Editor(GetType(PresetsEditor), GetType(UITypeEditor))>
      Public Property Fresnel() As FresnelPresetsType
        Get
          Return m_Fresnel
        End Get
        Set(ByVal value As FresnelPresetsType)
          ' Uses the reference-based <> operator, so any different instance, or Nothing on either
          ' side, is stored. The setter raises no onChange of its own.
          If m_Fresnel <> value Then
            m_Fresnel = value
          End If
        End Set
      End Property

      Public Sub New(ByVal v_Presets As FallOffTypeEnum)
        Me.Presets = v_Presets
      End Sub
      Public Function GetPresetsByEnum(ByVal v_Valore As Object) As Object Implements iPresets.GetPresetsByEnum
        Me.Presets = CType(v_Valore, FallOffTypeEnum)
        ' The returned instance gets a fresh default sub-preset for its mode, not a copy of this
        ' instance's Fresnel values.
        Return New FalloffPresetsType(Me.m_Presets)
      End Function
      Public Overrides Function ToString() As String Implements iPresets.ToString
        Return ""
      End Function
      Public Shared Operator =(ByVal A As FalloffPresetsType, ByVal B As FalloffPresetsType) As Boolean
        If A Is Nothing Or B Is Nothing Then Return False
        ' Equal only when the modes match and the sub-presets compare equal by reference. Two
        ' Cosine presets both have Fresnel Nothing, and Nothing <> Nothing is True, so they
        ' compare unequal.
        Return (Not (A.m_Presets <> B.m_Presets Or A.m_Fresnel <> B.m_Fresnel))
      End Operator
      Public Shared Operator <>(ByVal A As FalloffPresetsType, ByVal B As FalloffPresetsType) As Boolean
        If A Is Nothing Or B Is Nothing Then Return True
        Return (A.m_Presets <> B.m_Presets Or A.m_Fresnel <> B.m_Fresnel)
      End Operator

      ''' <summary>
      ''' Relays a Fresnel parameter change outward, so an index edit reaches the node through
      ''' m_Falloff's onChange.
      ''' </summary>
      Private Sub m_Fresnel_onChange() Handles m_Fresnel.onChange
        RaiseEvent onChange()
      End Sub
    End Class


    ''' <summary>
    ''' Coseno tra Normale e Vista.
    ''' </summary>
    Public ReadOnly In_N As BELSAZO.Node.Connection.Point3D
    ''' <summary>
    ''' Second input, registered as "Direction"; its dot product with In_N drives every falloff
    ''' mode.
    ''' </summary>
    Public ReadOnly In_V As BELSAZO.Node.Connection.Point3D
    ''' <summary>
    ''' Connections must exist before Initialize runs, because Initialize writes their default
    ''' values.
    ''' </summary>
    Public Sub New()
      m_FileInfo = My.Resources.Messages.FileInfo
      In_N = New BELSAZO.Node.Connection.Point3D(Me)
      Me.m_colInConnection.Add(In_N, "Normal", False)
      In_V = New BELSAZO.Node.Connection.Point3D(Me)
      Me.m_colInConnection.Add(In_V, "Direction", False)
      Initialize()
    End Sub
    ''' <summary>
    ''' Shared by the constructor and Clear. It resets the name and key, zeroes both inputs and
    ''' installs a new Cosine falloff; any failure is rethrown wrapped in the library's exception
    ''' type.
    ''' </summary>
    Private Sub Initialize()
      Try
        MyBase.m_Name = "Falloff"
        MyBase.m_strKey = MyBase.m_Name
        In_N.SetValue(New Point3D(0, 0, 0))
        In_V.SetValue(New Point3D(0, 0, 0))
        Me.m_Falloff = New FalloffPresetsType(FallOffTypeEnum.Cosine)
      Catch ex As System.Exception
        Throw New BELSAZO.Exception.Exception(ex)
      End Try
    End Sub
    ''' <summary>
    ''' Declared Shadows, so only calls made through a Falloff-typed reference reach this version.
    ''' </summary>
    Public Shadows Sub Clear()
      Try

        ' Base reset runs first so Initialize's defaults are not overwritten afterwards.
        MyBase.Clear()
        Initialize()

      Catch ex As System.Exception
        Throw New BELSAZO.Exception.Exception(ex)
      End Try
    End Sub

    ''' <summary>
    ''' Holds no resources of its own; it defers to the base class and then marks the node disposed.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
      If Not m_Disposed Then
      End If
      MyBase.Dispose(disposing)
      m_Disposed = True
    End Sub

    <TypeConverter(GetType(PresetsConverter))>
    <Editor(GetType(PresetsEditor), GetType(UITypeEditor))>
    Public Property FalloffType() As FalloffPresetsType
      Get
        Return m_Falloff
      End Get
      Set(ByVal value As FalloffPresetsType)
        ' Assigning to the WithEvents field rebinds the change handler to the new instance; no
        ' change event is raised here.
        m_Falloff = value
      End Set
    End Property
    Protected Overloads Overrides Function GetElaborationUnit(ByVal parameter As BELSAZO.Node.Connection.ConnectionParameter) As Single
      ' The locals share their names with the fields, so the Me. prefix is what reaches the
      ' connection fields.
      Dim In_N = Me.In_N.GetValue(parameter)
      ' Normalizing makes the dot product in Get_Value a cosine.
      In_N.Normalize()
      Dim In_V = Me.In_V.GetValue(parameter)
      In_V.Normalize()
      Return Me.Get_Value(In_N, In_V)
    End Function
    Friend Function Get_Value(ByRef N As Point3D, ByRef V As Point3D) As Single
      Dim T As Single
      ' Abs makes the result independent of which side the normal faces: N·V of -0.8 and 0.8 both
      ' give 0.8.
      Dim NDotV As Single = Math.Abs(N.DOT(V))
      Select Case Me.m_Falloff.Presets
        Case Is = FallOffTypeEnum.Cosine
          ' Facing gives 0 and grazing gives 1; NDotV 0.25 gives 0.75.
          T = 1.0F - NDotV
        Case Is = FallOffTypeEnum.FresnelStandard
          T = Fresnel(NDotV)
        Case Is = FallOffTypeEnum.FresnelDielectric
          ' The cast relies on the sub-preset matching the mode, which FalloffPresetsType.Presets
          ' ensures when it builds the sub-preset.
          T = Get_Fresnel(CType(Me.m_Falloff.Fresnel, FresnelDielectricPresetsType).RefractionIndex, NDotV)
        Case Is = FallOffTypeEnum.FresnelConductor
          Dim l_FresConductorPresets = CType(Me.m_Falloff.Fresnel, FresnelConductorPresetsType)
          T = Me.FresnelConductor(NDotV, l_FresConductorPresets.RefractionIndex, l_FresConductorPresets.AbsorptionIndex)
      End Select
      Return T
    End Function


    ''' <summary>
    ''' Shape constant of the Fresnel approximation below; the two other constants there are derived
    ''' from it.
    ''' </summary>
    Const Kf = 1.12F
    ''' <summary>
    ''' Fresnel reflectance of a dielectric from index n and cosine C. For Glass, n = 1.55 and C = 1
    ''' give K = 1.55, A = (0.55/2.55)² ≈ 0.0465 and B = 1, so F ≈ 0.0465. At C = 0, A = 1 and B =
    ''' -1, so F = 1.
    ''' </summary>
    Private Function Get_Fresnel(ByVal sIOR As Single, ByVal C As Single) As Single
      '-------------------------------------------
      'sIOR indice di rifrazione del materiale (Sqrt s)
      'C= cos c
      'K = Sqrt s * s + c * c -1
      '-------------------------------------------
      Dim K As Single = sIOR * sIOR + C * C - 1
      ' A negative radicand (n below 1 at shallow angles) would make Sqrt return NaN, so K falls
      ' back to 1.
      If K < 0 Then
        K = 1
      Else
        K = CSng(Math.Sqrt(K))
      End If
      Dim A As Single = (K - C) * (K - C) / ((K + C) * (K + C))
      Dim B As Single = (C * (K + C) - 1) / (C * (K - C) + 1)
      Dim Fres As Single = A * (1.0F + B * B) * 0.5F
      ' Keeps the output within 0..1.
      Fres = modCommons.Clamp(Fres, 0, 1)
      Return Fres
    End Function
    ''' <summary>
    ''' X = 1 gives (1/1.2544 − 0.7971939)/68.64725 = 0, and X = 0 gives (1/0.0144 −
    ''' 0.7971939)/68.64725 = 1. The two constants are 1/Kf² and 1/(1−Kf)² − 1/Kf², which normalize
    ''' the curve to 0 when facing and 1 at grazing.
    ''' </summary>
    Private Function Fresnel(ByVal X As Single) As Single
      Dim Fres As Single = ((1.0F / ((1.0F - X - Kf) * (1.0F - X - Kf))) - 0.7971939F) / 68.64725F
      Return Fres
    End Function
    ''' <summary>
    ''' Compute reflection coefficient for electromagnetic waves in incident medium for parallel polarized light
    ''' </summary>
    Public Function F_c_pl(ByRef N As Point3D, ByRef L As Point3D, ByVal nt As Single, ByVal k As Single) As Single
      ' Uses the signed N·L without Abs.
      Dim NdotL = N.DOT(L)
      Dim A = (nt * nt + k * k) * NdotL * NdotL
      Dim l_Result = (A - 2 * nt * NdotL + 1) / (A + 2 * nt * NdotL + 1)
      Return l_Result
    End Function
    ''' <summary>
    ''' Compute reflection coefficient for electromagnetic waves in incident medium for perpendicular polarized light
    ''' </summary>
    Public Function F_c_pp(ByRef N As Point3D, ByRef L As Point3D, ByVal nt As Single, ByVal k As Single) As Single
      ' Computed from the dot product of the two vectors, like F_c_pl.
      Dim NdotL = N.DOT(L)
      Dim A = nt * nt + k * k
      Dim l_Result = (A - 2 * nt * NdotL + NdotL * NdotL) / (A + 2 * nt * NdotL + NdotL * NdotL)
      Return l_Result

    End Function
    ''' <summary>
    ''' Total reflection coefficient for electromagnetic waves in incident medium
    ''' </summary>
    Public Function F_c_R(ByRef N As Point3D, ByRef L As Point3D, ByVal nt As Single, ByVal k As Single) As Single
      ' Unpolarized reflectance as the mean of the parallel and perpendicular terms.
      Return (Me.F_c_pl(N, L, nt, k) + Me.F_c_pp(N, L, nt, k)) * 0.5F
    End Function
    ''' <summary>
    ''' Same result as F_c_R but from a precomputed cosine. For Silver with cosine 1, nt² + k² ≈
    ''' 13.2653 and a = 0.354, so both terms are 13.9113/14.6193 ≈ 0.9516. N_dot_L is passed ByRef
    ''' but only read.
    ''' </summary>
    Public Function FresnelConductor(ByRef N_dot_L As Single, ByVal nt As Single, ByVal k As Single) As Single
      'Compute reflection coefficient for electromagnetic waves in incident medium
      'as the mean of the parallel and perpendicular polarized (unpolarized) electromagnetic waves.
      'N_dot_L is the cosine of the angle of incidence,
      'nt is the refractive index of transmission medium,
      'k is the extinction coefficient for transmission medium
      Dim nt2 = nt * nt
      Dim k2 = k * k
      Dim a = (2 * nt * N_dot_L)
      Dim b = (N_dot_L * N_dot_L)
      Dim c = (nt2 + k2)
      Dim d = c * b
      Dim F_c_pl = ((d - a + 1) / (d + a + 1)) 'F_c_pl
      Dim e = (nt2 + k2 - a + b)
      Dim f = (nt2 + k2 + a + b)
      Dim F_c_pp = (e / f)
      Dim F_mtl = (F_c_pl + F_c_pp) * 0.5F
      Return F_mtl

    End Function
    ''' <summary>
    ''' Registers two schema versions, 2.0 and 1.1, for this node, each with the same four inner
    ''' schemas for the layers it builds on.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As List(Of Xml.SchemaType))
      '-------------------------------------------------------------------------------------------------------------------
      Dim f_Fschema As XML.SchemaType
      '-------------------------------------------------------------------------------------------------------------------
      'versione 2.0
      f_Fschema = New XML.SchemaType("BELSAZO.ShadersLib.Node.Falloff", "PlugIns/Schemas/BELSAZO.ShadersLib.Node.Falloff.v2.0.xsd", BELSAZO.ShadersLib.Resources.Schemas.ResourceManager, 2, "")
      '-------------------------------------------------------------------------------------------------------------------
      'inner schemas...
      '-------------------------------------------------------------------------------------------------------------------
      f_Fschema.InnerSchemas = New List(Of XML.SchemaType)
      f_Fschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
      f_Fschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
      f_Fschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
      f_Fschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.SingleUnit", "Schemas/BELSAZO.Node.SingleUnit.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
      ' Version 2.0 is appended before 1.1.
      Schemas.Add(f_Fschema)
      'versione 1.1
      f_Fschema = New XML.SchemaType("BELSAZO.ShadersLib.Node.Falloff", "PlugIns/Schemas/BELSAZO.ShadersLib.Node.Falloff.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1F, "")
      '-------------------------------------------------------------------------------------------------------------------
      'inner schemas...
      '-------------------------------------------------------------------------------------------------------------------
      f_Fschema.InnerSchemas = New List(Of XML.SchemaType)
      f_Fschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
      f_Fschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
      f_Fschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
      f_Fschema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.SingleUnit", "Schemas/BELSAZO.Node.SingleUnit.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
      Schemas.Add(f_Fschema)
      'End of Versions
      '-------------------------------------------------------------------------------------------------------------------


    End Sub
    ''' <summary>
    ''' Base attributes first, then the mode as its enum name. For a Silver conductor this writes
    ''' fallofftype FresnelConductor, fresneltype Silver, fresnel_ior 0.177 and fresnel_ioa 3.638.
    ''' </summary>
    Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
      MyBase.WriteAttributes(Attributes)
      '--------------------------------------------------------------

      Attributes.Add(New XML.Attribute("fallofftype", Me.m_Falloff.Presets.ToString))
      ' Only the two Fresnel modes have sub-parameters to store.
      Select Case Me.m_Falloff.Presets
        Case Is = Falloff.FallOffTypeEnum.FresnelDielectric
          Dim l_FresnelPresets As BELSAZO.ShadersLib.Node.Falloff.FresnelDielectricPresetsType = CType(Me.m_Falloff.Fresnel, FresnelDielectricPresetsType)
          Attributes.Add(New XML.Attribute("fresneltype", l_FresnelPresets.Presets.ToString))
          Attributes.Add(New XML.Attribute("fresnel_ior", l_FresnelPresets.RefractionIndex.ToString(File.FileManager.EngCultureInfo)))
        Case Is = Falloff.FallOffTypeEnum.FresnelConductor
          Dim l_FresnelPresets As BELSAZO.ShadersLib.Node.Falloff.FresnelConductorPresetsType = CType(Me.m_Falloff.Fresnel, FresnelConductorPresetsType)
          Attributes.Add(New XML.Attribute("fresneltype", l_FresnelPresets.Presets.ToString))
          Attributes.Add(New XML.Attribute("fresnel_ior", l_FresnelPresets.RefractionIndex.ToString(File.FileManager.EngCultureInfo)))
          Attributes.Add(New XML.Attribute("fresnel_ioa", l_FresnelPresets.AbsorptionIndex.ToString(File.FileManager.EngCultureInfo)))
      End Select

    End Sub
    ''' <summary>
    ''' Reads this node's attributes before the base class reads its own.
    ''' </summary>
    Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
      Dim l_Val As String
      l_Val = Attributes.Read("fallofftype", True)
      ' Versions 1.1 and lower used the name FresnelIOR for the dielectric mode. ToUpper plus
      ' Option Compare Text make the match case-insensitive.
      If m_FileVersion <= 1.1F And l_Val.ToUpper = "FRESNELIOR" Then
        m_Falloff.Presets = Falloff.FallOffTypeEnum.FresnelDielectric
      Else
        ' Enum.Parse without the ignoreCase flag is case-sensitive; the Object result is converted
        ' implicitly to the enum.
        m_Falloff.Presets = [Enum].Parse(GetType(Falloff.FallOffTypeEnum), l_Val)
      End If


      ' Setting Presets above already built the default sub-preset, Glass or Silver, whose values
      ' serve as the starting values below.
      If m_Falloff.Presets = Falloff.FallOffTypeEnum.FresnelDielectric Or m_Falloff.Presets = Falloff.FallOffTypeEnum.FresnelConductor Then
        Dim l_Val1 As String
        Dim v_RefractionIndex As Single = 0
        Dim v_AbsorptionIndex As Single = 0
        If m_Falloff.Presets = Falloff.FallOffTypeEnum.FresnelConductor Then
          Dim l_FresnelPresets As BELSAZO.ShadersLib.Node.Falloff.FresnelConductorPresetsType = CType(Me.m_Falloff.Fresnel, FresnelConductorPresetsType)
          Dim v_Fresnel = l_FresnelPresets.Presets
          v_RefractionIndex = l_FresnelPresets.RefractionIndex
          v_AbsorptionIndex = l_FresnelPresets.AbsorptionIndex
          If Not Attributes.Contains("fresneltype") Then
            l_Val1 = Attributes.Read("fresneltype", False)
            If l_Val1 IsNot Nothing Then
              v_Fresnel = [Enum].Parse(GetType(BELSAZO.ShadersLib.Node.Falloff.FresnelConductorPresetsEnum), l_Val1, False)
            End If
          End If
          If Not Attributes.Contains("fresnel_ior") Then
            l_Val1 = Attributes.Read("fresnel_ior", False)
            If l_Val1 IsNot Nothing Then
              v_RefractionIndex = Single.Parse(l_Val1, File.FileManager.EngCultureInfo)
              ' Versions 1.1 and lower stored the index scaled by 100, so a stored 155 becomes
              ' 1.55.
              If m_FileVersion <= 1.1F Then v_RefractionIndex /= 100
            End If
          End If
          If Not Attributes.Contains("fresnel_ioa") Then
            l_Val1 = Attributes.Read("fresnel_ioa", False)
            If l_Val1 IsNot Nothing Then
              v_AbsorptionIndex = Single.Parse(l_Val1, File.FileManager.EngCultureInfo)
            End If
          End If
          ' The constructor re-derives the preset from the two numbers, so the final preset
          ' depends on the indices rather than on the fresneltype text.
          m_Falloff.Fresnel = New BELSAZO.ShadersLib.Node.Falloff.FresnelConductorPresetsType(v_Fresnel, v_RefractionIndex, v_AbsorptionIndex)
        ElseIf m_Falloff.Presets = Falloff.FallOffTypeEnum.FresnelDielectric Then
          Dim l_FresnelPresets As BELSAZO.ShadersLib.Node.Falloff.FresnelDielectricPresetsType = CType(Me.m_Falloff.Fresnel, FresnelDielectricPresetsType)
          Dim v_Fresnel = l_FresnelPresets.Presets
          v_RefractionIndex = l_FresnelPresets.RefractionIndex
          If Not Attributes.Contains("fresneltype") Then
            l_Val1 = Attributes.Read("fresneltype", False)
            If l_Val1 IsNot Nothing Then
              v_Fresnel = [Enum].Parse(GetType(BELSAZO.ShadersLib.Node.Falloff.FresnelDielectricPresetsEnum), l_Val1, False)
            End If
          End If
          If Not Attributes.Contains("fresnel_ior") Then
            l_Val1 = Attributes.Read("fresnel_ior", False)
            If l_Val1 IsNot Nothing Then
              v_RefractionIndex = Single.Parse(l_Val1, File.FileManager.EngCultureInfo)
              If m_FileVersion <= 1.1F Then v_RefractionIndex /= 100
            End If
          End If
          ' Same as the conductor branch: the refraction index alone decides whether the result is
          ' a named preset or Custom.
          m_Falloff.Fresnel = New BELSAZO.ShadersLib.Node.Falloff.FresnelDielectricPresetsType(v_Fresnel, v_RefractionIndex)
        End If

      End If
      MyBase.ReadAttributes(Attributes)
    End Sub

    ''' <summary>
    ''' Any change in the falloff mode or its Fresnel values surfaces as the node's own changed
    ''' notification.
    ''' </summary>
    Private Sub m_Falloff_onChange() Handles m_Falloff.onChange
      MyBase.RaiseEvent_onChanged()
    End Sub
  End Class
#End Region
End Namespace
#End Region
