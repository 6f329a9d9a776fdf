' Produces one scalar per evaluation from 3D lattice gradient noise. The noise is sampled at the
' Point input, with coordinates divided by the Pattern input, so Pattern sets the feature size.
' Recalc builds a seeded permutation table and a unit gradient table, each doubled in length, and
' Get_Noise reads both. GetElaborationUnit picks a noise style, sums octaves of Get_Noise or calls
' Get_fBm, then shifts the result from -1..1 toward 0..1. The power table and fBm weights are
' rebuilt by their own initializers when their parameters change, while Seed, Resolution, a
' Pattern change and deserialization call Recalc.
Imports BELSAZO.Node
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Math
Imports BELSAZO.File
Imports BELSAZO.Element

Namespace Node
Public NotInheritable Class Noise3D

	Inherits BELSAZO.Node.SingleUnit


#Region "  Variables  "

	''' <summary>
	''' Size of the fBm weight table; the fBmOctaves cap of 100 (ten octaves, stored times ten)
	''' keeps Get_fBm's indices inside it.
	''' </summary>
	Private Const MAX_OCTAVES As Long = 11

	''' <summary>
	''' Shuffled lattice indices 0..Resolution-1, repeated so entry Resolution+i equals entry i;
	''' Get_Noise can add two lattice coordinates and look up the sum without wrapping.
	''' </summary>
	Private N3DPermutation() As Integer
	''' <summary>
	''' Unit gradient vector per lattice point, repeated like N3DPermutation; Get_Noise dots each
	''' with a corner offset.
	''' </summary>
	Private N3DWavelet() As Point3D

    Public Enum NoiseType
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

#End Region

#Region " m_Resolution  "

	Private m_Resolution As Integer

#End Region

#Region " m_Seed  "

	Private m_Seed As Integer

#End Region

#Region " m_In_Pattern "

	Public ReadOnly In_P As Connection.Point3D

	Private WithEvents m_In_Pattern As Connection.Single

#End Region

#Region " m_NoiseType "

	Private m_NoiseType As NoiseType

#End Region

#Region " m_FractalValue "

	Private m_FractalValue As Single

#End Region

#Region " m_PowSize "

	''' <summary>
	''' Entry count of N3DPowTable; BasicGas and BasicSinFog scale their sum by (m_PowSize - 1) *
	''' 0.5 to index it.
	''' </summary>
	Private m_PowSize As Long
	Private N3DPowTable() As Single

#End Region

#Region " m_PowParam1 m_PowParam2 "

	Private m_PowParam1 As Single
	Private m_PowParam2 As Single

#End Region

#Region " fBm "

	''' <summary>
	''' Per-octave amplitude weights from Init_FBM. Octaves and lacunarity are stored times ten and
	''' the fractal increment times one hundred; they are divided back where used.
	''' </summary>
	Private N3DFBMarray() As Single
	Private m_fBmLacunarity As Single
	Private m_fBmFractalIncrement As Single
	Private m_fBmOctaves As Single

#End Region

