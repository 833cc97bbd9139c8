' Stand-in for the AutoCAD .NET API (Autodesk.AutoCAD.Geometry, Autodesk.AutoCAD.Colors): the CAD
' program is not here. Points, vectors, scale factors and 3x4 affine matrices with the members that
' src/ and stubs/ call, as the public API documents them.

Namespace Autodesk.AutoCAD.Geometry

    Public Structure Vector3d
        Public ReadOnly X As Double, Y As Double, Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Shared ReadOnly Property XAxis As Vector3d = New Vector3d(1, 0, 0)
        Public Shared ReadOnly Property ZAxis As Vector3d = New Vector3d(0, 0, 1)

        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y + Z * Z)
            End Get
        End Property

        Public Function TransformBy(m As Matrix3d) As Vector3d
            Return m.Apply(X, Y, Z, 0)
        End Function

        Public Shared Operator -(v As Vector3d) As Vector3d
            Return New Vector3d(-v.X, -v.Y, -v.Z)
        End Operator
    End Structure

    Public Structure Point3d
        Public ReadOnly X As Double, Y As Double, Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Shared ReadOnly Property Origin As Point3d = New Point3d(0, 0, 0)

        Public Function TransformBy(m As Matrix3d) As Point3d
            Dim v As Vector3d = m.Apply(X, Y, Z, 1)
            Return New Point3d(v.X, v.Y, v.Z)
        End Function

        Public Function GetVectorTo(p As Point3d) As Vector3d
            Return New Vector3d(p.X - X, p.Y - Y, p.Z - Z)
        End Function

        Public Shared Operator +(p As Point3d, v As Vector3d) As Point3d
            Return New Point3d(p.X + v.X, p.Y + v.Y, p.Z + v.Z)
        End Operator

        Public Shared Operator -(p As Point3d, v As Vector3d) As Point3d
            Return New Point3d(p.X - v.X, p.Y - v.Y, p.Z - v.Z)
        End Operator

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0},{1},{2})", X, Y, Z)
        End Function
    End Structure

    Public Structure Scale3d
        Public ReadOnly X As Double, Y As Double, Z As Double

        Public Sub New(factor As Double)
            Me.New(factor, factor, factor)
        End Sub

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
    End Structure

    ''' <summary>
    ''' An affine transformation, kept as its 3x4 part (the last row of AutoCAD's 4x4 matrix is always
    ''' 0 0 0 1 here). New Matrix3d without values is the identity.
    ''' </summary>
    Public Structure Matrix3d
        Private ReadOnly m As Double() ' row-major 3x4; Nothing stands for the identity

        Private Sub New(values As Double())
            m = values
        End Sub

        Private ReadOnly Property V As Double()
            Get
                Return If(m, New Double() {1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0})
            End Get
        End Property

        Public Shared ReadOnly Property Identity As Matrix3d = New Matrix3d(Nothing)

        Friend Function Apply(x As Double, y As Double, z As Double, w As Double) As Vector3d
            Dim a As Double() = V
            Return New Vector3d(a(0) * x + a(1) * y + a(2) * z + a(3) * w,
                                a(4) * x + a(5) * y + a(6) * z + a(7) * w,
                                a(8) * x + a(9) * y + a(10) * z + a(11) * w)
        End Function

        Public Shared Function Displacement(v As Vector3d) As Matrix3d
            Return New Matrix3d(New Double() {1, 0, 0, v.X, 0, 1, 0, v.Y, 0, 0, 1, v.Z})
        End Function

        ''' <summary>Rotation about an axis through center; only the Z axis (or its negative) is used here.</summary>
        Public Shared Function Rotation(angle As Double, axis As Vector3d, center As Point3d) As Matrix3d
            ' Only the sign of axis.Z is read, so an X or Y axis still turns about a line parallel
            ' to Z through center, unlike AutoCAD, which rotates about the axis it is given. A
            ' negative Z reverses the angle, so the turn is clockwise.
            If axis.Z < 0 Then angle = -angle
            Dim c As Double = Math.Cos(angle), s As Double = Math.Sin(angle)
            Dim r As New Matrix3d(New Double() {c, -s, 0, 0, s, c, 0, 0, 0, 0, 1, 0})
            Return Displacement(New Vector3d(center.X, center.Y, center.Z)) * r * Displacement(New Vector3d(-center.X, -center.Y, -center.Z))
        End Function

        Public Shared Function Scaling(scaleAll As Double, center As Point3d) As Matrix3d
            Return Scaling(New Scale3d(scaleAll), center)
        End Function

        Friend Shared Function Scaling(f As Scale3d, center As Point3d) As Matrix3d
            Dim s As New Matrix3d(New Double() {f.X, 0, 0, 0, 0, f.Y, 0, 0, 0, 0, f.Z, 0})
            Return Displacement(New Vector3d(center.X, center.Y, center.Z)) * s * Displacement(New Vector3d(-center.X, -center.Y, -center.Z))
        End Function

        Public Shared Operator *(a As Matrix3d, b As Matrix3d) As Matrix3d
            Dim x As Double() = a.V, y As Double() = b.V, r(11) As Double
            For i As Integer = 0 To 2
                For j As Integer = 0 To 3
                    r(i * 4 + j) = x(i * 4) * y(j) + x(i * 4 + 1) * y(4 + j) + x(i * 4 + 2) * y(8 + j) + If(j = 3, x(i * 4 + 3), 0)
                Next
            Next
            Return New Matrix3d(r)
        End Operator

        Public Function Inverse() As Matrix3d
            Dim a As Double() = V
            Dim det As Double = a(0) * (a(5) * a(10) - a(6) * a(9)) - a(1) * (a(4) * a(10) - a(6) * a(8)) + a(2) * (a(4) * a(9) - a(5) * a(8))
            Dim r(11) As Double
            r(0) = (a(5) * a(10) - a(6) * a(9)) / det : r(1) = (a(2) * a(9) - a(1) * a(10)) / det : r(2) = (a(1) * a(6) - a(2) * a(5)) / det
            r(4) = (a(6) * a(8) - a(4) * a(10)) / det : r(5) = (a(0) * a(10) - a(2) * a(8)) / det : r(6) = (a(2) * a(4) - a(0) * a(6)) / det
            r(8) = (a(4) * a(9) - a(5) * a(8)) / det : r(9) = (a(1) * a(8) - a(0) * a(9)) / det : r(10) = (a(0) * a(5) - a(1) * a(4)) / det
            For i As Integer = 0 To 2
                r(i * 4 + 3) = -(r(i * 4) * a(3) + r(i * 4 + 1) * a(7) + r(i * 4 + 2) * a(11))
            Next
            Return New Matrix3d(r)
        End Function
    End Structure

End Namespace

Namespace Autodesk.AutoCAD.Colors

    Public Enum ColorMethod As Byte
        ByLayer = 192
        ByBlock = 193
        ByAci = 195
    End Enum

    ''' <summary>An immutable colour: its method and its AutoCAD colour index (0 ByBlock, 256 ByLayer).</summary>
    Public Class Color
        Public ReadOnly Property ColorMethod As ColorMethod
        Public ReadOnly Property ColorIndex As Short

        Private Sub New(method As ColorMethod, index As Short)
            ColorMethod = method
            ColorIndex = index
        End Sub

        Public Shared Function FromColorIndex(method As ColorMethod, index As Short) As Color
            Select Case method
                Case ColorMethod.ByBlock : Return New Color(method, 0)
                Case ColorMethod.ByLayer : Return New Color(method, 256)
            End Select
            If index = 0 Then Return New Color(ColorMethod.ByBlock, 0)
            If index = 256 Then Return New Color(ColorMethod.ByLayer, 256)
            Return New Color(method, index)
        End Function

        Public ReadOnly Property IsByBlock As Boolean
            Get
                Return ColorMethod = ColorMethod.ByBlock
            End Get
        End Property
    End Class

End Namespace
