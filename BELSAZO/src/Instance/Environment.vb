' Turns a Map.Color into an infinite environment light for ray tracing. The constructor samples
' the map over a latitude-longitude grid into an HDR image and wraps it in a mipmap (Lmap). It
' builds a sine-weighted luminance Distribution2D from that mipmap and precomputes a table of the
' distribution's samples. When asked, it also reduces the image to nine spherical-harmonic colours
' for diffuse prefiltering. Sample_Li and the InfiniteLight sampling methods read that table by
' rounding the random point to a grid node, InfiniteLight_Pdf_Li queries the distribution
' directly, and Le and MipMapValue look up the mipmap. All of this is built once in the
' constructor; changes to the source map only raise onChanged.
Imports BELSAZO.Node.Connection
Imports BELSAZO.Node
Imports BELSAZO.Map
Imports BELSAZO.Config
Imports BELSAZO.Exception

Namespace Instance
    ''' <summary>
    ''' Classe server a rappresentare la mappa ennbientale che viene usata in RayTracing
    ''' </summary>
    ''' <remarks></remarks>
    <ComponentModel.Browsable(False)>
    Friend Class Environment
        Inherits Light

        Public ReadOnly Property EnvMap() As Map.Color
            Get
                Return m_EnvMap
            End Get
        End Property

        ''' <summary>
        ''' Hash code of the connection linked to the map's input, taken once in the constructor; it
        ''' is 0 when nothing is linked, because Nothing converts to 0 for an Integer.
        ''' </summary>
        Public Property m_EnvMapConnHashCode As Integer

        'MipMap della mappa Environment
        Private Lmap As Drawing.MipMap(Of Color.ColorF)

#Region "Prob density function Envoriment"

        'Distribuzione degli Environment
        Private _distribution As Distribution.Distribution2D

        ''' <summary>
        ''' Colour space and scale handed to ColorF.FromLightColorFun by MipMapValue, getEnvMapValue
        ''' and ImageLe; both are set at the end of the constructor, with the scale fixed at 1.
        ''' </summary>
        Private imageColorSpace As RGBColorSpace
        Private ScaleColorSpace As Single

        'Tabella dei valori per la distribuzione
        Private m_Width2, m_Height2 As Integer
        ''' <summary>
        ''' Table of (m_Width2+1)×(m_Height2+1)×3 entries: at each grid node, indices 0 and 1 hold
        ''' the (u,v) that _distribution.SampleContinuous returns for that node's uniform point and
        ''' index 2 its pdf, so sampling becomes a lookup.
        ''' </summary>
        Private m_DistribTable(,,) As Single

#End Region

#Region "Prefilter Image"

        'Struttura dati contentente le informazioni per l'effetto "Prefilter"
        Private m_HDRPrefilter As HDRPrefilter

        ''' <summary>
        ''' Three-channel float buffer used to accumulate spherical-harmonic coefficients per
        ''' channel; because c is an array, copies of the structure share the same storage.
        ''' </summary>
        Private Structure ColorSingleArray
            Dim c() As Single

            ''' <summary>
            ''' The Boolean argument is not read; this overload only allocates a zeroed
            ''' three-element buffer.
            ''' </summary>
            Public Sub New(v_default As Boolean)
                c = New Single(2) {}
            End Sub

            Public Sub New(v_color As Color.ColorF)
                c = New Single(2) {}
                c(0) = v_color.R
                c(1) = v_color.G
                c(2) = v_color.B
            End Sub

            Public Sub from_color(v_color As Color.ColorF)
                c(0) = v_color.R
                c(1) = v_color.G
                c(2) = v_color.B
            End Sub

            Public Function to_color() As Color.ColorF
                Return New Color.ColorF(c(0), c(1), c(2))
            End Function
        End Structure

        ''' <summary>
        ''' Nine RGB spherical-harmonic coefficients (bands 0 to 2) of the environment as produced
        ''' by Get_Prefilter_HDRDiffuseMap; valid is True only on a value that method returned.
        ''' </summary>
        Public Structure HDRPrefilter
            Public valid As Boolean
            Public L00 As Color.ColorF
            Public L1_1 As Color.ColorF
            Public L10 As Color.ColorF
            Public L11 As Color.ColorF
            Public L2_2 As Color.ColorF
            Public L2_1 As Color.ColorF
            Public L20 As Color.ColorF
            Public L21 As Color.ColorF
            Public L22 As Color.ColorF
        End Structure

        ''' <summary>
        ''' Working accumulator for the nine coefficients, indices 0..8 in the order L00, L1_1, L10,
        ''' L11, L2_2, L2_1, L20, L21, L22, the same order used when copying to and from
        ''' HDRPrefilter.
        ''' </summary>
        Private m_arHDRPrefilter(8) As ColorSingleArray

        Private Const cstHDRPref_c1 As Single = 0.429043 '1,5/sqrt(pi) 
        Private Const cstHDRPref_c2 As Single = 0.511664 '1,25/sqrt(pi) 
        Private Const cstHDRPref_c3 As Single = 0.743125 '0,75/sqrt(pi) 
        Private Const cstHDRPref_c4 As Single = 0.886227 'sqrt(pi)  * 0,5
        Private Const cstHDRPref_c5 As Single = 0.247708 '0,25 * cstHDRPref_c3  * cstHDRPref_c4
        ''' <summary>
        ''' Final scale applied to the reconstructed prefiltered colour in Get_HDRValue_Prefilter
        ''' before negatives are clamped.
        ''' </summary>
        Private Const cstPrefilterCoeff As Single = 0.2

