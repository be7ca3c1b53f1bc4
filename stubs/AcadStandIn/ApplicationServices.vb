' Stand-in for AutoCAD's Autodesk.AutoCAD.ApplicationServices (plain replacement for the host; not Autodesk code).
Imports System.Runtime.CompilerServices
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD.ApplicationServices

    ''' <summary>An open drawing.</summary>
    Public Class Document
        Friend LockCount As Integer

        Friend Sub New(database As Database, name As String)
            Me.Database = database
            Me.Name = name
            Editor = New EditorInput.Editor()
            database.OwnerDocument = Me
        End Sub

        Public ReadOnly Property Database As Database
        ''' <summary>The full file name.</summary>
        Public ReadOnly Property Name As String
        Public ReadOnly Property Editor As EditorInput.Editor

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return Database.TransactionManager
            End Get
        End Property

        Public Function LockDocument() As DocumentLock
            ' This stub only raises a counter, while AutoCAD's lock actually keeps other contexts
            ' from changing the document until the lock is disposed.
            LockCount += 1
            Return New DocumentLock(Me)
        End Function
    End Class

    ''' <summary>A document lock; Dispose releases it.</summary>
    Public Class DocumentLock
        Implements IDisposable

        Private doc As Document

        Friend Sub New(doc As Document)
            Me.doc = doc
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If doc IsNot Nothing Then doc.LockCount -= 1 : doc = Nothing
        End Sub
    End Class

    ''' <summary>The open documents and the current one.</summary>
    Public Class DocumentCollection
        Implements IEnumerable(Of Document)

        Friend ReadOnly Docs As New List(Of Document)

        Public Property MdiActiveDocument As Document

        Public ReadOnly Property Count As Integer
            Get
                Return Docs.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of Document) Implements IEnumerable(Of Document).GetEnumerator
            Return Docs.ToList().GetEnumerator()
        End Function

        Private Function GetEnumeratorObj() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>Opening documents.</summary>
    Public Module DocumentCollectionExtension
        ''' <summary>Reads the drawing into a new document and makes it the current one.</summary>
        <Extension>
        Public Function Open(docs As DocumentCollection, fileName As String, forReadOnly As Boolean) As Document
            Dim db As New Database(False, False)
            ' The forReadOnly argument is ignored here, so the file is always read with shared
            ' read access, whereas AutoCAD opens the drawing read-only when forReadOnly is True.
            db.ReadDwgFile(fileName, FileOpenMode.OpenForReadAndAllShare, True, "")
            Dim doc As New Document(db, IO.Path.GetFullPath(fileName))
            docs.Docs.Add(doc)
            docs.MdiActiveDocument = doc
            Return doc
        End Function
    End Module

    ''' <summary>Closing documents.</summary>
    Public Module DocumentExtension
        ''' <summary>Closes without saving; the current document becomes the last one still open (or Nothing).</summary>
        <Extension>
        Public Sub CloseAndDiscard(doc As Document)
            Dim docs = Core.Application.DocumentManager
            docs.Docs.Remove(doc)
            doc.Database.Dispose()
            If docs.MdiActiveDocument Is doc Then docs.MdiActiveDocument = docs.Docs.LastOrDefault()
        End Sub

        <Extension>
        Public Sub CloseAndSave(doc As Document, fileName As String)
            doc.Database.SaveAs(fileName, DwgVersion.Current)
            doc.CloseAndDiscard()
        End Sub
    End Module

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices.Core

    ''' <summary>The host application.</summary>
    Public NotInheritable Class Application
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property DocumentManager As New DocumentCollection()
        Public Shared ReadOnly Property MainWindow As Windows.Window

        ''' <summary>Sets the main window (called by the host program).</summary>
        Friend Shared Sub SetMainWindow(form As System.Windows.Forms.Form)
            _MainWindow = New Windows.Window(form)
        End Sub
    End Class

End Namespace
