' Produces a colour from 3D procedural noise sampled at the current ray hit point. GetElaboration
' walks a fixed chain of private helpers: the hit point comes from the RenderSession and is moved
' into the hit instance's own space. That point feeds one of the twelve noise variants chosen by
' m_NoiseType_Noise3D, and the result is shifted by 0.5*(x+1) and turned into a ColorF. All
' variants share a gradient table and a permutation table rebuilt from a fixed seed in Initialize,
' plus a power table for the gas and fog variants and a weight table for fBm. These tables must
' exist before any evaluation, and every setting is a private field assigned only in Initialize.
Imports BELSAZO.Commons
Imports BELSAZO.Color
Imports BELSAZO.Node.Connection
Imports XML
Imports BELSAZO.Element

''' <summary>
''' Codice sorgente preso dalla versione N3D1.
''' Modificato leggermente per eliminare alcune variabili globali
''' </summary>
''' <remarks></remarks>
Public Class SurfaceNoise3DCompiled
    Inherits BELSAZO.Node.NColorF

    Public ReadOnly Out_Color As BELSAZO.Node.Connection.Color

    Public Sub New()

        m_FileInfo = My.Resources.Messages.FileInfo

        ' Registers the colour output in the base output collection under the name Color.
        Out_Color = New BELSAZO.Node.Connection.Color(Me)
        Me.m_colOutConnection.Add(Out_Color, "Color", False)

        Initialize()
    End Sub


    ''' <summary>
    ''' Order matters here: the power table and the fBm weights read the parameters assigned just
    ''' above, and Recalc_Noise3D reads the resolution and seed, so the fields must be set before
    ''' these calls.
    ''' </summary>
    Private Sub Initialize()
        Try
            m_Name = "SurfaceNoise3DShaderCompiled"

            ' Init_Noise3D

            m_Resolution_Noise3D = 256
            ' A fixed seed makes Recalc_Noise3D build the same tables on every construction and
            ' Clear, so the texture stays the same from run to run.
            m_Seed_Noise3D = -1515149170
            m_NoiseType_Noise3D = NoiseType_Noise3D.Perlin
            m_FractalValue_Noise3D = 3.0!
            m_PowSize_Noise3D = 200
            m_PowParam1_Noise3D = 2
            m_PowParam2_Noise3D = 2.0
            m_fBmOctaves_Noise3D = 60.0!
            m_fBmLacunarity_Noise3D = 20.0!
            m_fBmFractalIncrement_Noise3D = 50.0!

            Init_NoisePow_Noise3D()
            Init_FBM_Noise3D()

            Recalc_Noise3D()

            ' Every coordinate is divided by m_In_Pattern in Get_Noise_Noise3D, so with 200 one
            ' lattice cell spans 200 units and larger values give a coarser pattern.
            m_In_Pattern = 200

        Catch ex As Exception
            Throw New BELSAZO.Exception.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clear
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Overloads Sub Clear()
        Try
            MyBase.Clear()
            ' Rebuilds all tables from the same seed after the base reset.
            Initialize()

        Catch ex As Exception
            Throw New BELSAZO.Exception.Exception(ex)
        End Try
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not m_Disposed Then
            If disposing Then
                Out_Color.Dispose()
            End If
        End If

        MyBase.Dispose(disposing)
        m_Disposed = True
    End Sub


    ''' <summary>
    ''' A Nothing parameter gives the origin, while a parameter of any other non-session type makes
    ''' DirectCast throw InvalidCastException.
    ''' </summary>
    Private Function GetElaboration_RayPoint(ByVal parameter As ConnectionParameter) As Point3D
        ' Riceve dall'esterno per bypassare il calcolo della trasformazione

        Dim MyRenderSession As RenderSession

        MyRenderSession = DirectCast(parameter, RenderSession)

        If MyRenderSession Is Nothing Then
            GetElaboration_RayPoint = Point3D.Zero
            Exit Function
        End If

        ' Restituisce l' Hit point  
        GetElaboration_RayPoint = MyRenderSession.P

    End Function

    ''' <summary>
    ''' Moves the world hit point into the space of the instance that was hit. With no session or no
    ''' instance the result is the origin, so all such samples get the same noise value.
    ''' </summary>
    Private Function GetElaboration_P3DToObjSpace(ByVal parameter As ConnectionParameter) As Point3D

        Dim MyRenderSession As RenderSession
        Dim MyPoint3D As Point3D

        MyRenderSession = DirectCast(parameter, RenderSession)

        If MyRenderSession Is Nothing Then
            Return Point3D.Zero
        End If

        If MyRenderSession.Instance Is Nothing Then

            Return Point3D.Zero
        End If

        MyPoint3D = Me.In_P_P3DToObjSpace_GetValue(parameter)

        ' qui passo i punti dal mondo allo spazio della primitiva
        GetElaboration_P3DToObjSpace = MyRenderSession.Instance.Get_OriginPoint(MyPoint3D)

    End Function



    '****************************************


    Private Function In_P_P3DToObjSpace_GetValue(ByVal parameter As ConnectionParameter) As Point3D

        Return Me.GetElaboration_RayPoint(parameter)
    End Function

    ''' <summary>
    ''' Apart from Perlin, Wood and fBm, every variant sums octaves: the coordinates are multiplied
    ''' by i and each sample is divided by some function of i. i grows by CLng(i*2.17) while it
    ''' stays below m_FractalValue_Noise3D. CLng rounds, so i runs 1, 2, 4, 9, 20, 43, and with the
    ''' default 3.0 only i = 1 and i = 2 are summed.
    ''' </summary>
    Private Function GetElaborationUnit_Noise3D(ByVal parameter As ConnectionParameter) As Single
        Dim lPoint As Point3D
        Dim fSize As Single
        Dim fX, fY, fZ As Single
        Dim i As Long
        Dim fResult As Single

        lPoint = In_P_Noise3D_GetValue(parameter)
        fSize = m_In_Pattern
        fResult = 0.0!

        Select Case m_NoiseType_Noise3D
            Case NoiseType_Noise3D.Perlin
                fResult = Get_Noise_Noise3D(fSize, lPoint.X, lPoint.Y, lPoint.Z)
            Case NoiseType_Noise3D.Fractal
                ' Version performance  (2x)                
                i = 1
                fResult = 0.0!
                While (i < m_FractalValue_Noise3D)
                    fX = lPoint.X * i
                    fY = lPoint.Y * i
                    fZ = lPoint.Z * i
                    fResult = fResult + (Get_Noise_Noise3D(fSize, fX, fY, fZ) / i)
                    i = CLng(i * 2.17)

                End While

            Case NoiseType_Noise3D.Fractal2
                ' Version performance  (2.2.2x)                
                i = 1
                fResult = 0.0!
                While (i < m_FractalValue_Noise3D)
                    fX = lPoint.X * i
                    fY = lPoint.Y * i
                    fZ = lPoint.Z * i
                    ' Dividing by Sqrt(i) instead of i lets higher octaves count more: at i = 2
                    ' the weight is about 0.707 instead of 0.5.
                    fResult = fResult + (Get_Noise_Noise3D(fSize, fX, fY, fZ) / Math.Sqrt(i))
                    i = CLng(i * 2.17)

                End While

            Case NoiseType_Noise3D.Turbolence
                ' Version performance  
                i = 1
                fResult = 0.0!
                While (i < m_FractalValue_Noise3D)
                    fX = lPoint.X * i
                    fY = lPoint.Y * i
                    fZ = lPoint.Z * i
                    ' The turbulence variants add absolute samples, so their sum is never negative
                    ' before the final shift.
                    fResult = fResult + (Math.Abs(Get_Noise_Noise3D(fSize, fX, fY, fZ)) / i)
                    i = CLng(i * 2.17)

                End While

            Case NoiseType_Noise3D.Turbolence2
                ' Version performance  
                i = 1
                fResult = 0.0!
                While (i < m_FractalValue_Noise3D)
                    fX = lPoint.X * i
                    fY = lPoint.Y * i
                    fZ = lPoint.Z * i
                    fResult = fResult + (Math.Abs(Get_Noise_Noise3D(fSize, fX, fY, fZ)) / Math.Sqrt(i))
                    i = CLng(i * 2.17)

                End While

            Case NoiseType_Noise3D.Turbolence3
                ' Version performance  
                i = 1
                fResult = 0.0!
                While (i < m_FractalValue_Noise3D)
                    fX = lPoint.X * i
                    fY = lPoint.Y * i
                    fZ = lPoint.Z * i
                    ' The square root lifts small magnitudes: a sample of 0.25 contributes 0.5
                    ' before the division by i.
                    fResult = fResult + (Math.Sqrt(Math.Abs(Get_Noise_Noise3D(fSize, fX, fY, fZ))) / i)
                    i = CLng(i * 2.17)

                End While
            Case NoiseType_Noise3D.Turbolence4
                ' Version performance  
                i = 1
                fResult = 0.0!
                While (i < m_FractalValue_Noise3D)
                    fX = lPoint.X * i
                    fY = lPoint.Y * i
                    fZ = lPoint.Z * i
                    ' Weighting by 1/(i*i) damps higher octaves fastest, so the octave at i = 2
                    ' contributes a quarter.
                    fResult = fResult + (Math.Abs(Get_Noise_Noise3D(fSize, fX, fY, fZ)) / (i * i))
                    i = CLng(i * 2.17)

                End While

            Case NoiseType_Noise3D.BasicGas
                i = 1
                fResult = 0.0!
                While (i < m_FractalValue_Noise3D)
                    fX = lPoint.X * i
                    fY = lPoint.Y * i
                    fZ = lPoint.Z * i
                    fResult = fResult + (Math.Abs(Get_Noise_Noise3D(fSize, fX, fY, fZ)) / (i * i))
                    i = CLng(i * 2.17)

                End While

                ' With the default size of 200 the lookup index is CInt(fResult*99.5), which stays
                ' inside the 0..199 table only while that product rounds to 199 or less. A sum of
                ' 1 gives CInt(99.5) = 100, because rounding goes to the even value.
                fResult = N3DPowTable_Noise3D(CInt(fResult * ((m_PowSize_Noise3D - 1) * 0.5!)))

            Case NoiseType_Noise3D.BasicSinFog
                i = 1
                fResult = 0.0!
                While (i < m_FractalValue_Noise3D)
                    fX = lPoint.X * i
                    fY = lPoint.Y * i
                    fZ = lPoint.Z * i
                    fResult = fResult + (Math.Abs(Get_Noise_Noise3D(fSize, fX, fY, fZ)) / (i * i))
                    i = CLng(i * 2.17)

                End While


                ' The sine maps any sum into 0..1 before the lookup, so with the default size the
                ' index is at most CInt(99.5) = 100.
                fResult = CSng((1 + Math.Sin(fResult * Pi * 5)) * 0.5)
                fResult = N3DPowTable_Noise3D(CInt(fResult * ((m_PowSize_Noise3D - 1) * 0.5!)))

            Case NoiseType_Noise3D.Marble
                ' Version performance  

                i = 1
                fResult = 0.0!
                While (i < m_FractalValue_Noise3D)
                    fX = lPoint.X * i
                    fY = lPoint.Y * i
                    fZ = lPoint.Z * i
                    fResult = fResult + (Get_Noise_Noise3D(fSize, fX, fY, fZ) / i)
                    i = CLng(i * 2.17)
                End While

                ' The stripes run along X: with fSize 200 the phase grows one radian every 40
                ' units, and the noise sum scaled by m_PowParam1_Noise3D bends the stripes.
                fResult = CSng(Math.Cos((lPoint.X / (fSize / 5)) + fResult * m_PowParam1_Noise3D))

            Case NoiseType_Noise3D.Wood
                ' The scale is m_PowParam1_Noise3D*5, which is 10 with the default 2.
                fY = Get_Noise_Noise3D(fSize, lPoint.X, lPoint.Y, lPoint.Z) * (m_PowParam1_Noise3D * 5)
                ' Keeping only the fraction repeats in rings, and because Int floors, fY = -0.3
                ' gives a fraction of 0.7 and then a result of 0.4.
                fResult = (fY - Int(fY)) * 2 - 1

            Case NoiseType_Noise3D.fBm
                fResult = Get_fBm_Noise3D(fSize, lPoint.X, lPoint.Y, lPoint.Z)

        End Select

        ' Values in -1..1 move into 0..1, but the gas, fog and summed variants can land outside
        ' that range and nothing clamps them here.
        fResult = 0.5! * (fResult + 1.0!)

        Return fResult


    End Function

    Private Function In_P_Noise3D_GetValue(ByVal parameter As ConnectionParameter) As Point3D

        Return Me.GetElaboration_P3DToObjSpace(parameter)
    End Function

    '****************************************

    Private Function GetElaboration_SingleToColor(ByVal parameter As ConnectionParameter) As ColorF
        Dim fSingle As Single
        Dim MyColor As ColorF

        fSingle = In_Single_SingleToColor_GetValue(parameter)

        ' The single noise value becomes a colour through the one-argument ColorF constructor.
        MyColor = New ColorF(fSingle)
        GetElaboration_SingleToColor = MyColor

    End Function

    Private Function In_Single_SingleToColor_GetValue(ByVal parameter As ConnectionParameter) As Single
        Return Me.GetElaborationUnit_Noise3D(parameter)
    End Function


    '****************************************

    Public Overrides Function GetElaboration(ByVal parameter As ConnectionParameter) As ColorF
        ' The chain starts here, and each stage below only calls the next one.
        Return Me.m_AppoColor_Color_GetValue(parameter)
    End Function

    Private Function m_AppoColor_Color_GetValue(ByVal parameter As ConnectionParameter) As ColorF

        Return Me.GetElaboration_SingleToColor(parameter)
    End Function
    '****************************************

    Private Function Get_Noise_Noise3D(ByVal lPattern As Single, ByVal PX As Single, ByVal PY As Single, ByVal PZ As Single) As Single
        ' Gradient noise: for each axis it finds the lattice cell around the scaled point, then
        ' hashes the cell's eight corners through the permutation table. Each corner's gradient is
        ' dotted with the offset from that corner, and the eight dot products are blended with a
        ' smoothstep weight per axis.
        Dim iX0, iX1, iY0, iY1, iZ0, iZ1 As Integer
        Dim iPermX0, iPermX1 As Integer
        Dim i00, i10, i01, i11 As Integer
        Dim xd1, xd2, yd1, yd2, zd1, zd2 As Single
        Dim sX, sY, sZ As Single
        Dim fDot0, fDot1 As Single
        Dim fLerp0, fLerp1, fLerpZ0, fLerpZ1 As Single
        Dim fCoord As Single

        ' Adding 10000 and taking the absolute value keep fCoord non-negative, so Fix and Mod give
        ' an index in 0..254 at resolution 256, and the next index wraps back to 0 after 254.
        ' Example: PX = 300 with pattern 200 gives 10001.5, so the index is 10001 Mod 255 = 56 and
        ' xd1 is 0.5.
        fCoord = PX / lPattern + 10000
        If fCoord < 0 Then
            fCoord = -fCoord
        End If
        iX0 = CInt(Fix(fCoord) Mod (m_Resolution_Noise3D - 1))
        iX1 = (iX0 + 1) Mod (m_Resolution_Noise3D - 1)
        xd1 = fCoord - Fix(fCoord)
        xd2 = xd1 - 1

        fCoord = PY / lPattern + 10000
        If fCoord < 0 Then
            fCoord = -fCoord
        End If
        iY0 = CInt(Fix(fCoord) Mod (m_Resolution_Noise3D - 1))
        iY1 = (iY0 + 1) Mod (m_Resolution_Noise3D - 1)
        yd1 = fCoord - Fix(fCoord)
        yd2 = yd1 - 1

        fCoord = PZ / lPattern + 10000
        If fCoord < 0 Then
            fCoord = -fCoord
        End If
        iZ0 = CInt(Fix(fCoord) Mod (m_Resolution_Noise3D - 1))
        iZ1 = (iZ0 + 1) Mod (m_Resolution_Noise3D - 1)
        zd1 = fCoord - Fix(fCoord)
        zd2 = zd1 - 1

        ' The upper half of the permutation table repeats the lower one, so perm(x)+y (at most
        ' 255+254) and the later +z stay inside the arrays without any wrapping.
        iPermX0 = N3DPermutation_Noise3D(iX0)
        iPermX1 = N3DPermutation_Noise3D(iX1)
        i00 = N3DPermutation_Noise3D(iPermX0 + iY0)
        i10 = N3DPermutation_Noise3D(iPermX1 + iY0)
        i01 = N3DPermutation_Noise3D(iPermX0 + iY1)
        i11 = N3DPermutation_Noise3D(iPermX1 + iY1)

        ' Smoothstep 3t²-2t³ gives 0 at t = 0, 0.5 at 0.5 and 1 at 1, with zero slope at both ends
        ' so the cell borders do not show.
        sX = xd1 * xd1 * (3 - 2 * xd1)
        sY = yd1 * yd1 * (3 - 2 * yd1)
        sZ = zd1 * zd1 * (3 - 2 * zd1)

        ' The four corners of the near Z face are blended along X and then along Y, and the far
        ' face below repeats this with zd2.
        With N3DWavelet_Noise3D(i00 + iZ0)
            fDot0 = xd1 * .X + yd1 * .Y + zd1 * .Z
        End With
        With N3DWavelet_Noise3D(i10 + iZ0)
            fDot1 = xd2 * .X + yd1 * .Y + zd1 * .Z
        End With
        fLerp0 = fDot0 + sX * (fDot1 - fDot0)
        With N3DWavelet_Noise3D(i01 + iZ0)
            fDot0 = xd1 * .X + yd2 * .Y + zd1 * .Z
        End With
        With N3DWavelet_Noise3D(i11 + iZ0)
            fDot1 = xd2 * .X + yd2 * .Y + zd1 * .Z
        End With
        fLerp1 = fDot0 + sX * (fDot1 - fDot0)
        fLerpZ0 = fLerp0 + sY * (fLerp1 - fLerp0)

        With N3DWavelet_Noise3D(i00 + iZ1)
            fDot0 = xd1 * .X + yd1 * .Y + zd2 * .Z
        End With
        With N3DWavelet_Noise3D(i10 + iZ1)
            fDot1 = xd2 * .X + yd1 * .Y + zd2 * .Z
        End With
        fLerp0 = fDot0 + sX * (fDot1 - fDot0)
        With N3DWavelet_Noise3D(i01 + iZ1)
            fDot0 = xd1 * .X + yd2 * .Y + zd2 * .Z
        End With
        With N3DWavelet_Noise3D(i11 + iZ1)
            fDot1 = xd2 * .X + yd2 * .Y + zd2 * .Z
        End With
        fLerp1 = fDot0 + sX * (fDot1 - fDot0)
        fLerpZ1 = fLerp0 + sY * (fLerp1 - fLerp0)

        ' The final blend along Z is scaled by 1.5.
        Return CSng(1.5 * (fLerpZ0 + sZ * (fLerpZ1 - fLerpZ0)))
    End Function

    ''' <summary>
    ''' Rnd with a negative argument reseeds Visual Basic's generator, so the same seed always
    ''' rebuilds the same tables. Each gradient is drawn inside the -1..1 cube and redrawn until it
    ''' falls within the unit sphere, then normalised, which spreads the directions evenly over the
    ''' sphere.
    ''' </summary>
    Private Sub Recalc_Noise3D()
        Dim i, j, iSwap As Integer
        Dim fVector(2) As Single
        Dim fLength As Single
        Dim iResolution As Integer

        iResolution = m_Resolution_Noise3D

        ' Each array holds 2*res+3 elements because the first res+2 entries are copied into the
        ' upper half below.
        ReDim N3DPermutation_Noise3D(iResolution + iResolution + 2)
        ReDim N3DWavelet_Noise3D(iResolution + iResolution + 2)

        fLength = Rnd(-Math.Abs(m_Seed_Noise3D))

        For i = 0 To iResolution - 1
            Do
                For j = 0 To 2
                    fVector(j) = (Rnd() * (iResolution + iResolution) - iResolution) / iResolution
                Next
                fLength = fVector(0) * fVector(0) + fVector(1) * fVector(1) + fVector(2) * fVector(2)
            Loop Until fLength <= 1
            fLength = CSng(Math.Sqrt(fLength))
            With N3DWavelet_Noise3D(i)
                .X = fVector(0) / fLength
                .Y = fVector(1) / fLength
                .Z = fVector(2) / fLength
            End With
        Next

        For i = 0 To iResolution - 1
            N3DPermutation_Noise3D(i) = i
        Next

        ' Shuffles the identity permutation, swapping each slot with a random slot drawn from the
        ' whole table.
        For i = iResolution - 1 To 1 Step -1
            iSwap = N3DPermutation_Noise3D(i)
            j = CInt(Int(Rnd() * iResolution))
            N3DPermutation_Noise3D(i) = N3DPermutation_Noise3D(j)
            N3DPermutation_Noise3D(j) = iSwap
        Next

        For i = 0 To iResolution + 1
            N3DPermutation_Noise3D(iResolution + i) = N3DPermutation_Noise3D(i)
            N3DWavelet_Noise3D(iResolution + i) = N3DWavelet_Noise3D(i)
        Next

        ' Randomize reseeds from the system timer, so other Rnd callers such as RandFrom do not
        ' continue the seeded sequence.
        Randomize()
    End Sub

    ''' <summary>
    ''' m_fBmOctaves_Noise3D counts tenths of an octave. The default 60 gives six full octaves, i =
    ''' 0 to 5, each at double the previous coordinates (lacunarity 20/10) and weighted by
    ''' N3DFBMarray_Noise3D(i). A fractional part adds one more octave scaled by that fraction,
    ''' using the i value left after the loop.
    ''' </summary>
    Private Function Get_fBm_Noise3D(ByVal v_Pattern As Single, ByVal PX As Single, ByVal PY As Single, ByVal PZ As Single) As Single
        Dim fValue As Single
        Dim fRemainder As Single
        Dim i As Long

        fValue = 0
        For i = 0 To CLng(m_fBmOctaves_Noise3D / 10 - 1)
            fValue = fValue + Get_Noise_Noise3D(v_Pattern, PX, PY, PZ) * N3DFBMarray_Noise3D(CInt(i))
            PX = PX * (m_fBmLacunarity_Noise3D / 10)
            PY = PY * (m_fBmLacunarity_Noise3D / 10)
            PZ = PZ * (m_fBmLacunarity_Noise3D / 10)
        Next

        ' CLng rounds instead of truncating, so the remainder can be negative: 65 gives 6.5 - 6 =
        ' 0.5, but 75 gives 7.5 - 8 = -0.5.
        fRemainder = m_fBmOctaves_Noise3D / 10 - CLng(m_fBmOctaves_Noise3D / 10)
        If fRemainder <> 0 Then
            fValue = fValue + fRemainder * Get_Noise_Noise3D(v_Pattern, PX, PY, PZ) * N3DFBMarray_Noise3D(CInt(i))
        End If

        Get_fBm_Noise3D = fValue
    End Function

    ''' <summary>
    ''' The weight of octave i is (lacunarity/10)^(-i*increment/100), which with the defaults is
    ''' 2^(-i/2): 1, 0.707, 0.5 and so on. The table holds 11 entries, so fBm must not reach an
    ''' index above 10.
    ''' </summary>
    Private Sub Init_FBM_Noise3D()
        Dim i As Long

        ReDim N3DFBMarray_Noise3D(10)
        For i = 0 To 10
            N3DFBMarray_Noise3D(CInt(i)) = CSng(Math.Pow(m_fBmLacunarity_Noise3D / 10, -i * (m_fBmFractalIncrement_Noise3D / 100)))
        Next
    End Sub

    ''' <summary>
    ''' Entry i is (i/(size-1)*param1*2)^param2, and the defaults give (i/199*4)^2, running from 0
    ''' at i = 0 to 16 at i = 199. The table must be rebuilt whenever the size or either parameter
    ''' changes.
    ''' </summary>
    Private Sub Init_NoisePow_Noise3D()
        Dim i As Long

        ReDim N3DPowTable_Noise3D(CInt(m_PowSize_Noise3D - 1))
        For i = m_PowSize_Noise3D - 1 To 0 Step -1
            N3DPowTable_Noise3D(CInt(i)) = CSng(Math.Pow(i / (m_PowSize_Noise3D - 1) * m_PowParam1_Noise3D * 2, m_PowParam2_Noise3D))
        Next
    End Sub


