' Stand-in for Managed DirectX (Microsoft.DirectX), a Windows library that can't be had here:
' only the members that DirectXClass calls, with the real left-handed, row-vector math.
Namespace Microsoft.DirectX

    Public Class DirectXException : Inherits Exception
        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    Public Structure Vector3
        Public X As Single, Y As Single, Z As Single

        Public Sub New(valueX As Single, valueY As Single, valueZ As Single)
            X = valueX : Y = valueY : Z = valueZ
        End Sub

        Friend Function ToNumerics() As Numerics.Vector3
            Return New Numerics.Vector3(X, Y, Z)
        End Function
    End Structure

    Public Structure Matrix
        ''' <summary>
        ''' The sixteen entries sit in a System.Numerics Matrix4x4 and none is exposed, unlike the
        ''' Managed DirectX Matrix, which has public fields M11 to M44.
        ''' </summary>
        Friend Value As Matrix4x4

        Private Sub New(m As Matrix4x4)
            Value = m
        End Sub

        Public Shared Operator *(left As Matrix, right As Matrix) As Matrix
            Return New Matrix(left.Value * right.Value)
        End Operator

        Public Shared Function RotationX(angle As Single) As Matrix
            Return New Matrix(Matrix4x4.CreateRotationX(angle))
        End Function

        Public Shared Function RotationY(angle As Single) As Matrix
            Return New Matrix(Matrix4x4.CreateRotationY(angle))
        End Function

        Public Shared Function RotationZ(angle As Single) As Matrix
            Return New Matrix(Matrix4x4.CreateRotationZ(angle))
        End Function

        Public Shared Function Translation(offsetX As Single, offsetY As Single, offsetZ As Single) As Matrix
            Return New Matrix(Matrix4x4.CreateTranslation(offsetX, offsetY, offsetZ))
        End Function

        Public Shared Function LookAtLH(cameraPosition As Vector3, cameraTarget As Vector3, cameraUpVector As Vector3) As Matrix
            Dim eye = cameraPosition.ToNumerics()
            Dim zAxis = Numerics.Vector3.Normalize(cameraTarget.ToNumerics() - eye)
            Dim xAxis = Numerics.Vector3.Normalize(Numerics.Vector3.Cross(cameraUpVector.ToNumerics(), zAxis))
            Dim yAxis = Numerics.Vector3.Cross(zAxis, xAxis)
            Return New Matrix(New Matrix4x4(xAxis.X, yAxis.X, zAxis.X, 0,
                                            xAxis.Y, yAxis.Y, zAxis.Y, 0,
                                            xAxis.Z, yAxis.Z, zAxis.Z, 0,
                                            -Numerics.Vector3.Dot(xAxis, eye), -Numerics.Vector3.Dot(yAxis, eye), -Numerics.Vector3.Dot(zAxis, eye), 1))
        End Function

        Public Shared Function PerspectiveFovLH(fieldOfViewY As Single, aspectRatio As Single, znearPlane As Single, zfarPlane As Single) As Matrix
            Dim yScale = CSng(1 / Math.Tan(fieldOfViewY / 2))
            Dim depth = zfarPlane / (zfarPlane - znearPlane)
            Return New Matrix(New Matrix4x4(yScale / aspectRatio, 0, 0, 0,
                                            0, yScale, 0, 0,
                                            0, 0, depth, 1,
                                            0, 0, -znearPlane * depth, 0))
        End Function
    End Structure

End Namespace
