#Region " XYZ 2 UV "

Namespace Node

    ''' <summary>
    ''' Classe che rappresenta un nodo in grado di ricavare dalle coordinate cartesiane (X,Y,Z) le coordinate texel (U,V).
    ''' </summary>
    Public NotInheritable Class XYZ2UV
        Inherits BaseNode(Of PointF2D)


#Region " Enumerators "

        ''' <summary>
        ''' Tipo di mappatura da cartesiane a texel
        ''' </summary>
        Public Enum MappingEnum As Integer
            ''' <summary>
            ''' Saved files store these members by name, so renaming one breaks loading of older
            ''' files. Reordering them does not.
            ''' </summary>
            Spherical
            Cylindrical
            Planar
            Probe
            [Box]
            UV
        End Enum

#End Region

#Region " Public "

        ''' <summary>
        ''' Valore di output del nodo di tipo PointF2D che esprime le coordinate UV
        ''' </summary>
        Public ReadOnly Out_PointF2D As Node.Connection.PointF2D

        ''' <summary>
        ''' Variabile di input di tipo Point3D che deve essere associata al nodo che contiene le coordinate 3D da trasformare in 2D
        ''' </summary>
        Public ReadOnly In_Point3D As Node.Connection.Point3D


        ''' <summary>
        ''' The connections must exist before Initialize, because Initialize writes the default
        ''' input value into In_Point3D.
        ''' </summary>
        Public Sub New()
            Out_PointF2D = New Node.Connection.PointF2D(Me)
            ' "Point" is used as the key in both the output and the input collections. These are
            ' separate collections, so the keys do not clash.
            m_colOutConnection.Add(Out_PointF2D, "Point")
            In_Point3D = New Node.Connection.Point3D(Me)
            m_colInConnection.Add(In_Point3D, "Point")

            Initialize()
        End Sub

        Private Sub Initialize()
            Try
                In_Point3D.SetValue(New Point3D(0, 0, 0))

                ' Initialize resets only the input, the pattern and the mapping type. Flip and
                ' Rotation keep their current values.
                m_Pattern = PointF2D.One
                m_MappingType = MappingEnum.Spherical

            Catch ex As System.Exception
                Throw New Exception.Exception(ex)

            End Try
        End Sub

        Public Overrides Sub Clear()
            Try
                ' The base is cleared first, then the defaults are seeded again.
                MyBase.Clear()

                Initialize()

            Catch ex As System.Exception
                Throw New Exception.Exception(ex)

            End Try
        End Sub

#Region " IDisposable "

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' The connections are disposed once, and only on an explicit Dispose. The base class
            ' still receives every call.
            If Not Me.m_Disposed Then
                If disposing Then
                    ' Properly dispose of the nodes connections
                    Me.Out_PointF2D.Dispose()
                    Me.In_Point3D.Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
            Me.m_Disposed = True
        End Sub

#End Region

#End Region

#Region " Private "


        ''' <summary>
        ''' Memorizza il tipo di mappatura
        ''' </summary>
        Private m_MappingType As MappingEnum

        ''' <summary>
        ''' Memorizza il pattern con cui vengono ripetuti i texel
        ''' </summary>
        Private m_Pattern As PointF2D

        ''' <summary>
        ''' Memorizza eventuali Flip 3d
        ''' </summary>
        Private m_Flip3D As Flag3D

        ''' <summary>
        ''' Memorizza la Rotazione del Texel
        ''' </summary>
        Private m_Rotation As Point3D

        ''' <summary>
        ''' This cached rotation matrix is valid only while m_RotationChanged is False.
        ''' </summary>
        Private _arRMatrix As Matrix4

        ''' <summary>
        ''' Memorizza il boolean che indica se è stato cambiato la rotazione della texture
        ''' </summary>
        Private m_RotationChanged As Boolean = True

#End Region

