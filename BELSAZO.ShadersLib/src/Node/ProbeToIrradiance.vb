' Turns an environment image into nine per-channel spherical-harmonic coefficients and evaluates
' them as a colour node. Setting a file name loads the image as HDR or bitmap according to its
' extension. Each pixel inside the centred disc is then projected onto the coefficients.
' GetElaboration rebuilds a colour for the direction on the Point input from those coefficients,
' then applies the node's exposure and gamma. The coefficients are saved as one text attribute,
' and ReadAttributes restores them before the file name so a non-zero set skips the pixel pass on
' load. Option Compare Text makes the file's string comparisons case-insensitive.
Option Compare Text

Imports BELSAZO.Node
Imports BELSAZO.File
Imports BELSAZO.Drawing
Imports BELSAZO.AttributeEditors
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.IO

Namespace Node

    Public NotInheritable Class ProbeToIrradiance

        Inherits NColorF

        Implements iBitmap

#Region "Declarations"

        ''' <summary>
        ''' Three-Single scratch colour that accumulates one coefficient per channel. arCol is
        ''' allocated only by New(True), so an instance made any other way has no array and cannot
        ''' be indexed or passed to ToColor.
        ''' </summary>
        Private Structure ArrayColorPoint

            Public Shared ReadOnly [Default] As BoundingBox = New BoundingBox(True)
            Dim arCol() As Single

            Public Sub New(ByVal bGetDefault As Boolean)
                If bGetDefault Then
                    Call Me.Initialize()
                End If
            End Sub

            ''' <summary>
            ''' Allocates indices 0 to 2 (R, G, B), all zero, so a fresh instance can be summed into
            ''' directly.
            ''' </summary>
            Sub Initialize()
                ReDim Me.arCol(2)
            End Sub

            Public Function ToColor() As BELSAZO.Color.ColorF
                Return New BELSAZO.Color.ColorF(arCol(0), arCol(1), arCol(2))
            End Function


        End Structure

        ''' <summary>
        ''' Nine RGB coefficients. The declared order L00, L1_1, L10, L11, L2_2, L2_1, L20, L21, L22
        ''' is the order of the text form and of m_arPrefilter indices 0 to 8.
        ''' </summary>
        Public Structure Prefilter_Type

            Implements IFormattable
            Implements IParseable(Of Prefilter_Type)

            Public L00 As Color.ColorF
            Public L1_1 As Color.ColorF
            Public L10 As Color.ColorF
            Public L11 As Color.ColorF
            Public L2_2 As Color.ColorF
            Public L2_1 As Color.ColorF
            Public L20 As Color.ColorF
            Public L21 As Color.ColorF
            Public L22 As Color.ColorF

            ''' <summary>
            ''' All-zero value that the class uses to mean no coefficients are known; the Prefilter
            ''' setter and ReadAttributes both test against it.
            ''' </summary>
            Public Shared Zero As New Prefilter_Type(
                    Color.ColorF.Zero, Color.ColorF.Zero, Color.ColorF.Zero,
                    Color.ColorF.Zero, Color.ColorF.Zero, Color.ColorF.Zero,
                    Color.ColorF.Zero, Color.ColorF.Zero, Color.ColorF.Zero)

            Public Sub New(ByVal v_L00 As Color.ColorF,
                    ByVal v_L1_1 As Color.ColorF, ByVal v_L10 As Color.ColorF,
                    ByVal v_L11 As Color.ColorF, ByVal v_L2_2 As Color.ColorF,
                    ByVal v_L2_1 As Color.ColorF, ByVal v_L20 As Color.ColorF,
                    ByVal v_L21 As Color.ColorF, ByVal v_L22 As Color.ColorF)

                Me.L00 = v_L00
                Me.L1_1 = v_L1_1
                Me.L10 = v_L10
                Me.L11 = v_L11
                Me.L2_2 = v_L2_2
                Me.L2_1 = v_L2_1
                Me.L20 = v_L20
                Me.L21 = v_L21
                Me.L22 = v_L22

            End Sub

            ''' <summary>
            ''' Joins the nine colours with single spaces in declaration order. The format argument
            ''' is ignored and only formatProvider reaches each colour's ToString, so Parse can read
            ''' the result back only if each colour writes exactly three space-separated numbers.
            ''' </summary>
            Public Overloads Function ToString(ByVal format As String,
                    ByVal formatProvider As System.IFormatProvider) As String Implements System.IFormattable.ToString

                Dim tmpS As String
                tmpS = L00.ToString(formatProvider) & " "
                tmpS &= L1_1.ToString(formatProvider) & " "
                tmpS &= L10.ToString(formatProvider) & " "
                tmpS &= L11.ToString(formatProvider) & " "
                tmpS &= L2_2.ToString(formatProvider) & " "
                tmpS &= L2_1.ToString(formatProvider) & " "
                tmpS &= L20.ToString(formatProvider) & " "
                tmpS &= L21.ToString(formatProvider) & " "
                tmpS &= L22.ToString(formatProvider)
                Return tmpS
            End Function

            ''' <summary>
            ''' Discards format and always formats with FileManager.EngCultureInfo, so output from
            ''' the parameterless ToString does not depend on the current culture.
            ''' </summary>
            Public Overloads Function ToString(ByVal format As String) As String
                Return ToString("", File.FileManager.EngCultureInfo)
            End Function

            Public Overrides Function ToString() As String
                Return ToString("")
            End Function

            Public Overloads Function ToString(ByVal formatProvider As System.IFormatProvider) As String
                Return ToString("", formatProvider)
            End Function

            ''' <summary>
            ''' Needs exactly 27 tokens after splitting on single spaces, read three at a time as R,
            ''' G, B for coefficients 0 to 8. Each number is parsed with EngCultureInfo whatever
            ''' formatProvider is passed. It is an instance method but reads nothing from the
            ''' instance, so any value, such as m_Prefilter, can be used to call it.
            ''' </summary>
            Public Overloads Function Parse(ByVal Value As String,
                    ByVal formatProvider As System.IFormatProvider) As Prefilter_Type Implements IParseable(Of Prefilter_Type).Parse
                Dim arResult() As String
                Dim arColorPoint(8) As ArrayColorPoint
                Try
                    arResult = Split(Value, " ")
                    ' Doubled or trailing spaces produce extra empty tokens, for example 28 from
                    ' one trailing space, and fall into the mismatch branch.
                    If arResult.Length = 27 Then
                        For i As Integer = 0 To 8
                            arColorPoint(i) = New ArrayColorPoint(True)
                            For j As Integer = 0 To 2
                                arColorPoint(i).arCol(j) = Single.Parse(arResult(i * 3 + j), File.FileManager.EngCultureInfo)
                            Next
                        Next

                        Return New Prefilter_Type(
                            arColorPoint(0).ToColor, arColorPoint(1).ToColor, arColorPoint(2).ToColor,
                            arColorPoint(3).ToColor, arColorPoint(4).ToColor, arColorPoint(5).ToColor,
                            arColorPoint(6).ToColor, arColorPoint(7).ToColor, arColorPoint(8).ToColor)

                    Else
                        Throw New System.Exception()
                    End If
                Catch ex As System.Exception
                    ' A wrong token count and a number that fails to parse both surface as this
                    ' one exception, with the cause kept as the inner exception.
                    Throw New System.Exception("Prefilter type mismatch", ex)
                End Try

            End Function

            Public Overloads Function Parse(ByVal Value As String) As Prefilter_Type
                Return Parse(Value, File.FileManager.EngCultureInfo)
            End Function

            ''' <summary>
            ''' Equal only when all nine colours compare equal under ColorF's own operator; &lt;&gt;
            ''' below is its exact negation.
            ''' </summary>
            Public Shared Operator =(ByVal A As Prefilter_Type, ByVal B As Prefilter_Type) As Boolean
                If A.L00 <> B.L00 Then Return False
                If A.L1_1 <> B.L1_1 Then Return False
                If A.L10 <> B.L10 Then Return False
                If A.L11 <> B.L11 Then Return False
                If A.L2_1 <> B.L2_1 Then Return False
                If A.L2_2 <> B.L2_2 Then Return False
                If A.L20 <> B.L20 Then Return False
                If A.L21 <> B.L21 Then Return False
                If A.L22 <> B.L22 Then Return False
                Return True
            End Operator

            Public Shared Operator <>(ByVal A As Prefilter_Type, ByVal B As Prefilter_Type) As Boolean
                If A.L00 <> B.L00 Then Return True
                If A.L1_1 <> B.L1_1 Then Return True
                If A.L10 <> B.L10 Then Return True
                If A.L11 <> B.L11 Then Return True
                If A.L2_1 <> B.L2_1 Then Return True
                If A.L2_2 <> B.L2_2 Then Return True
                If A.L20 <> B.L20 Then Return True
                If A.L21 <> B.L21 Then Return True
                If A.L22 <> B.L22 Then Return True
                Return False
            End Operator

        End Structure

        ''' <summary>
        ''' Out_Color is the node's only output, and In_Point supplies the direction evaluated on
        ''' each call.
        ''' </summary>
        Public ReadOnly Out_Color As Connection.Color
        Public ReadOnly In_Point As Connection.Point3D

        ''' <summary>
        ''' Exposure is in stops and gamma divides the exponent. GetPrefilterValue uses only the
        ''' precalculated 2 ^ exposure and 1 / gamma, so those must be refreshed whenever the raw
        ''' values change, as Initialize and the setters do.
        ''' </summary>
        Protected m_Exposure As Single
        Protected m_Gamma As Single
        Private m_GammaPrecalc As Single
        Private m_ExposurePrecalc As Single

        Private m_Image As ImageBase
        ''' <summary>
        ''' Final scale on every channel, applied just before clamping at zero. The images already
        ''' give colours in 0..1 (radiance for HDR), so no byte scale is left to undo.
        ''' </summary>
        Private cstColorCoeff As Single = 1.0F
        ''' <summary>
        ''' Set only while ReadAttributes assigns FileName, so the setter keeps the coefficients
        ''' just read from XML instead of rescanning the image.
        ''' </summary>
        Private m_JustPrefiltered As Boolean
        ''' <summary>
        ''' True once m_Prefilter holds real coefficients. Get_Prefilter_HDRDiffuseMap scans pixels
        ''' only when this is False, and the FileName setter clears it before asking for a new scan.
        ''' </summary>
        Private m_Prefiltered As Boolean
        Private m_Prefilter As Prefilter_Type
        ''' <summary>
        ''' Running sums per coefficient and channel during a scan, in Prefilter_Type order. They
        ''' are recreated at the start of each scan and copied into m_Prefilter at its end.
        ''' </summary>
        Private m_arPrefilter(8) As ArrayColorPoint
        ''' <summary>
        ''' Weights used only in GetPrefilterValue when the nine coefficients are turned back into a
        ''' colour for a direction.
        ''' </summary>
        Private Const cstPref_c1 As Single = 0.429043F
        Private Const cstPref_c2 As Single = 0.511664F
        Private Const cstPref_c3 As Single = 0.743125F
        Private Const cstPref_c4 As Single = 0.886227F
        Private Const cstPref_c5 As Single = 0.247708F

#End Region

#Region "Initialize"

        ''' <summary>
        ''' The connections are created and registered before Initialize, which writes a default
        ''' into In_Point and so needs it to exist.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Me.m_FileInfo = My.Resources.Messages.FileInfo
            Me.Out_Color = New Connection.Color(Me)
            Me.m_colOutConnection.Add(Out_Color, "Color", False)
            Me.In_Point = New Connection.Point3D(Me)
            Me.m_colInConnection.Add(In_Point, "Point", False)
            Me.Initialize()
        End Sub

        Private Sub Initialize()
            Try
                Me.m_Name = "ProbeToIrradiance"
                Me.In_Point.SetValue(Point3D.Zero)
                Me.m_Exposure = 0
                Me.m_Gamma = 1.0F
                ' Exposure 0 and gamma 1 give factors 2^0 = 1 and 1/1 = 1, so a fresh node leaves
                ' evaluated colours unscaled.
                Me.m_ExposurePrecalc = 2 ^ Me.m_Exposure
                Me.m_GammaPrecalc = 1 / Me.m_Gamma
                Me.m_Prefilter.L00 = Color.ColorF.Zero
                Me.m_Prefilter.L1_1 = Color.ColorF.Zero
                Me.m_Prefilter.L10 = Color.ColorF.Zero
                Me.m_Prefilter.L11 = Color.ColorF.Zero
                Me.m_Prefilter.L2_1 = Color.ColorF.Zero
                Me.m_Prefilter.L2_2 = Color.ColorF.Zero
                Me.m_Prefilter.L20 = Color.ColorF.Zero
                Me.m_Prefilter.L21 = Color.ColorF.Zero
                Me.m_Prefilter.L22 = Color.ColorF.Zero
                ' The whole structure ends as Zero and m_Prefiltered as False, so after a Clear
                ' the next file name change forces a scan.
                Me.m_Prefilter = Prefilter_Type.Zero
                Me.m_Prefiltered = False
                Me.m_JustPrefiltered = False
            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

        Overrides Sub Clear()
            Try
                MyBase.Clear()
                Me.Initialize()
            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Connections and image are released only on an explicit dispose, but the image reference
        ''' is dropped in either case. Once m_Disposed is set, a second call does nothing beyond
        ''' passing to the base class.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not Me.m_Disposed Then
                If disposing Then
                    CType(Me.Out_Color, IDisposable).Dispose()
                    CType(Me.In_Point, IDisposable).Dispose()
                    If Not Me.m_Image Is Nothing Then _
                        CType(Me.m_Image, IDisposable).Dispose()
                End If
                Me.m_Image = Nothing
            End If
            MyBase.Dispose(disposing)
            Me.m_Disposed = True
        End Sub

