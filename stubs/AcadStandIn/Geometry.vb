' Stand-in for AutoCAD's Autodesk.AutoCAD.Geometry (plain replacement for the host; not Autodesk code).
Imports System.Globalization

Namespace Autodesk.AutoCAD.Geometry

    ''' <summary>A point in 3D space.</summary>
    Public Structure Point3d
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Shared ReadOnly Property Origin As Point3d = New Point3d(0, 0, 0)

        Public Function DistanceTo(point As Point3d) As Double
            Return Math.Sqrt((X - point.X) ^ 2 + (Y - point.Y) ^ 2 + (Z - point.Z) ^ 2)
        End Function

        Public Function TransformBy(leftSide As Matrix3d) As Point3d
            Return leftSide.Apply(Me)
        End Function

        ''' <summary>Equal within a small tolerance (see Geom.Same).</summary>
        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            Return Geom.Same(a.X, b.X) AndAlso Geom.Same(a.Y, b.Y) AndAlso Geom.Same(a.Z, b.Z)
        End Operator

        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Point3d AndAlso Me = DirectCast(obj, Point3d)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return 0
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.InvariantCulture, "({0},{1},{2})", X, Y, Z)
        End Function
    End Structure

    ''' <summary>A point in 2D space.</summary>
    Public Structure Point2d
        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub

        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
    End Structure

    ''' <summary>A vector in 3D space.</summary>
    Public Structure Vector3d
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Shared ReadOnly Property ZAxis As Vector3d = New Vector3d(0, 0, 1)
    End Structure

    ''' <summary>Block scale factors.</summary>
    Public Structure Scale3d
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double
    End Structure

    ''' <summary>A plane given by an origin and two axes (used as projection plane).</summary>
    Public Class Plane
        Friend ReadOnly Origin As Point3d
        Friend ReadOnly U, V, N As Vector3d

        Public Sub New(origin As Point3d, uAxis As Vector3d, vAxis As Vector3d)
            Me.Origin = origin
            N = Geom.Unit(Geom.Cross(uAxis, vAxis))
            U = Geom.Unit(uAxis)
            V = Geom.Cross(N, U)
        End Sub

        ''' <summary>Coordinates of a point projected along the normal, in the plane's (U, V) system.</summary>
        Friend Function To2d(p As Point3d) As Point2d
            Dim d = New Vector3d(p.X - Origin.X, p.Y - Origin.Y, p.Z - Origin.Z)
            Return New Point2d(Geom.Dot(d, U), Geom.Dot(d, V))
        End Function
    End Class

    ''' <summary>An axis-aligned box; a default value is empty until a point is added.</summary>
    Public Structure Extents3d
        Private minP, maxP As Point3d
        Friend HasValue As Boolean

        Public Sub New(min As Point3d, max As Point3d)
            minP = min : maxP = max : HasValue = True
        End Sub

        Public ReadOnly Property MinPoint As Point3d
            Get
                Return minP
            End Get
        End Property

        Public ReadOnly Property MaxPoint As Point3d
            Get
                Return maxP
            End Get
        End Property

        Public Sub AddPoint(point As Point3d)
            If Not HasValue Then
                minP = point : maxP = point : HasValue = True
            Else
                minP = New Point3d(Math.Min(minP.X, point.X), Math.Min(minP.Y, point.Y), Math.Min(minP.Z, point.Z))
                maxP = New Point3d(Math.Max(maxP.X, point.X), Math.Max(maxP.Y, point.Y), Math.Max(maxP.Z, point.Z))
            End If
        End Sub

        Public Sub AddExtents(src As Extents3d)
            If src.HasValue Then AddPoint(src.minP) : AddPoint(src.maxP)
        End Sub

        ''' <summary>The eight corners of the box.</summary>
        Friend Function Corners() As IEnumerable(Of Point3d)
            Dim a = minP, b = maxP
            Return From x In {a.X, b.X} From y In {a.Y, b.Y} From z In {a.Z, b.Z} Select New Point3d(x, y, z)
        End Function
    End Structure

    ''' <summary>An affine 3D transformation (3 x 4 matrix, row-major; a default value is the identity).</summary>
    Public Structure Matrix3d
        Private ReadOnly m As Double()

        Private Sub New(values As Double())
            m = values
        End Sub

        Private Function E(r As Integer, c As Integer) As Double
            If m Is Nothing Then Return If(r = c, 1.0, 0.0)
            Return m(r * 4 + c)
        End Function

        Public Shared Function Displacement(vector As Vector3d) As Matrix3d
            Return New Matrix3d(New Double() {1, 0, 0, vector.X, 0, 1, 0, vector.Y, 0, 0, 1, vector.Z})
        End Function

        ''' <summary>Rotation by angle (radians) about an axis through center.</summary>
        Public Shared Function Rotation(angle As Double, axis As Vector3d, center As Point3d) As Matrix3d
            Dim a = Geom.Unit(axis)
            Dim c = Math.Cos(angle), s = Math.Sin(angle), t = 1 - c
            Dim r = New Double() {
                t * a.X * a.X + c, t * a.X * a.Y - s * a.Z, t * a.X * a.Z + s * a.Y, 0,
                t * a.X * a.Y + s * a.Z, t * a.Y * a.Y + c, t * a.Y * a.Z - s * a.X, 0,
                t * a.X * a.Z - s * a.Y, t * a.Y * a.Z + s * a.X, t * a.Z * a.Z + c, 0}
            Return Displacement(New Vector3d(center.X, center.Y, center.Z)) * New Matrix3d(r) *
                   Displacement(New Vector3d(-center.X, -center.Y, -center.Z))
        End Function

        ''' <summary>Non-uniform scaling about a point.</summary>
        Friend Shared Function Scaling(factors As Scale3d, center As Point3d) As Matrix3d
            Return New Matrix3d(New Double() {
                factors.X, 0, 0, center.X * (1 - factors.X),
                0, factors.Y, 0, center.Y * (1 - factors.Y),
                0, 0, factors.Z, center.Z * (1 - factors.Z)})
        End Function

        ''' <summary>Composition: (a * b) applies b first, then a.</summary>
        Public Shared Operator *(a As Matrix3d, b As Matrix3d) As Matrix3d
            Dim r(11) As Double
            For i = 0 To 2
                For j = 0 To 3
                    Dim v = If(j = 3, a.E(i, 3), 0.0)
                    For k = 0 To 2
                        v += a.E(i, k) * b.E(k, j)
                    Next
                    r(i * 4 + j) = v
                Next
            Next
            Return New Matrix3d(r)
        End Operator

        Friend Function Apply(p As Point3d) As Point3d
            Return New Point3d(E(0, 0) * p.X + E(0, 1) * p.Y + E(0, 2) * p.Z + E(0, 3),
                               E(1, 0) * p.X + E(1, 1) * p.Y + E(1, 2) * p.Z + E(1, 3),
                               E(2, 0) * p.X + E(2, 1) * p.Y + E(2, 2) * p.Z + E(2, 3))
        End Function
    End Structure

    ''' <summary>A list of points (Contains compares with the tolerance of Point3d).</summary>
    Public Class Point3dCollection
        Inherits System.Collections.ObjectModel.Collection(Of Point3d)
        Implements IDisposable

        ''' <summary>
        ''' Dispose does nothing in this stub, while the AutoCAD Point3dCollection is a disposable
        ''' wrapper whose Dispose releases its unmanaged object.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>Small vector helpers used by the stand-in.</summary>
    Friend Module Geom
        ''' <summary>Equal within 1e-10 plus 1e-12 of the magnitude (a few thousand rounding steps).</summary>
        Friend Function Same(a As Double, b As Double) As Boolean
            Return Math.Abs(a - b) <= 0.0000000001 + 0.000000000001 * Math.Max(Math.Abs(a), Math.Abs(b))
        End Function

        Friend Function Dot(a As Vector3d, b As Vector3d) As Double
            Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
        End Function

        Friend Function Cross(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X)
        End Function

        Friend Function Unit(a As Vector3d) As Vector3d
            Dim l = Math.Sqrt(Dot(a, a))
            Return New Vector3d(a.X / l, a.Y / l, a.Z / l)
        End Function

        Friend Function Lerp(a As Point3d, b As Point3d, t As Double) As Point3d
            If t <= 0 Then Return a
            If t >= 1 Then Return b
            Return New Point3d(a.X + t * (b.X - a.X), a.Y + t * (b.Y - a.Y), a.Z + t * (b.Z - a.Z))
        End Function
    End Module

End Namespace