#Region "  Constructors e Initializer "

	Public Sub New()
		MyBase.New()

		m_FileInfo = My.Resources.Messages.FileInfo

		' Pattern is a scalar input; its value-change event is handled below and rebuilds the
		' lattice tables.
		m_In_Pattern = New Connection.Single(Me, False)
		Me.m_colInConnection.Add(m_In_Pattern, "Pattern", False)

		' In_P must exist before Initialize, which sets its value.
		In_P = New Connection.Point3D(Me)
		Me.m_colInConnection.Add(In_P, "Point", False)

		Call Initialize()
	End Sub

	Private Sub Initialize()
	Try
		m_Name = "Noise3D"
		m_strKey = m_Name

		In_P.SetValue(New Point3D(0, 0, 0))
		m_Resolution = 256
		m_Seed = -1515149170
		m_NoiseType = NoiseType.Perlin
		m_FractalValue = 3

		m_PowSize = 200
		m_PowParam1 = 2
		m_PowParam2 = 2

		m_fBmOctaves = 60
		m_fBmLacunarity = 20
		m_fBmFractalIncrement = 50

		' The power and fBm tables depend only on their own parameters; the lattice tables are not
		' built directly in this method.
		Init_NoisePow()
		Init_FBM()

		' The only route to Recalc in this method is the Pattern value-change handler, so this
		' call comes after Resolution and Seed are assigned.
		m_In_Pattern.SetValue(200)
	Catch Ex As System.Exception
		Throw New BELSAZO.Exception.Exception(Ex)
	End Try
	End Sub

    '''' <exclude />
	Public Overloads Sub Clear()
	Try
		MyBase.Clear()

		' Restores this node's defaults and rebuilds its tables after the base state is reset.
		Call Initialize()
	Catch Ex As System.Exception
		Throw New BELSAZO.Exception.Exception(Ex)
	End Try
	End Sub

	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)

		If (Not Me.m_Disposed) Then
			If (disposing) Then
				Me.N3DPermutation = Nothing
				Me.N3DWavelet = Nothing
			End If

			Me.N3DPermutation = Nothing
			Me.N3DWavelet = Nothing
		End If

		MyBase.Dispose(disposing)

		Me.m_Disposed = True
	End Sub

#End Region

#Region "  Properties  "

	''' <summary>
	''' Lattice size; changing it rebuilds the tables at the new size. Get_Noise wraps cell indices
	''' by Resolution - 1, so the value must exceed 1.
	''' </summary>
	<Browsable(False)> Public Property Resolution() As Integer
	Get
		Return m_Resolution
	End Get
	Set(ByVal Value As Integer)
		If (m_Resolution <> Value) Then
			m_Resolution = Value

			Call Recalc()
			MyBase.RaiseEvent_onChanged()
		End If
	End Set
	End Property

	Public Property Seed() As Integer
	Get
		Return m_Seed
	End Get
	Set(ByVal Value As Integer)
		If (m_Seed <> Value) Then
			m_Seed = Value

			Call Recalc()
			MyBase.RaiseEvent_onChanged()
		End If
	End Set
	End Property

	<Browsable(False)> Public ReadOnly Property In_Pattern() As Connection.Single
	Get
		Return m_In_Pattern
	End Get
	End Property

	Public Property Type() As NoiseType
	Get
		Return m_NoiseType
	End Get
	Set(ByVal Value As NoiseType)
		' Only changes the branch taken at evaluation, so no table is rebuilt.
		If (m_NoiseType <> Value) Then
			m_NoiseType = Value

			MyBase.RaiseEvent_onChanged()
		End If
	End Set
	End Property

	Public Property FractalValue() As Single
	Get
		Return m_FractalValue
	End Get
	Set(ByVal Value As Single)
		If (m_FractalValue <> Value) Then
			' Raised to at least 2, which still gives one octave: the loops start at frequency 1
			' and run while it is below this value.
			If Value < 2 Then Value = 2
			m_FractalValue = Value

			MyBase.RaiseEvent_onChanged()
		End If
	End Set
	End Property

	Public Property PowParam1() As Single
	Get
		Return m_PowParam1
	End Get
	Set(ByVal Value As Single)
		If (m_PowParam1 <> Value) Then
			m_PowParam1 = Value

			Call Init_NoisePow()
			MyBase.RaiseEvent_onChanged()
		End If

	End Set
	End Property

	Public Property PowParam2() As Single
	Get
		Return m_PowParam2
	End Get
	Set(ByVal Value As Single)
		If (m_PowParam2 <> Value) Then
			m_PowParam2 = Value

			Call Init_NoisePow()
			MyBase.RaiseEvent_onChanged()
		End If
	End Set
	End Property

	Public Property fBmOctaves() As Single
	Get
		Return m_fBmOctaves
	End Get
	Set(ByVal Value As Single)
		If (m_fBmOctaves <> Value) Then
			m_fBmOctaves = Value
			' Capped at 100, i.e. ten octaves, so Get_fBm stays within the MAX_OCTAVES weight
			' table.
			If (m_fBmOctaves > 100.0) Then m_fBmOctaves = 100.0
			Call Init_FBM()
			MyBase.RaiseEvent_onChanged()
		End If
	End Set
	End Property

	Public Property fBmLacunarity() As Single
	Get
		Return m_fBmLacunarity
	End Get
	Set(ByVal Value As Single)
		If (m_fBmLacunarity <> Value) Then
			m_fBmLacunarity = Value
			Call Init_FBM()
			MyBase.RaiseEvent_onChanged()
		End If
	End Set
	End Property

	Public Property fBmFractalIncrement() As Single
	Get
		Return m_fBmFractalIncrement
	End Get
	Set(ByVal Value As Single)
		If (m_fBmFractalIncrement <> Value) Then
			m_fBmFractalIncrement = Value
			Call Init_FBM()

			MyBase.RaiseEvent_onChanged()
		End If
	End Set
	End Property

#End Region


	Protected Overrides Function GetElaborationUnit(ByVal parameter As Connection.ConnectionParameter) As Single

		Dim lastPattern As Single

		Dim lPosition As Point3D

		lPosition = In_P.GetValue(parameter)
		lastPattern = Me.m_In_Pattern.GetValue(parameter)
		Dim lPX As Single, lPY As Single, lPZ As Single
		Dim vl As Single = 0
		Dim vlong As Long

		Select Case Me.m_NoiseType
			Case NoiseType.Perlin
				vl = Get_Noise(lastPattern, lPosition.X, lPosition.Y, lPosition.Z)


			Case NoiseType.Fractal
				vlong = 1
				vl = 0.0F
				' vlong is a Long, so each multiply by 2.17 rounds: frequencies run 1, 2, 4, 9,
				' 20, 43. With the default FractalValue of 3, only frequencies 1 and 2 are summed,
				' each damped by its frequency.
				Do While vlong < Me.m_FractalValue
					lPX = lPosition.X * vlong
					lPY = lPosition.Y * vlong
					lPZ = lPosition.Z * vlong
					vl += Get_Noise(lastPattern, lPX, lPY, lPZ) / vlong
					vlong *= 2.17
				Loop

			Case NoiseType.Fractal2
				vlong = 1
				vl = 0.0F
				Do While vlong < Me.m_FractalValue
					lPX = lPosition.X * vlong
					lPY = lPosition.Y * vlong
					lPZ = lPosition.Z * vlong
					' Same octaves as Fractal but damped by the square root of the frequency, so
					' higher octaves weigh more.
					vl += Get_Noise(lastPattern, lPX, lPY, lPZ) / Sqrt(vlong)
					vlong *= 2.17
				Loop


			Case NoiseType.Turbolence
				vlong = 1
				vl = 0.0F
				Do While vlong < Me.m_FractalValue
					lPX = lPosition.X * vlong
					lPY = lPosition.Y * vlong
					lPZ = lPosition.Z * vlong
					' Absolute values fold negative noise upward, giving creased turbulence whose
					' sum is never negative.
					vl += Abs(Get_Noise(lastPattern, lPX, lPY, lPZ)) / vlong
					vlong *= 2.17
				Loop


			Case NoiseType.Turbolence2
				vlong = 1
				vl = 0.0F
				Do While vlong < Me.m_FractalValue
					lPX = lPosition.X * vlong
					lPY = lPosition.Y * vlong
					lPZ = lPosition.Z * vlong
					vl += Abs(Get_Noise(lastPattern, lPX, lPY, lPZ)) / Sqrt(vlong)
					vlong *= 2.17
				Loop


			Case NoiseType.Turbolence3
				vlong = 1
				vl = 0.0F
				Do While vlong < Me.m_FractalValue
					lPX = lPosition.X * vlong
					lPY = lPosition.Y * vlong
					lPZ = lPosition.Z * vlong
					' The square root lifts small magnitudes before the 1/frequency damping.
					vl += Sqrt(Abs(Get_Noise(lastPattern, lPX, lPY, lPZ))) / vlong
					vlong *= 2.17
				Loop


			Case NoiseType.Turbolence4
				vlong = 1
				vl = 0.0F
				Do While vlong < Me.m_FractalValue
					lPX = lPosition.X * vlong
					lPY = lPosition.Y * vlong
					lPZ = lPosition.Z * vlong
					' Damping by the frequency squared lets the base octave dominate.
					vl += Abs(Get_Noise(lastPattern, lPX, lPY, lPZ)) / (vlong * vlong)
					vlong *= 2.17
				Loop


			Case NoiseType.BasicGas
				vlong = 1
				vl = 0.0F
				Do While vlong < Me.m_FractalValue
					lPX = lPosition.X * vlong
					lPY = lPosition.Y * vlong
					lPZ = lPosition.Z * vlong
					vl += Abs(Get_Noise(lastPattern, lPX, lPY, lPZ)) / (vlong * vlong)
					vlong *= 2.17
				Loop

				' With the default size this index is sum * 99.5, so sums up to 2 stay in the
				' table; e.g. 0.5 gives 49.75, converted to 50, entry (50/199*4)^2 ≈ 1.01 with
				' default parameters.
				vl = Me.N3DPowTable(vl * ((Me.m_PowSize - 1) * 0.5F))


			Case NoiseType.BasicSinFog
				vlong = 1
				vl = 0.0F
				Do While vlong < Me.m_FractalValue
					lPX = lPosition.X * vlong
					lPY = lPosition.Y * vlong
					lPZ = lPosition.Z * vlong
					vl += Abs(Get_Noise(lastPattern, lPX, lPY, lPZ)) / (vlong * vlong)
					vlong *= 2.17
				Loop
				' The sine maps the sum into 0..1, so only indices 0..100 of N3DPowTable are
				' reachable below.
				vl = (1.0 + Sin(vl * PI * 5)) * 0.5

				vl = Me.N3DPowTable(vl * ((Me.m_PowSize - 1) * 0.5F))


			Case NoiseType.Marble
				vlong = 1
				vl = 0.0F
				Do While vlong < Me.m_FractalValue
					lPX = lPosition.X * vlong
					lPY = lPosition.Y * vlong
					lPZ = lPosition.Z * vlong

					vl += Get_Noise(lastPattern, lPX, lPY, lPZ) / vlong
					vlong *= 2.17
				Loop
				' Cosine of X over Pattern/5 gives stripes along X with period 2π·Pattern/5 (about
				' 251 units at the default 200), bent by the noise sum weighted by PowParam1.
				vl = Cos((lPosition.X / (lastPattern / 5)) + (vl * Me.m_PowParam1))

			Case NoiseType.Wood
				Dim lV As Single = Get_Noise(lastPattern, lPosition.X, lPosition.Y, lPosition.Z) * (Me.m_PowParam1 * 5)
				' Int floors, so the fraction stays in 0..1 even for negative lV; e.g. -1.3 gives
				' 0.7, then 0.4.
				vl = (lV - Int(lV)) * 2 - 1

			Case NoiseType.fBm
				vl = Me.Get_fBm(lastPattern, lPosition.X, lPosition.Y, lPosition.Z)

		End Select
		' Shifts -1..1 to 0..1; results outside that range, such as large turbulence sums, pass
		' through unclamped.
		vl = (vl + 1) * 0.5F
		Return vl
	End Function


	Private Sub m_In_Pattern_onValueChanged() Handles m_In_Pattern.onValueChanged
		Call Recalc()
	End Sub

	''' <summary>
	''' Finds the lattice cell, hashes its eight corners through N3DPermutation into N3DWavelet,
	''' dots each gradient with the offset to the sample and blends the corners with a smoothstep
	''' weight per axis, then scales by 1.5.
	''' </summary>
	Private Function Get_Noise(ByVal lPattern As Single, ByVal PX As Single, ByVal PY As Single, ByVal PZ As Single) As Single
		Dim ix, iy, iz, jx, jy, jz, b00, b01, b10, b11, b010, b110 As Integer
		Dim rx0, ry0, rz0, rx1, ry1, rz1, sx, sy, sz, a, b, c, d, t, u As Single

		Dim Fval, PNoise As Single

		' The 10000 offset keeps moderate coordinates positive for Fix and Mod, and farther
		' negative values are mirrored. E.g. PX 250 with pattern 200 gives 10001.25: cell 10001
		' Mod 255 = 56, next cell 57, fraction 0.25.
		Fval = (PX / lPattern) + 10000
		If Fval < 0 Then Fval = -Fval
		ix = Fix(Fval) Mod (m_Resolution - 1)
		jx = (ix + 1) Mod (m_Resolution - 1)
		rx0 = Fval - Fix(Fval)
		rx1 = rx0 - 1

		Fval = (PY / lPattern) + 10000
		If Fval < 0 Then Fval = -Fval
		iy = Fix(Fval) Mod (m_Resolution - 1)
		jy = (iy + 1) Mod (m_Resolution - 1)
		ry0 = Fval - Fix(Fval)
		ry1 = ry0 - 1

		Fval = (PZ / lPattern) + 10000
		If Fval < 0 Then Fval = -Fval
		iz = Fix(Fval) Mod (m_Resolution - 1)
		jz = (iz + 1) Mod (m_Resolution - 1)
		rz0 = Fval - Fix(Fval)
		rz1 = rz0 - 1

		' Permutation values are at most Resolution-1 and cell indices at most Resolution-2, so
		' these sums stay inside the doubled tables.
		b00 = Me.N3DPermutation(ix)
		b10 = Me.N3DPermutation(jx)

		b01 = Me.N3DPermutation((b00 + iy))
		b11 = Me.N3DPermutation((b10 + iy))

		b010 = Me.N3DPermutation((b00 + jy))
		b110 = Me.N3DPermutation((b10 + jy))

		' The smoothstep 3r²-2r³ has zero slope at cell edges, so adjacent cells join smoothly.
		sx = rx0 * rx0 * (3 - 2 * rx0)
		sy = ry0 * ry0 * (3 - 2 * ry0)
		sz = rz0 * rz0 * (3 - 2 * rz0)

		' rx1, ry1 and rz1 are offsets from the far corners; each corner contributes its gradient
		' dotted with its offset.
		With Me.N3DWavelet(b01 + iz)
			a = (rx0 * .x) + (ry0 * .y) + (rz0 * .z)
		End With

		With Me.N3DWavelet(b11 + iz)
			b = (rx1 * .x) + (ry0 * .y) + (rz0 * .z)
		End With

		' c and d blend along x for the two y rows, and t blends them along y on the near z face;
		' u repeats this on the far face, and PNoise blends t and u along z.
		c = a + (sx * (b - a))

		With Me.N3DWavelet(b010 + iz)
			a = (rx0 * .x) + (ry1 * .y) + (rz0 * .z)
		End With

		With Me.N3DWavelet(b110 + iz)
			b = (rx1 * .x) + (ry1 * .y) + (rz0 * .z)
		End With

		d = a + (sx * (b - a))

		t = c + (sy * (d - c))

		With Me.N3DWavelet(b01 + jz)
			a = (rx0 * .x) + (ry0 * .y) + (rz1 * .z)
		End With

		With Me.N3DWavelet(b11 + jz)
			b = (rx1 * .x) + (ry0 * .y) + (rz1 * .z)
		End With

		c = a + (sx * (b - a))

		With Me.N3DWavelet(b010 + jz)
			a = (rx0 * .x) + (ry1 * .y) + (rz1 * .z)
		End With

		With Me.N3DWavelet(b110 + jz)
			b = (rx1 * .x) + (ry1 * .y) + (rz1 * .z)
		End With

		d = a + (sx * (b - a))

		u = c + (sy * (d - c))

		PNoise = t + (sz * (u - t))

		Return PNoise * 1.5

	End Function

	''' <summary>
	''' Reseeds Rnd from Seed so the same Seed and Resolution rebuild identical tables, then fills
	''' unit gradients, shuffles the permutation and doubles both tables.
	''' </summary>
	Private Sub Recalc()

		Dim i, j, k, p As Integer

		Dim v(2) As Single
		Dim s As Single

		Dim m_Res As Integer = m_Resolution

		ReDim Me.N3DPermutation(m_Res + m_Res + 2)
		ReDim Me.N3DWavelet(m_Res + m_Res + 2)

		' Rnd with a negative argument reseeds the generator; the returned value in s is
		' overwritten later.
		s = Rnd(-(Abs(m_Seed)))

		'Create a random 3D vector.

		For i = 0 To (m_Res - 1)
			' Rejection sampling keeps only vectors inside the unit sphere, so normalized
			' directions are not biased toward cube corners.
			Do
				For j = 0 To 2

					'Get a random number between -m_Resolution and m_Resolution

					v(j) = (((Rnd() * (m_Res + m_Res)) - m_Res) / m_Res)   'Shift to +-1
				Next j

				s = v(0) * v(0) + v(1) * v(1) + v(2) * v(2)    'Get its length

				'If length > 1.0 throw it away
				If (s <= 1.0) Then
					Exit Do
				End If
			Loop

			s = Sqrt(s)                                                     'Normalize to unit vector
			With Me.N3DWavelet(i)
				.x = v(0) / s
				.y = v(1) / s
				.z = v(2) / s
			End With
		Next

		'Create a permutation of 0..resolution-1
		For i = 0 To (m_Res - 1)
			Me.N3DPermutation(i) = i
		Next

		' Fisher-Yates shuffle, swapping each position from the top down with a random position at
		' or below it.
		i = m_Res - 1
		Do While (i > 0)
			k = N3DPermutation(i)

			p = Int(Rnd() * (i + 1))
			N3DPermutation(i) = N3DPermutation(p)
			N3DPermutation(p) = k

			i -= 1
		Loop

		'Expand the wavelet/permutation tables to avoid bounds-checking during interpolation
		For i = 0 To (m_Res + 1)
			' Copies the first Resolution+2 entries into the upper half, filling the 2·Res+3 slots
			' allocated above.
			N3DPermutation(m_Res + i) = N3DPermutation(i)
			N3DWavelet(m_Res + i) = N3DWavelet(i)
		Next

		' Reseeds Rnd from the system timer, so later Rnd calls do not continue the seeded
		' sequence.
		Randomize()
	End Sub

