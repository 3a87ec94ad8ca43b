' Stand-in for the SlimDX core types (no registry serves SlimDX): math and memory streams do real work; COM objects need a Direct3D device, which this stand-in never has.
Namespace SlimDX

    ''' <summary>
    ''' The SlimDX exception also carries the failing Result code; this one holds only a message.
    ''' </summary>
    Public Class SlimDXException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Structure Result
        Public Code As Integer
        Public ReadOnly Property IsSuccess As Boolean
            Get
                Return Code >= 0
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' Base of every wrapped COM interface. Without Direct3D none of them can be created, so
    ''' NoDevice is what each native creation path throws.
    ''' </summary>
    Public MustInherit Class ComObject
        Implements IDisposable
        Public Property Tag As Object
        Public ReadOnly Property ComPointer As IntPtr
            Get
                ' Always the null pointer here, because no native object is ever created. SlimDX
                ' returns the address of the wrapped COM interface.
                Return IntPtr.Zero
            End Get
        End Property
        ''' <summary>
        ''' Empty here, as there is no COM reference to release; SlimDX releases the wrapped
        ''' interface on Dispose.
        ''' </summary>
        Public Overridable Sub Dispose() Implements IDisposable.Dispose
        End Sub
        Friend Shared Function NoDevice() As SlimDXException
            Return New SlimDXException("DXGI_ERROR_UNSUPPORTED: no Direct3D adapter is available.")
        End Function
    End Class

    Public Structure Rational
        Public Numerator As Integer
        Public Denominator As Integer
        Public Sub New(ByVal numerator As Integer, ByVal denominator As Integer)
            Me.Numerator = numerator
            Me.Denominator = denominator
        End Sub
    End Structure

    Public Structure Color4
        Public Red As Single
        Public Green As Single
        Public Blue As Single
        Public Alpha As Single
        Public Sub New(ByVal alpha As Single, ByVal red As Single, ByVal green As Single, ByVal blue As Single)
            Me.Alpha = alpha
            Me.Red = red
            Me.Green = green
            Me.Blue = blue
        End Sub
    End Structure

    Public Structure Vector2
        Public X As Single
        Public Y As Single
        Public Sub New(ByVal x As Single, ByVal y As Single)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure

    Public Structure Vector3
        Public X As Single
        Public Y As Single
        Public Z As Single
        Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Shared Operator -(ByVal v As Vector3) As Vector3
            Return New Vector3(-v.X, -v.Y, -v.Z)
        End Operator

        Public Shared Operator -(ByVal a As Vector3, ByVal b As Vector3) As Vector3
            Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

        Public Shared Function Cross(ByVal a As Vector3, ByVal b As Vector3) As Vector3
            Return New Vector3(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X)
        End Function

        Public Shared Function Dot(ByVal a As Vector3, ByVal b As Vector3) As Single
            Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
        End Function

        Public Shared Function Normalize(ByVal v As Vector3) As Vector3
            Dim l As Single = CSng(Math.Sqrt(Dot(v, v)))
            If l = 0 Then Return v
            Return New Vector3(v.X / l, v.Y / l, v.Z / l)
        End Function

        ''' <summary>
        ''' Transforms v by m with the perspective divide, then maps clip space to the viewport:
        ''' x from -1..1 to x..x+width, y from 1..-1 to y..y+height, z from 0..1 to minZ..maxZ.
        ''' </summary>
        Public Shared Function Project(ByVal vector As Vector3, ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single, ByVal minZ As Single, ByVal maxZ As Single, ByVal worldViewProjection As Matrix) As Vector3
            Dim m As Matrix = worldViewProjection
            Dim tx As Single = vector.X * m.M11 + vector.Y * m.M21 + vector.Z * m.M31 + m.M41
            Dim ty As Single = vector.X * m.M12 + vector.Y * m.M22 + vector.Z * m.M32 + m.M42
            Dim tz As Single = vector.X * m.M13 + vector.Y * m.M23 + vector.Z * m.M33 + m.M43
            Dim tw As Single = vector.X * m.M14 + vector.Y * m.M24 + vector.Z * m.M34 + m.M44
            ' When the transformed w is 0, this stub skips the perspective divide and keeps the
            ' undivided coordinates. SlimDX divides through TransformCoordinate regardless, which
            ' yields infinite or NaN results.
            If tw <> 0 Then
                tx /= tw
                ty /= tw
                tz /= tw
            End If
            Return New Vector3((1 + tx) * 0.5F * width + x, (1 - ty) * 0.5F * height + y, tz * (maxZ - minZ) + minZ)
        End Function
    End Structure

    Public Structure Vector4
        Public X As Single
        Public Y As Single
        Public Z As Single
        Public W As Single
        Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal w As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
            Me.W = w
        End Sub
        Public Shared ReadOnly Property Zero As Vector4
            Get
                Return New Vector4
            End Get
        End Property
    End Structure

    Public Structure Quaternion
        Public X As Single
        Public Y As Single
        Public Z As Single
        Public W As Single
    End Structure

    ''' <summary>
    ''' Row-major 4x4 matrix for row vectors (v * M), left-handed, as Direct3D uses it.
    ''' </summary>
    Public Structure Matrix
        Public M11, M12, M13, M14 As Single
        Public M21, M22, M23, M24 As Single
        Public M31, M32, M33, M34 As Single
        Public M41, M42, M43, M44 As Single

        Public Shared ReadOnly Property Identity As Matrix
            Get
                Return New Matrix With {.M11 = 1, .M22 = 1, .M33 = 1, .M44 = 1}
            End Get
        End Property

        Private Function GetRow(ByVal r As Integer) As Single()
            Select Case r
                Case 0 : Return {M11, M12, M13, M14}
                Case 1 : Return {M21, M22, M23, M24}
                Case 2 : Return {M31, M32, M33, M34}
                Case Else : Return {M41, M42, M43, M44}
            End Select
        End Function

        Private Shared Function FromRows(ByVal v(,) As Single) As Matrix
            Return New Matrix With {.M11 = v(0, 0), .M12 = v(0, 1), .M13 = v(0, 2), .M14 = v(0, 3),
                                    .M21 = v(1, 0), .M22 = v(1, 1), .M23 = v(1, 2), .M24 = v(1, 3),
                                    .M31 = v(2, 0), .M32 = v(2, 1), .M33 = v(2, 2), .M34 = v(2, 3),
                                    .M41 = v(3, 0), .M42 = v(3, 1), .M43 = v(3, 2), .M44 = v(3, 3)}
        End Function

        Public Shared Function Multiply(ByVal left As Matrix, ByVal right As Matrix) As Matrix
            Dim r(3, 3) As Single
            For i As Integer = 0 To 3
                Dim a() As Single = left.GetRow(i)
                For j As Integer = 0 To 3
                    r(i, j) = a(0) * right.GetRow(0)(j) + a(1) * right.GetRow(1)(j) + a(2) * right.GetRow(2)(j) + a(3) * right.GetRow(3)(j)
                Next
            Next
            Return FromRows(r)
        End Function

        Public Shared Function Transpose(ByVal m As Matrix) As Matrix
            Dim r(3, 3) As Single
            For i As Integer = 0 To 3
                Dim a() As Single = m.GetRow(i)
                For j As Integer = 0 To 3
                    r(j, i) = a(j)
                Next
            Next
            Return FromRows(r)
        End Function

        Public Shared Function Translation(ByVal x As Single, ByVal y As Single, ByVal z As Single) As Matrix
            Dim m As Matrix = Identity
            m.M41 = x
            m.M42 = y
            m.M43 = z
            Return m
        End Function

        Public Shared Function Translation(ByVal v As Vector3) As Matrix
            Return Translation(v.X, v.Y, v.Z)
        End Function

        Public Shared Function Scaling(ByVal x As Single, ByVal y As Single, ByVal z As Single) As Matrix
            Return New Matrix With {.M11 = x, .M22 = y, .M33 = z, .M44 = 1}
        End Function

        Public Shared Function RotationX(ByVal angle As Single) As Matrix
            Dim c As Single = CSng(Math.Cos(angle)), s As Single = CSng(Math.Sin(angle))
            Return New Matrix With {.M11 = 1, .M22 = c, .M23 = s, .M32 = -s, .M33 = c, .M44 = 1}
        End Function

        Public Shared Function RotationY(ByVal angle As Single) As Matrix
            Dim c As Single = CSng(Math.Cos(angle)), s As Single = CSng(Math.Sin(angle))
            Return New Matrix With {.M11 = c, .M13 = -s, .M22 = 1, .M31 = s, .M33 = c, .M44 = 1}
        End Function

        Public Shared Function RotationZ(ByVal angle As Single) As Matrix
            Dim c As Single = CSng(Math.Cos(angle)), s As Single = CSng(Math.Sin(angle))
            Return New Matrix With {.M11 = c, .M12 = s, .M21 = -s, .M22 = c, .M33 = 1, .M44 = 1}
        End Function

        ''' <summary>
        ''' Roll about Z first, then pitch about X, then yaw about Y.
        ''' </summary>
        Public Shared Function RotationYawPitchRoll(ByVal yaw As Single, ByVal pitch As Single, ByVal roll As Single) As Matrix
            Return Multiply(Multiply(RotationZ(roll), RotationX(pitch)), RotationY(yaw))
        End Function

        ''' <summary>
        ''' An all-zero quaternion gives the identity, like a unit quaternion with no turn.
        ''' </summary>
        Public Shared Function RotationQuaternion(ByVal q As Quaternion) As Matrix
            Dim xx As Single = q.X * q.X, yy As Single = q.Y * q.Y, zz As Single = q.Z * q.Z
            Dim xy As Single = q.X * q.Y, zw As Single = q.Z * q.W, zx As Single = q.Z * q.X
            Dim yw As Single = q.Y * q.W, yz As Single = q.Y * q.Z, xw As Single = q.X * q.W
            Return New Matrix With {.M11 = 1 - 2 * (yy + zz), .M12 = 2 * (xy + zw), .M13 = 2 * (zx - yw),
                                    .M21 = 2 * (xy - zw), .M22 = 1 - 2 * (zz + xx), .M23 = 2 * (yz + xw),
                                    .M31 = 2 * (zx + yw), .M32 = 2 * (yz - xw), .M33 = 1 - 2 * (yy + xx), .M44 = 1}
        End Function

        ''' <summary>
        ''' Scales about scalingCenter along the axes turned by scalingRotation, rotates about
        ''' rotationCenter, then translates.
        ''' </summary>
        Public Shared Function Transformation(ByVal scalingCenter As Vector3, ByVal scalingRotation As Quaternion, ByVal scaling As Vector3, ByVal rotationCenter As Vector3, ByVal rotation As Quaternion, ByVal translation As Vector3) As Matrix
            Dim sr As Matrix = RotationQuaternion(scalingRotation)
            Dim m As Matrix = Multiply(Matrix.Translation(-scalingCenter), Transpose(sr))
            m = Multiply(m, Matrix.Scaling(scaling.X, scaling.Y, scaling.Z))
            m = Multiply(Multiply(m, sr), Matrix.Translation(scalingCenter))
            m = Multiply(Multiply(m, Matrix.Translation(-rotationCenter)), RotationQuaternion(rotation))
            Return Multiply(Multiply(m, Matrix.Translation(rotationCenter)), Matrix.Translation(translation))
        End Function

        Public Shared Function LookAtLH(ByVal eye As Vector3, ByVal target As Vector3, ByVal up As Vector3) As Matrix
            Dim z As Vector3 = Vector3.Normalize(target - eye)
            Dim x As Vector3 = Vector3.Normalize(Vector3.Cross(up, z))
            Dim y As Vector3 = Vector3.Cross(z, x)
            Return New Matrix With {.M11 = x.X, .M12 = y.X, .M13 = z.X,
                                    .M21 = x.Y, .M22 = y.Y, .M23 = z.Y,
                                    .M31 = x.Z, .M32 = y.Z, .M33 = z.Z,
                                    .M41 = -Vector3.Dot(x, eye), .M42 = -Vector3.Dot(y, eye), .M43 = -Vector3.Dot(z, eye), .M44 = 1}
        End Function

        Public Shared Function PerspectiveFovLH(ByVal fov As Single, ByVal aspect As Single, ByVal znear As Single, ByVal zfar As Single) As Matrix
            Dim ys As Single = CSng(1 / Math.Tan(fov / 2))
            Return New Matrix With {.M11 = ys / aspect, .M22 = ys, .M33 = zfar / (zfar - znear), .M34 = 1, .M43 = -znear * zfar / (zfar - znear)}
        End Function
    End Structure

    ''' <summary>
    ''' A stream over unmanaged memory, either allocated here or supplied by the caller.
    ''' </summary>
    Public Class DataStream
        Inherits IO.Stream

        Private m_Buffer As IntPtr
        Private m_Size As Long
        Private m_Position As Long
        Private m_Owner As Boolean
        Private m_CanRead As Boolean
        Private m_CanWrite As Boolean

        Public Sub New(ByVal sizeInBytes As Long, ByVal canRead As Boolean, ByVal canWrite As Boolean)
            Me.New(Marshal.AllocHGlobal(New IntPtr(sizeInBytes)), sizeInBytes, canRead, canWrite)
            m_Owner = True
        End Sub

        Public Sub New(ByVal userBuffer As IntPtr, ByVal sizeInBytes As Long, ByVal canRead As Boolean, ByVal canWrite As Boolean)
            m_Buffer = userBuffer
            m_Size = sizeInBytes
            m_CanRead = canRead
            m_CanWrite = canWrite
        End Sub

        Public ReadOnly Property DataPointer As IntPtr
            Get
                Return m_Buffer
            End Get
        End Property

        Public Overloads Sub Write(Of T As Structure)(ByVal value As T)
            Dim n As Integer = Marshal.SizeOf(GetType(T))
            If Not m_CanWrite Then Throw New NotSupportedException()
            If m_Position + n > m_Size Then Throw New IO.EndOfStreamException()
            Marshal.StructureToPtr(value, New IntPtr(m_Buffer.ToInt64 + m_Position), False)
            m_Position += n
        End Sub

        Public Overloads Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
            If Not m_CanWrite Then Throw New NotSupportedException()
            If m_Position + count > m_Size Then Throw New IO.EndOfStreamException()
            Marshal.Copy(buffer, offset, New IntPtr(m_Buffer.ToInt64 + m_Position), count)
            m_Position += count
        End Sub

        Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
            If Not m_CanRead Then Throw New NotSupportedException()
            Dim n As Integer = CInt(Math.Min(count, m_Size - m_Position))
            Marshal.Copy(New IntPtr(m_Buffer.ToInt64 + m_Position), buffer, offset, n)
            m_Position += n
            Return n
        End Function

        Public Overrides Function Seek(ByVal offset As Long, ByVal origin As IO.SeekOrigin) As Long
            Select Case origin
                Case IO.SeekOrigin.Begin : Position = offset
                Case IO.SeekOrigin.Current : Position = m_Position + offset
                Case Else : Position = m_Size + offset
            End Select
            Return m_Position
        End Function

        Public Overrides ReadOnly Property CanRead As Boolean
            Get
                Return m_CanRead
            End Get
        End Property

        Public Overrides ReadOnly Property CanSeek As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property CanWrite As Boolean
            Get
                Return m_CanWrite
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Long
            Get
                Return m_Size
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Return m_Position
            End Get
            Set(ByVal value As Long)
                If value < 0 Or value > m_Size Then Throw New ArgumentOutOfRangeException("value")
                m_Position = value
            End Set
        End Property

        Public Overrides Sub Flush()
        End Sub

        Public Overrides Sub SetLength(ByVal value As Long)
            Throw New NotSupportedException()
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If m_Owner AndAlso m_Buffer <> IntPtr.Zero Then Marshal.FreeHGlobal(m_Buffer)
            m_Buffer = IntPtr.Zero
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Public Class DataRectangle
        Public Sub New(ByVal pitch As Integer, ByVal data As DataStream)
            Me.Pitch = pitch
            Me.Data = data
        End Sub
        Public ReadOnly Property Pitch As Integer
        Public ReadOnly Property Data As DataStream
    End Class

    Public Class DataBox
        Public Sub New(ByVal rowPitch As Integer, ByVal slicePitch As Integer, ByVal data As DataStream)
            Me.RowPitch = rowPitch
            Me.SlicePitch = slicePitch
            Me.Data = data
        End Sub
        Public ReadOnly Property RowPitch As Integer
        Public ReadOnly Property SlicePitch As Integer
        Public ReadOnly Property Data As DataStream
    End Class

End Namespace

Namespace SlimDX.Direct2D
End Namespace

Namespace SlimDX.Windows
End Namespace
