' Abstract base for nodes whose elaboration returns a Point3D.
Imports BELSAZO.XML
Imports BELSAZO.Node.Connection

Namespace Node

Public MustInherit Class NPoint3D

    Inherits BaseNode(Of Point3D)

End Class

End Namespace