#End Region

        ''' <summary>
        ''' Mappa environment di origine
        ''' </summary>
        Private WithEvents m_EnvMap As Map.Color

        Public Delegate Sub onChangedEventHandler()
        Public Event onChanged As onChangedEventHandler

        ''' <summary>
        ''' Builds all sampling data from v_EnvMap: v_ResHorizontal sets the lat-long image width
        ''' (height is half of it) and v_Prefilter enables the spherical-harmonic reduction; the map
        ''' reference is kept so its events reach this instance.
        ''' </summary>
        Public Sub New(v_EnvMap As Map.Color, Optional v_ResHorizontal As Integer = 1024, Optional v_Prefilter As Boolean = False)
            'Impostazione mappa nella variabile locale (conserva reference alla mappa originale)
            m_EnvMap = v_EnvMap
            If v_EnvMap.InConnection.LinkedConnection IsNot Nothing Then
                m_EnvMapConnHashCode = v_EnvMap.InConnection.LinkedConnection.GetHashCode
            Else
                m_EnvMapConnHashCode = Nothing
            End If

            ' Get_Value reads the direction from a RenderSession, so one session with a default
            ' camera and refreshed transform is prepared and reused for every pixel by changing
            ' only V.
            Dim l_RenSet As New RenderSession
            Dim l_Camera As New Camera
            l_Camera.Refresh_Trasform()
            l_RenSet.Camera = l_Camera


            'Aggiornamento Mipmap
            Dim l_Width As Integer = v_ResHorizontal
            ' The division yields a fraction that is rounded on assignment to Integer: 1024 gives
            ' 512, and 1025 also gives 512 because 512.5 rounds to even.
            Dim l_Height As Integer = l_Width / 2
            Dim l_HDR As New Drawing.HDR
            l_HDR.ResetBuffer(New Size(l_Width, l_Height), BELSAZO.Color.ColorF.Zero)
            Dim l_i, l_j As Integer
            Dim l_Phi, l_Theta As Single
            ' Decrementing to the last index makes the end columns and rows reach the ends of the
            ' angle range exactly: with width 1024, column 0 gives phi = 2·SinglePI and column
            ' 1023 gives 0, while row 0 and the last row give theta 0 and SinglePI.
            l_Width -= 1
            l_Height -= 1
            For l_i = 0 To l_Width
                l_Phi = CSng(l_i) / l_Width
                l_Phi = 1 - l_Phi
                l_Phi *= SinglePI
                l_Phi *= 2
                For l_j = 0 To l_Height
                    l_Theta = CSng(l_j) / l_Height * SinglePI
                    Dim l_NewPoint As Point3D = Point3D.BuildBySphericalDirection(l_Theta, l_Phi)
                    ' Y and Z of the spherical direction are swapped into the axis order passed to
                    ' the map lookup.
                    l_RenSet.V = New Point3D(l_NewPoint.X, l_NewPoint.Z, l_NewPoint.Y)

                    Dim l_Color As Color.ColorF = v_EnvMap.Get_Value(l_RenSet)
                    l_HDR.SetValue(l_i, l_j, l_Color)
                Next
            Next

            ' Prefiltering works on the HDR image just filled, before it is wrapped in the mipmap.
            If v_Prefilter Then
                'Determina i valori di prefilter per la mappa HDR
                m_HDRPrefilter = Get_Prefilter_HDRDiffuseMap(l_HDR)
            End If

            'Tracciamento test della mappa environment  
            Dim l_PathParam As String = New Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase).AbsolutePath
            ' AbsolutePath keeps spaces escaped as %20, so they are restored before the path is
            ' used on the file system.
            l_PathParam = l_PathParam.Replace("%20", " ")
            l_PathParam = System.IO.Path.GetDirectoryName(l_PathParam) & "\test\"
            ' The test folder next to the assembly is created on every construction; files are
            ' written there only when g_bTestEnvMap is set.
            If Not System.IO.Directory.Exists(l_PathParam) Then
                'Force directory creation
                System.IO.Directory.CreateDirectory(l_PathParam)
            End If
            If g_bTestEnvMap Then
                l_HDR.SavePicture(l_PathParam & "TestEnvironment.hdr") 'test
            End If

            ' The mipmap wraps with Repeat, so lookups with u or v slightly outside 0..1 fold back
            ' into the image.
            Lmap = New Drawing.MipMap(Of Color.ColorF)(l_HDR, Drawing.MipMap(Of Color.ColorF).ImageWrap.Repeat)

            'Aggiornamento delle distribuzioni
            Dim l_TempWidth As Integer = 2 * Lmap.Width
            Dim l_TempHeight As Integer = 2 * Lmap.Height
            Dim l_TempImg(l_TempWidth * l_TempHeight) As Single
            Dim l_v, l_u As Integer
            Dim l_vp, l_up, l_sinTheta As Single
            Dim l_TempColor As Color.ColorF
            ' The distribution grid has twice the mipmap's resolution on each axis, and each cell
            ' is read with a filter width of half a cell of the shorter side: a 1024×512 mipmap
            ' gives a 2048×1024 grid and a filter of 0.5/1024.
            Dim l_Filter As Single = 0.5! / Math.Min(l_TempWidth, l_TempHeight)
            For l_v = 0 To l_TempHeight - 1
                l_vp = (l_v + 0.5!) / l_TempHeight
                ' Each row's weight is the sine of its angle, taken as the row centre fraction
                ' times cstPreserveEnergy; Sample_Li uses the same scale to turn a sampled v back
                ' into theta.
                l_sinTheta = CSng(Math.Sin(cstPreserveEnergy * (l_v + 0.5!) / l_TempHeight))
                For l_u = 0 To l_TempWidth - 1
                    l_up = (l_u + 0.5!) / l_TempWidth
                    l_TempColor = Lmap.Lookup(New PointF2D(l_up, l_vp), l_Filter)
                    l_TempImg(l_u + l_v * l_TempWidth) = l_TempColor.Luminance
                    l_TempImg(l_u + l_v * l_TempWidth) *= l_sinTheta
                Next
            Next
            'Salvataggio della distribuzine
            _distribution = New Distribution.Distribution2D(l_TempImg, l_TempWidth, l_TempHeight)


            'Creazione della tabella delle distribuzioni per il campionamento
            m_Width2 = 2 * Lmap.Width
            m_Height2 = 2 * Lmap.Height
            ' Upper bounds are inclusive in VB, so indices run 0..m_Width2 and 0..m_Height2, and a
            ' sample coordinate of exactly 1 still has a row and column.
            ReDim m_DistribTable(2 * Lmap.Width, 2 * Lmap.Height, 2)
            Dim l_iu, l_iv As Integer
            Dim l_Pdf As Single
            Dim l_TuVvFromSample As PointF2D
            For l_iu = 0 To m_Width2
                For l_iv = 0 To m_Height2
                    Dim l_uv As New PointF2D(l_iu / m_Width2, l_iv / m_Height2)
                    ' SampleContinuous returns the sampled (u,v) for this node and writes its
                    ' density into l_Pdf.
                    l_TuVvFromSample = _distribution.SampleContinuous(l_uv, l_Pdf)
                    m_DistribTable(l_iu, l_iv, 0) = l_TuVvFromSample.X
                    m_DistribTable(l_iu, l_iv, 1) = l_TuVvFromSample.Y
                    m_DistribTable(l_iu, l_iv, 2) = l_Pdf
                Next
            Next

            'Tracciamento grafico della mappa environment per il controllo della distribuzione, nessun uso in Render
            If g_bTestEnvMap Then

