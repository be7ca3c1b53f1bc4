' Test helpers: they play the host's part (open a drawing, run the command) and answer dialogs.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

' The forms, the open documents, My.Settings and the messages are shared state.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module TestHost

   ''' <summary>The host's main window (1600x900 at 100,50).</summary>
   Friend ReadOnly MainWindow As New Form With {.StartPosition = FormStartPosition.Manual, .Location = New Drawing.Point(100, 50), .Size = New Drawing.Size(1600, 900)}

   ''' <summary>A new empty folder.</summary>
   Friend Function NewFolder() As String
      Dim lDir As String = Path.Combine(Path.GetTempPath(), "hmaptest_" & Guid.NewGuid.ToString("N").Substring(0, 8))
      Directory.CreateDirectory(lDir)
      Return lDir
   End Function

   ''' <summary>Writes the lines as a file in the folder and returns its path.</summary>
   Friend Function WriteFile(Folder As String, Name As String, ParamArray Lines As String()) As String
      Dim lPath As String = Path.Combine(Folder, Name)
      File.WriteAllLines(lPath, Lines)
      Return lPath
   End Function

   ''' <summary>Closes the forms and drawings of earlier tests and resets My.Settings.</summary>
   Friend Sub Reset()
      For Each lForm As Form In Application.OpenForms.OfType(Of F_Main).ToList
         lForm.Dispose()
      Next
      For Each lDoc As Document In AcApp.DocumentManager.ToList
         lDoc.CloseAndDiscard()
      Next
      Dim lSettings = Global.TORTERIO.HMap.My.MySettings.Default
      lSettings.FORM_TemplateFile_LastSelect = ""
      lSettings.FORM_ConfigFile_LastSelect = ""
      lSettings.FORM_SplittingFile_LastSelect = ""
      lSettings.FORM_CheckModelspaceOnly = True
      lSettings.Save()
      AcApp.SetMainWindow(MainWindow)
   End Sub

   ''' <summary>Opens the drawing as the current document and runs HMapDwgConvert as the host does.</summary>
   Friend Function StartCommand(Drawing As String) As F_Main
      AcApp.DocumentManager.Open(Drawing, False)
      Program.RunCommand(Program.FindCommand(GetType(F_Main).Assembly, "HMapDwgConvert"))
      Return Application.OpenForms.OfType(Of F_Main).Last
   End Function

   ''' <summary>Rows of a grid as "cell|cell|..." texts.</summary>
   Friend Function RowTexts(Grid As DataGridView) As List(Of String)
      Return Grid.Rows.Cast(Of DataGridViewRow).Select(Function(pRow) String.Join("|", pRow.Cells.Cast(Of DataGridViewCell).Take(Grid.ColumnCount).Select(Function(pCell) Convert.ToString(pCell.Value)))).ToList
   End Function

   ''' <summary>Clicks the content of a grid cell (the DataGridView raises CellContentClick).</summary>
   Friend Sub ClickCell(Grid As DataGridView, Column As String, Row As Integer)
      GetType(DataGridView).GetMethod("OnCellContentClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Grid, {New DataGridViewCellEventArgs(Grid.Columns(Column).Index, Row)})
   End Sub

   ''' <summary>The property grid's entry of the named property.</summary>
   Friend Function GridEntry(Grid As PropertyGrid, Name As String) As GridItem
      Dim lRoot As GridItem = Grid.SelectedGridItem
      Do While lRoot.Parent IsNot Nothing
         lRoot = lRoot.Parent
      Loop
      Dim lAll As New List(Of GridItem)
      Dim lAdd As Action(Of GridItem) = Sub(pItem)
                                          lAll.Add(pItem)
                                          For Each lChild As GridItem In pItem.GridItems
                                             lAdd(lChild)
                                          Next
                                       End Sub
      lAdd(lRoot)
      Return lAll.First(Function(pItem) pItem.PropertyDescriptor IsNot Nothing AndAlso pItem.PropertyDescriptor.Name = Name)
   End Function

   ''' <summary>Sets a property as the user does in the property grid (PropertyValueChanged follows).</summary>
   Friend Sub EditProperty(Grid As PropertyGrid, Name As String, Value As Object)
      Dim lItem As GridItem = GridEntry(Grid, Name)
      Dim lOld As Object = lItem.Value
      lItem.PropertyDescriptor.SetValue(Grid.SelectedObject, Value)
      GetType(PropertyGrid).GetMethod("OnPropertyValueChanged", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Grid, {New PropertyValueChangedEventArgs(GridEntry(Grid, Name), lOld)})
   End Sub

   ''' <summary>The values a property's drop-down offers.</summary>
   Friend Function DropDown(Grid As PropertyGrid, Name As String) As List(Of String)
      Dim lItem As GridItem = GridEntry(Grid, Name)
      Return lItem.PropertyDescriptor.Converter.GetStandardValues(CType(lItem, ComponentModel.ITypeDescriptorContext)).Cast(Of String).ToList
   End Function

   ''' <summary>Reads a drawing file into a database (without a document).</summary>
   Friend Function ReadDrawing(FileName As String) As Database
      Dim lDb As New Database(False, True)
      lDb.ReadDwgFile(FileName, FileOpenMode.OpenForReadAndAllShare, False, "")
      Return lDb
   End Function

   ''' <summary>The live entities of a database's model space.</summary>
   Friend Function ModelSpaceEntities(Db As Database) As List(Of Entity)
      Using lTr As Transaction = Db.TransactionManager.StartTransaction()
         Dim lMs As BlockTableRecord = lTr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(Db), OpenMode.ForRead)
         Return lMs.Cast(Of ObjectId).Where(Function(pId) Not pId.IsErased).Select(Function(pId) CType(lTr.GetObject(pId, OpenMode.ForRead), Entity)).ToList
      End Using
   End Function

End Module

''' <summary>Every test starts with no form, no drawing and default settings.</summary>
Public MustInherit Class HostTest
   Protected Sub New()
      Reset()
   End Sub
End Class

''' <summary>
''' Answers the modal dialogs that the code under test shows: message boxes are recorded and closed,
''' any other dialog goes to OnDialog, which must close it (without one it is cancelled).
''' </summary>
Friend Class DialogWatcher
   Implements IDisposable

   Friend ReadOnly Texts As New List(Of String)
   Private ReadOnly pTimer As New Timer With {.Interval = 50}
   Private ReadOnly pOnDialog As Action(Of Form)

   Friend Sub New(Optional OnDialog As Action(Of Form) = Nothing)
      pOnDialog = OnDialog
      AddHandler pTimer.Tick, AddressOf onTick
      pTimer.Start()
   End Sub

   Private Sub onTick(sender As Object, e As EventArgs)
      For Each lForm As Form In Application.OpenForms.Cast(Of Form).ToList
         If lForm.Modal AndAlso lForm.Visible Then
            Dim lTextField = lForm.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            If lTextField IsNot Nothing Then
               Texts.Add(CStr(lTextField.GetValue(lForm)))
               lForm.DialogResult = DialogResult.OK
            ElseIf pOnDialog IsNot Nothing Then
               pOnDialog(lForm)
            Else
               lForm.DialogResult = DialogResult.Cancel
            End If
         End If
      Next
   End Sub

   Public Sub Dispose() Implements IDisposable.Dispose
      pTimer.Dispose()
   End Sub
End Class