#Region " Properties "

        ''' <summary>
        ''' Recupera/Imposta il tipo di mappatura
        ''' </summary>
        Public Property MappingType() As MappingEnum
            Get
                Return Me.m_MappingType
            End Get
            Set(ByVal Value As MappingEnum)
                ' Assigning an equal value raises no onChanged.
                If Me.m_MappingType = Value Then Exit Property
                Me.m_MappingType = Value
                Me.RaiseEvent_onChanged()
            End Set
        End Property

        ''' <summary>
        ''' Recupera/Setta il pattern di ripetizione della texture
        ''' </summary>
        Public Property Pattern() As PointF2D
            Get
                Return Me.m_Pattern
            End Get
            Set(ByVal Value As PointF2D)
                If Me.m_Pattern = Value Then Exit Property
                Me.m_Pattern = Value
                Me.RaiseEvent_onChanged()
            End Set
        End Property

        ''' <summary>
        ''' Recupera/Setta i flip da applicare all'oggetto
        ''' </summary>
        Public Property Flip() As Flag3D
            Get
                Return Me.m_Flip3D
            End Get
            Set(ByVal Value As Flag3D)
                If Me.m_Flip3D = Value Then Exit Property
                Me.m_Flip3D = Value
                Me.RaiseEvent_onChanged()
            End Set
        End Property

        ''' <summary>
        ''' Recupera/Setta la rotazione della texture
        ''' </summary>
        Public Property Rotation() As Point3D
            Get
                Return Me.m_Rotation
            End Get
            Set(ByVal Value As Point3D)
                If Me.m_Rotation = Value Then Exit Property
                Me.m_Rotation = Value
                ' Flags the matrix for rebuilding on the next GetElaboration.
                Me.m_RotationChanged = True
                Me.RaiseEvent_onChanged()
            End Set
        End Property

#End Region

#Region " Overrides "