' *********************************************************************
'
'                         3DNoise shader translation
'
'                                   03.01.2002
'
' Codice originale VCL + Cpp + Java + Delphi
'
' *********************************************************************

' costanti
Const MAX_OCTAVES_Noise3D As Long = 11

''' <summary>
''' Holds a permutation of 0..res-1 with its start repeated in the upper half, filled by
''' Recalc_Noise3D.
''' </summary>
Private N3DPermutation_Noise3D() As Integer
''' <summary>
''' Holds unit gradient vectors, indexed by hashed lattice corners and duplicated the same way.
''' </summary>
Private N3DWavelet_Noise3D() As Point3D

Private m_In_Pattern As Single
'Variables
Private m_Resolution_Noise3D As Integer
'//Pattern is used by all the 3DCnoise functions
'//and shoul be less than 256
Private m_Seed_Noise3D As Integer

''' <summary>
''' Selects the branch taken in GetElaborationUnit_Noise3D.
''' </summary>
Private m_NoiseType_Noise3D As NoiseType_Noise3D

''' <summary>
''' The octave multiplier is compared against this value with &lt;, so 1.0 sums no octaves and
''' leaves a result of 0.
''' </summary>
Private m_FractalValue_Noise3D As Single      '//for fractal and fractal2
                             '//min 1.0
                             '//step 1.

