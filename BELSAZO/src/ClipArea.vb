' A 2D integer clip rectangle with edges Left, Top, Right and Down that clips polygons and
' converts to drawing types and text. PolyClip cuts a polygon against each edge in turn through
' Bordo_Clip. Bordo_Clip keeps inside vertices and adds crossing points computed by Intersect,
' writing into a scratch buffer that is copied back into the caller's array. The text form is four
' space-separated integers, written by the ToString overloads and read by Parse. ClipAreaConverter
' routes string conversions through these with FileManager.EngCultureInfo.
Option Compare Text

Imports System.ComponentModel
Imports System.Globalization
Imports BELSAZO.File

''' <summary>
''' Represent any Clip area in 2D
''' </summary>
''' <remarks></remarks>
<TypeConverter(GetType(ClipAreaConverter))> _
Public Structure ClipArea
    Implements IFormattable, IParseable(Of ClipArea)

    ''' <summary>
    ''' Costruttore
    ''' </summary>
    ''' <param name="v_Left"></param>
    ''' <param name="v_Top"></param>
    ''' <param name="v_Right"></param>
    ''' <param name="v_Down"></param>
    ''' <remarks></remarks>
    Sub New(ByVal v_Left As Integer, ByVal v_Top As Integer, ByVal v_Right As Integer, ByVal v_Down As Integer)
        Me.Left = v_Left
        Me.Top = v_Top
        Me.Right = v_Right
        Me.Down = v_Down
    End Sub

    ''' <summary>
    ''' Coordinata x sinistra
    ''' </summary>
    ''' <remarks></remarks>
    Public Left As Integer

    ''' <summary>
    ''' Coordinata x destra
    ''' </summary>
    ''' <remarks></remarks>
    Public Right As Integer

    ''' <summary>
    ''' Coordinata y in alto
    ''' </summary>
    ''' <remarks></remarks>
    Public Top As Integer

    ''' <summary>
    ''' Coordinata y in basso
    ''' </summary>
    ''' <remarks></remarks>
    Public Down As Integer

    ''' <summary>
    ''' Larghezza dell'area
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Width() As Integer
        Get
            ' Edges count as inclusive, so Left 0 to Right 99 gives a width of 100, and an
            ' all-zero value gives 1.
            Return Right - Left + 1
        End Get
    End Property

    ''' <summary>
    ''' Altezza dell'area
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Height() As Integer
        Get
            Return Down - Top + 1
        End Get
    End Property

    ''' <summary>
    ''' Definisce se i campi sono vuoti o meno
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsSet() As Boolean
        ' Any nonzero edge counts as set; only the default all-zero value reads as unset.
        Return (Me.Left <> 0 Or Me.Top <> 0 Or Me.Right <> 0 Or Me.Down <> 0)
    End Function

    ''' <summary>
    ''' Applica la clip ad un poligono
    ''' </summary>
    ''' <param name="INP"></param>
    ''' <param name="InLength"></param>
    ''' <remarks></remarks>
    Sub PolyClip(ByRef INP As Point2D(), ByRef InLength As Integer)
        ' INP holds vertices at indices 0 to InLength, so InLength is the last index, not the
        ' count; the scratch buffer has INP's capacity.
        Dim Bappo(INP.Length - 1) As Point2D
        ' Edges are cut in order right, bottom, left, top; each pass rewrites INP and InLength,
        ' and the chain stops once two or fewer vertices remain.
        Bordo_Clip(INP, Bappo, InLength, 1, 0, Right, 0)
        If InLength > 1 Then
            Bordo_Clip(INP, Bappo, InLength, 0, 1, 0, Down)
            If InLength > 1 Then
                Bordo_Clip(INP, Bappo, InLength, -1, 0, Left, 0)
                If InLength > 1 Then
                    Bordo_Clip(INP, Bappo, InLength, 0, -1, 0, Top)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Nix, Niy give the edge's outward direction and BordoX, BordoY its position; a point is
    ''' inside when both Nix*(X-BordoX) and Niy*(Y-BordoY) are &lt;= 0, so for the right edge (1, 0,
    ''' Right, 0) that means X &lt;= Right, the zero term always passing.
    ''' </summary>
    Private Sub Bordo_Clip(ByRef INP As Point2D(), ByRef OUT As Point2D(), ByRef InLength As Integer, ByVal Nix As Integer, ByVal Niy As Integer, ByVal BordoX As Integer, ByVal BordoY As Integer)
        Dim Ind As Integer = -1
        ' Starting with the last vertex as the previous point makes the closing edge from last
        ' back to first take part too.
        Dim Px As Integer = INP(InLength).X
        Dim Py As Integer = INP(InLength).Y
        Dim Cx As Integer
        Dim Cy As Integer
        Dim i As Integer
        For i = 0 To InLength
            Cx = INP(i).X
            Cy = INP(i).Y
            ' Inside to inside keeps the vertex; outside to inside adds the crossing and then the
            ' vertex; inside to outside adds only the crossing; outside to outside adds nothing.
            If Nix * (Cx - BordoX) <= 0 And Niy * (Cy - BordoY) <= 0 Then
                If Nix * (Px - BordoX) <= 0 And Niy * (Py - BordoY) <= 0 Then
                    Ind += 1
                    OUT(Ind).X = Cx
                    OUT(Ind).Y = Cy
                Else
                    Intersect(OUT, Px, Py, Cx, Cy, Nix, Niy, BordoX, BordoY, Ind)
                    Ind += 1
                    OUT(Ind).X = Cx
                    OUT(Ind).Y = Cy
                End If
            Else
                If Nix * (Px - BordoX) <= 0 And Niy * (Py - BordoY) <= 0 Then
                    Intersect(OUT, Px, Py, Cx, Cy, Nix, Niy, BordoX, BordoY, Ind)
                End If
            End If
            Px = Cx
            Py = Cy
        Next i
        ' The whole buffer is copied back, so slots past Ind keep earlier data; InLength becomes
        ' the last written index, or -1 if every point was cut.
        OUT.CopyTo(INP, 0)
        InLength = Ind
    End Sub

    Private Sub Intersect(ByRef OUT As Point2D(), ByVal X1 As Integer, ByVal Y1 As Integer, ByVal X2 As Integer, ByVal Y2 As Integer, ByVal Nix As Integer, ByVal Niy As Integer, ByVal BordoX As Integer, ByVal BordoY As Integer, ByRef Punti As Integer)
        ' Punti advances first, so the crossing lands in the next free slot and the caller's
        ' counter moves with it by reference.
        Punti += 1
        Dim dy As Single = Y2 - Y1
        Dim dx As Single = X2 - X1
        ' For a horizontal edge Y becomes BordoY and X is interpolated, and for a vertical edge X
        ' becomes BordoX; e.g. right edge 10 from (5,0) to (15,10) gives Y = 0 + (10-5)/10*10 = 5,
        ' so the point (10,5).
        If Niy <> 0 Then
            If dy <> 0 Then
                OUT(Punti).X = CInt(X1 + (BordoY - Y1) / dy * dx)
            Else
                OUT(Punti).X = Y1
            End If
        Else
            OUT(Punti).X = BordoX
        End If
        If Nix <> 0 Then
            If dx <> 0 Then
                OUT(Punti).Y = CInt(Y1 + (BordoX - X1) / dx * dy)
            Else
                OUT(Punti).Y = X1
            End If
        Else
            OUT(Punti).Y = BordoY
        End If
    End Sub

    ''' <summary>
    ''' Conversion ClipArea to Rectangle
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ToRectange() As Rectangle
        ' Size here is Right-Left by Down-Top, so 0 to 99 gives 99 wide, one less than Width.
        Return New Rectangle(Me.Left, Me.Top, Me.Right - Me.Left, Me.Down - Me.Top)
    End Function
    ''' <summary>
    ''' Conversion ClipArea To Region
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ToRegion() As Region
        Return New Region(New Rectangle(Me.Left, Me.Top, Me.Right - Me.Left, Me.Down - Me.Top))
    End Function

    ''' <summary>
    ''' Conversion To String
    ''' </summary>
    ''' <param name="format"></param>
    ''' <param name="formatProvider"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function ToString(ByVal format As String, ByVal formatProvider As System.IFormatProvider) As String Implements System.IFormattable.ToString
        ' The format argument plays no part; the output is Left Top Right Down with single spaces,
        ' e.g. "0 0 99 49".
        Return Me.Left.ToString(formatProvider) & " " & _
        Me.Top.ToString(formatProvider) & " " & _
        Me.Right.ToString(formatProvider) & " " & _
        Me.Down.ToString(formatProvider)
    End Function
    Public Overloads Function ToString(ByVal format As String) As String
        ' Using the fixed FileManager culture makes this and the parameterless overload produce
        ' text that Parse(String) reads back.
        Return Me.ToString("", FileManager.EngCultureInfo)
    End Function
    Public Overloads Overrides Function ToString() As String
        Return Me.ToString("")
    End Function
    ''' <summary>
    ''' ToString -CultureInfo
    ''' </summary>
    ''' <param name="formatProvider"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function ToString(ByVal formatProvider As System.IFormatProvider) As String
        Return Me.ToString("", formatProvider)
    End Function


    ''' <summary>
    ''' Parse
    ''' </summary>
    ''' <param name="Value"></param>
    ''' <param name="formatProvider"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function Parse(ByVal Value As String, ByVal formatProvider As System.IFormatProvider) As ClipArea Implements IParseable(Of ClipArea).Parse
        Try
            ' Splitting on one space means doubled, leading or trailing spaces yield extra tokens
            ' and fail the count of four.
            Dim tmpValues() As String = Split(Value, " ")
            If tmpValues.Length = 4 Then
                Dim Left As Integer = Integer.Parse(tmpValues(0), formatProvider)
                Dim Top As Integer = Integer.Parse(tmpValues(1), formatProvider)
                Dim Right As Integer = Integer.Parse(tmpValues(2), formatProvider)
                Dim Down As Integer = Integer.Parse(tmpValues(3), formatProvider)
                ' A new value is returned and the instance Parse is called on is left unchanged,
                ' which is why a default instance can serve as the caller.
                Parse = New ClipArea(Left, Top, Right, Down)
            Else
                Throw New System.Exception
            End If
        Catch ex As System.Exception
            ' A wrong token count or an unparsable integer both end here, rethrown as one generic
            ' exception with the cause kept as inner exception.
            Throw New System.Exception("ClipArea type mismatch", ex)
        End Try
    End Function

    ''' <summary>
    ''' Parse
    ''' </summary>
    ''' <param name="Value"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function Parse(ByVal Value As String) As ClipArea
        Return Parse(Value, FileManager.EngCultureInfo)
    End Function

End Structure
