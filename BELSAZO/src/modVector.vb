' Computes the angles of a shading direction pair. The theta angles are measured from the normal N
' to V and to L. The phi angles are measured from the half vector of L and V.
Option Strict On

Imports System.Math

Friend Module modVector

    Public Sub Get_ThetaPhi(ByRef N As Point3D, ByRef V As Point3D, ByRef L As Point3D, _
                            ByRef theta_in As Single, ByRef phi_in As Single, ByRef theta_out As Single, ByRef phi_out As Single)

        Dim cos_theta_out As Single = CType(N.DOT(V), Single)
        Dim cos_theta_in As Single = CType(N.DOT(L), Single)

        theta_out = CType(ArcCos(cos_theta_out), Single)
        theta_in = CType(ArcCos(cos_theta_in), Single)

        ' The dot products are used directly as cosines, so N, V and L are expected to be unit
        ' length. In that case phi_in equals phi_out.
        Dim halfVector As Point3D = L + V
        halfVector.Normalize()
        Dim cos_phi_out As Single = CType(halfVector.DOT(V), Single)
        Dim cos_phi_in As Single = CType(halfVector.DOT(L), Single)
        phi_out = CType(ArcCos(cos_phi_out), Single)
        phi_in = CType(ArcCos(cos_phi_in), Single)

    End Sub


End Module
