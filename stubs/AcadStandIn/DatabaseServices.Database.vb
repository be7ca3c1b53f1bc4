' Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices Database and transactions (plain replacement for the host; not Autodesk code).
Imports System.IO
Imports System.Text

Namespace Autodesk.AutoCAD.DatabaseServices

    ''' <summary>A drawing in memory, read from and saved to the stand-in's text format.</summary>
    Public Class Database
        Implements IDisposable

        Friend BlockTableObj As BlockTable
        Friend LayerTableObj As LayerTable
        Friend Layouts As List(Of ObjectId)
        Friend ODTables As List(Of ODTableDef)
        Friend OwnerDocument As ApplicationServices.Document
        Private nextHandle As Long
        Private fileNameValue As String = ""

        ''' <summary>True: block table with model and paper space and layer "0"; False: empty until ReadDwgFile.</summary>
        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            TransactionManager = New TransactionManager()
            Reset()
            If buildDefaultDrawing Then
                LayerTableObj.Insert(New LayerTableRecord With {.Name = "0"})
                AddLayoutSpace("Model")
                AddLayoutSpace("Layout1")
            End If
        End Sub

        Public ReadOnly Property TransactionManager As TransactionManager
        Public ReadOnly Property IsDisposed As Boolean

        Public ReadOnly Property Filename As String
            Get
                Return fileNameValue
            End Get
        End Property

        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return BlockTableObj.ObjectId
            End Get
        End Property

        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return LayerTableObj.ObjectId
            End Get
        End Property

        ''' <summary>Reads the whole file into memory (no file handle stays open).</summary>
        Public Sub ReadDwgFile(fileName As String, mode As FileOpenMode, allowCPConversion As Boolean, password As String)
            If Not File.Exists(fileName) Then Throw New FileNotFoundException("Drawing not found: " & fileName, fileName)
            Dim lines = File.ReadAllLines(fileName, Encoding.UTF8)
            Reset()
            DwgTextFile.Read(Me, lines)
            fileNameValue = fileName
        End Sub

        ''' <summary>
        ''' This is empty in this stub because ReadDwgFile has already loaded everything; in
        ''' AutoCAD, CloseInput(True) loads all remaining objects and releases the drawing file.
        ''' </summary>
        Public Sub CloseInput(closeFile As Boolean)
        End Sub

        Public Sub SaveAs(fileName As String, version As DwgVersion)
            File.WriteAllText(fileName, DwgTextFile.Write(Me), New UTF8Encoding(False))
            fileNameValue = fileName
        End Sub

        Public Sub SaveAs(fileName As String, bBakAndRename As Boolean, version As DwgVersion, security As Object)
            SaveAs(fileName, version)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _IsDisposed = True
        End Sub

        ''' <summary>Deep-copies the entities into the block table record ownerId (any database), with the
        ''' layers, block definitions, attribute references and object data they need.</summary>
        Public Sub WblockCloneObjects(identifiers As ObjectIdCollection, id As ObjectId, mapping As IdMapping,
                                      cloning As DuplicateRecordCloning, deferTranslation As Boolean)
            Dim owner = DirectCast(id.Target, BlockTableRecord)
            Dim c As New Cloner(owner.Database, cloning, mapping)
            For Each srcId In identifiers
                c.CloneEntity(DirectCast(srcId.Target, Entity), owner)
            Next
        End Sub

        Friend Sub Reset()
            nextHandle = 1
            Layouts = New List(Of ObjectId)
            ODTables = New List(Of ODTableDef)
            BlockTableObj = New BlockTable()
            AddObject(BlockTableObj, ObjectId.Null)
            LayerTableObj = New LayerTable()
            AddObject(LayerTableObj, ObjectId.Null)
        End Sub

        ''' <summary>Gives the object an id (and handle) in this database; notes it in the running transaction.</summary>
        Friend Function AddObject(obj As DBObject, owner As ObjectId) As ObjectId
            obj.Slot = New IdSlot(Me, nextHandle, owner, obj)
            nextHandle += 1
            Dim tx = TransactionManager.TopTransaction
            If tx IsNot Nothing Then tx.Added.Add(obj) : obj.AddedTx = tx
            Return obj.ObjectId
        End Function

        ''' <summary>The layout's space record: "Model" gives *Model_Space, others the next free *Paper_Space name (created if missing).</summary>
        Friend Function AddLayoutSpace(layoutName As String) As BlockTableRecord
            For Each lid In Layouts
                Dim l = DirectCast(lid.Target, Layout)
                If String.Equals(l.LayoutName, layoutName, StringComparison.OrdinalIgnoreCase) Then Return DirectCast(l.BlockTableRecordId.Target, BlockTableRecord)
            Next
            Dim name = If(layoutName.Equals("Model", StringComparison.OrdinalIgnoreCase), BlockTableRecord.ModelSpace, BlockTableRecord.PaperSpace)
            Dim i = 0
            While BlockTableObj.Has(name) AndAlso name <> BlockTableRecord.ModelSpace
                name = BlockTableRecord.PaperSpace & i : i += 1
            End While
            Dim btr = TryCast(BlockTableObj.Find(name), BlockTableRecord)
            If btr Is Nothing Then
                btr = New BlockTableRecord With {.Name = name}
                BlockTableObj.Insert(btr)
            End If
            Dim lay As New Layout With {.LayoutName = layoutName, .BlockTableRecordId = btr.ObjectId}
            btr.LayoutIdValue = AddObject(lay, ObjectId.Null)
            Layouts.Add(btr.LayoutIdValue)
            Return btr
        End Function

        ''' <summary>Throws eLockViolation when the database belongs to a document that is not locked.</summary>
        Friend Sub CheckLock()
            ' Failures in this stub are InvalidOperationException with the error-status name as
            ' the message, unlike AutoCAD, which throws Autodesk.AutoCAD.Runtime.Exception
            ' carrying an ErrorStatus such as eLockViolation.
            If OwnerDocument IsNot Nothing AndAlso OwnerDocument.LockCount = 0 Then Throw New InvalidOperationException("eLockViolation")
        End Sub

        Friend Function FindODTable(name As String) As ODTableDef
            Return ODTables.FirstOrDefault(Function(t) String.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Copies a table definition into this database when it is missing here.</summary>
        Friend Sub EnsureODTable(def As ODTableDef)
            If def IsNot Nothing AndAlso FindODTable(def.Name) Is Nothing Then ODTables.Add(New ODTableDef(def.Name, def.Fields, def.Description))
        End Sub
    End Class

    ''' <summary>One WblockCloneObjects run: copies entities and what they need into a destination database.</summary>
    Friend Class Cloner
        Private ReadOnly dest As Database, cloning As DuplicateRecordCloning, mapping As IdMapping
        Private ReadOnly doneBlocks As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(dest As Database, cloning As DuplicateRecordCloning, mapping As IdMapping)
            Me.dest = dest : Me.cloning = cloning : Me.mapping = mapping
        End Sub

        Friend Function CloneEntity(src As Entity, owner As BlockTableRecord) As Entity
            Dim c = Prepare(src)
            Dim br = TryCast(src, BlockReference)
            If br IsNot Nothing Then DirectCast(c, BlockReference).BlockTableRecord = CloneBlock(br.Definition)
            mapping?.Add(New IdPair(src.ObjectId, owner.Append(c), True))
            If br IsNot Nothing Then
                For Each aid In br.AttIds
                    Dim a = TryCast(aid.Target, AttributeReference)
                    If a Is Nothing OrElse a.Erased Then Continue For
                    Dim ac = DirectCast(Prepare(a), AttributeReference)
                    mapping?.Add(New IdPair(aid, DirectCast(c, BlockReference).AttributeCollection.AppendAttribute(ac), True))
                Next
            End If
            Return c
        End Function

        ''' <summary>A copy of the entity; its layer and object data tables are made available in the destination.</summary>
        Private Function Prepare(src As Entity) As Entity
            If dest.LayerTableObj.Find(src.Layer) Is Nothing Then dest.LayerTableObj.Insert(New LayerTableRecord With {.Name = src.Layer})
            ' (Replace: a stand-in layer record holds only its name, so there is nothing to overwrite.)
            For Each r In src.ODRecords
                dest.EnsureODTable(src.Database?.FindODTable(r.TableName))
            Next
            Return DirectCast(src.ShallowCopy(), Entity)
        End Function

        ''' <summary>The destination's block of that name: created, kept (Ignore) or refilled (Replace), once per run.</summary>
        Private Function CloneBlock(def As BlockTableRecord) As ObjectId
            Dim existing = DirectCast(dest.BlockTableObj.Find(def.Name), BlockTableRecord)
            If existing Is def OrElse doneBlocks.Contains(def.Name) OrElse
               (existing IsNot Nothing AndAlso cloning = DuplicateRecordCloning.Ignore) Then Return existing.ObjectId
            doneBlocks.Add(def.Name)
            If existing Is Nothing Then
                existing = New BlockTableRecord With {.Name = def.Name}
                dest.BlockTableObj.Insert(existing)
            Else
                For Each eid In existing.EntityIds
                    eid.Target.Erased = True
                Next
            End If
            existing.Origin = def.Origin
            For Each eid In def.EntityIds.ToList()
                Dim e = TryCast(eid.Target, Entity)
                If e IsNot Nothing AndAlso Not e.Erased Then CloneEntity(e, existing)
            Next
            Return existing.ObjectId
        End Function
    End Class

    ''' <summary>Starts transactions on one database.</summary>
    Public Class TransactionManager
        Friend ReadOnly Running As New List(Of Transaction)

        Public Function StartTransaction() As Transaction
            Dim t As New Transaction(Me)
            Running.Add(t)
            Return t
        End Function

        Public ReadOnly Property TopTransaction As Transaction
            Get
                Return Running.LastOrDefault()
            End Get
        End Property
    End Class

    ''' <summary>Opens objects; Abort (or Dispose without Commit) removes objects added and undoes erasures made in it.</summary>
    Public Class Transaction
        Implements IDisposable

        Private ReadOnly manager As TransactionManager
        Friend ReadOnly Added As New List(Of DBObject)
        Friend ReadOnly Erasures As New List(Of DBObject)
        Friend IsEnded As Boolean

        Friend Sub New(manager As TransactionManager)
            Me.manager = manager
        End Sub

        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            If Not id.IsValid Then Throw New InvalidOperationException(If(id.IsNull, "eNullObjectId", "eInvalidObjectId"))
            Dim obj = id.Target
            obj.OpenTx = Me
            If mode = OpenMode.ForWrite Then OpenForWrite(obj)
            Return obj
        End Function

        Friend Sub OpenForWrite(obj As DBObject)
            obj.Database.CheckLock()
            obj.WriteTx = Me
        End Sub

        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            If Not add Then Return
            If obj.AddedTx IsNot Me Then Added.Add(obj) : obj.AddedTx = Me
            obj.WriteTx = Me
        End Sub

        Public Sub Commit()
            Finish()
        End Sub

        Public Sub Abort()
            ' Only added objects and recorded erasures are rolled back here, and property changes
            ' made to objects opened in the transaction stay, whereas AutoCAD's Abort restores
            ' those changes as well.
            If IsEnded Then Return
            For Each o In Erasures
                o.Erased = False
            Next
            For i = Added.Count - 1 To 0 Step -1
                Dim o = Added(i)
                If o.Slot Is Nothing OrElse o.AddedTx IsNot Me Then Continue For
                o.Slot.Owner.Target?.RemoveOwned(o.ObjectId)
                o.Slot.Target = Nothing
                o.Slot = Nothing
            Next
            Finish()
        End Sub

        Private Sub Finish()
            IsEnded = True
            manager.Running.Remove(Me)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not IsEnded Then Abort()
        End Sub
    End Class

End Namespace
