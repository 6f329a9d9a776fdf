''' <summary>
''' One slot of an instance's transform list: the local placement of one level of the hierarchy
''' (position, angles in hundredths of a degree, scale, quaternion, extra and editor matrices) and
''' the matrices Refresh_Matrix builds from it.
''' </summary>
Public Structure TrasformList
    Public PosX As Single
    Public PosY As Single
    Public PosZ As Single
    Public AngX As Single
    Public AngY As Single
    Public AngZ As Single
    Public Sin_RotX As Single
    Public Sin_RotY As Single
    Public Sin_RotZ As Single
    Public Cos_RotX As Single
    Public Cos_RotY As Single
    Public Cos_RotZ As Single
    Public ScaleX As Single
    Public ScaleY As Single
    Public ScaleZ As Single
    ''' <summary>
    ''' Uniform factor that Refresh_Trasform folds into ScaleX, ScaleY and ScaleZ.
    ''' </summary>
    Public Scale As Single
    Public NoScaleToChild As Boolean
    Public Quaternion As Quaternion
    Public ExtraMatrix As Matrix4
    Public EditorMatrix As Matrix4
    Public arMatrix As Matrix4
    Public arMatrixNoScale As Matrix4
    Public arRotationMatrix As Matrix4
    Public arScaleMatrix As Matrix4

    ''' <summary>
    ''' No placement: zero position and angles, scale 1, identity quaternion and matrices.
    ''' </summary>
    Public Shared ReadOnly [Default] As New TrasformList With {
        .Cos_RotX = 1, .Cos_RotY = 1, .Cos_RotZ = 1,
        .ScaleX = 1, .ScaleY = 1, .ScaleZ = 1, .Scale = 1,
        .Quaternion = BELSAZO.Quaternion.Default,
        .ExtraMatrix = Matrix4.GetIdentity, .EditorMatrix = Matrix4.GetIdentity,
        .arMatrix = Matrix4.GetIdentity, .arMatrixNoScale = Matrix4.GetIdentity,
        .arRotationMatrix = Matrix4.GetIdentity, .arScaleMatrix = Matrix4.GetIdentity}
End Structure

''' <summary>
''' The matrices of an instance through its whole hierarchy (BaseInstance.HierarchyTransform), or of
''' a camera (BaseCamera.CameraTransform). OnlyChild means the product of the ancestors only.
''' </summary>
Public Structure typeTransform
    Public Transform As Matrix4
    Public TransformOnlyChild As Matrix4
    Public InverseTransform As Matrix4
    Public InverseTransformOnlyChild As Matrix4
    Public Transpose As Matrix4
    Public InverseTranspose As Matrix4
    Public Rotation As Matrix4
    Public RotationNoQuaternion As Matrix4
    Public RotationOnlyChild As Matrix4
    Public RotationScale As Matrix4
    Public RotationScaleOnlyChild As Matrix4
    Public InverseRotationScale As Matrix4
    Public InverseRotationScaleOnlyChild As Matrix4

    ''' <summary>
    ''' Every matrix is the identity.
    ''' </summary>
    Public Shared Function GetDefault() As typeTransform
        Dim I As Matrix4 = Matrix4.GetIdentity
        Return New typeTransform With {
            .Transform = I, .TransformOnlyChild = I, .InverseTransform = I, .InverseTransformOnlyChild = I,
            .Transpose = I, .InverseTranspose = I, .Rotation = I, .RotationNoQuaternion = I,
            .RotationOnlyChild = I, .RotationScale = I, .RotationScaleOnlyChild = I,
            .InverseRotationScale = I, .InverseRotationScaleOnlyChild = I}
    End Function
End Structure
