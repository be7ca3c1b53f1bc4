' Stand-in for the object data part of AutoCAD Map 3D's Autodesk.Gis.Map API (plain replacement for the host; not Autodesk code).
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.Gis.Map

    ''' <summary>Entry point of the Map 3D API.</summary>
    Public Class HostMapApplicationServices
        Public Shared ReadOnly Property Application As New MapApplication()
    End Class

    ''' <summary>The Map 3D application: one project per document.</summary>
    Public Class MapApplication
        Private ReadOnly projects As New Dictionary(Of AutoCAD.ApplicationServices.Document, Project.ProjectModel)

        Friend Sub New()
        End Sub

        ''' <summary>The project of the current document (Nothing without a document).</summary>
        Public ReadOnly Property ActiveProject As Project.ProjectModel
            Get
                Dim doc = AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
                If doc Is Nothing Then Return Nothing
                If Not projects.ContainsKey(doc) Then projects(doc) = New Project.ProjectModel(doc.Database)
                Return projects(doc)
            End Get
        End Property
    End Class

End Namespace

Namespace Autodesk.Gis.Map.Project

    ''' <summary>A Map 3D project (bound to one drawing).</summary>
    Public Class ProjectModel
        Friend Sub New(db As Database)
            ODTables = New ObjectData.Tables(db)
        End Sub

        Public ReadOnly Property ODTables As ObjectData.Tables
        Public ReadOnly Property MapUtility As New Utilities.MapUtility()
    End Class

End Namespace

Namespace Autodesk.Gis.Map.Utilities

    ''' <summary>Factory helpers.</summary>
    Public Class MapUtility
        Friend Sub New()
        End Sub

        Public Function NewODFieldDefinitions() As ObjectData.FieldDefinitions
            Return New ObjectData.FieldDefinitions()
        End Function
    End Class

    ''' <summary>A field value (strings only in the stand-in).</summary>
    Public Class MapValue
        Friend Sub New(value As String)
            StrValue = value
        End Sub

        Public ReadOnly Property StrValue As String

        Public Function Assign(value As String) As MapValue
            _StrValue = value
            Return Me
        End Function
    End Class

End Namespace

Namespace Autodesk.Gis.Map.ObjectData

    ''' <summary>The object data table definitions of a drawing.</summary>
    Public Class Tables
        Private ReadOnly db As Database

        Friend Sub New(db As Database)
            Me.db = db
        End Sub

        Public Function IsTableDefined(name As String) As Boolean
            Return db.FindODTable(name) IsNot Nothing
        End Function

        Default Public ReadOnly Property Item(name As String) As Table
            Get
                Dim def = db.FindODTable(name)
                If def Is Nothing Then Throw New InvalidOperationException("OD table not defined: " & name)
                Return New Table(def)
            End Get
        End Property

        Public Sub Add(tableName As String, fieldDefinitions As FieldDefinitions, description As String, isXdataRecord As Boolean)
            If IsTableDefined(tableName) Then Throw New InvalidOperationException("OD table already defined: " & tableName)
            db.ODTables.Add(New ODTableDef(tableName, fieldDefinitions.Items.Select(Function(d) d.Name), description))
        End Sub

    End Class

    ''' <summary>One object data table.</summary>
    Public Class Table
        Private ReadOnly def As ODTableDef

        Friend Sub New(def As ODTableDef)
            Me.def = def
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return def.Name
            End Get
        End Property

        Public ReadOnly Property FieldDefinitions As FieldDefinitions
            Get
                Dim f As New FieldDefinitions()
                f.Items.AddRange(def.Fields.Select(Function(n) FieldDefinition.Create(n, "", "")))
                Return f
            End Get
        End Property

        ''' <summary>Makes the record one of this table, with one empty value per field.</summary>
        Public Sub InitRecord(record As Record)
            record.Values.Clear()
            record.Values.AddRange(def.Fields.Select(Function(n) New Utilities.MapValue("")))
        End Sub

        ''' <summary>Attaches a copy of the record's values to the entity.</summary>
        Public Sub AddRecord(record As Record, id As ObjectId)
            Dim ent = DirectCast(id.Target, Entity)
            ent.Database?.EnsureODTable(def)
            ent.ODRecords.Add(New ODRecord(def.Name, record.Values.Select(Function(v) v.StrValue)))
        End Sub
    End Class

    ''' <summary>One record: a value per field of its table.</summary>
    Public Class Record
        Implements IDisposable

        Friend ReadOnly Values As New List(Of Utilities.MapValue)

        Friend Sub New()
        End Sub

        Public Shared Function Create() As Record
            Return New Record()
        End Function

        Default Public ReadOnly Property Item(index As Integer) As Utilities.MapValue
            Get
                Return Values(index)
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>An ordered list of field definitions.</summary>
    Public Class FieldDefinitions
        Friend ReadOnly Items As New List(Of FieldDefinition)

        Friend Sub New()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As FieldDefinition
            Get
                Return Items(index)
            End Get
        End Property

        Public Function AddColumn(def As FieldDefinition, index As Integer) As FieldDefinition
            Items.Insert(index, def)
            Return def
        End Function
    End Class

    ''' <summary>A field (column) of an object data table (values are strings in the stand-in).</summary>
    Public Class FieldDefinition
        Private Sub New()
        End Sub

        Public Shared Function Create(name As String, description As String, defaultValue As String) As FieldDefinition
            Return New FieldDefinition With {.Name = name, .Description = description}
        End Function

        Public Property Name As String
        Public Property Description As String
    End Class

End Namespace