#End Region

#Region "Properties"

        Public Property Exposure() As Single Implements iBitmap.Exposure
            Get
                Return Me.m_Exposure
            End Get

            Set(ByVal Value As Single)
                ' Only a real change refreshes the factor and raises onChanged. For example,
                ' Exposure -1 gives 2^-1 = 0.5, halving every channel before gamma.
                If Me.m_Exposure <> Value Then
                    Me.m_Exposure = Value
                    Me.m_ExposurePrecalc = 2 ^ Me.m_Exposure
                    MyBase.RaiseEvent_onChanged()
                End If
            End Set
        End Property

        Public Property Gamma() As Single Implements iBitmap.Gamma
            Get
                Return Me.m_Gamma
            End Get

            Set(ByVal Value As Single)
                ' Stores the reciprocal used as the exponent. Gamma 2.2 gives about 0.4545, so a
                ' scaled channel of 0.25 becomes about 0.53.
                If Me.m_Gamma <> Value Then
                    Me.m_Gamma = Value
                    Me.m_GammaPrecalc = 1 / Me.m_Gamma
                    MyBase.RaiseEvent_onChanged()
                End If
            End Set
        End Property

        <Editor(GetType(FileNameEditorBMP), GetType(UITypeEditor))>
        Public Property FileName() As String Implements iBitmap.FileName
            Get
                If Me.m_Image Is Nothing Then
                    Return ""
                Else
                    Return Me.m_Image.FileName
                End If
            End Get

            Set(ByVal Value As String)
                ' The extension chooses the image class and is compared in upper case, so .hdr
                ' also counts. An image already of the right class is kept; otherwise the old one
                ' is disposed and replaced. Any other name, including an empty one, yields a
                ' Drawing.Bitmap.
                If Path.GetExtension(Value).ToUpper = ".HDR" Then
                    If TypeOf Me.m_Image IsNot HDR Then
                        If Not Me.m_Image Is Nothing Then CType(Me.m_Image, IDisposable).Dispose()
                        Me.m_Image = New HDR
                    End If
                Else
                    If TypeOf Me.m_Image IsNot Drawing.Bitmap Then
                        If Not Me.m_Image Is Nothing Then CType(Me.m_Image, IDisposable).Dispose()
                        Me.m_Image = New Drawing.Bitmap
                    End If
                End If
                ' The image's Bifilter is forced on and its exposure and gamma are set to 0 and 1.
                ' The scan therefore reads unscaled pixels, and the node's own Exposure and Gamma
                ' are applied only once, in GetPrefilterValue.
                Me.m_Image.Bifilter = True
                Me.m_Image.Exposure = 0.0F
                Me.m_Image.Gamma = 1.0F

                ' Under Option Compare Text this comparison ignores case, so a name changed only
                ' in case neither reloads nor rescans. A real change rescans the new image unless
                ' ReadAttributes has just supplied coefficients.
                If Me.m_Image.FileName <> Value Then
                    Me.m_Image.FileName = Value
                    If Not Me.m_JustPrefiltered Then
                        Me.m_Prefiltered = False
                        Me.Get_Prefilter_HDRDiffuseMap()
                    End If
                    MyBase.RaiseEvent_onChanged()
                End If
            End Set
        End Property

        Public ReadOnly Property Size As System.Drawing.Size Implements iBitmap.Size
            Get
                If Me.m_Image Is Nothing Then
                    Return System.Drawing.Size.Empty
                Else
                    Return Me.m_Image.Size
                End If
            End Get
        End Property

        Public Overloads ReadOnly Property Image As ImageBase Implements iBitmap.Image
            Get
                Return Me.m_Image
            End Get
        End Property

        ''' <summary>
        ''' FileName always sets the image's Bifilter to True, so this stays True.
        ''' </summary>
        <Browsable(False)> Public Property Bifilter As Boolean Implements iBitmap.Bifilter
            Get
                Return True
            End Get
            Set(ByVal Value As Boolean)
            End Set
        End Property

        Friend Property Prefilter As Prefilter_Type
            Get
                Return Me.m_Prefilter
            End Get

            Set(ByVal Value As Prefilter_Type)
                ' Assigning a different value marks the coefficients valid unless it is Zero.
                ' Assigning the value already held changes nothing, m_Prefiltered included.
                If Value <> Me.m_Prefilter Then
                    Me.m_Prefiltered = Value <> Prefilter_Type.Zero
                    Me.m_Prefilter = Value
                End If
            End Set
        End Property

#End Region

#Region "Functions"

        ''' <summary>
        ''' Rebuilds the colour for direction D from m_Prefilter using one quadratic polynomial in
        ''' D's components per channel, then applies exposure, gamma and the final clamp. D is used
        ''' as given, without normalising, so its length changes the result.
        ''' </summary>
        Private Function GetPrefilterValue(ByVal D As Point3D) As Color.ColorF

            Dim Result As Color.ColorF
            Dim vx2 As Single = D.X * D.X
            Dim vy2 As Single = D.Y * D.Y
            Dim vz2 As Single = D.Z * D.Z
            Dim vxy As Single = D.X * D.Y
            Dim vyz As Single = D.Y * D.Z
            Dim vxz As Single = D.X * D.Z
            With Me.m_Prefilter
                Result = New Color.ColorF(
                cstPref_c1 * .L22.R * (vx2 - vy2) + cstPref_c3 * .L20.R * vz2 + cstPref_c4 * .L00.R - cstPref_c5 * .L20.R + 2.0! * cstPref_c1 * (.L2_2.R * vxy + .L21.R * vxz + .L2_1.R * vyz) + 2.0! * cstPref_c2 * (.L11.R * D.X + .L1_1.R * D.Y + .L10.R * D.Z),
                cstPref_c1 * .L22.G * (vx2 - vy2) + cstPref_c3 * .L20.G * vz2 + cstPref_c4 * .L00.G - cstPref_c5 * .L20.G + 2.0! * cstPref_c1 * (.L2_2.G * vxy + .L21.G * vxz + .L2_1.G * vyz) + 2.0! * cstPref_c2 * (.L11.G * D.X + .L1_1.G * D.Y + .L10.G * D.Z),
                cstPref_c1 * .L22.B * (vx2 - vy2) + cstPref_c3 * .L20.B * vz2 + cstPref_c4 * .L00.B - cstPref_c5 * .L20.B + 2.0! * cstPref_c1 * (.L2_2.B * vxy + .L21.B * vxz + .L2_1.B * vyz) + 2.0! * cstPref_c2 * (.L11.B * D.X + .L1_1.B * D.Y + .L10.B * D.Z))
            End With

            ' A negative base raised to a fractional power gives no real number, so the power is
            ' taken on the magnitude and the sign restored. With exposure 1 and gamma 2, R = 0.125
            ' becomes (0.125 * 2) ^ 0.5 = 0.5, and R = -0.125 becomes -0.5.
            If Result.R < 0 Then
                Result.R = -CType(Math.Abs(Result.R * Me.m_ExposurePrecalc) ^ Me.m_GammaPrecalc, Single)
            Else
                Result.R = CType((Result.R * Me.m_ExposurePrecalc) ^ Me.m_GammaPrecalc, Single)
            End If
            If Result.G < 0 Then
                Result.G = -CType(Math.Abs(Result.G * Me.m_ExposurePrecalc) ^ Me.m_GammaPrecalc, Single)
            Else
                Result.G = CType((Result.G * Me.m_ExposurePrecalc) ^ Me.m_GammaPrecalc, Single)
            End If
            If Result.B < 0 Then
                Result.B = -CType(Math.Abs(Result.B * Me.m_ExposurePrecalc) ^ Me.m_GammaPrecalc, Single)
            Else
                Result.B = CType((Result.B * Me.m_ExposurePrecalc) ^ Me.m_GammaPrecalc, Single)
            End If
            ' Any channel still negative after the final scale is clamped to zero, so negative
            ' lobes of the reconstruction never reach the output.
            Result.R = QuickMax(Result.R * Me.cstColorCoeff, 0.0F)
            Result.G = QuickMax(Result.G * Me.cstColorCoeff, 0.0F)
            Result.B = QuickMax(Result.B * Me.cstColorCoeff, 0.0F)

            Return Result

        End Function

        ''' <summary>
        ''' Scans the image only when m_Prefiltered is False. Each pixel inside the centred disc
        ''' becomes a direction plus a solid-angle weight and is added to the running sums. The sums
        ''' are then copied into m_Prefilter, even when no scan was needed. m_Image must already be
        ''' set, as it is by the FileName setter.
        ''' </summary>
        Private Sub Get_Prefilter_HDRDiffuseMap()
            Try
                If Not Me.m_Prefiltered Then
                    For v As Integer = 0 To 8
                        Me.m_arPrefilter(v) = New ArrayColorPoint(True)
                    Next
                    ' These are the last pixel indices, so the loops include them and the centre
                    ' sits at last / 2; a 5 by 5 image is centred on pixel (2, 2).
                    Dim vWidth As Integer = Me.m_Image.Size.Width - 1
                    Dim vHeight As Integer = Me.m_Image.Size.Height - 1
                    Dim vCenterU As Single = vWidth / 2
                    Dim vCenterV As Single = vHeight / 2
                    Dim vU As Single
                    Dim vV As Single
                    Dim vR As Single
                    Dim vTheta As Single
                    Dim vPhi As Single
                    Dim vD As Point3D
                    Dim vDomega As Single
                    Dim vColorF As Color.ColorF
                    Dim vArColor(2) As Single
                    For i As Integer = 0 To vWidth
                        For j As Integer = 0 To vHeight
                            ' Maps pixel indices to -1..1 around the centre. In a 5 by 5 image, i
                            ' = 4 gives vU = (4 - 2) / 2 = 1 and i = 3 gives 0.5.
                            vU = (i - vCenterU) / vCenterU
                            vV = (j - vCenterV) / vCenterV
                            vR = CType(Math.Sqrt(vV * vV + vU * vU), Single)
                            ' Pixels outside the unit circle, such as the corners of a square
                            ' image, add nothing.
                            If vR <= 1 Then
                                ' The polar angle grows linearly with distance from the centre. r
                                ' = 0 gives Z = cos 0 = 1, r = 0.5 gives Z = cos(-π/2) = 0, and
                                ' the rim r = 1 gives Z = -1, so the whole sphere fits in the
                                ' disc.
                                vTheta = CType(-Math.PI * vR, Single)
                                vPhi = CType(-Atan2(vU, vV), Single)
                                vD.X = CType(Math.Sin(vTheta) * Math.Cos(vPhi), Single)
                                vD.Y = CType(Math.Sin(vTheta) * Math.Sin(vPhi), Single)
                                vD.Z = CType(Math.Cos(vTheta), Single)
                                ' The weight is the product of the per-pixel angular steps 2π /
                                ' vWidth and 2π / vHeight, scaled by Sinc of the polar angle.
                                vDomega = CType((2.0F * Math.PI / vWidth * (2.0F * Math.PI / vHeight)) * Sinc(vTheta), Single)
                                vColorF = Me.m_Image.GetValue(i, j)
                                vArColor(0) = vColorF.R
                                vArColor(1) = vColorF.G
                                vArColor(2) = vColorF.B
                                Me.Update_Prefilter_DiffuseMap_Coeffs(vArColor, vDomega, vD)
                            End If
                        Next
                    Next
                    Me.m_Prefiltered = True
                End If

                ' The index order must match Update_Prefilter_DiffuseMap_Coeffs and
                ' Prefilter_Type: 4 holds the X·Y sums, 5 Y·Z and 7 X·Z.
                With Me.m_Prefilter
                    .L00 = Me.m_arPrefilter(0).ToColor
                    .L1_1 = Me.m_arPrefilter(1).ToColor
                    .L10 = Me.m_arPrefilter(2).ToColor
                    .L11 = Me.m_arPrefilter(3).ToColor
                    .L2_2 = Me.m_arPrefilter(4).ToColor
                    .L2_1 = Me.m_arPrefilter(5).ToColor
                    .L20 = Me.m_arPrefilter(6).ToColor
                    .L21 = Me.m_arPrefilter(7).ToColor
                    .L22 = Me.m_arPrefilter(8).ToColor
                End With

            Catch ex As System.Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Adds one pixel's colour, multiplied by each of the nine basis values for direction XYZ
        ''' and by domega, to the matching sums, once per channel. sColor must hold R, G, B at
        ''' indices 0 to 2.
        ''' </summary>
        Private Sub Update_Prefilter_DiffuseMap_Coeffs(ByRef sColor() As Single, ByVal domega As Single, ByVal XYZ As Point3D)
            Dim vH As Single
            For i As Integer = 0 To 2
                vH = 0.282095!
                ' Index 0 has a constant basis and collects a weighted sum of the colour. Indices
                ' 1 to 3 pair with Y, Z and X in that order, matching L1_1, L10 and L11.
                Me.m_arPrefilter(0).arCol(i) += sColor(i) * vH * domega
                vH = 0.488603! 'Math.Sqrt(3.0! / (4! * Math.PI))
                Me.m_arPrefilter(1).arCol(i) += (sColor(i) * (vH * XYZ.Y)) * domega
                Me.m_arPrefilter(2).arCol(i) += (sColor(i) * (vH * XYZ.Z)) * domega
                Me.m_arPrefilter(3).arCol(i) += (sColor(i) * (vH * XYZ.X)) * domega
                vH = 1.092548! '0.5F * Math.Sqrt(15.0! / Math.PI)
                Me.m_arPrefilter(4).arCol(i) += sColor(i) * ((vH * XYZ.X) * XYZ.Y) * domega
                Me.m_arPrefilter(5).arCol(i) += sColor(i) * ((vH * XYZ.Y) * XYZ.Z) * domega
                Me.m_arPrefilter(7).arCol(i) += sColor(i) * ((vH * XYZ.X) * XYZ.Z) * domega

                vH = 0.315392 '0.25! * Math.Sqrt(5.0! / Math.PI)
                ' Index 6 depends only on Z through 3Z² - 1 and index 8 on X² - Y²;
                ' GetPrefilterValue reads them back as L20 and L22.
                Me.m_arPrefilter(6).arCol(i) += (sColor(i) * (vH * (3.0! * XYZ.Z * XYZ.Z - 1.0!))) * domega
                vH = 0.546274
                Me.m_arPrefilter(8).arCol(i) += (sColor(i) * (vH * (XYZ.X * XYZ.X - XYZ.Y * XYZ.Y))) * domega
            Next

        End Sub

        ''' <summary>
        ''' Returns black when there is no image or its file name is empty. Otherwise it evaluates
        ''' the stored coefficients for the direction on the Point input, so pixels are never
        ''' sampled here.
        ''' </summary>
        Overrides Function GetElaboration(ByVal parameter As Connection.ConnectionParameter) As BELSAZO.Color.ColorF
            Dim Result As Color.ColorF
            Dim D As Point3D
            D = Me.In_Point.GetValue(parameter)
            If Me.m_Image Is Nothing Then
                Result = Color.ColorF.Zero
            Else
                If Me.m_Image.FileName = "" Then
                    Result = Color.ColorF.Zero
                Else
                    Result = Me.GetPrefilterValue(D)
                End If
            End If

            Return Result

        End Function

