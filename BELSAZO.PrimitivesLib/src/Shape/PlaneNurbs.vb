Imports BELSAZO.Shape
Imports BELSAZO.Undo
Imports BELSAZO.Element
Imports BELSAZO.Shader
Imports Render = BELSAZO.Render
Imports Material = BELSAZO.Shader.Material
Imports BELSAZO.File
Imports System.Drawing
Imports System.Windows.Forms
Imports BELSAZO.Exception

Namespace Shape
	''' <summary>
	''' A NURBS surface built from a 4x4 grid of control points whose heights come from m_Seed. The
	''' seed can be undone and is saved as a scene file attribute.
	''' </summary>
	Public Class PlaneNurbs
		Inherits Nurbs
		Implements IUndo(Of UndoAction)

		'Liste des actions
		Enum UndoAction
			name = 0
			details
			''' <summary>
			''' These numbers are stored in each undo record and cast back in PopUndo. Renumbering
			''' them changes which branch a recorded action takes.
			''' </summary>
			seed = 10
		End Enum

#Region "Constructeurs"
		'***************************************************************************************
		'Sub : Initialize
		'
		'Action : * Partie commune aux différents constructeurs
		'
		'Paramètres : - aucun -
		'Variables : - Aucune -
		'Retour : - Aucune -
		'On Error : - Aucune -
		'
		'Dev : 03.12.2009 : Création de la sub
		'***************************************************************************************
		Private Sub Initialize()
			m_FileInfo = My.Resources.Messages.FileInfo
		End Sub
		'**Fin de la sub : Initialize*************************************************************


		Private Shared m_NumFascia As Integer
		Private Shared m_NumParal As Integer

		'Nombre Initial de facette
		Private Shared m_lAngResPrimitives As Integer

		'Seed de generation aleatoire
		Private m_Seed As Integer


		'***************************************************************************************
		'Sub : New
		'
		'Action : Création d'une Primitive de type PlaneNurbs
		'
		'Paramètres : - Aucun -
		'Variables : - Aucune -
		'Retour : - Aucune -
		'On Error : - Aucune -
		'
		'Dev : 10.02.2002 : Création de la fonction
		'***************************************************************************************
		Public Sub New()
			Me.New(16)

		End Sub
		'**Fin de la sub : New********************************************************************

		'***************************************************************************************
		'Sub : New
		'
		'Action : Création d'une Primitive de type PlaneNurbs
		'
		'Paramètres : v_Details = Nb de details
		'Variables : - Aucune -
		'Retour : - Aucune -
		'On Error : - Aucune -
		'
		'Dev : 10.02.2002 : Création de la fonction
		'***************************************************************************************
		Public Sub New(ByVal v_Details As Integer)
			' This default seed is used whenever only a detail count is given. Changing it changes
			' the surface of every PlaneNurbs built that way.
			Me.New(v_Details, -1515149170)
		End Sub
		'**Fin de la sub : New********************************************************************
		'***************************************************************************************
		'Sub : New
		'
		'Action : Création d'une Primitive de type PlaneNurbs
		'
		'Paramètres : v_Details = Nb de details, v_Seed Seed du noise
		'Variables : - Aucune -
		'Retour : - Aucune -
		'On Error : - Aucune -
		'
		'Dev : 03.12.2009 : Création de la fonction
		'***************************************************************************************
		Public Sub New(ByVal v_Details As Integer, ByVal v_Seed As Integer)
			MyBase.New(v_Details)
			' The field is set directly so that construction records no undo action and triggers
			' no extra refresh.
			m_Seed = v_Seed
			Initialize()

			' This runs after m_Seed and Initialize, so the refresh sees the final seed.
			Me.Refresh(True)
		End Sub
