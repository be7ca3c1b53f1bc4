' Jobs J9 (convert) and J10 (delete source elements), and the rules convertItem rests on.
Imports System.Globalization
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.HMap.HMapDwgConvert
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

''' <summary>
''' Drives the conversion form the way a user would, by setting its controls and clicking its
''' buttons, and then checks the temporary copy the conversion writes. xUnit creates a new instance
''' for each test, so each test gets its own folder and a fresh copy of the source drawing.
''' </summary>
Public Class ConvertTests
   Inherits HostTest

   ''' <summary>
   ''' A new folder for each test instance, so the drawing, template and rules files of one test
   ''' never meet those of another.
   ''' </summary>
   Private ReadOnly pDir As String = NewFolder()
   Private ReadOnly pDrawing As String = WriteFile(pDir, "Bestand.dwg", Source)
   ''' <summary>
   ''' Set by Prepare; every test that clicks a button must call Prepare or RunConversion first.
   ''' </summary>
   Private pForm As F_Main
   ''' <summary>The temporary copy the conversion writes: the temp folder and the current drawing's name.</summary>
   Private ReadOnly ResultFile As String = Path.Combine(FileIO.SpecialDirectories.Temp, "Bestand.dwg")

   ''' <summary>Fills the global attributes dialog and confirms it.</summary>
   Friend Shared Sub EnterGlobals(Dialog As Form)
      ' The dialog shows its globalVariables object as SelectedObject, so changing that object's
      ' properties is the same as typing in the dialog. Datum ends up in the PPDAT attribute, and
      ' BestMet, ErfaDat and ErfaNam end up in the object data.
      Dim lGlobals As globalVariables = CType(CType(Dialog, F_GlobalAttributes).SelectedObject, globalVariables)
      lGlobals.Datum = "20261216"
      lGlobals.BestMet = "CAD"
      lGlobals.ErfaDat = "20261215"
      lGlobals.ErfaNam = "MusMa"
      ' Setting DialogResult closes the modal dialog as confirmed; a watcher without this handler
      ' leaves it unconfirmed, which the cancel test relies on.
      Dialog.DialogResult = DialogResult.OK
   End Sub

   ''' <summary>Starts the command, chooses template and rules and analyses the drawing.</summary>
   Private Sub Prepare(Rules As DwgConvItem(), Optional DeleteSourceElements As Boolean = False, Optional TemplateLines As String() = Nothing, Optional Drawing As String = Nothing)
      ' The analysis runs last, after the delete flag, template and rules are set, so it reads the
      ' final settings of the form.
      pForm = StartCommand(If(Drawing, pDrawing))
      pForm.CHK_DeleteSourceElements.Checked = DeleteSourceElements
      pForm.TXT_TemplateDwgName.Text = WriteFile(pDir, "Vorlage.dwt", If(TemplateLines, Template))
      pForm.TXT_ConfigName.Text = WriteRules(pDir, Rules)
      pForm.CMD_AnalyseDrawing_Current.PerformClick()
   End Sub

   ''' <summary>Prepares the form with the rules and presses KONVERTIEREN; returns the dialogs' texts.</summary>
   Private Function RunConversion(ParamArray Rules As DwgConvItem()) As List(Of String)
      Prepare(Rules)
      ' The watcher passes each dialog to EnterGlobals and collects the texts of the dialogs it
      ' sees; disposing it at the end of the Using stops the watching.
      Using lDialogs As New DialogWatcher(AddressOf EnterGlobals)
         pForm.CMD_DwgConvert.PerformClick()
         Return lDialogs.Texts
      End Using
   End Function

   ''' <summary>The saved copy of the template: one line per object, ordered.</summary>
   Private Function Result() As List(Of String)
      ' Opens the copy the last conversion wrote. Sorting the descriptions makes the assertions
      ' independent of the order in which entities were appended.
      Dim lDb As Database = ReadDrawing(ResultFile)
      Using lTr As Transaction = lDb.TransactionManager.StartTransaction()
         Return ModelSpaceEntities(lDb).Select(Function(pEnt) Describe(pEnt, lTr)).OrderBy(Function(pText) pText).ToList
      End Using
   End Function

   Private Shared Function Pnt(Point As Point3d) As String
      ' Up to four decimals and no trailing zeros, so 10.0002 stays as it is, 123.45 stays 123.45
      ' and 10.0 prints as 10.
      Return String.Format(CultureInfo.InvariantCulture, "{0:0.####},{1:0.####},{2:0.####}", Point.X, Point.Y, Point.Z)
   End Function

   ''' <summary>Type, layer, points; a block also its scale, rotation and attributes.</summary>
   Friend Shared Function Describe(Ent As Entity, Tr As Transaction) As String
      Dim lPoints As New Point3dCollection
      Ent.GetStretchPoints(lPoints)
      ' The stretch points give a line both end points, a polyline each vertex and a block its
      ' insertion point, so field 2 after splitting on spaces is always the first point.
      Dim lText As String = Ent.ObjectId.ObjectClass.DxfName & " " & Ent.Layer & " " & String.Join(" ", lPoints.Cast(Of Point3d).Select(AddressOf Pnt))
      If TypeOf Ent Is Curve AndAlso CType(Ent, Curve).Closed Then
         lText &= " closed"
      End If
      Dim lBlkRef As BlockReference = TryCast(Ent, BlockReference)
      If lBlkRef IsNot Nothing Then
         ' The scale is shown only for X, and the rotation in radians, each rounded to two
         ' decimals.
         lText &= String.Format(CultureInfo.InvariantCulture, " {0} x{1:0.##} r{2:0.##}", lBlkRef.Name, lBlkRef.ScaleFactors.X, lBlkRef.Rotation)
         For Each lAttId As ObjectId In lBlkRef.AttributeCollection
            Dim lAtt As AttributeReference = CType(Tr.GetObject(lAttId, OpenMode.ForRead), AttributeReference)
            lText &= " " & lAtt.Tag & "=" & lAtt.TextString
         Next
      End If
      Return lText
   End Function

   <Fact>
   Public Sub J9_Convert_WritesEveryRuledObjectWithObjectDataIntoTheTemplateCopy()
      ' The two summary lines arrive as one dialog text; entering the global attributes itself
      ' adds no text.
      Assert.Equal({"5 Objekte zu konvertieren" & vbCrLf & "5 konvertiert, 0 fehlerhaft"}, RunConversion(StandardRules))
      Assert.Equal({"INSERT P_VM 10,10,123.45 VM_NEU x1 r0.5 PUNKT=101 PPDAT=20261216",
                    "INSERT P_VM 20,10.0002,56.5 VM_NEU x1 r0 PUNKT=102 PPDAT=20261216",
                    "INSERT P_VM 30,10,99 VM_NEU x1 r0 PUNKT=103 PPDAT=20261216",
                    "LINE S_ACHSE 10,10,3 20,10,3",
                    "POLYLINE S_ACHSE 10,10,4 20,10,4 20,20,4 closed"}, Result())
      Dim lDb As Database = ReadDrawing(ResultFile)
      ' Every converted entity carries exactly one ATT record, whose values are the entered
      ' globals followed by the fixed values "-", "-" and MAG_STPL_STVE.
      Assert.All(ModelSpaceEntities(lDb), Sub(pEnt) Assert.Equal("ATT:CAD,20261215,MusMa,-,-,MAG_STPL_STVE", String.Join(",", pEnt.ODRecords.Select(Function(pRec) pRec.TableName & ":" & String.Join(",", pRec.Values)))))
      ' the drawing that was current stays so, unchanged
      Assert.Equal(pDrawing, AcApp.DocumentManager.MdiActiveDocument.Name)
      Assert.Equal(1, AcApp.DocumentManager.Count)
      Assert.Equal(6, ModelSpaceEntities(AcApp.DocumentManager.MdiActiveDocument.Database).Count)
   End Sub

   <Fact>
   Public Sub J9_Convert_CancelledOrWithoutTemplateGivesItsMessageAndChangesNothing()
      Prepare(StandardRules)
      Using lDialogs As New DialogWatcher
         pForm.CMD_DwgConvert.PerformClick()
         ' The first click is cancelled because the watcher has no handler to confirm the globals.
         ' Deleting the template before the second click makes the second click fail on the
         ' template instead.
         File.Delete(pForm.TXT_TemplateDwgName.Text)
         pForm.CMD_DwgConvert.PerformClick()
         Assert.Equal(2, lDialogs.Texts.Count)
         Assert.StartsWith("Keine globale Variable eingegeben", lDialogs.Texts(0))
         Assert.StartsWith("Keine oder ungültige Angabe für Template-DWG", lDialogs.Texts(1))
      End Using
      Assert.Equal(1, AcApp.DocumentManager.Count)
      Assert.Equal(6, ModelSpaceEntities(AcApp.DocumentManager.MdiActiveDocument.Database).Count)
   End Sub

   <Fact>
   Public Sub J10_DeleteSourceElements_ErasesTheConvertedObjectsFromTheCurrentDrawing()
      Prepare(StandardRules, DeleteSourceElements:=True)
      Using lDialogs As New DialogWatcher(AddressOf EnterGlobals)
         pForm.CMD_DwgConvert.PerformClick()
      End Using
      ' After the deletion, the new analysis finds only the HP block on layer Hoehen, which no
      ' rule converts. All 5 converted objects are still in the copy.
      pForm.CMD_AnalyseDrawing_Current.PerformClick()
      Assert.Equal({"1|Model|Hoehen|INSERT|HP|H,|NEU"}, RowTexts(pForm.DGV_DwgItems))
      Assert.Equal(5, Result().Count)
   End Sub

   <Theory>
   <InlineData(cDwgConvItem_DestZType_Z0, "", "10,10,0|20,10.0002,0|30,10,0")>
   <InlineData(cDwgConvItem_DestZType_ZIsOriginal, "", "10,10,0|20,10.0002,7|30,10,0")>
   <InlineData(cDwgConvItem_DestZType_ZInAttr, "HOEHE", "10,10,123.45|20,10.0002,0|30,10,99")>
   <InlineData(cDwgConvItem_DestZType_ZInAttr, "H,HOEHE", "10,10,123.45|20,10.0002,56.5|30,10,99")>
   <InlineData(cDwgConvItem_DestZType_ZInDgmHoehe, "", "")>
   Public Sub ZMode_OfABlock(ZType As String, ZAttName As String, Expected As String)
      ' Only the first point of each block is compared. Z0 flattens every block. ZIsOriginal keeps
      ' the source height, which is 7 for the second block. ZInAttr takes the first listed
      ' attribute the block has: with HOEHE alone the second block gets 0, and with H added it
      ' gets 56.5. ZInDgmHoehe writes no block at all.
      RunConversion(Rule("VM", "INSERT", "VMP", "INSERT", "P_VM", ZType, "VM_NEU", ZAttName))
      Assert.Equal(Expected, String.Join("|", Result().Select(Function(pText) pText.Split(" "c)(2))))
   End Sub

   <Theory>
   <InlineData(cDXFName_LWPOLYLINE, cDwgConvItem_DestZType_Z0, "LWPOLYLINE S_ACHSE 10,10,0 20,10,0 20,20,0 closed", "")>
   <InlineData(cDXFName_LWPOLYLINE, cDwgConvItem_DestZType_ZIsOriginal, "", "kann nicht mit Typ '" & cDwgConvItem_DestZType_ZIsOriginal & "' durchgeführt werden")>
   <InlineData(cDXFName_3DPOLYLINE, cDwgConvItem_DestZType_Z0, "POLYLINE S_ACHSE 10,10,0 20,10,0 20,20,0 closed", "")>
   <InlineData(cDXFName_3DPOLYLINE, cDwgConvItem_DestZType_ZInAttr, "POLYLINE S_ACHSE 10,10,123.45 20.0004,10,56.5 20,20,4 closed", "")>
   <InlineData(cDXFName_LINE, cDwgConvItem_DestZType_Z0, "LINE S_ACHSE 10,10,0 10,10,0", "")>
   Public Sub ZMode_OfAPolyline(DestType As String, ZType As String, Expected As String, Message As String)
      ' The heights come from attributes HOEHE or H of the blocks at the vertices. A lightweight
      ' polyline cannot keep the original heights, so that case writes nothing and only the
      ' message appears in the second dialog text.
      Dim lTexts As List(Of String) = RunConversion(Rule("Strasse", "LWPOLYLINE", "", DestType, "S_ACHSE", ZType, ZAttName:="HOEHE;H"))
      Assert.Equal(Expected, String.Join("|", Result()))
      If Message <> "" Then
         Assert.Contains(Message, lTexts(1))
      End If
   End Sub

   <Fact>
   Public Sub ZInAttr_HeightsAreReadAgainForTheNextConversion()
      RunConversion(Rule("Strasse", "LWPOLYLINE", "", cDXFName_3DPOLYLINE, "S_ACHSE", cDwgConvItem_DestZType_ZInAttr, ZAttName:="HOEHE;H"))
      ' the same rule on another drawing, where point 101 has another height
      AcApp.DocumentManager.Open(WriteFile(NewFolder(), "Bestand.dwg", Source.Select(Function(pLine) pLine.Replace("text=123,45", "text=200")).ToArray), False)
      pForm.CMD_AnalyseDrawing_Current.PerformClick()
      Using lDialogs As New DialogWatcher(AddressOf EnterGlobals)
         pForm.CMD_DwgConvert.PerformClick()
      End Using
      ' The converted copy is written to the same temp name again. A height of 200 shows that
      ' ZInAttr read the attributes of the new drawing and did not reuse the 123.45 from the first
      ' run.
      Assert.Equal("POLYLINE S_ACHSE 10,10,200 20.0004,10,56.5 20,20,4 closed", Result().Single)
   End Sub

   <Fact>
   Public Sub Convert_WhenThePlainTempNameCannotBeWritten_TheTemplateIsCopiedToTheNextFreeName()
      ' A folder with the drawing's name sits in the temp folder, so copying the template to that
      ' name fails. The conversion must then use the first free numbered name, Gesperrt00.dwg.
      Dim lBlocked As String = Path.Combine(FileIO.SpecialDirectories.Temp, "Gesperrt.dwg")
      Dim lFreeName As String = Path.Combine(FileIO.SpecialDirectories.Temp, "Gesperrt00.dwg")
      ' a folder of that name: copying the template there fails
      Directory.CreateDirectory(lBlocked)
      Try
         Prepare(StandardRules, Drawing:=WriteFile(pDir, "Gesperrt.dwg", Source))
         Using lDialogs As New DialogWatcher(AddressOf EnterGlobals)
            pForm.CMD_DwgConvert.PerformClick()
            Assert.Equal({"5 Objekte zu konvertieren" & vbCrLf & "5 konvertiert, 0 fehlerhaft"}, lDialogs.Texts)
         End Using
         Assert.Equal(5, ModelSpaceEntities(ReadDrawing(lFreeName)).Count)
      Finally
         Directory.Delete(lBlocked)
         File.Delete(lFreeName)
      End Try
   End Sub

   <Theory>
   <InlineData(cDwgConvItem_DestZType_Z0, "HOEHE", "LINE S_ACHSE 10,10,0 20,10,0")>
   <InlineData(cDwgConvItem_DestZType_ZInAttr, "HOEHE;H", "LINE S_ACHSE 10,10,123.45 20.0004,10,56.5")>
   <InlineData(cDwgConvItem_DestZType_ZInAttr, "KEINE", "")>
   Public Sub ZMode_OfALine(ZType As String, ZAttName As String, Expected As String)
      ' With Z0 the attribute names are ignored. With KEINE, which no block has, the line is not
      ' written and the message names the missing attribute.
      Dim lTexts As List(Of String) = RunConversion(Rule("Strasse", "LINE", "", "LINE", "S_ACHSE", ZType, ZAttName:=ZAttName))
      Assert.Equal(Expected, String.Join("|", Result()))
      If Expected = "" Then
         Assert.Contains("Keine Blöcke mit den Attribut(en) gefunden: 'KEINE'", lTexts(1))
      End If
   End Sub

   <Theory>
   <InlineData(1.5, 3, "x1.5|x1.5|x1.5")>
   <InlineData(-1, 3, "x6|x3|x3")>
   Public Sub Scale_AbsoluteBeforeRelative(Absolut As Double, Relative As Double, Expected As String)
      ' A positive absolute scale wins whatever the relative factor is. With -1 the relative
      ' factor multiplies each block's own scale, so 3 giving x6, x3 and x3 shows source scales of
      ' 2, 1 and 1. Field 4 of a block description is its x scale.
      RunConversion(Rule("VM", "INSERT", "VMP", "INSERT", "P_VM", cDwgConvItem_DestZType_Z0, "VM_NEU", ScaleAbsolut:=Absolut, ScaleRelative:=Relative))
      Assert.Equal(Expected, String.Join("|", Result().Select(Function(pText) pText.Split(" "c)(4))))
   End Sub

   <Fact>
   Public Sub ObjectData_TableMissingInTheTemplateIsDefinedWithTheGlobalFields()
      ' Leaving out every ODTABLE line of the template forces the conversion to define the ATT
      ' table itself.
      Prepare({Rule("Strasse", "LINE", "", "LINE", "S_ACHSE", cDwgConvItem_DestZType_Z0)}, TemplateLines:=Template.Where(Function(pLine) Not pLine.StartsWith("ODTABLE")).ToArray)
      Using lDialogs As New DialogWatcher(AddressOf EnterGlobals)
         pForm.CMD_DwgConvert.PerformClick()
      End Using
      Dim lResult As Database = ReadDrawing(ResultFile)
      ' The field names are paired in order with the values of the single record, so this checks
      ' both the order of the fields and the values stored in them.
      Assert.Equal("BESTMET=CAD ERFADAT=20261215 ERFANAM=MusMa KATEGORIE=- GRUPPE=- HERKUNFT=MAG_STPL_STVE",
                   String.Join(" ", lResult.FindODTable("ATT").Fields.Zip(ModelSpaceEntities(lResult).Single.ODRecords.Single.Values, Function(pField, pValue) pField & "=" & pValue)))
   End Sub

   <Fact>
   Public Sub AttributeMapping_TakesSourceAttributesAndGlobalsAndNamesWhatItCannotRead()
      ' The first mapping names an unknown global, and the third has no ATT: or GLOBAL: prefix.
      ' Both give errors, so PPDAT stays empty while PUNKT still gets 101 from PNR.
      Dim lTexts As List(Of String) = RunConversion(Rule("VM", "INSERT", "VMP", "INSERT", "P_VM", cDwgConvItem_DestZType_Z0, "VM_NEU",
                                                         AttConverts:="PPDAT=<<GLOBAL:Unbekannt>>" & vbLf & "PUNKT=<<ATT:PNR>>" & vbLf & "PPDAT=<<HOEHE>>"))
      Assert.Equal("INSERT P_VM 10,10,0 VM_NEU x2 r0.5 PUNKT=101 PPDAT=", Result()(0))
      Assert.Contains("Fehler bei Auswertung der Werte aus den globalen Attributen ('PPDAT=<<GLOBAL:Unbekannt>>')", lTexts(1))
      Assert.Contains("Fehler in der Attributsübertragung ('PPDAT=<<HOEHE>>')", lTexts(1))
   End Sub

End Class