#Region "Trace Path"
                ' Diagnostic images at grid resolution: Sample_Li's radiance, its pdf, the source
                ' map evaluated along the sampled direction, and a scatter of table pdfs at their
                ' sampled positions.
                Dim l_testImgEnv As New Drawing.HDR 'conservare per DEBUG
                l_testImgEnv.ResetBuffer(New Size(l_TempWidth, l_TempHeight), BELSAZO.Color.ColorF.Zero)

                Dim l_test_diagnostica As New Drawing.HDR 'conservare per DEBUG
                l_test_diagnostica.ResetBuffer(New Size(l_TempWidth, l_TempHeight), BELSAZO.Color.ColorF.Zero)

                Dim l_Test_Img_Env_Sampled As New Drawing.HDR
                l_Test_Img_Env_Sampled.ResetBuffer(New Size(l_TempWidth, l_TempHeight), BELSAZO.Color.ColorF.Zero)

                Dim l_Test_Img_resamp_check_HDR As New Drawing.HDR
                l_Test_Img_resamp_check_HDR.ResetBuffer(New Size(l_TempWidth, l_TempHeight), BELSAZO.Color.ColorF.Zero)

                For l_v = 0 To l_TempHeight - 1
                    l_vp = (l_v + 0.5!) / l_TempHeight
                    For l_u = 0 To l_TempWidth - 1
                        l_up = (l_u + 0.5!) / l_TempWidth
                        Dim l_WiTest As Point3D
                        Dim l_pdfTest As Single = 0
                        l_testImgEnv.SetValue(l_u, l_v, Sample_Li(New PointF2D(l_up, l_vp), l_WiTest, l_pdfTest))

                        'Controllo hdr preliminari per la diagnostica
                        l_test_diagnostica.SetValue(l_u, l_v, New Color.ColorF(l_pdfTest))

                        'Derivazione immagine env 
                        l_RenSet.V = New Point3D(l_WiTest.X, l_WiTest.Z, -l_WiTest.Y)
                        ' The sampled direction is reordered to (X, Z, -Y) before the original map
                        ' is evaluated, so the result can be set beside the mipmap sample.
                        l_Test_Img_Env_Sampled.SetValue(l_u, l_v, m_EnvMap.Get_Value(l_RenSet))

                        'La distribuzione deve restituire se stessa
                        If l_v > l_TempHeight / 2 Then
                            ' Continue For moves to the next column, so the resampling check
                            ' covers only rows up to half the grid height.
                            Continue For
                        End If

                        Dim l_orig_p As PointF2D
                        l_orig_p.X = m_DistribTable(l_u, l_v, 0)
                        l_orig_p.Y = m_DistribTable(l_u, l_v, 1)
                        Dim l_orig_pdf As Single = m_DistribTable(l_u, l_v, 2)
                        ' Each table node is plotted at the pixel its sampled (u,v) lands on,
                        ' coloured by its pdf; nodes landing on the same pixel overwrite each
                        ' other.
                        l_Test_Img_resamp_check_HDR.SetValue(l_orig_p.X * l_TempWidth, l_orig_p.Y * l_TempHeight, New Color.ColorF(l_orig_pdf))

                    Next
                Next

                l_testImgEnv.SavePicture(l_PathParam & "TestEnvironmentSample_Li.hdr") 'test
                l_test_diagnostica.SavePicture(l_PathParam & "TestEnvironmentSample_Li_PDF.hdr")
                l_Test_Img_Env_Sampled.SavePicture(l_PathParam & "TestEnvironmentSample_Li_ReEnv.hdr")
                l_Test_Img_resamp_check_HDR.SavePicture(l_PathParam & "TestEnvironmentSample_Distrib.hdr")
#End Region
            End If

            'TONE - CS - NORMALIZATION ENVMAP TO LUMINANCE 1 FOR ENV 
            imageColorSpace = ImageMetadata.GetColorSpace()
            ScaleColorSpace = 1.0F

        End Sub


