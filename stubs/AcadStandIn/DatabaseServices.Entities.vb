' Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices entity classes (plain replacement for the host; not Autodesk code).
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>Base class of curves; all stand-in curves are made of straight segments.</summary>
    Public MustInherit Class Curve
        Inherits Entity

        ''' <summary>The vertices in order (a new list).</summary>
        Friend MustOverride Function Vertices() As List(Of Point3d)

        ''' <summary>A new open curve of the same type through the given points.</summary>
        Friend MustOverride Function MakePiece(points As List(Of Point3d)) As Curve

        Friend Overridable Function IsClosedCore() As Boolean
            Return False
        End Function

        ''' <summary>The vertices plus the first one again when closed.</summary>
        Friend Function PathPoints() As List(Of Point3d)
            Dim v = Vertices()
            If IsClosedCore() AndAlso v.Count > 1 Then v.Add(v(0))
            Return v
        End Function

        Public Overridable ReadOnly Property StartPoint As Point3d
            Get
                Return Vertices()(0)
            End Get
        End Property

        Public Overridable ReadOnly Property EndPoint As Point3d
            Get
                Return PathPoints().Last()
            End Get
        End Property

        Public ReadOnly Property Closed As Boolean
            Get
                Return IsClosedCore()
            End Get
        End Property

        ''' <summary>Closest point measured in the projection along direction; the result lies on the curve.</summary>
        Public Function GetClosestPointTo(givenPoint As Point3d, direction As Vector3d, extend As Boolean) As Point3d
            Dim d = Geom.Unit(direction)
            Dim path = PathPoints()
            Return PointAt(path, ParamOf(path, givenPoint, d, extend AndAlso Not IsClosedCore()))
        End Function

        ''' <summary>Splits at points on the curve into new non-database curves of the same type.</summary>
        Public Function GetSplitCurves(points As Point3dCollection) As DBObjectCollection
            Dim result As New DBObjectCollection()
            Dim path = PathPoints(), n = path.Count - 1
            Dim ps = (From p As Point3d In points Select ParamOf(path, p, Nothing, False)).Distinct().OrderBy(Function(x) x).ToList()
            Dim bounds As New List(Of Double)
            If IsClosedCore() AndAlso ps.Count > 0 Then
                bounds.AddRange(ps) : bounds.Add(ps(0) + n)
            Else
                bounds.Add(0) : bounds.AddRange(ps) : bounds.Add(n)
            End If
            For k = 0 To bounds.Count - 2
                Dim a = bounds(k), b = bounds(k + 1)
                If b - a < 0.000000001 Then Continue For
                Dim pts As New List(Of Point3d) From {PointAt(path, a)}
                For i = CInt(Math.Floor(a)) + 1 To CInt(Math.Ceiling(b)) - 1
                    pts.Add(path(i Mod n))
                Next
                pts.Add(PointAt(path, If(b > n, b - n, b)))
                For i = pts.Count - 1 To 1 Step -1
                    If pts(i) = pts(i - 1) Then pts.RemoveAt(i)
                Next
                If pts.Count < 2 Then Continue For
                Dim piece = MakePiece(pts)
                ' Only the layer is carried over to each piece (and, for a lightweight polyline,
                ' the elevation); AutoCAD's split pieces keep the source curve's other properties
                ' as well.
                piece.Layer = Layer
                result.Add(piece)
            Next
            Return result
        End Function

        ''' <summary>Curve parameter (segment index + fraction) of the point closest to p, measured
        ''' perpendicular to direction (Nothing: in 3D). Values near whole numbers are snapped.</summary>
        Private Shared Function ParamOf(path As List(Of Point3d), p As Point3d, direction As Vector3d?, extend As Boolean) As Double
            Dim flat = Function(q As Point3d) As Point3d
                           If direction Is Nothing Then Return q
                           Dim d = direction.Value, k = q.X * d.X + q.Y * d.Y + q.Z * d.Z
                           Return New Point3d(q.X - k * d.X, q.Y - k * d.Y, q.Z - k * d.Z)
                       End Function
            Dim fp = flat(p), n = path.Count - 1, best = Double.MaxValue, result = 0.0
            For i = 0 To n - 1
                Dim a = flat(path(i)), b = flat(path(i + 1))
                Dim dx = b.X - a.X, dy = b.Y - a.Y, dz = b.Z - a.Z, len2 = dx * dx + dy * dy + dz * dz
                Dim t = If(len2 = 0, 0.0, ((fp.X - a.X) * dx + (fp.Y - a.Y) * dy + (fp.Z - a.Z) * dz) / len2)
                If Not (extend AndAlso ((i = 0 AndAlso t < 0) OrElse (i = n - 1 AndAlso t > 1))) Then t = Math.Max(0, Math.Min(1, t))
                Dim dist = New Point3d(a.X + t * dx, a.Y + t * dy, a.Z + t * dz).DistanceTo(fp)
                If dist < best Then best = dist : result = i + t
            Next
            If Math.Abs(result - Math.Round(result)) < 0.000000001 Then result = Math.Round(result)
            Return result
        End Function

        ''' <summary>The point at a curve parameter (linear, also beyond the ends).</summary>
        Private Shared Function PointAt(path As List(Of Point3d), param As Double) As Point3d
            Dim n = path.Count - 1
            If n = 0 Then Return path(0)
            Dim i = CInt(Math.Max(0, Math.Min(n - 1, Math.Floor(param))))
            Dim t = param - i, a = path(i), b = path(i + 1)
            If t = 1 Then Return b
            Return New Point3d(a.X + t * (b.X - a.X), a.Y + t * (b.Y - a.Y), a.Z + t * (b.Z - a.Z))
        End Function

        Friend Overrides Sub AddExtents(ByRef ext As Extents3d)
            For Each v In Vertices()
                ext.AddPoint(v)
            Next
        End Sub

        Public Overrides Sub GetStretchPoints(points As Point3dCollection)
            For Each v In Vertices()
                points.Add(v)
            Next
        End Sub
    End Class

    ''' <summary>A straight line segment.</summary>
    Public Class Line
        Inherits Curve

        Public Sub New()
        End Sub

        Public Sub New(pointer1 As Point3d, pointer2 As Point3d)
            StartPoint = pointer1 : EndPoint = pointer2
        End Sub

        Public Shadows Property StartPoint As Point3d
        Public Shadows Property EndPoint As Point3d

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "LINE"
            End Get
        End Property

        Friend Overrides Function Vertices() As List(Of Point3d)
            Return New List(Of Point3d) From {StartPoint, EndPoint}
        End Function

        Friend Overrides Function MakePiece(points As List(Of Point3d)) As Curve
            Return New Line(points(0), points(points.Count - 1))
        End Function
    End Class

    ''' <summary>A lightweight polyline: 2D vertices at an elevation (bulges and widths are not kept).</summary>
    Public Class Polyline
        Inherits Curve

        Friend Verts As New List(Of Point2d)

        ''' <summary>
        ''' The bulge and both widths are dropped, so every segment stays straight; AutoCAD's
        ''' AddVertexAt stores them, and a bulged vertex there makes an arc segment.
        ''' </summary>
        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            Verts.Insert(index, pt)
        End Sub

        Public Property Elevation As Double
        Public Shadows Property Closed As Boolean

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "LWPOLYLINE"
            End Get
        End Property

        Friend Overrides Function IsClosedCore() As Boolean
            Return Closed
        End Function

        Friend Overrides Function Vertices() As List(Of Point3d)
            Return Verts.Select(Function(v) New Point3d(v.X, v.Y, Elevation)).ToList()
        End Function

        Friend Overrides Function MakePiece(points As List(Of Point3d)) As Curve
            Dim p As New Polyline With {.Elevation = Elevation}
            p.Verts.AddRange(points.Select(Function(v) New Point2d(v.X, v.Y)))
            Return p
        End Function

        Friend Overrides Function ShallowCopy() As DBObject
            Dim c = DirectCast(MyBase.ShallowCopy(), Polyline)
            c.Verts = New List(Of Point2d)(Verts)
            Return c
        End Function
    End Class

    ''' <summary>A 3D polyline of straight segments.</summary>
    Public Class Polyline3d
        Inherits Curve

        Friend Points As New List(Of Point3d)

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The polyType argument is ignored and the vertices are always joined by straight
        ''' segments, unlike AutoCAD, where the spline-fit types smooth the curve.
        ''' </summary>
        Public Sub New(polyType As Poly3dType, vertices As Point3dCollection, closed As Boolean)
            Points.AddRange(vertices.Cast(Of Point3d)())
            Me.Closed = closed
        End Sub

        Public Shadows Property Closed As Boolean

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "POLYLINE"
            End Get
        End Property

        Friend Overrides Function IsClosedCore() As Boolean
            Return Closed
        End Function

        Friend Overrides Function Vertices() As List(Of Point3d)
            Return New List(Of Point3d)(Points)
        End Function

        Friend Overrides Function MakePiece(points As List(Of Point3d)) As Curve
            Return New Polyline3d With {.Points = New List(Of Point3d)(points)}
        End Function

        Friend Overrides Function ShallowCopy() As DBObject
            Dim c = DirectCast(MyBase.ShallowCopy(), Polyline3d)
            c.Points = New List(Of Point3d)(Points)
            Return c
        End Function
    End Class

    ''' <summary>An insert of a block definition, with its attribute references.</summary>
    Public Class BlockReference
        Inherits Entity

        Friend AttIds As New List(Of ObjectId)

        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            Me.Position = position
            Me.BlockTableRecord = blockTableRecord
        End Sub

        Public Property Position As Point3d
        Public Property ScaleFactors As New Scale3d(1, 1, 1)
        Public Property Rotation As Double
        Public Property BlockTableRecord As ObjectId

        Friend ReadOnly Property Definition As DatabaseServices.BlockTableRecord
            Get
                Return DirectCast(BlockTableRecord.Target, DatabaseServices.BlockTableRecord)
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return Definition.Name
            End Get
        End Property

        ''' <summary>
        ''' This is always the reference's own block record in this stub; in AutoCAD, a reference to
        ''' an anonymous dynamic-block variant gives the dynamic block's definition here.
        ''' </summary>
        Public ReadOnly Property DynamicBlockTableRecord As ObjectId
            Get
                Return BlockTableRecord
            End Get
        End Property

        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                Dim o = Definition.Origin
                ' Rotation is always about the world Z axis and no Normal is kept, whereas
                ' AutoCAD's BlockTransform also maps through the reference's Normal (its object
                ' coordinate system).
                Return Matrix3d.Displacement(New Vector3d(Position.X, Position.Y, Position.Z)) *
                       Matrix3d.Rotation(Rotation, Vector3d.ZAxis, Point3d.Origin) *
                       Matrix3d.Scaling(ScaleFactors, Point3d.Origin) *
                       Matrix3d.Displacement(New Vector3d(-o.X, -o.Y, -o.Z))
            End Get
        End Property

        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                Return New AttributeCollection(Me)
            End Get
        End Property

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "INSERT"
            End Get
        End Property

        ''' <summary>The definition's entities (without attribute definitions) transformed, plus the attribute references.</summary>
        Friend Overrides Sub AddExtents(ByRef ext As Extents3d)
            Dim m = BlockTransform
            For Each id In Definition.EntityIds
                Dim e = TryCast(id.Target, Entity)
                If e Is Nothing OrElse e.Erased OrElse TypeOf e Is AttributeDefinition Then Continue For
                Dim inner As New Extents3d()
                e.AddExtents(inner)
                If Not inner.HasValue Then Continue For
                For Each c In inner.Corners()
                    ext.AddPoint(c.TransformBy(m))
                Next
            Next
            For Each id In AttIds
                Dim a = TryCast(id.Target, Entity)
                If a IsNot Nothing AndAlso Not a.Erased Then a.AddExtents(ext)
            Next
        End Sub

        Public Overrides Sub GetStretchPoints(points As Point3dCollection)
            points.Add(Position)
        End Sub

        Friend Overrides Sub RemoveOwned(id As ObjectId)
            AttIds.Remove(id)
        End Sub

        Friend Overrides Function ShallowCopy() As DBObject
            Dim c = DirectCast(MyBase.ShallowCopy(), BlockReference)
            c.AttIds = New List(Of ObjectId)
            Return c
        End Function
    End Class

    ''' <summary>The attribute references of a block reference.</summary>
    Public Class AttributeCollection
        Implements IEnumerable(Of ObjectId)

        Private ReadOnly owner As BlockReference

        Friend Sub New(owner As BlockReference)
            Me.owner = owner
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return owner.AttIds.Count
            End Get
        End Property

        ''' <summary>Adds the reference to the block reference's database, owned by the block reference.</summary>
        Public Function AppendAttribute(attr As AttributeReference) As ObjectId
            ' Neither write access nor a document lock is checked here, unlike AutoCAD, which
            ' throws eNotOpenForWrite when the block reference is not open for write.
            If owner.Database Is Nothing Then Throw New InvalidOperationException("eNoDatabase")
            Dim id = owner.Database.AddObject(attr, owner.ObjectId)
            owner.AttIds.Add(id)
            Return id
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return owner.AttIds.ToList().GetEnumerator()
        End Function

        Private Function GetEnumeratorObj() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>Single-line text.</summary>
    Public Class DBText
        Inherits Entity

        Public Property TextString As String = ""
        Public Property Position As Point3d
        Public Property AlignmentPoint As Point3d
        Public Property Height As Double = 2.5
        Public Property Rotation As Double
        Public Property HorizontalMode As TextHorizontalMode
        Public Property VerticalMode As TextVerticalMode

        Public ReadOnly Property IsDefaultAlignment As Boolean
            Get
                Return HorizontalMode = TextHorizontalMode.TextLeft AndAlso VerticalMode = TextVerticalMode.TextBase
            End Get
        End Property

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "TEXT"
            End Get
        End Property

        ''' <summary>Box of width Len * Height * 0.8 and height Height from the anchor (rotation ignored).</summary>
        Friend Overrides Sub AddExtents(ByRef ext As Extents3d)
            ' The 0.8 factor is a fixed per-character estimate; AutoCAD takes text extents from
            ' the text style's font.
            Dim a = If(IsDefaultAlignment, Position, AlignmentPoint)
            ext.AddPoint(a)
            ext.AddPoint(New Point3d(a.X + If(TextString, "").Length * Height * 0.8, a.Y + Height, a.Z))
        End Sub

        Public Overrides Sub GetStretchPoints(points As Point3dCollection)
            points.Add(Position)
        End Sub
    End Class

    ''' <summary>An attribute definition inside a block definition.</summary>
    Public Class AttributeDefinition
        Inherits DBText

        Public Property Tag As String = ""
        Public Property Constant As Boolean
        Public Property Prompt As String = ""

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "ATTDEF"
            End Get
        End Property
    End Class

    ''' <summary>An attribute value of a block reference.</summary>
    Public Class AttributeReference
        Inherits DBText

        Public Property Tag As String = ""

        ''' <summary>Copies tag, text, height, layer and modes, and the transformed position/alignment point.</summary>
        Public Sub SetAttributeFromBlock(attDef As AttributeDefinition, blockTransform As Matrix3d)
            ' Rotation is neither copied nor transformed here, unlike AutoCAD, which also sets the
            ' reference's rotation and other text properties from the definition and the
            ' transform.
            Tag = attDef.Tag : TextString = attDef.TextString : Height = attDef.Height : Layer = attDef.Layer
            Position = attDef.Position.TransformBy(blockTransform)
            AlignmentPoint = attDef.AlignmentPoint.TransformBy(blockTransform)
            HorizontalMode = attDef.HorizontalMode : VerticalMode = attDef.VerticalMode
        End Sub

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "ATTRIB"
            End Get
        End Property
    End Class

    ''' <summary>Multi-line text (lines separated by line feeds).</summary>
    Public Class MText
        Inherits Entity

        Public Property Contents As String = ""
        Public Property Location As Point3d
        Public Property TextHeight As Double = 2.5
        Public Property Width As Double

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "MTEXT"
            End Get
        End Property

        ''' <summary>Box from Location downwards, one TextHeight per line.</summary>
        Friend Overrides Sub AddExtents(ByRef ext As Extents3d)
            Dim lines = If(Contents, "").Replace(vbCr, "").Split(CChar(vbLf))
            ' Lines are counted only at line feeds and text is not wrapped at Width, unlike
            ' AutoCAD, which wraps at the defined width and breaks paragraphs at \P codes.
            Dim w = If(Width > 0, Width, lines.Max(Function(l) l.Length) * TextHeight * 0.8)
            ext.AddPoint(Location)
            ext.AddPoint(New Point3d(Location.X + w, Location.Y - lines.Length * TextHeight, Location.Z))
        End Sub

        Public Overrides Sub GetStretchPoints(points As Point3dCollection)
            points.Add(Location)
        End Sub
    End Class

End Namespace