#Region " fBm "

	''' <summary>
	''' Sums fBmOctaves/10 whole octaves weighted by N3DFBMarray, multiplying coordinates by
	''' Lacunarity/10 after each one; a fractional remainder adds one more octave scaled by it, e.g.
	''' 65 gives six octaves plus half a seventh.
	''' </summary>
	Private Function Get_fBm(ByVal v_Pattern As Single, ByVal PX As Single, ByVal PY As Single, ByVal PZ As Single) As Single

		Dim vl As Single = 0
		Dim vl2 As Single
		Dim lIndex As Long

		For lIndex = 0 To CLng(Fix(m_fBmOctaves / 10)) - 1
			vl += Get_Noise(v_Pattern, PX, PY, PZ) * Me.N3DFBMarray(lIndex)
			PX *= (m_fBmLacunarity / 10)
			PY *= (m_fBmLacunarity / 10)
			PZ *= (m_fBmLacunarity / 10)
		Next

		vl2 = (m_fBmOctaves / 10 - Fix(m_fBmOctaves / 10))
		If vl2 <> 0 Then
			' After the For loop, lIndex is one past its last value, so this uses the next weight
			' and the already scaled coordinates.
			vl += vl2 * Get_Noise(v_Pattern, PX, PY, PZ) * Me.N3DFBMarray(lIndex)
		End If

		Return vl

	End Function

	''' <summary>
	''' Weight i is (Lacunarity/10)^(-i·Increment/100); the defaults 20 and 50 give 2^(-0.5i): 1,
	''' 0.707, 0.5 and so on.
	''' </summary>
	Private Sub Init_FBM()

		Me.N3DFBMarray = New Single(MAX_OCTAVES - 1) {}

		Dim lI As Long

		For lI = 0 To MAX_OCTAVES - 1
			Me.N3DFBMarray(lI) = Pow(m_fBmLacunarity / 10, (-lI * (m_fBmFractalIncrement / 100)))
		Next

	End Sub

#End Region

	''' <summary>
	''' Entry i is (i/(size-1)·PowParam1·2)^PowParam2; the defaults give (4i/199)², from 0 up to 16.
	''' </summary>
	Private Sub Init_NoisePow()

		ReDim Me.N3DPowTable(Me.m_PowSize - 1)

		For lI As Long = m_PowSize - 1 To 0 Step -1
			N3DPowTable(lI) = ((lI / (m_PowSize - 1)) * Me.m_PowParam1 * 2) ^ Me.m_PowParam2
		Next

	End Sub

