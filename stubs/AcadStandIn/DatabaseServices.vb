' Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices: enums, ids, collections, DBObject, Entity (plain replacement for the host; not Autodesk code).
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
        ForNotify = 2
    End Enum

    Public Enum FileOpenMode
        OpenForReadAndReadShare = 1
        OpenForReadAndWriteNoShare = 2
        OpenForReadAndAllShare = 3
        OpenTryForReadShare = 4
    End Enum

    Public Enum DwgVersion
        Current
        AC1032
    End Enum

    Public Enum DuplicateRecordCloning
        Ignore = 1
        Replace = 2
    End Enum

    Public Enum Intersect
        OnBothOperands = 0
        ExtendThis = 1
        ExtendArgument = 2
        ExtendBoth = 3
    End Enum

    Public Enum Poly3dType
        SimplePoly = 0
    End Enum

    Public Enum TextHorizontalMode
        TextLeft = 0
        TextCenter = 1
        TextRight = 2
        TextAlign = 3
        TextMid = 4
        TextFit = 5
    End Enum

    Public Enum TextVerticalMode
        TextBase = 0
        TextBottom = 1
        TextVerticalMid = 2
        TextTop = 3
    End Enum

    ''' <summary>A database handle (hex number unique within one database).</summary>
    Public Structure Handle
        Friend Sub New(value As Long)
            Me.Value = value
        End Sub

        Public ReadOnly Property Value As Long

        Public Overrides Function ToString() As String
            Return Value.ToString("X")
        End Function
    End Structure

    ''' <summary>The place an id refers to: database, handle, owner and the object behind it (swappable).</summary>
    Friend NotInheritable Class IdSlot
        Friend Target As DBObject
        Friend ReadOnly Database As Database
        Friend ReadOnly HandleValue As Long
        Friend ReadOnly Owner As ObjectId

        Friend Sub New(database As Database, handleValue As Long, owner As ObjectId, target As DBObject)
            Me.Database = database : Me.HandleValue = handleValue : Me.Owner = owner : Me.Target = target
        End Sub
    End Class

    ''' <summary>Identifies a database-resident object; equal ids refer to the same slot.</summary>
    Public Structure ObjectId
        Friend ReadOnly Slot As IdSlot

        Friend Sub New(slot As IdSlot)
            Me.Slot = slot
        End Sub

        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId()
            End Get
        End Property

        Friend ReadOnly Property Target As DBObject
            Get
                Return Slot?.Target
            End Get
        End Property

        Public ReadOnly Property IsNull As Boolean
            Get
                Return Slot Is Nothing
            End Get
        End Property

        Public ReadOnly Property IsValid As Boolean
            Get
                Return Target IsNot Nothing AndAlso Not Slot.Database.IsDisposed
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return Target IsNot Nothing AndAlso Target.Erased
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return Slot?.Database
            End Get
        End Property

        Public ReadOnly Property ObjectClass As RXClass
            Get
                If Target Is Nothing Then Return Nothing
                Return New RXClass(Target.DxfName, "AcDb" & Target.GetType().Name)
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(If(Slot Is Nothing, 0, Slot.HandleValue))
            End Get
        End Property

        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.Slot Is b.Slot
        End Operator

        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return a.Slot IsNot b.Slot
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is ObjectId AndAlso DirectCast(obj, ObjectId).Slot Is Slot
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return If(Slot Is Nothing, 0, System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(Slot))
        End Function

        Public Overrides Function ToString() As String
            Return "(" & Handle.ToString() & ")"
        End Function
    End Structure

    ''' <summary>A list of object ids.</summary>
    Public Class ObjectIdCollection
        Inherits System.Collections.ObjectModel.Collection(Of ObjectId)
        Implements IDisposable

        ''' <summary>
        ''' Does nothing in this stub, while AutoCAD's ObjectIdCollection frees its native array
        ''' when disposed.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>A list of database objects (e.g. the pieces from GetSplitCurves).</summary>
    Public Class DBObjectCollection
        Inherits System.Collections.ObjectModel.Collection(Of DBObject)
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>A source id and the id of its clone.</summary>
    Public Structure IdPair
        Friend Sub New(key As ObjectId, value As ObjectId, isCloned As Boolean)
            Me.Key = key : Me.Value = value : Me.IsCloned = isCloned
        End Sub

        Public ReadOnly Property Key As ObjectId
        Public ReadOnly Property Value As ObjectId
        Public ReadOnly Property IsCloned As Boolean
    End Structure

    ''' <summary>The id pairs produced by WblockCloneObjects.</summary>
    Public Class IdMapping
        Implements IEnumerable, IDisposable

        Private ReadOnly pairs As New List(Of IdPair)

        Friend Sub Add(pair As IdPair)
            pairs.RemoveAll(Function(p) p.Key = pair.Key)
            pairs.Add(pair)
        End Sub

        Default Public ReadOnly Property Item(key As ObjectId) As IdPair
            Get
                For Each p In pairs
                    If p.Key = key Then Return p
                Next
                Throw New KeyNotFoundException("eKeyNotFound")
            End Get
        End Property

        Public Function Contains(key As ObjectId) As Boolean
            Return pairs.Any(Function(p) p.Key = key)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return pairs.GetEnumerator()
        End Function
    End Class

    ''' <summary>Base class of everything stored in a database.</summary>
    Public MustInherit Class DBObject
        Implements IDisposable

        Friend Slot As IdSlot
        Friend Erased As Boolean
        Friend WriteTx, OpenTx, AddedTx As Transaction

        Friend MustOverride ReadOnly Property DxfName As String

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return If(Slot Is Nothing, ObjectId.Null, New ObjectId(Slot))
            End Get
        End Property

        Public ReadOnly Property OwnerId As ObjectId
            Get
                Return If(Slot Is Nothing, ObjectId.Null, Slot.Owner)
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return ObjectId.Handle
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return Slot?.Database
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return Erased
            End Get
        End Property

        ''' <summary>True while opened ForWrite in a running transaction, or when not in a database.</summary>
        Public ReadOnly Property IsWriteEnabled As Boolean
            Get
                Return Slot Is Nothing OrElse (WriteTx IsNot Nothing AndAlso Not WriteTx.IsEnded)
            End Get
        End Property

        Public ReadOnly Property IsAProxy As Boolean
            Get
                ' This stub always gives False, while AutoCAD gives True for a proxy object
                ' standing in for a class whose application is not loaded.
                Return False
            End Get
        End Property

        ''' <summary>Erases the object (undone if the transaction it was opened in is aborted).</summary>
        Public Sub [Erase]()
            If Not IsWriteEnabled Then Throw New InvalidOperationException("eNotOpenForWrite")
            If Not Erased AndAlso WriteTx IsNot Nothing Then WriteTx.Erasures.Add(Me)
            Erased = True
        End Sub

        Public Sub UpgradeOpen()
            If IsWriteEnabled Then Return
            Dim tx = If(OpenTx IsNot Nothing AndAlso Not OpenTx.IsEnded, OpenTx, Database.TransactionManager.TopTransaction)
            If tx Is Nothing Then Throw New InvalidOperationException("eNotOpenForRead")
            tx.OpenForWrite(Me)
        End Sub

        ''' <summary>Swaps ids and handles with another object; swapXdata also swaps the object data records.</summary>
        Public Sub SwapIdWith(otherId As ObjectId, swapXdata As Boolean, swapExtDict As Boolean)
            ' This stub ignores swapExtDict, and swapXdata swaps object data records here, while
            ' AutoCAD swaps the extension dictionaries and the xdata when these flags are set.
            Dim other = otherId.Target
            If other Is Nothing OrElse Slot Is Nothing Then Throw New InvalidOperationException("eInvalidInput")
            Dim mine = Slot
            Slot = other.Slot : Slot.Target = Me
            other.Slot = mine : mine.Target = other
            Dim a = TryCast(Me, Entity), b = TryCast(other, Entity)
            If swapXdata AndAlso a IsNot Nothing AndAlso b IsNot Nothing Then
                Dim r = a.ODRecords : a.ODRecords = b.ODRecords : b.ODRecords = r
            End If
        End Sub

        ''' <summary>
        ''' Does nothing in this stub. In AutoCAD, disposing closes an object opened without a
        ''' transaction and deletes a new object that was never added to a database.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        ''' <summary>A copy outside any database and transaction.</summary>
        Friend Overridable Function ShallowCopy() As DBObject
            Dim c = DirectCast(MemberwiseClone(), DBObject)
            c.Slot = Nothing : c.Erased = False : c.WriteTx = Nothing : c.OpenTx = Nothing : c.AddedTx = Nothing
            Return c
        End Function

        ''' <summary>Forgets an owned object (used when a transaction is aborted).</summary>
        Friend Overridable Sub RemoveOwned(id As ObjectId)
        End Sub
    End Class

    ''' <summary>Base class of drawable objects.</summary>
    Public MustInherit Class Entity
        Inherits DBObject

        Private layerName As String = "0"
        Friend ODRecords As New List(Of ODRecord)

        Public Property Layer As String
            Get
                Return layerName
            End Get
            Set(value As String)
                ' This stub takes any name, while AutoCAD throws eKeyNotFound when the entity is
                ' in a database whose layer table has no layer of that name.
                layerName = value
            End Set
        End Property

        ''' <summary>Get: the layer of that name in the entity's database; set: takes the layer record's name.</summary>
        Public Property LayerId As ObjectId
            Get
                If Database Is Nothing OrElse Not Database.LayerTableObj.Has(layerName) Then Return ObjectId.Null
                Return Database.LayerTableObj(layerName)
            End Get
            Set(value As ObjectId)
                layerName = DirectCast(value.Target, LayerTableRecord).Name
            End Set
        End Property

        Public Sub Highlight()
            ' This stub only writes a line to the console, while AutoCAD shows the entity
            ' highlighted in the drawing view.
            Console.Out.WriteLine("Highlight " & DxfName & " " & Handle.ToString() & " on layer " & layerName)
        End Sub

        Public ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim ext As New Extents3d()
                AddExtents(ext)
                If Not ext.HasValue Then Throw New InvalidOperationException("eInvalidExtents")
                Return ext
            End Get
        End Property

        Friend MustOverride Sub AddExtents(ByRef ext As Extents3d)

        ''' <summary>
        ''' This stub adds no points, while AutoCAD's entities add their stretch points, such as
        ''' both ends of a line.
        ''' </summary>
        Public Overridable Sub GetStretchPoints(points As Point3dCollection)
        End Sub

        ''' <summary>Intersections of straight-segment curves, computed in the projection onto the plane; Z taken from this entity.</summary>
        Public Sub IntersectWith(entityPointer As Entity, intersectType As Intersect, projectionPlane As Plane, points As Point3dCollection,
                                 thisGraphicSystemMarker As IntPtr, otherGraphicSystemMarker As IntPtr)
            ' This stub ignores intersectType and both graphics markers, so only crossings that
            ' lie within both segments count, as with OnBothOperands. AutoCAD instead extends this
            ' entity, the argument or both for the other Intersect values. An entity that is not a
            ' Curve yields no points here.
            Dim a = TryCast(Me, Curve), b = TryCast(entityPointer, Curve)
            If a Is Nothing OrElse b Is Nothing Then Return
            Dim pl = If(projectionPlane, New Plane(Point3d.Origin, New Vector3d(1, 0, 0), New Vector3d(0, 1, 0)))
            Dim pa = a.PathPoints(), pb = b.PathPoints()
            For i = 0 To pa.Count - 2
                Dim p1 = pl.To2d(pa(i)), p2 = pl.To2d(pa(i + 1))
                Dim rx = p2.X - p1.X, ry = p2.Y - p1.Y
                For j = 0 To pb.Count - 2
                    Dim q1 = pl.To2d(pb(j)), q2 = pl.To2d(pb(j + 1))
                    Dim sx = q2.X - q1.X, sy = q2.Y - q1.Y
                    Dim den = rx * sy - ry * sx
                    If Math.Abs(den) <= 0.000000000001 * (rx * rx + ry * ry + sx * sx + sy * sy) Then Continue For
                    Dim t = ((q1.X - p1.X) * sy - (q1.Y - p1.Y) * sx) / den
                    Dim u = ((q1.X - p1.X) * ry - (q1.Y - p1.Y) * rx) / den
                    Const eps = 0.000000001
                    If t < -eps OrElse t > 1 + eps OrElse u < -eps OrElse u > 1 + eps Then Continue For
                    Dim p = Geom.Lerp(pa(i), pa(i + 1), t)
                    If Not points.Contains(p) Then points.Add(p)
                Next
            Next
        End Sub

        Friend Overrides Function ShallowCopy() As DBObject
            Dim c = DirectCast(MyBase.ShallowCopy(), Entity)
            c.ODRecords = ODRecords.Select(Function(r) New ODRecord(r.TableName, r.Values)).ToList()
            Return c
        End Function
    End Class

    ''' <summary>Object data table definition kept by a database (Map 3D).</summary>
    Friend Class ODTableDef
        Friend ReadOnly Name As String, Fields As List(Of String), Description As String

        Friend Sub New(name As String, fields As IEnumerable(Of String), description As String)
            Me.Name = name : Me.Fields = fields.ToList() : Me.Description = description
        End Sub
    End Class

    ''' <summary>One object data record attached to an entity (Map 3D): values in field order.</summary>
    Friend Class ODRecord
        Friend ReadOnly TableName As String, Values As List(Of String)

        Friend Sub New(tableName As String, values As IEnumerable(Of String))
            Me.TableName = tableName : Me.Values = values.ToList()
        End Sub
    End Class

End Namespace