#Region " GetElaboration "

        ''' <summary>
        ''' Order: rotate, then flip and project, then apply the pattern and wrap. The result always
        ''' lies in [0,1).
        ''' </summary>
        Public Overrides Function GetElaboration(ByVal parameter As BELSAZO.Node.Connection.ConnectionParameter) As PointF2D

            ' The Point3D of the connection
            Dim vVector As Point3D = Me.In_Point3D.GetValue(parameter)
            Dim vResult As PointF2D

            If Me.m_RotationChanged = True Then

                ' Changes values to obtain 0 -> 360 values
                Dim vNewRotation As Point3D

                ' Adding 360 once maps -360..0 onto 0..360. Example: -90 becomes 270, then 27000
                ' after scaling. Angles below -360 stay negative.
                If m_Rotation.X < 0 Then
                    vNewRotation.X = (360 + m_Rotation.X) * 100
                Else
                    vNewRotation.X = m_Rotation.X * 100
                End If

                If m_Rotation.Y < 0 Then
                    vNewRotation.Y = (360 + m_Rotation.Y) * 100
                Else
                    vNewRotation.Y = m_Rotation.Y * 100
                End If

                If m_Rotation.Z < 0 Then
                    vNewRotation.Z = (360 + m_Rotation.Z) * 100
                Else
                    vNewRotation.Z = m_Rotation.Z * 100
                End If

                ' The angles are passed as whole hundredths of a degree. CInt rounds half to even,
                ' so 12.345 becomes 1234.5 and then 1234.
                Me._arRMatrix = Matrix4.BuildByRotation(CInt(vNewRotation.X), CInt(vNewRotation.Y), CInt(vNewRotation.Z))

                m_RotationChanged = False
            End If


            ' With zero rotation the multiply is skipped and the vertex passes through unchanged.
            If Me.m_Rotation <> Point3D.Zero Then
                vVector = Me._arRMatrix.VertexMultiply(vVector)
            End If

            ' In questo modo viene richiamata solo la Get_EnvironmentTexel senza dover ritestare la enumeration di mapping
            vResult = Me.Get_EnvironmentTexel(vVector, parameter)

            ' Il pattern puo essere applicato ora sempre
            Me.Get_Texel(vResult, m_Pattern)

            Return vResult
        End Function

        ''' <summary>
        ''' Applica il pattern di ripetizione alle coordinate UV e le riporta nell'intervallo 0 -> 1
        ''' </summary>
        ''' <param name="p2D">(ByRef) Variabile che al ritorno della funzione contiene le coordinate texel calcolate</param>
        ''' <param name="pPattern">(ByVal) Pattern di ripetizione della texture lungo U e V</param>
        Private Sub Get_Texel(ByRef p2D As PointF2D, ByVal pPattern As PointF2D)

            ' Multiplying by the pattern repeats the texture, and Fix keeps only the fractional
            ' part. Example: pattern 3 and U 0.5 give 1.5, which becomes 0.5.
            If pPattern.X <> 1 Then
                p2D.X *= pPattern.X
                p2D.X -= Fix(p2D.X)
            End If

            If pPattern.Y <> 1 Then
                p2D.Y *= pPattern.Y
                p2D.Y -= Fix(p2D.Y)
            End If

            ' Negative fractions are mirrored rather than wrapped, so -0.25 gives 0.25, not 0.75.
            ' An exact 1 becomes 0.
            p2D.X = Math.Abs(p2D.X) Mod 1
            p2D.Y = Math.Abs(p2D.Y) Mod 1
        End Sub

        ''' <summary>
        ''' Restituisce il valore di coordinate texel per le coordinate cartesiane specificate
        ''' prima dell'impostazione dei parametri di scala e offset.
        ''' </summary>
        ''' <param name="vVector">(ByVal) Vettore passato per riferimento contenente le coordinate UV da calcolare</param>
        ''' <returns>Struttura UV contenente il risultato dei calcoli</returns>
        ''' <remarks>
        ''' Prima di calcolare le corrispondenze di mappatura, vVector viene testato contro
        ''' le normali d'asse, per determinare la direzione "prevalente" del punto dell'oggetto 3D 
        ''' da mappare (tale direttore in pratica è il Length del vettore).
        ''' </remarks>
        Friend Function Get_EnvironmentTexel(ByRef vVector As Point3D, ByVal RS As RenderSession) As PointF2D

            ' vVector is ByRef, so the flips and the axis negations below are written back to the
            ' caller's variable.
            If m_Flip3D <> Flag3D.False Then
                vVector = vVector * m_Flip3D
            End If

            Dim vResult As PointF2D
            ' Any branch that does not assign these leaves them at 0, so that point maps to (0,0).
            Dim sSel As Single
            Dim sTur As Single

            Select Case Me.m_MappingType

                Case MappingEnum.UV

                    ' Pass-through mode takes the UV that the render session already holds. No
                    ' projection, flip or pattern scaling is applied before the final wrap.
                    vResult = RS.UV

                Case MappingEnum.Spherical
                    '/* 
                    'Per mappare correttamente una sfera si deve prima invertire vVector.Y e vVector.Z, poi invertire 
                    'vResult.X solo se oggetto 4 viste 3DS è simmetrico. Se asimmetrico invertire solo vVector.Z.
                    '*/

                    Dim vAngolo As Single

                    vVector.Y = -vVector.Y
                    vVector.Z = -vVector.Z

                    sTur = vVector.Length()

                    ' A zero-length vector has no direction and maps to (0,0). This also avoids a
                    ' division by zero.
                    If sTur = 0 Then
                        sSel = 0
                        sTur = 0
                    Else
                        vAngolo = vVector.Y / sTur
                        ' Rounding can push the ratio just past ±1, which would make Acos return
                        ' NaN.
                        If Math.Abs(vAngolo) > 1 Then vAngolo = Math.Sign(vAngolo)
                        vAngolo = CSng(Math.Acos(vAngolo))
                        Dim vAngoloX As Single = CercaAngoloRadians(vVector.X, vVector.Z)

                        ' 0.31830987 is 1/π, so a polar angle of 0..π spans V 0..1. Example: a
                        ' negated Y of -1 gives π and V = 1.
                        sTur = vAngolo * 0.31830987F
                        ' 0.15915494 is 1/(2π), so a full turn of 2π spans U 0..1.
                        sSel = vAngoloX * 0.15915494F
                    End If

                Case MappingEnum.Planar
                    '/* Pensare ad una griglia davanti alla telecamera. Ogni piano é inquadrato 
                    'dalle coordinate X,Z dei vertici.
                    'Per X,Z compresi fra 0.5 e -0.5 si ottengono le coordinate U,V
                    '*/

                    vVector.Z = -vVector.Z
                    ' X and Z in -0.5..0.5 map to 0..1. Values outside that range are wrapped
                    ' later by Get_Texel.
                    sSel = vVector.X + 0.5F
                    sTur = vVector.Z + 0.5F
                Case MappingEnum.Box
                    '/*
                    'Pensare ad una scatola completamente aperta in cui il punto di vista si trovi all'interno. 
                    'Quando si cerca di mappare si dovra proiettare sul piano piu vicino al punto di vista. 
                    'Il piano piu vicino al punto di vista è quello su cui si va aplicare la stessa logica di mapping UV. 
                    'Quindi il codice verificherà qual'è quello il centro-mano reale...
                    '*/

                    vVector.Z = -vVector.Z
                    ' The largest absolute component picks the face. On a tie between the largest
                    ' components, no branch matches and the point maps to (0,0).
                    Dim vNormal As New Point3D(Math.Abs(vVector.X), Math.Abs(vVector.Y), Math.Abs(vVector.Z))

                    If vNormal.Z > vNormal.X And vNormal.Z > vNormal.Y Then

                        ' Vicino al piano Z
                        ' Vector.X and Vector.Y is texel
                        sSel = vVector.X + 0.5F
                        sTur = vVector.Y + 0.5F

                    ElseIf vNormal.X > vNormal.Y And vNormal.X > vNormal.Z Then

                        ' Vicino al piano X
                        ' Vector.Z and Vector.Y is texel
                        sSel = vVector.Z + 0.5F
                        sTur = vVector.Y + 0.5F

                    ElseIf vNormal.Y > vNormal.X And vNormal.Y > vNormal.Z Then

                        ' Vicino al piano Y
                        ' Vector.X and Vector.Z is texel
                        sSel = vVector.X + 0.5F
                        sTur = vVector.Z + 0.5F

                    End If

                Case MappingEnum.Cylindrical
                    '/* Pensare immobile l'asse Y e pensare ad una sfera. Quest'ultima viene 
                    'appiattita in sul piano (X,Z). Dunque ogni punto nello spazio 3D viene previato di una retta 
                    'passante per l'origine. Quindi in sostanza calcolando la X,Z si otterrà la U. 
                    'La V è ottenuta direttamente da Y.
                    '*/
                    Dim temp1 As Single

                    vVector.Y = -vVector.Y
                    vVector.Z = -vVector.Z

                    ' 0.0027777778 is 1/360, so one full turn of the angle spans U 0..1.
                    sSel = CercaAngolo(vVector.X, vVector.Z) * 0.0027777778F

                    temp1 = vVector.Y
                    ' Y was negated above, so V is 0.5 plus the incoming Y, clamped. Example: Y
                    ' 0.25 gives 0.75. Heights beyond ±0.5 stick to the edge.
                    sTur = Clamp(CSng(0.5 - temp1), 0, 1)
                Case MappingEnum.Probe
                    '/* Pensare di proiettare la sfera su di un piano davanti all'osservatore. 
                    'Mentre in una mappatura sferica la sfera era appiattita l'angolo della sfera
                    'ora è invece mappato una "retta" proiettata dall'osservatore. 
                    'Le leggere differenze sono evidenti se si mappa una sfera.
                    '*/

                    Dim F As Single

                    ' F is the squared distance from the Z axis. Points on that axis, where F = 0,
                    ' map to (0,0).
                    F = vVector.X * vVector.X + vVector.Y * vVector.Y
                    If F > 0 Then
                        ' The clamp keeps Acos in its domain. It assumes a roughly unit-length
                        ' input.
                        If Math.Abs(vVector.Z) > 1 Then
                            vVector.Z = Math.Sign(vVector.Z)
                        End If
                        Dim temp1 As Single

                        ' For a unit vector, the disc radius is Acos(Z)/π in 0..1, and dividing by
                        ' Sqrt(F) turns it into a scale for X and Y. Example: (1,0,0) gives 0.5,
                        ' so U = 0.75.
                        temp1 = CSng(1 / Math.PI * Math.Acos(vVector.Z) / Math.Sqrt(F))

                        sSel = CSng(0.5 + vVector.X * temp1 * 0.5F)
                        sTur = CSng(0.5 + vVector.Y * temp1 * 0.5F)
                    End If

            End Select

            ' The UV case already filled vResult. A MappingType outside the enum gives (0,0).
            If Me.m_MappingType <> MappingEnum.UV Then
                vResult = New PointF2D(sSel, sTur)
            End If


            Return vResult

        End Function