#End Region 'Constructeur

		'***************************************************************************************
		'Proprieté : Seed
		'
		'Action : Write or Read Seed
		'
		'Paramètres : - Aucun -
		'Retour : - Aucun -
		'On Error : - Aucune -
		'
		'Dev : 11.12.2009 : Création de la méthode
		'***************************************************************************************
		Public Property Seed() As Integer
			Get
				Return m_Seed
			End Get
			Set(ByVal value As Integer)
				' The undo record must be taken before m_Seed changes, because PushUndo reads
				' m_Seed to store the old value.
				Dim lAction As Integer = PushActionStart(UndoAction.seed)

				m_Seed = value

				Me.PushActionEnd(lAction)

				'Refresh
				If m_bAutoRefresh = True Then Me.Refresh(True)
			End Set
		End Property
		'**Fin de la méthode : Seed***************************************************************

		'***************************************************************************************
		'Sub : BuildShape
		'
		'Action : Création des Objets d'affichage de la primitive
		'
		'Paramètres : - Aucun -
		'Variables : - Aucune -
		'Retour : - Aucune -
		'On Error : - Aucune -
		'
		'Dev : 11.02.2002 : Création de la fonction
		'***************************************************************************************
		Public Overrides Sub BuildShape()
			'Appel de la routine de creation du receptacle
			BuildPlaneNurbs()

			' The control points are added first, so the base build works on the shape just
			' created.
			MyBase.BuildShape()
		End Sub
		'**Fin de la sub : BuildShape*************************************************************

		'***************************************************************************************
		'Sub : BuildPlaneNurbs
		'
		'Action : Création de la primitive Nurbs
		'
		'Paramètres : - Aucun -
		'Retour : - Aucun -
		'On Error : - Aucune -
		'
		'Dev : 03.12.2009 : Création de la fonction
		'***************************************************************************************
		Private Sub BuildPlaneNurbs()
			Const lNbPoints As Integer = 16

			' Rnd with a negative argument reseeds the generator, so the same seed always gives
			' the same heights. Because of Abs, s and -s give the same surface. CSng rounds
			' integers above 2^24, so close large seeds can give identical surfaces.
			Dim Points3D(3, 3) As BELSAZO.Point3D
			'Reinitialisation de rnd avec le seed
			If m_Seed = 0 Then
				Rnd(-1)
				Randomize(0)
			Else
				Rnd(-Math.Abs(CSng(m_Seed)))
			End If
			'Y va varier de -2000 +2000
			Dim lHeight As Single = 4000
			'Calcul de la taille d'un cote de la grille
			Dim lSize As Integer = CInt(Math.Sqrt(CDbl(lNbPoints)))

			'Calcul de la longueur d'un cote si plane par rapport a la hauteur
			Dim lSideSize As Single = (lHeight / 3)


			'Placement des points en grille
			Dim lMoitie As Single = lHeight / 2
			' The heights are drawn in Maj-then-Min order from the shared Rnd state. Reordering
			' these loops, or calling Rnd between the reseed and here, changes the surface for a
			' given seed. Example: lSideSize = 4000/3 ≈ 1333.33 and lMoitie = 2000, so X and Z run
			' from 0*1333.33-2000 = -2000 to 3*1333.33-2000 = 2000.
			For lMajLoop As Integer = 0 To 3
				' Rnd() is in [0, 1), so Y falls in [-2000, 2000).
				For lMinLoop As Integer = 0 To 3
					'X = -moitierHauteur + iMaj * Taille
					Points3D(lMajLoop, lMinLoop).X = lMajLoop * lSideSize - lMoitie
					'Y = varie de -2000 +2000
					Points3D(lMajLoop, lMinLoop).Y = (Rnd() * 4000) - 2000
					'Z = -moitierHauteur + iMin * Taille
					Points3D(lMajLoop, lMinLoop).Z = lMinLoop * lSideSize - lMoitie
				Next
			Next

			'Et on construit l'objet 3d corespondant a la spline 1
			AddShape(Points3D(0, 0), Points3D(0, 1), Points3D(0, 2), Points3D(0, 3), _
							Points3D(1, 0), Points3D(1, 1), Points3D(1, 2), Points3D(1, 3), _
							Points3D(2, 0), Points3D(2, 1), Points3D(2, 2), Points3D(2, 3), _
							Points3D(3, 0), Points3D(3, 1), Points3D(3, 2), Points3D(3, 3))

			'On redessine l'objet englobant
			RefreshMesh()
		End Sub
		'**Fin de la sub : BuildPlaneNurbs********************************************************

		'***************************************************************************************
		'Fonction : PushActionStart
		'
		'Action : 
		'	- Enregistre l'état initial de l'atomic action
		'	- Supprime la redondance d'actions successives
		'	- Execute l'action par défaut (au besoin, redéfinir la fonction)
		'
		'Paramètres : - v_UndoAction = énumération de l'action
		'Retour : - Le nombre d'actions enregistrées
		'On Error : - Aucune -
		'
		'Dev : 03.12.2010 : Création de la fonction
		'***************************************************************************************
		Public Overloads Function PushActionStart(ByVal v_UndoAction As PlaneNurbs.UndoAction) As Integer Implements IUndo(Of UndoAction).PushActionStart
			Return MyBase.PushActionStart(v_UndoAction)
		End Function
		'**Fin de la fonction : PushActionStart***************************************************

		'***************************************************************************************
		'Fonction : PopUndo
		'
		'Action : Dépile, execute et supprime l'action en cours de la liste des undo
		'
		'Paramètres : - ByRef r_UndoValue = classe de sauvegarde de l'action
		'Retour : - Aucun -
		'On Error : - Aucune -
		'
		'Dev : 03.12.2010 : Création de la fonction
		'***************************************************************************************
		Protected Overrides Sub PopUndo(ByRef r_UndoValue As BELSAZO.Undo.UndoValue)
			Dim CurrentAction As UndoAction = r_UndoValue.ActionEnum

			Select Case CurrentAction
				Case UndoAction.seed
					' Assigning through the property records a new undo action and refreshes when
					' m_bAutoRefresh is set. The value is parsed with the same culture it was
					' written with in PushUndo.
					Seed = Integer.Parse(r_UndoValue.Value, FileManager.EngCultureInfo)

				' Every action other than seed, including name and details, is handled by the base
				' class.
				Case Else 'Action par défaut
					MyBase.PopUndo(r_UndoValue)
			End Select
		End Sub
		'**Fin de la fonction : PopUndo***********************************************************

		'***************************************************************************************
		'Fonction : PushUndo
		'
		'Action : Renvoie la classe UndoValue initialisée sur l'action en cours
		'
		'Paramètres : - v_UndoAction = enumeration de la valeur a sauvegarder
		'Retour : - UndoValue = classe de sauvegarde de l'action
		'On Error : - Aucune -
		'
		'Dev : 08.11.2003 : Création de la fonction
		'Maj : 03.03.2010 : Seed
		'***************************************************************************************
		Protected Overrides Function PushUndo(ByVal v_UndoAction As System.Enum) As BELSAZO.Undo.UndoValue
			' If the action is not seed, this object is discarded and the base class builds the
			' record.
			Dim Action As BELSAZO.Undo.UndoValue = New BELSAZO.Undo.UndoValue(GetType(PlaneNurbs.UndoAction), v_UndoAction)

			Dim CategoryAction As PlaneNurbs.UndoAction = v_UndoAction
			Select Case CategoryAction
				Case UndoAction.seed
					' The invariant English culture keeps the stored text parseable in PopUndo
					' whatever the user's locale.
					Action.Value = m_Seed.ToString(FileManager.EngCultureInfo)
					Action.Description = String.Concat("Seed '", m_Name, "'")

				Case Else ' Action par défaut
					Return MyBase.PushUndo(v_UndoAction)
			End Select

			Return Action
		End Function
		'**Fin de la fonction : PushUndo**********************************************************
