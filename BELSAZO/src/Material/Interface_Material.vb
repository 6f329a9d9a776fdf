Namespace Material

#Region "Interface Material"

#Region "Class Maps"

#End Region
End Namespace


Namespace Material

#Region "Events"
#Region "ColorType"
#End Region

#Region "BaseMaterial"
#End Region

#Region "ROP"

#End Region
#End Region

#Region "Enumerated"
#End Region

#Region "Structures"

#End Region
#End Region

End Namespace
