' Node that mixes two Single inputs by a third: the Blender input, clamped with bounds 0 and 1,
' weights Single1 and its complement weights Single2. The constructor creates and registers the
' three inputs and one output, then Initialize gives the inputs their defaults; Clear resets the
' base node and reapplies the same defaults. Each elaboration reads all three inputs with the same
' parameter, so linked inputs are evaluated for the same request.
Imports BELSAZO.XML
Imports BELSAZO.File
Imports BELSAZO.Node.Connection

Namespace Node

Public NotInheritable Class BlendTwoSingles

    Inherits BaseNode(Of Single)

#Region "Inputs"

    Public ReadOnly In_Blender As Connection.Single

    Public ReadOnly In_Single1 As Connection.Single

    Public ReadOnly In_Single2 As Connection.Single

#End Region

#Region "Outputs"

    Public ReadOnly Out_Single As Connection.Single

#End Region

#Region "Initialize/Dispose"

    Public Sub New()

        MyBase.New()

        ' output connections
        Out_Single = New Connection.Single(Me)
        m_colOutConnection.Add(Out_Single, "Single", False)

        ' input connection
        In_Blender = New Connection.Single(Me)
        In_Single1 = New Connection.Single(Me)
        In_Single2 = New Connection.Single(Me)
        ' Inputs are registered under the names "Blender", "Single1" and "Single2", in the order
        ' they were created.
        m_colInConnection.Add(In_Blender, "Blender", False)
        m_colInConnection.Add(In_Single1, "Single1", False)
        m_colInConnection.Add(In_Single2, "Single2", False)

        Initialize()

    End Sub

    Private Sub Initialize()

        ' Defaults are blender 0.5 and both singles 0, so an unlinked node outputs 0, and setting
        ' only the two singles yields their average.
        Try

            ' input connections
            In_Blender.SetValue(0.5F)
            In_Single1.SetValue(0.0F)
            In_Single2.SetValue(0.0F)

        Catch ex As System.Exception

            Throw New Exception.Exception(ex)

        End Try

    End Sub


    Public Overrides Sub Clear()

        Try

            MyBase.Clear()

            Initialize()

        Catch ex As System.Exception

            Throw New Exception.Exception(ex)

        End Try

    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        ' The guard stops a second Dispose from releasing the four connections again; the base
        ' Dispose runs each time.
        If m_Disposed = False Then

            If disposing Then

                Out_Single.Dispose()
                In_Blender.Dispose()
                In_Single1.Dispose()
                In_Single2.Dispose()

            End If

        End If

        MyBase.Dispose(disposing)

        m_Disposed = True

    End Sub

#End Region

#Region "Elaborations"

    Public Overrides Function GetElaboration(ByVal parameter As Connection.ConnectionParameter) As Single

        Dim blender As Single = In_Blender.GetValue(parameter)
        Dim single1 As Single = In_Single1.GetValue(parameter)
        Dim single2 As Single = In_Single2.GetValue(parameter)

        blender = Clamp(blender, 0.0F, 1.0F)

        ' Blender 1 returns single1 and 0 returns single2; for example blender 0.25, single1 4 and
        ' single2 8 give 4 * 0.25 + 8 * 0.75 = 7.
        Return single1 * blender + single2 * (1.0F - blender)

    End Function

#End Region

#Region "Schemas"

    Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))

        Dim Schema As New SchemaType("BELSAZO.Node.BlendTwoSingles", "Schemas/BELSAZO.Node.BlendTwoSingles.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, "")

        Schema.InnerSchemas = New Collections.Generic.List(Of SchemaType)
        Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
        Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
        Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))

        Schemas.Add(Schema)

    End Sub

#End Region

End Class

End Namespace
