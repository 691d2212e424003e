' Stand-in for Managed DirectX 9's Microsoft.DirectX maths types, which can't be had here:
' only the members the game calls, computed for real.
Namespace Microsoft.DirectX

    Public Class DirectXException
        Inherits Exception
    End Class

    Public Structure Vector3
        Public X As Single
        Public Y As Single
        Public Z As Single

        Public Sub New(ByVal valueX As Single, ByVal valueY As Single, ByVal valueZ As Single)
            X = valueX : Y = valueY : Z = valueZ
        End Sub

        Public Shared Function Subtract(ByVal left As Vector3, ByVal right As Vector3) As Vector3
            Return New Vector3(left.X - right.X, left.Y - right.Y, left.Z - right.Z)
        End Function

        Public Shared Function Cross(ByVal left As Vector3, ByVal right As Vector3) As Vector3
            Return New Vector3(left.Y * right.Z - left.Z * right.Y, left.Z * right.X - left.X * right.Z, left.X * right.Y - left.Y * right.X)
        End Function

        ''' <summary>Scales this vector to length 1; a zero vector stays as it is.</summary>
        Public Sub Normalize()
            Dim Length As Single = CSng(Math.Sqrt(X * X + Y * Y + Z * Z))
            If Length > 0 Then X /= Length : Y /= Length : Z /= Length
        End Sub

        ''' <summary>
        ''' Friend here, while Managed DirectX's Vector3.Dot is public, so code outside this
        ''' assembly cannot call it.
        ''' </summary>
        Friend Shared Function Dot(ByVal left As Vector3, ByVal right As Vector3) As Single
            Return left.X * right.X + left.Y * right.Y + left.Z * right.Z
        End Function
    End Structure

    ''' <summary>A 4 x 4 row-vector matrix, as Direct3D uses.</summary>
    Public Structure Matrix
        Public M11, M12, M13, M14, M21, M22, M23, M24, M31, M32, M33, M34, M41, M42, M43, M44 As Single

        Private Shared Function FromRows(ByVal ParamArray V() As Single) As Matrix
            Dim R As Matrix
            R.M11 = V(0) : R.M12 = V(1) : R.M13 = V(2) : R.M14 = V(3)
            R.M21 = V(4) : R.M22 = V(5) : R.M23 = V(6) : R.M24 = V(7)
            R.M31 = V(8) : R.M32 = V(9) : R.M33 = V(10) : R.M34 = V(11)
            R.M41 = V(12) : R.M42 = V(13) : R.M43 = V(14) : R.M44 = V(15)
            Return R
        End Function

        Private Function ToArray() As Single(,)
            Return New Single(,) {{M11, M12, M13, M14}, {M21, M22, M23, M24}, {M31, M32, M33, M34}, {M41, M42, M43, M44}}
        End Function

        Public Shared ReadOnly Property Identity As Matrix
            Get
                Return Scaling(1, 1, 1)
            End Get
        End Property

        Public Shared Function Translation(ByVal offsetX As Single, ByVal offsetY As Single, ByVal offsetZ As Single) As Matrix
            Return FromRows(1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, offsetX, offsetY, offsetZ, 1)
        End Function

        Public Shared Function Scaling(ByVal sx As Single, ByVal sy As Single, ByVal sz As Single) As Matrix
            Return FromRows(sx, 0, 0, 0, 0, sy, 0, 0, 0, 0, sz, 0, 0, 0, 0, 1)
        End Function

        ''' <summary>The product left x right: with row vectors, left applies first.</summary>
        Public Shared Function Multiply(ByVal left As Matrix, ByVal right As Matrix) As Matrix
            Dim A As Single(,) = left.ToArray(), B As Single(,) = right.ToArray()
            Dim V(15) As Single
            For R As Integer = 0 To 3
                For C As Integer = 0 To 3
                    For K As Integer = 0 To 3
                        V(4 * R + C) += A(R, K) * B(K, C)
                    Next
                Next
            Next
            Return FromRows(V)
        End Function

        ''' <summary>A left-handed view from cameraPosition toward cameraTarget.</summary>
        Public Shared Function LookAtLH(ByVal cameraPosition As Vector3, ByVal cameraTarget As Vector3, ByVal cameraUpVector As Vector3) As Matrix
            Dim ZAxis As Vector3 = Vector3.Subtract(cameraTarget, cameraPosition)
            ZAxis.Normalize()
            Dim XAxis As Vector3 = Vector3.Cross(cameraUpVector, ZAxis)
            XAxis.Normalize()
            Dim YAxis As Vector3 = Vector3.Cross(ZAxis, XAxis)
            Return FromRows(XAxis.X, YAxis.X, ZAxis.X, 0, XAxis.Y, YAxis.Y, ZAxis.Y, 0, XAxis.Z, YAxis.Z, ZAxis.Z, 0,
                            -Vector3.Dot(XAxis, cameraPosition), -Vector3.Dot(YAxis, cameraPosition), -Vector3.Dot(ZAxis, cameraPosition), 1)
        End Function

        ''' <summary>A left-handed perspective projection with a vertical field of view.</summary>
        Public Shared Function PerspectiveFovLH(ByVal fieldOfViewY As Single, ByVal aspectRatio As Single, ByVal znearPlane As Single, ByVal zfarPlane As Single) As Matrix
            Dim YScale As Single = CSng(1 / Math.Tan(fieldOfViewY / 2))
            Dim Depth As Single = zfarPlane / (zfarPlane - znearPlane)
            Return FromRows(YScale / aspectRatio, 0, 0, 0, 0, YScale, 0, 0, 0, 0, Depth, 1, 0, 0, -znearPlane * Depth, 0)
        End Function
    End Structure

End Namespace
