Imports BELSAZO.Instance
Imports BELSAZO.Exception
Imports BELSAZO.Element

''' <summary>Collections d'instances ultra rapide</summary>
Public Class SpeedyInstances
    Inherits BELSAZO.Instance.Instances

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>Supprime l'objet désigné par son nom (true) ou son identifiant (false) de la liste des objets élémentaires</summary>
    ''' <param name="strKey">Nom ou Identifiant de l'objet à supprimer</param>
    Public Shadows Sub Remove(ByVal strKey As String)
        ' The parent is cleared before removal and Dispose runs after it. Any exception is
        ' rethrown wrapped in BELSAZO's Exception. Because this uses Shadows, calls through an
        ' Instances reference still reach the base Remove.
        Try
            ' Récupération de l'objet de la collection
            Dim MyInst As BaseInstance = DirectCast(Me.m_colElement(strKey), BaseInstance)

            ' Référence parent
            MyInst.Parent = Nothing

            ' Suppression de la collection
            Me.m_colElement.Remove(strKey)

            ' Libération de l'objet
            MyInst.Dispose()

        Catch Ex As System.Exception
            Throw New Exception.Exception(Ex)

        End Try
    End Sub

End Class