Private m_PowSize_Noise3D As Long         '//for basicgas and basicsinfog
                              '//min 10
                              '//step 10
                              '//typical 200
Private N3DPowTable_Noise3D() As Single
Private m_PowParam1_Noise3D As Single           '//for basicgas, wood and marble
                             '//min 1.0
                             '//step 0.1
Private m_PowParam2_Noise3D As Single           '//for basicgas
                             '//min 1.0
                             '//step 0.1

Private N3DFBMarray_Noise3D() As Single
''' <summary>
''' The value is divided by 10 wherever it is used, so 20 doubles the coordinates from one fBm
''' octave to the next.
''' </summary>
Private m_fBmLacunarity_Noise3D As Single         '//for fbm     - this is an obsolete parameter
''' <summary>
''' The value is divided by 100 to give the step in the weight exponent.
''' </summary>
Private m_fBmFractalIncrement_Noise3D As Single     '//for fbm     - this is an obsolete parameter
Private m_fBmOctaves_Noise3D As Single

''' <summary>
''' A value with no matching case leaves the noise result at 0, which the final shift turns into
''' 0.5.
''' </summary>
Public Enum NoiseType_Noise3D
    Perlin = 0
    Fractal = 1
    Fractal2 = 2
    Turbolence = 3
    Turbolence2 = 4
    Turbolence3 = 5
    Turbolence4 = 6
    BasicGas = 7
    BasicSinFog = 8
    Marble = 9
    Wood = 10
    fBm = 11
End Enum

End Class
