' Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices symbol tables, records and layouts (plain replacement for the host; not Autodesk code).
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>Base class of named table records.</summary>
    Public MustInherit Class SymbolTableRecord
        Inherits DBObject

        Public Property Name As String = ""
    End Class

    ''' <summary>A layer.</summary>
    Public Class LayerTableRecord
        Inherits SymbolTableRecord

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "LAYER"
            End Get
        End Property
    End Class

    ''' <summary>A block definition or a layout space; For Each yields its entity ids.</summary>
    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable(Of ObjectId)

        Public Shared ReadOnly ModelSpace As String = "*Model_Space"
        Public Shared ReadOnly PaperSpace As String = "*Paper_Space"

        Friend ReadOnly EntityIds As New List(Of ObjectId)
        Friend LayoutIdValue As ObjectId

        Public Property Origin As Point3d

        Public ReadOnly Property LayoutId As ObjectId
            Get
                Return LayoutIdValue
            End Get
        End Property

        Public ReadOnly Property IsLayout As Boolean
            Get
                Return Not LayoutIdValue.IsNull
            End Get
        End Property

        Public ReadOnly Property IsAnonymous As Boolean
            Get
                Return Name.StartsWith("*") AndAlso Not IsLayout
            End Get
        End Property

        ''' <summary>
        ''' This is always False in this stub, since no external references are loaded; in AutoCAD
        ''' it is True for the block record of an attached or overlaid external reference.
        ''' </summary>
        Public ReadOnly Property IsFromExternalReference As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' This is always False here; in AutoCAD it is True for an external reference attached as
        ''' an overlay.
        ''' </summary>
        Public ReadOnly Property IsFromOverlayReference As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>Adds the entity to the database, owned by this record (needs write access).</summary>
        Public Function AppendEntity(entity As Entity) As ObjectId
            If Not IsWriteEnabled Then Throw New InvalidOperationException("eNotOpenForWrite")
            If Database Is Nothing Then Throw New InvalidOperationException("eNoDatabase")
            If entity.Database IsNot Nothing Then Throw New InvalidOperationException("eAlreadyInDb")
            Database.CheckLock()
            Dim id = Append(entity)
            entity.WriteTx = Database.TransactionManager.TopTransaction
            Return id
        End Function

        Friend Function Append(entity As Entity) As ObjectId
            Dim id = Database.AddObject(entity, ObjectId)
            EntityIds.Add(id)
            Return id
        End Function

        Public Function GetEnumerator() As BlockTableRecordEnumerator
            Return New BlockTableRecordEnumerator(Me)
        End Function

        Private Function GetEnumeratorT() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return GetEnumerator()
        End Function

        Private Function GetEnumeratorObj() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "BLOCK_RECORD"
            End Get
        End Property

        Friend Overrides Sub RemoveOwned(id As ObjectId)
            EntityIds.Remove(id)
        End Sub
    End Class

    ''' <summary>Live enumerator over a block table record's entity ids (entities appended meanwhile are reached too).</summary>
    Public Class BlockTableRecordEnumerator
        Implements IEnumerator(Of ObjectId)

        Private ReadOnly record As BlockTableRecord
        Private index As Integer = -1

        Friend Sub New(record As BlockTableRecord)
            Me.record = record
        End Sub

        Public ReadOnly Property Current As ObjectId Implements IEnumerator(Of ObjectId).Current
            Get
                Return record.EntityIds(index)
            End Get
        End Property

        Private ReadOnly Property CurrentObj As Object Implements IEnumerator.Current
            Get
                Return Current
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            index += 1
            Return index < record.EntityIds.Count
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            index = -1
        End Sub

        Private Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>Base class of symbol tables; For Each yields the record ids.</summary>
    Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)

        Friend ReadOnly RecordIds As New List(Of ObjectId)

        ''' <summary>The live record of that name (case-insensitive), or Nothing.</summary>
        Friend Function Find(name As String) As SymbolTableRecord
            For Each id In RecordIds
                Dim r = DirectCast(id.Target, SymbolTableRecord)
                If Not r.Erased AndAlso String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase) Then Return r
            Next
            Return Nothing
        End Function

        Public Function Has(key As String) As Boolean
            Return Find(key) IsNot Nothing
        End Function

        Default Public ReadOnly Property Item(key As String) As ObjectId
            Get
                Dim r = Find(key)
                If r Is Nothing Then Throw New InvalidOperationException("eKeyNotFound")
                Return r.ObjectId
            End Get
        End Property

        ''' <summary>Adds a record (needs write access; names must be unique).</summary>
        Public Function Add(value As SymbolTableRecord) As ObjectId
            If Not IsWriteEnabled Then Throw New InvalidOperationException("eNotOpenForWrite")
            Database.CheckLock()
            If Has(value.Name) Then Throw New InvalidOperationException("eDuplicateRecordName")
            Return Insert(value)
        End Function

        Friend Function Insert(value As SymbolTableRecord) As ObjectId
            Dim id = Database.AddObject(value, ObjectId)
            RecordIds.Add(id)
            Return id
        End Function

        Friend Overrides Sub RemoveOwned(id As ObjectId)
            RecordIds.Remove(id)
        End Sub

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "TABLE"
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return RecordIds.ToList().GetEnumerator()
        End Function

        Private Function GetEnumeratorObj() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>The table of block definitions and layout spaces.</summary>
    Public Class BlockTable
        Inherits SymbolTable
    End Class

    ''' <summary>The table of layers.</summary>
    Public Class LayerTable
        Inherits SymbolTable
    End Class

    ''' <summary>A layout (model or paper space) and its block table record.</summary>
    Public Class Layout
        Inherits DBObject

        Public Property LayoutName As String = ""
        Public Property BlockTableRecordId As ObjectId

        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "LAYOUT"
            End Get
        End Property
    End Class

    ''' <summary>Helpers for well-known records.</summary>
    Public Class SymbolUtilityServices
        Public Shared Function GetBlockModelSpaceId(db As Database) As ObjectId
            Return db.BlockTableObj(BlockTableRecord.ModelSpace)
        End Function
    End Class

End Namespace