#Region " Xml Serialization "

	Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))

		' Registers this node's schema together with the element, node, connection and single-unit
		' schemas it builds on.
		Dim lSchema As New XML.SchemaType("BELSAZO.ShadersLib.Node.Noise3D", "PlugIns/Schemas/BELSAZO.ShadersLib.Node.Noise3D.v1.1.xsd", BELSAZO.ShadersLib.Resources.Schemas.ResourceManager, 1.1F, "")
		With lSchema
			.InnerSchemas = New Generic.List(Of XML.SchemaType)
			.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
			.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
			.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
			.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.SingleUnit", "Schemas/BELSAZO.Node.SingleUnit.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
		End With
		Schemas.Add(lSchema)

	End Sub

	Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
		MyBase.WriteAttributes(Attributes)

		' Both values are formatted with FileManager.EngCultureInfo, matching the parsing in
		' ReadAttributes.
		Attributes.Add(New XML.Attribute("resolution", m_Resolution.ToString(BELSAZO.File.FileManager.EngCultureInfo)))
		Attributes.Add(New XML.Attribute("seed", m_Seed.ToString(BELSAZO.File.FileManager.EngCultureInfo)))
	End Sub

	Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)

		' Fields are set directly, bypassing the setters and their change events; Recalc then
		' rebuilds the tables once for both values before the base reads its attributes.
		m_Resolution = Integer.Parse(Attributes.Read("resolution", True), BELSAZO.File.FileManager.EngCultureInfo)
		m_Seed = Integer.Parse(Attributes.Read("seed", True), BELSAZO.File.FileManager.EngCultureInfo)
		Call Recalc()
		MyBase.ReadAttributes(Attributes)
	End Sub

#End Region

End Class
End Namespace