#End Region

#Region "XML"

        ''' <summary>
        ''' Registers this node's schema, with the element, base node and connection schemas nested
        ''' under it, for the XML that WriteAttributes and ReadAttributes handle.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
            Dim tmpSchema As XML.SchemaType

            tmpSchema = New XML.SchemaType("BELSAZO.ShadersLib.Node.ProbeToIrradiance",
                                           "PlugIns/Schemas/BELSAZO.ShadersLib.Node.ProbeToIrradiance.v1.0.xsd",
                                           BELSAZO.ShadersLib.Resources.Schemas.ResourceManager, 1.0F, "")
            tmpSchema.InnerSchemas = New List(Of XML.SchemaType)
            tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd",
                                                          BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode",
                                                          "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
                                                          BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            tmpSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections",
                                                          "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
                                                          BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            Schemas.Add(tmpSchema)

        End Sub

#Region "XML"

        ''' <summary>
        ''' Writes the coefficients as one text attribute in the English culture so a load can skip
        ''' the scan. The file name is stored relative to the XML file's folder.
        ''' </summary>
        Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
            MyBase.WriteAttributes(Attributes)
            Attributes.Add(New XML.Attribute("prefilter", Me.m_Prefilter.ToString(FileManager.EngCultureInfo)))
            Attributes.Add(New XML.Attribute("filename", FileManager.GetRelativePath(Me.FileName, Path.GetDirectoryName(XML.FilePath))))
            Attributes.Add(New XML.Attribute("exposure", Me.Exposure.ToString(FileManager.EngCultureInfo)))
            Attributes.Add(New XML.Attribute("gamma", Me.Gamma.ToString(FileManager.EngCultureInfo)))

        End Sub

        Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
            Dim tmpS As String
            ' The coefficients must be assigned before FileName. A non-zero set raises
            ' m_JustPrefiltered, so the FileName setter keeps it instead of scanning. An all-zero
            ' attribute leaves the flag False and leads to a normal scan. A malformed attribute
            ' throws from Parse.
            Me.Prefilter = Me.m_Prefilter.Parse(Attributes.Read("prefilter", True), File.FileManager.EngCultureInfo)
            Me.m_JustPrefiltered = Me.m_Prefilter <> Prefilter_Type.Zero
            ' Resolves the stored path against the XML file's folder, the inverse of
            ' WriteAttributes.
            Me.FileName = FileManager.GetAbsolutePath(Attributes.Read("filename", True), Path.GetDirectoryName(XML.FilePath))
            ' Exposure and gamma are optional; when an attribute is absent, the current value
            ' stays.
            tmpS = Attributes.Read("exposure", False)
            If Not tmpS Is Nothing Then Me.Exposure = Single.Parse(tmpS, FileManager.EngCultureInfo)
            tmpS = Attributes.Read("gamma", False)
            If Not tmpS Is Nothing Then Me.Gamma = Single.Parse(tmpS, FileManager.EngCultureInfo)
            ' Cleared again so any later FileName change rescans the image.
            Me.m_JustPrefiltered = False

            MyBase.ReadAttributes(Attributes)

        End Sub

#End Region

#End Region

    End Class

End Namespace