#End Region

#Region " GetTexelY "

        ''' <summary>
        ''' Calcola la coordinata V del texel con offset e scale gia applicati.
        ''' </summary>
        ''' <param name="sYLength">(ByVal) Lunghezza lungo il piano Y dell'oggetto 3D</param>
        ''' <param name="sOffSetY">(ByVal) Parametro di posizionamento del punto-texel lungo Y, che come valore assoluto non deve superare la lunghezza sYLength</param>
        Private Function GetTexelY(ByVal sYLength As Single, ByVal sOffSetY As Single) As Single
            ' Calcola la coordinata V del texel con offset e scale gia applicati
            Dim sTexeY As Single
            sTexeY = (1 - (sOffSetY / sYLength))
            If sTexeY > 1 Then sTexeY -= Fix(sTexeY)
            If sTexeY < 0 Then sTexeY = 1 + (sTexeY - Fix(sTexeY))
            Return sTexeY
        End Function

#End Region

#Region " Schema & Serialize "

        Public Overrides Sub SetSchemas(ByVal Schemas As List(Of BELSAZO.XML.SchemaType))
            ' BELSAZO.Node.XYZ2UV.v1.3.xsd
            Dim xSchema As XML.SchemaType
            ' The newest version comes first. Only 1.3 loads its files through the resource
            ' manager; 1.2 and 1.1 pass Nothing.
            xSchema = New XML.SchemaType("BELSAZO.Node.XYZ2UV", "Schemas/BELSAZO.Node.XYZ2UV.v1.3.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.3, "")
            xSchema.InnerSchemas = New List(Of BELSAZO.XML.SchemaType)
            xSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            xSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            xSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            Schemas.Add(xSchema)

            ' BELSAZO.Node.XYZ2UV.v1.2.xsd
            xSchema = New XML.SchemaType("BELSAZO.Node.XYZ2UV", "Schemas/BELSAZO.Node.XYZ2UV.v1.2.xsd", Nothing, 1.2, "")
            xSchema.InnerSchemas = New List(Of BELSAZO.XML.SchemaType)
            xSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0, ""))
            xSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0, ""))
            xSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0, ""))
            Schemas.Add(xSchema)

            ' BELSAZO.Node.XYZ2UV.v1.1.xsd
            xSchema = New XML.SchemaType("BELSAZO.Node.XYZ2UV", "Schemas/BELSAZO.Node.XYZ2UV.v1.1.xsd", Nothing, 1.1, "")
            xSchema.InnerSchemas = New List(Of BELSAZO.XML.SchemaType)
            xSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0, ""))
            xSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0, ""))
            xSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0, ""))
            Schemas.Add(xSchema)

        End Sub

        Public Overrides Sub WriteAttributes(ByRef Attributes As BELSAZO.XML.Attributes)
            ' Salva Proprietà nella classe base
            MyBase.WriteAttributes(Attributes)

            ' The enum is written by name so that Enum.Parse can read it back. The other values
            ' rely on their ToString matching their Parse.
            Attributes.Add(New XML.Attribute("mappingtype", Me.m_MappingType.ToString))
            Attributes.Add(New XML.Attribute("flip", Me.m_Flip3D.ToString))
            Attributes.Add(New XML.Attribute("pattern", Me.m_Pattern.ToString))
            Attributes.Add(New XML.Attribute("rotation", Me.m_Rotation.ToString))
        End Sub

        Public Overrides Sub ReadAttributes(ByRef Attributes As BELSAZO.XML.Attributes)
            Dim sValue As String

            ' A missing attribute keeps the current value.
            sValue = Attributes.Read("mappingtype", False)
            If Not sValue Is Nothing Then
                ' This assigns the field directly, so no onChanged is raised. Enum.Parse throws on
                ' an unknown name.
                Me.m_MappingType = CType([Enum].Parse(GetType(MappingEnum), sValue), MappingEnum)
            End If
            sValue = Attributes.Read("flip", False)
            If Not sValue Is Nothing Then
                Me.Flip = New Flag3D().Parse(sValue)
            End If

            sValue = Attributes.Read("pattern", False)
            If Not sValue Is Nothing Then
                Me.Pattern = New PointF2D().Parse(sValue)
            End If

            sValue = Attributes.Read("rotation", False)
            If Not sValue Is Nothing Then
                ' Going through the property sets m_RotationChanged, so the loaded rotation
                ' rebuilds the matrix.
                Me.Rotation = New Point3D().Parse(sValue)
            End If

            'read properties from node base
            MyBase.ReadAttributes(Attributes)
        End Sub

#End Region

#End Region

    End Class

End Namespace

#End Region