#Region "Functions Propieties Ccmparation"

        Public Function Area() As Single
            ' Fixed value, not derived from the map or its size.
            Return 1.256637E+19
        End Function

        Public Function Intensity() As Single
            ' One filtered lookup at the texture centre with width 0.5; the result does not depend
            ' on any direction.
            Return Lmap.Lookup(New PointF2D(0.5F, 0.5F), 0.5F).Luminance()
        End Function

        Public Function Le(ByVal v_RTParameters As Scene.RT_Parameters, ByVal RayDifferential As Ray) As Color.ColorF
            Dim l_ONWBasis As Point3D = RayDifferential.D
            ' The ray direction is brought into the camera's origin frame before its spherical
            ' angles become texture coordinates; width 0 asks for the narrowest filter.
            l_ONWBasis = v_RTParameters.ViewPort.Camera.Get_OriginNormalCamera(l_ONWBasis)
            ' u = phi·INV_TWOPI and v = theta·INV_PI put both angles into 0..1 for the lookup.
            Dim l_uv As PointF2D = New PointF2D(l_ONWBasis.SphericalPhi * INV_TWOPI, l_ONWBasis.SphericalTheta * INV_PI)
            Return Lmap.Lookup(l_uv, 0)
        End Function

        Public Overloads Function MipMapValue(ByVal d As Point3D, Optional ByVal width As Single = 0, Optional ByVal lambda As SampledWavelengths = Nothing) As Color.ColorF
            ' The caller's width is halved before it is used as the lookup filter width; the
            ' default 0 stays 0.
            width /= 2

            Dim st As PointF2D
            st.X = d.SphericalPhi() * INV_TWOPI
            st.Y = d.SphericalTheta() * INV_PI
            ' The filtered texel is converted with the stored colour space and scale; lambda
            ' defaults to Nothing.
            Return BELSAZO.Color.ColorF.FromLightColorFun(Lmap.Lookup(st, width), imageColorSpace, ScaleColorSpace, lambda)
        End Function

        Public Function getEnvMapValue(ByRef r_objRenderSession As RenderSession, ByVal lambda As SampledWavelengths) As Color.ColorF
            ' Bypasses the mipmap and evaluates the source map directly for the session's
            ' direction, then applies the same colour conversion.
            Return BELSAZO.Color.ColorF.FromLightColorFun(m_EnvMap.Get_Value(r_objRenderSession), imageColorSpace, ScaleColorSpace, lambda)
        End Function

        Public Function GetMipMapLevelBySolidAngle(ByVal N As Integer, ByVal PDF As Single) As Single
            Dim l_TexelsArea As Single = CSng(Lmap.Width * Lmap.Height) / N
            Dim l_LightSolidAngle As Single = 1
            ' Level = max(0, ½·log2(texels per sample) − ½·log2(PDF)), with the light solid angle
            ' fixed at 1: a 1024×512 map with N = 512 has 1024 texels per sample, so PDF 1 selects
            ' level 5 and PDF 4 selects level 4, and larger PDFs clamp at 0.
            Dim l_MaxLevel As Single = Math.Max(0.5 * Math.Log(l_TexelsArea, 2) - 0.5 * Math.Log(PDF * l_LightSolidAngle, 2), 0)
            Return l_MaxLevel
        End Function


        ''' <summary>
        ''' Shadows the base Light member. u must lie in 0..1 on both axes and is rounded to the
        ''' nearest table node (a 2048-wide table maps u.X = 0.25 to column 512), so every sample
        ''' comes from that finite grid.
        ''' </summary>
        Public Shadows Function Sample_Li(ByRef u As PointF2D, ByRef wi As Point3D, ByRef pdf As Single) As Color.ColorF

            Dim i_u, i_v As Integer
            i_u = CInt(u.X * m_Width2)
            i_v = CInt(u.Y * m_Height2)

            Dim l_UVfromSample As PointF2D
            '    VERSIONE INTEGER
            l_UVfromSample.X = m_DistribTable(i_u, i_v, 0) 'da tabella
            l_UVfromSample.Y = m_DistribTable(i_u, i_v, 1) 'da tabella
            Dim l_pdfFromSample As Single = m_DistribTable(i_u, i_v, 2)

            ' When the node's pdf or polar angle is zero the method returns black without
            ' assigning wi or pdf, so the caller's previous values remain.
            If l_pdfFromSample = 0 Then Return BELSAZO.Color.ColorF.Zero

            Dim l_theta As Single = l_UVfromSample.Y * cstPreserveEnergy
            If l_theta = 0 Then Return BELSAZO.Color.ColorF.Zero
            Dim l_phi As Single = l_UVfromSample.X * 2 * cstPreserveEnergy

            Dim l_sintheta As Single = CSng(Math.Sin(l_theta))
            Dim l_costheta As Single = CSng(Math.Cos(l_theta))
            Dim l_sinphi As Single = CSng(Math.Sin(l_phi))
            Dim l_cosphi As Single = CSng(Math.Cos(l_phi))
            ' wi uses Z = cos(theta) as its pole and lies in the map's own frame; no camera
            ' transform is applied here.
            wi = New Point3D(l_sintheta * l_cosphi, l_sintheta * l_sinphi, l_costheta)

            ' The table density is divided by 2·PI·PI·sin(theta): a table pdf of 1 at an angle
            ' whose sine is 0.5 gives 1/(PI·PI).
            pdf = l_pdfFromSample / (2 * PI * PI * l_sintheta)

            ' Radiance is the finest-level pixel at the sampled (u,v), without the colour-space
            ' conversion that ImageLe applies.
            Return Lmap.FirstLevel.GetPixel(l_UVfromSample)

        End Function


        ''' <summary>
        ''' Same table lookup and direction as Sample_Li, but the density is normalised over the
        ''' whole sphere and the radiance goes through ImageLe's colour conversion for lambda.
        ''' </summary>
        Public Function InfiniteLight_Sample_Li(ByRef u As PointF2D, ByRef wi As Point3D, ByRef pdf As Single, Optional ByVal lambda As SampledWavelengths = Nothing) As Color.ColorF

            Dim i_u, i_v As Integer
            i_u = CInt(u.X * m_Width2)
            i_v = CInt(u.Y * m_Height2)

            Dim l_UVfromSample As PointF2D
            '    VERSIONE INTEGER
            l_UVfromSample.X = m_DistribTable(i_u, i_v, 0) 'da tabella
            l_UVfromSample.Y = m_DistribTable(i_u, i_v, 1) 'da tabella
            Dim l_pdfFromSample As Single = m_DistribTable(i_u, i_v, 2)

            If l_pdfFromSample = 0 Then Return BELSAZO.Color.ColorF.Zero

            Dim l_theta As Single = l_UVfromSample.Y * cstPreserveEnergy
            If l_theta = 0 Then Return BELSAZO.Color.ColorF.Zero
            Dim l_phi As Single = l_UVfromSample.X * 2 * cstPreserveEnergy

            Dim l_sintheta As Single = CSng(Math.Sin(l_theta))
            Dim l_costheta As Single = CSng(Math.Cos(l_theta))
            Dim l_sinphi As Single = CSng(Math.Sin(l_phi))
            Dim l_cosphi As Single = CSng(Math.Cos(l_phi))
            wi = New Point3D(l_sintheta * l_cosphi, l_sintheta * l_sinphi, l_costheta) 'coincide con VPhotonLightVal 

            ' Unlike Sample_Li there is no division by sin(theta): a table pdf of 2 gives
            ' 2/(4·PI), matching the normalisation InfiniteLight_Pdf_Li returns.
            pdf = l_pdfFromSample / (4 * PI) ' Lo spazio per l'infinite light è una sfera !

            Return ImageLe(l_UVfromSample, lambda)

        End Function

        ''' <summary>
        ''' In questo caso il termine , nel GI frame work di Jensen, è VPhotonLightVal 
        ''' </summary>
        ''' <param name="u"></param>
        ''' <param name="wi"></param>
        ''' <param name="pdfDir"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function InfiniteLight_Sample_Le(ByRef u As PointF2D, ByRef wi As Point3D, ByRef pdfDir As Single, Optional ByVal lambda As SampledWavelengths = Nothing) As Color.ColorF

            ' Only theta = 0 returns early here; a node with zero pdf still produces a direction
            ' and radiance, with pdfDir 0.
            Dim i_u, i_v As Integer
            i_u = CInt(u.X * m_Width2)
            i_v = CInt(u.Y * m_Height2)

            Dim l_UVfromSample As PointF2D
            l_UVfromSample.X = m_DistribTable(i_u, i_v, 0) 'VERSIONE INTEGER
            l_UVfromSample.Y = m_DistribTable(i_u, i_v, 1) 'VERSIONE INTEGER
            Dim l_pdfFromSample As Single = m_DistribTable(i_u, i_v, 2)

            Dim l_theta As Single = l_UVfromSample.Y * cstPreserveEnergy
            If l_theta = 0 Then Return BELSAZO.Color.ColorF.Zero
            Dim l_phi As Single = l_UVfromSample.X * 2 * cstPreserveEnergy

            Dim l_sintheta As Single = CSng(Math.Sin(l_theta))
            Dim l_costheta As Single = CSng(Math.Cos(l_theta))
            Dim l_sinphi As Single = CSng(Math.Sin(l_phi))
            Dim l_cosphi As Single = CSng(Math.Cos(l_phi))
            wi = New Point3D(l_sintheta * l_cosphi, l_sintheta * l_sinphi, l_costheta)

            pdfDir = l_pdfFromSample / (4 * PI) ' Lo spazio per l'infinite light è una sfera !

            Return ImageLe(l_UVfromSample, lambda)

        End Function

        ''' <summary>
        ''' Reads the finest mipmap level at uv and converts it with the stored colour space, scale
        ''' and lambda; both InfiniteLight sampling methods use it.
        ''' </summary>
        Private Function ImageLe(ByVal uv As PointF2D, ByVal lambda As SampledWavelengths) As Color.ColorF
            Dim Le As Color.ColorF = Lmap.FirstLevel.GetPixel(uv)
            Return BELSAZO.Color.ColorF.FromLightColorFun(Le, imageColorSpace, ScaleColorSpace, lambda)
        End Function

        ''' <summary>
        ''' Density for direction w on the same scale as InfiniteLight_Sample_Li's pdf; the scene
        ''' argument is not read.
        ''' </summary>
        Public Function InfiniteLight_Pdf_Li(ByVal scene As Scene, ByVal Camera As Instance.BaseCamera, ByRef w As Point3D) As Single
            Dim l_OrigR As Point3D = Camera.Get_OriginNormalCamera(w)
            ' After the camera transform the components are reordered to (X, −Z, Y) before the
            ' spherical angles are taken.
            l_OrigR = New Point3D(l_OrigR.X, -l_OrigR.Z, l_OrigR.Y) ' Global coordinate

            Dim l_theta As Single = l_OrigR.SphericalThetaPBRT() ' Coincidente con la discesa nella prospettiva V-View 

            Dim l_phi As Single = l_OrigR.SphericalPhiPBRT() ' Coincidente con la discesa nella prospettiva V-View 

            Dim l_sintheta As Single = CSng(Math.Sin(l_theta))
            ' Where sin(theta) is 0 the density is reported as 0, matching the sampling methods,
            ' which return black at theta 0.
            If l_sintheta = 0 Then Return 0

            ' The angles map to (phi·INV_TWOPI, theta·INV_PI) in 0..1, and the distribution's
            ' density is divided by 4·PI, the same normalisation as InfiniteLight_Sample_Li.
            Return _distribution.Pdf(New PointF2D(l_phi * INV_TWOPI, l_theta * INV_PI)) / (4 * PI)

        End Function

#End Region

#Region "Events"

        Private Sub m_EnvMap_onLinked(ByVal Source As Connection.BaseConnection) Handles m_EnvMap.onLinked
            ' The handler only forwards the change; Lmap, the distribution and the table keep the
            ' data built by the constructor.
            RaiseEvent onChanged()
        End Sub

        Private Sub m_EnvMap_onMapValueChanged() Handles m_EnvMap.onMapValueChanged
            RaiseEvent onChanged()
        End Sub

#End Region

#Region "Functions Prefilter"

        ''' <summary>
        ''' Copies a coefficient set into the working array in the same 0..8 order that
        ''' Get_Prefilter_HDRDiffuseMap reads back.
        ''' </summary>
        Private Sub Set_Prefilter_HDRDiffuseMap(ByRef r_HDRPrefilter As HDRPrefilter)

            m_arHDRPrefilter(0) = New ColorSingleArray(r_HDRPrefilter.L00)
            m_arHDRPrefilter(1) = New ColorSingleArray(r_HDRPrefilter.L1_1)
            m_arHDRPrefilter(2) = New ColorSingleArray(r_HDRPrefilter.L10)
            m_arHDRPrefilter(3) = New ColorSingleArray(r_HDRPrefilter.L11)
            m_arHDRPrefilter(4) = New ColorSingleArray(r_HDRPrefilter.L2_2)
            m_arHDRPrefilter(5) = New ColorSingleArray(r_HDRPrefilter.L2_1)
            m_arHDRPrefilter(6) = New ColorSingleArray(r_HDRPrefilter.L20)
            m_arHDRPrefilter(7) = New ColorSingleArray(r_HDRPrefilter.L21)
            m_arHDRPrefilter(8) = New ColorSingleArray(r_HDRPrefilter.L22)

        End Sub

        ''' <summary>
        ''' Calcola le coordinate Probe di un punto della mappa sferica
        ''' </summary>
        ''' <param name="u">- Coordinata u </param>
        ''' <param name="v">- Coordinata v</param>
        ''' <param name="width ">- Larghezza della Sfera</param>
        ''' <param name="height"> -  Altezza della Sfera</param>
        ''' <returns>Restituisce le coordinate Probe</returns>
        ''' <remarks></remarks>
        Private Function Sphere_to_Probe(u As Integer,
                           v As Integer,
                           width As Integer,
                           height As Integer) As PointF2D

            ' Pixel indices become fractions 0..1, with the last pixel mapping to exactly 1; width
            ' and height must be at least 2.
            Dim l_u As Single = CSng(u) / (width - 1)
            Dim l_v As Single = CSng(v) / (height - 1)

            ' phi runs from 2·SinglePI at column 0 to 0 at the last column, as in the constructor;
            ' theta is flipped too, so row 0 gives SinglePI and the last row 0, the reverse of the
            ' constructor's rows.
            l_u = 1 - l_u
            l_u = l_u * SinglePI
            l_u = l_u * 2
            l_v = 1 - l_v

            l_v = l_v * SinglePI
            Dim l_C As Point3D = Point3D.BuildBySphericalDirection(l_v, l_u)
            Dim l_vec As Point3D = New Point3D(l_C.X, l_C.Z, l_C.Y)

            ' x²+y² is the squared distance of the direction from the Z axis; directions on that
            ' axis have no defined azimuth and map to (0,0).
            Dim cos_t As Single = l_vec.X * l_vec.X + l_vec.Y * l_vec.Y
            If cos_t <= 0 Then Return New PointF2D(0, 0)

            ' Z is clamped to −1..1 so that rounding cannot push Acos outside its domain.
            If Math.Abs(l_vec.Z) > 1 Then l_vec.Z = Math.Sign(l_vec.Z)
            ' rad makes the probe radius proportional to the angle from +Z: for (1,0,0) Acos gives
            ' PI/2 and x²+y² = 1, so rad = 0.5 and probe X = 0.5 + 0.25 = 0.75; +Z sits at the
            ' centre and directions near −Z approach the rim.
            Dim rad As Single = INV_PI * Math.Acos(l_vec.Z) / Math.Sqrt(cos_t)

            Dim l_Probe As PointF2D
            l_Probe.X = 0.5 + l_vec.X * rad * 0.5!
            l_Probe.Y = 0.5 + l_vec.Y * rad * 0.5!

            Return l_Probe

        End Function

        ''' <summary>
        ''' Projects the lat-long image into a square angular probe and integrates it against the
        ''' nine spherical-harmonic basis functions of bands 0 to 2; sums accumulate in
        ''' m_arHDRPrefilter and come back as an HDRPrefilter with valid set.
        ''' </summary>
        Private Function Get_Prefilter_HDRDiffuseMap(myHDR As Drawing.HDR) As HDRPrefilter

            'Inizio prefilter HDRMaps 

            'Flush del vettore dei coefficenti di prefilter
            Dim l_RGBBuffer As New ColorSingleArray(True)
            ' Both loops reset the accumulator, so each call starts from zero coefficients.
            For h As Integer = 0 To 8
                'clears each channel
                m_arHDRPrefilter(h) = New ColorSingleArray(True)
            Next

            'Inizio prefilter HDRMaps 
            For ch As Integer = 0 To 2
                For h As Integer = 0 To 8
                    m_arHDRPrefilter(h).c(ch) = 0
                Next
            Next

            'TRACE TEST 
            Dim pathParam As String = ""
            Dim myBuffer() As Byte
            If g_bTestEnvMap Then
                pathParam = New Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase).AbsolutePath
                pathParam = pathParam.Replace("%20", " ")
                pathParam = System.IO.Path.GetDirectoryName(pathParam) & "\test\"
                If Not System.IO.Directory.Exists(pathParam) Then
                    'Force directory creation
                    System.IO.Directory.CreateDirectory(pathParam)
                End If

                ' The buffer holds three bytes per pixel plus Width Mod 4 padding bytes per row,
                ' for the PNG test dump.
                ReDim myBuffer((myHDR.Size.Width * 3 + myHDR.Size.Width Mod 4) * myHDR.Size.Height - 1)
                myHDR.ToBitmapBuffer(New Point2D, myBuffer, 0)

                Dim tempbitmap As New Drawing.Bitmap
                tempbitmap.SetBuffer(myHDR.Size, myBuffer)
                tempbitmap.SavePicture(pathParam & "TestEnvironment.png")
            End If

            Dim NewHDRenvMap As New Drawing.HDR
            ' The probe is a square with the shorter side: a 1024×512 image gives a 512×512 probe.
            Dim l_tempSize As Integer = Math.Min(myHDR.Size.Width, myHDR.Size.Height)
            Dim l_tempSize2 As New Size(l_tempSize, l_tempSize)
            NewHDRenvMap.ResetBuffer(l_tempSize2, BELSAZO.Color.ColorF.Zero)

            Dim l_StepX As Integer
            Dim l_StepY As Integer

            '1) Converto i valori della sfera nell'intorno H-V (0,1)
            For l_StepX = 0 To myHDR.Size.Width - 1
                For l_StepY = 0 To myHDR.Size.Height - 1

                    ' Each source pixel is splatted forward to its probe position; probe pixels
                    ' hit several times keep the last write, and pixels never hit stay zero.
                    Dim p As PointF2D = Sphere_to_Probe(l_StepX, l_StepY, myHDR.Size.Width, myHDR.Size.Height)

                    p.X *= NewHDRenvMap.Size.Width
                    ' Both axes are mirrored: probe X 0.75 on a 512 probe becomes 512 − 384 = 128.
                    p.X = NewHDRenvMap.Size.Width - p.X ' image_flip
                    p.Y *= NewHDRenvMap.Size.Height

                    p.Y = NewHDRenvMap.Size.Height - p.Y ' image_flip
                    NewHDRenvMap.SetValue(p.X, p.Y, myHDR.GetValue(l_StepX, l_StepY))

                Next l_StepY
            Next l_StepX

            If g_bTestEnvMap Then
                ReDim myBuffer((NewHDRenvMap.Size.Width * 3 + NewHDRenvMap.Size.Width Mod 4) * NewHDRenvMap.Size.Height - 1)
                NewHDRenvMap.ToBitmapBuffer(New Point2D, myBuffer, 0)

                Dim tempBitMap As New Drawing.Bitmap
                tempBitMap.SetBuffer(NewHDRenvMap.Size, myBuffer)
                tempBitMap.SavePicture(pathParam & "TestEnvironmentPrefilter.png")
            End If

            'Calcolo HDR Prefilter 
            Dim l_Size As Integer = NewHDRenvMap.Size.Width - 1
            Dim u, v As Integer
            Dim Px, Py, PX_sphe, PY_sphe, PR_sphe, theta, phi, Z_sphe, c3 As Single
            For u = 0 To l_Size
                For v = 0 To l_Size

                    'Px e Py sono inversi 
                    Py = ((l_Size / 2) - u) / (l_Size / 2)
                    ' Px and Py span −1..1 across the probe; the corner u = 0, v = 0 gives Py = 1,
                    ' Px = −1 and radius √2, so it is skipped.
                    Px = (v - (l_Size / 2)) / (l_Size / 2)

                    PR_sphe = Math.Sqrt(Px * Px + Py * Py)
                    If PR_sphe > 1 Then Continue For 'taglio fuori i limiti della sfera

                    ' The radius scales linearly to the polar angle by cstPreserveEnergy, and phi
                    ' from atan2 completes the unit direction (PX_sphe, PY_sphe, Z_sphe).
                    theta = cstPreserveEnergy * PR_sphe
                    phi = Atan2(Py, Px)

                    PX_sphe = Math.Sin(theta) * Math.Cos(phi)
                    PY_sphe = Math.Sin(theta) * Math.Sin(phi)
                    Z_sphe = Math.Cos(theta)

                    'Per svolgere le somme su tutie i punti della sfera di projezione si imposta 1/Solid_angle
                    c3 = 2 * PI / l_Size * (2 * PI / l_Size) * Sinc(theta)

                    ' Each pixel adds its colour weighted by c3, which is (2·PI/l_Size)² times
                    ' Sinc(theta), as its share of solid angle; the colour passes through the
                    ' reused three-channel buffer for the per-channel sums.
                    Dim l_HDRColor As Color.ColorF = NewHDRenvMap.GetPixel(New PointF2D(u / l_Size, v / l_Size))
                    l_RGBBuffer.from_color(l_HDRColor)
                    Update_Prefilter_DiffuseMap_Coeffs(l_RGBBuffer, c3, PX_sphe, PY_sphe, Z_sphe)
                Next
            Next

            Dim l_HDRPrefilter As New HDRPrefilter
            l_HDRPrefilter.valid = True
            l_HDRPrefilter.L00 = m_arHDRPrefilter(0).to_color
            l_HDRPrefilter.L1_1 = m_arHDRPrefilter(1).to_color
            l_HDRPrefilter.L10 = m_arHDRPrefilter(2).to_color
            l_HDRPrefilter.L11 = m_arHDRPrefilter(3).to_color
            l_HDRPrefilter.L2_2 = m_arHDRPrefilter(4).to_color
            l_HDRPrefilter.L2_1 = m_arHDRPrefilter(5).to_color
            l_HDRPrefilter.L20 = m_arHDRPrefilter(6).to_color
            l_HDRPrefilter.L21 = m_arHDRPrefilter(7).to_color
            l_HDRPrefilter.L22 = m_arHDRPrefilter(8).to_color
            Return l_HDRPrefilter

        End Function

        ''' <summary>
        ''' Funzione che genera i coefficienti per il Prefilter del Image Based Lighting
        ''' </summary>
        ''' <param name="sColor">Colore del punto da campionare</param>
        ''' <param name="domega"> Sample reconstruction volume equivale a 2*pi/w *2*Pi/w *sinc(teta) dove quindi W = f(N)</param>
        ''' <param name="X">Sin(teta)*cos(fi)</param>
        ''' <param name="Y">Sin(teta)*Sin(fi) </param>
        ''' <param name="Z">Cos(theta)</param>
        ''' <remarks></remarks>
        Private Sub Update_Prefilter_DiffuseMap_Coeffs(sColor As ColorSingleArray, domega As Single, X As Single, Y As Single, Z As Single)

            ' For each channel, adds colour × basis function × domega to all nine coefficients;
            ' the constants are the real spherical-harmonic normalisations, shared by basis
            ' functions of the same form.
            Dim i As Integer
            For i = 0 To 2
                Dim c As Single

                c = 0.282095!
                m_arHDRPrefilter(0).c(i) += sColor.c(i) * c * domega ' SH L00
                c = 0.488603! '
                m_arHDRPrefilter(1).c(i) += sColor.c(i) * (c * Y) * domega ' SH L1-1
                m_arHDRPrefilter(2).c(i) += sColor.c(i) * (c * Z) * domega ' SH L10
                m_arHDRPrefilter(3).c(i) += sColor.c(i) * (c * X) * domega ' SH L11
                c = 1.092548! '
                m_arHDRPrefilter(4).c(i) += sColor.c(i) * (c * X * Y) * domega ' SH L2-2
                m_arHDRPrefilter(5).c(i) += sColor.c(i) * (c * Y * Z) * domega ' SH L2-1
                m_arHDRPrefilter(7).c(i) += sColor.c(i) * (c * X * Z) * domega ' SH L21
                c = 0.315392! '
                m_arHDRPrefilter(6).c(i) += sColor.c(i) * (c * (3 * Z * Z - 1)) * domega ' SH L20
                c = 0.546274! '
                m_arHDRPrefilter(8).c(i) += sColor.c(i) * (c * (X * X - Y * Y)) * domega ' SH L22

            Next

        End Sub

        ''' <summary>
        ''' Funzione che genara i coefficienti Prefilter da passare al pixel shader dopo gli eventi di Prefilter
        ''' </summary>
        ''' <param name="n">- Coordinate del punto da campionare</param>
        ''' <returns>Restiuisce un valore ColorF HDR renderizzato da Prefilter </returns>
        ''' <remarks></remarks>
        Public Function Get_HDRValue_Prefilter(ByVal n As Point3D) As Color.ColorF
            ' Evaluates the quadratic form of the nine coefficients at n, which should be a unit
            ' normal; for n = (0,0,1) only L00, L10 and L20 contribute, giving c4·L00 + (c3 −
            ' c5)·L20 + 2·c2·L10 per channel.
            Dim x2 As Single = n.X * n.X
            Dim y2 As Single = n.Y * n.Y
            Dim z2 As Single = n.Z * n.Z
            Dim xy As Single = n.X * n.Y
            Dim yz As Single = n.Y * n.Z
            Dim xz As Single = n.X * n.Z

            Dim l_color As Color.ColorF

            ' m_HDRPrefilter is filled only when the constructor ran with v_Prefilter; otherwise
            ' valid stays False, and this method does not test it.
            With m_HDRPrefilter
                l_color.R = cstHDRPref_c1 * .L22.R * (x2 - y2) + cstHDRPref_c3 * .L20.R * z2 + cstHDRPref_c4 * .L00.R _
                                - cstHDRPref_c5 * .L20.R _
                                + 2 * cstHDRPref_c1 * (.L2_2.R * xy + .L21.R * xz + .L2_1.R * yz) _
                                + 2 * cstHDRPref_c2 * (.L11.R * n.X + .L1_1.R * n.Y + .L10.R * n.Z)
                l_color.G = cstHDRPref_c1 * .L22.G * (x2 - y2) + cstHDRPref_c3 * .L20.G * z2 + cstHDRPref_c4 * .L00.G _
                                - cstHDRPref_c5 * .L20.G _
                                + 2 * cstHDRPref_c1 * (.L2_2.G * xy + .L21.G * xz + .L2_1.G * yz) _
                                + 2 * cstHDRPref_c2 * (.L11.G * n.X + .L1_1.G * n.Y + .L10.G * n.Z)
                l_color.B = cstHDRPref_c1 * .L22.B * (x2 - y2) + cstHDRPref_c3 * .L20.B * z2 + cstHDRPref_c4 * .L00.B _
                                - cstHDRPref_c5 * .L20.B _
                                + 2 * cstHDRPref_c1 * (.L2_2.B * xy + .L21.B * xz + .L2_1.B * yz) _
                                + 2 * cstHDRPref_c2 * (.L11.B * n.X + .L1_1.B * n.Y + .L10.B * n.Z)
            End With

            l_color.R *= cstPrefilterCoeff
            l_color.G *= cstPrefilterCoeff
            l_color.B *= cstPrefilterCoeff

            ' The reconstruction can be negative, so after scaling by cstPrefilterCoeff each
            ' channel is clamped at 0.
            l_color.R = modCommons.QuickMax(l_color.R, 0)
            l_color.G = modCommons.QuickMax(l_color.G, 0)
            l_color.B = modCommons.QuickMax(l_color.B, 0)

            Return l_color
        End Function

#End Region


    End Class

End Namespace
