' Carries one BRDF sample as a Point3D, its PDF and a ColorF value f; the constructor sets only
' the first two, leaving f at its default.
Option Explicit On
Option Strict On
Option Infer Off

Imports BELSAZO.Element
Imports BELSAZO.Color

Namespace BRDF
    Public Structure SampleType
        Public Sample As Point3D
        Public PDF As Single
        Public f As ColorF
        Public Sub New(ByVal v_Sample As Point3D, ByVal v_PDF As Single)
            Me.Sample = v_Sample
            Me.PDF = v_PDF
        End Sub
    End Structure
End Namespace