#Region " XML "

		'***************************************************************************************
		'Sub : SetSchemas
		'
		'Action : Enregistre le schema XSD interne des classes
		'
		'Paramètres : - Schemas = liste des schemas
		'Retour : - Aucun -
		'On Error : - Aucune -
		'
		'Dev : 17.10.2002 : Création de la sub
		'Maj : 03.03.2010 : Seed
		'***************************************************************************************
		Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
			Dim MySchema As New XML.SchemaType("BELSAZO.PrimitivesLib.Shape.PlaneNurbs", "PlugIns/Schemas/BELSAZO.PrimitivesLib.Shape.PlaneNurbs.v1.0.xsd", _
			DirectCast(BELSAZO.PrimitivesLib.Resources.Schemas.ResourceManager, System.Resources.ResourceManager))

			' These are the schemas of the types this class builds on, from element up to Nurbs,
			' so a saved PlaneNurbs validates against its full hierarchy.
			MySchema.InnerSchemas = New Generic.List(Of XML.SchemaType)
			MySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager))
			MySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
			MySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
			MySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))

			MySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.BaseShape", "Schemas/BELSAZO.Shape.BaseShape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
			MySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.Nurbs", "Schemas/BELSAZO.Shape.Nurbs.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))

			Schemas.Add(MySchema)
		End Sub
		'**Fin de la sub : SetSchemas*************************************************************

		'***************************************************************************************
		'Sub : WriteAttributes
		'
		'Action : Ecris les attributs de la classe
		'
		'Paramètres : - ByRef Attributes = gestionnaire de d'attributs
		'Retour : - Aucun -
		'On Error : - Lève une exception
		'
		'Dev : 17.10.2002 : Création de la fonction
		'Maj : 03.03.2010 : Seed
		'***************************************************************************************
		Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
			MyBase.WriteAttributes(Attributes)

			' The attribute name must match the one read in ReadAttributes.
			Attributes.Add(New XML.Attribute("seed", m_Seed.ToString(FileManager.EngCultureInfo)))
		End Sub
		'**Fin de la fonction : WriteAttributes***************************************************

		'***************************************************************************************
		'Sub : ReadAttributes
		'
		'Action : Lis les attributs de l'objet
		'
		'Paramètres : - ByRef Attributes = gestionnaire de d'attributs
		'Retour : - Aucun -
		'On Error : - Lève une exception
		'
		'Dev : 15.02.2002 : Création de la fonction
		'Maj : 20.03.2006 : Utilisation d'un reader XML generique et d'une gestion d'erreur centralisée
		'     03.03.2010 : Seed
		'***************************************************************************************
		Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
			'Lecture du seed
			Seed = Integer.Parse(Attributes.Read("seed", True), FileManager.EngCultureInfo)

			' The seed is applied through the property before the base attributes are read. If
			' auto refresh is on, the rebuild runs before those attributes are applied.
			' Integer.Parse throws on text that is not a whole number or is out of Integer range.
			MyBase.ReadAttributes(Attributes)
		End Sub
		'**Fin de la fonction : ReadAttributes****************************************************
#End Region 'XML

	End Class
End Namespace
