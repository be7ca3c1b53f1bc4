' Job J11 (split into sheet drawings) and the rules HMapDwgSplit.splitDrawing rests on.
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

''' <summary>
''' Checks how the converted drawing is cut into one drawing per sheet block, once through the form
''' and otherwise through the Split helper, which calls HMapDwgSplit.splitDrawing directly. Split
''' writes the drawing and the sheet drawing into the test folder. It records the last error id
''' first, so only this run's errors are shown and caught by a DialogWatcher, and it returns the
''' sheet count together with those texts. SheetFiles then reads back every V*.dwg in the folder and
''' turns its model-space objects into sorted description lines, so results are compared as one
''' ordered list.
''' </summary>
Public Class SplitTests
   Inherits HostTest

   Private ReadOnly pDir As String = NewFolder()
   Private ReadOnly pTemplate As String = WriteFile(pDir, "Vorlage.dwt", Template)

   ''' <summary>The sheet files in the folder, each with its objects (type, layer, points, object data), ordered.</summary>
   Private Function SheetFiles() As List(Of String)
      Dim lRet As New List(Of String)
      ' Files are sorted by name and lines are sorted within each file, so the list depends on
      ' neither directory nor drawing order.
      For Each lFile As String In Directory.GetFiles(pDir, "V*.dwg").OrderBy(Function(pName) pName)
         Dim lDb As Database = ReadDrawing(lFile)
         Using lTr As Transaction = lDb.TransactionManager.StartTransaction()
            lRet.AddRange(ModelSpaceEntities(lDb).Select(Function(pEnt) Path.GetFileName(lFile) & ": " & ConvertTests.Describe(pEnt, lTr) &
                                                             String.Concat(pEnt.ODRecords.Select(Function(pRec) " OD " & pRec.TableName & "=" & String.Join(",", pRec.Values)))).OrderBy(Function(pText) pText))
            ' Every sheet file must contain the template layer P_VM, even when its own objects use
            ' other layers.
            Assert.True(CType(lTr.GetObject(lDb.LayerTableId, OpenMode.ForRead), LayerTable).Has("P_VM"), "made from the template")
         End Using
      Next
      Return lRet
   End Function

   ''' <summary>Splits the drawing by the sheet blocks; returns the count and the new error messages.</summary>
   Private Function Split(Drawing As String(), SheetDrawing As String()) As Tuple(Of Integer, String)
      ' The id is taken before the split so that MessagesShow below shows only the errors logged
      ' during this run.
      Dim lLastId As Long = MessagesLastID(MsgTypes.Err)
      Using lDialogs As New DialogWatcher
         Dim lCount As Integer = HMapDwgSplit.splitDrawing(WriteFile(pDir, "Ergebnis.dwg", Drawing), pDir, pTemplate, WriteFile(pDir, "Blattschnitt.dwg", SheetDrawing),
                                                           "HMapMappenblatt_*", "HMAP_MBNR", False, 0.00005)
         ' The errors appear as message boxes, so the watcher adds them to the texts that are
         ' returned.
         MessagesShow(lLastId, MsgTypes.Err, Nothing, False, False, False)
         Return Tuple.Create(lCount, String.Join(vbLf, lDialogs.Texts))
      End Using
   End Function

   <Fact>
   Public Sub J11_Split_CutsTheConvertedDrawingIntoOneFilePerSheet()
      Dim lForm As F_Main = StartCommand(WriteFile(pDir, "Bestand.dwg", Source))
      lForm.TXT_TemplateDwgName.Text = pTemplate
      lForm.TXT_ConfigName.Text = WriteRules(pDir, StandardRules)
      lForm.TXT_SplittingDwgName.Text = WriteFile(pDir, "Blattschnitt.dwg", Sheets)
      lForm.CMD_AnalyseDrawing_Current.PerformClick()
      ' EnterGlobals answers the conversion's other dialogs, while message boxes are only
      ' recorded.
      Using lDialogs As New DialogWatcher(AddressOf ConvertTests.EnterGlobals)
         lForm.CMD_DwgConvert.PerformClick()
         Assert.Equal("2 Blattschnittdatei(en) erzeugt, Verzeichnis: " & vbCrLf & pDir, lDialogs.Texts.Last)
      End Using
      ' Every converted object carries the same ATT record, so it is written out once to keep the
      ' lines below short.
      Const cOD As String = " OD ATT=CAD,20261215,MusMa,-,-,MAG_STPL_STVE"
      ' Sheet "1-1" covers x 0..15 and "1/2" covers x 15..30, giving V101 and V12. Point 103 on
      ' the edge x=30 still goes to V12. The line from x 10 to 20 is cut at 15. The closed
      ' polyline's closing side from 20,20 to 10,10 meets x=15 at 15,15, a point both halves
      ' share. Heights come from HOEHE "123,45", from the HP block's "56,5" for point 102, which
      ' has no height of its own, and from 99.
      Assert.Equal({"V101.dwg: INSERT P_VM 10,10,123.45 VM_NEU x1 r0.5 PUNKT=101 PPDAT=20261216" & cOD,
                    "V101.dwg: LINE S_ACHSE 10,10,3 15,10,3" & cOD,
                    "V101.dwg: POLYLINE S_ACHSE 15,15,4 10,10,4 15,10,4" & cOD,
                    "V12.dwg: INSERT P_VM 20,10.0002,56.5 VM_NEU x1 r0 PUNKT=102 PPDAT=20261216" & cOD,
                    "V12.dwg: INSERT P_VM 30,10,99 VM_NEU x1 r0 PUNKT=103 PPDAT=20261216" & cOD,
                    "V12.dwg: LINE S_ACHSE 15,10,3 20,10,3" & cOD,
                    "V12.dwg: POLYLINE S_ACHSE 15,10,4 20,10,4 20,20,4 15,15,4" & cOD}, SheetFiles())
   End Sub

   <Fact>
   Public Sub Sheets_OverlappingGetEveryObjectWhoseAnchorOrExtentsTheyHold()
      ' The two sheets at x 0..20 and x 10..30 overlap on 10..20.
      Dim lResult As Tuple(Of Integer, String) = Split(
         {"HMAPDWG|version=1", "LAYER|name=P_VM", "ODTABLE|name=ATT|fields=BESTMET,ERFADAT,ERFANAM,KATEGORIE,GRUPPE,HERKUNFT",
          "BLOCK|name=P|origin=0,0,0", "LINE|from=-1,0,0|to=1,0,0", "ENDBLOCK",
          "LAYOUT|name=Model",
          "INSERT|layer=P_VM|block=P|pos=5,5,0",
          "TEXT|layer=T|text=Mitte|pos=15,5,0",
          "MTEXT|layer=T|text=Rechts|pos=25,5,0",
          "LINE|layer=S|from=12,2,0|to=18,8,0",
          "LWPOLYLINE|layer=S|points=5,2;25,2", "OD|table=ATT|BESTMET=CAD"},
         {"HMAPDWG|version=1",
          "BLOCK|name=HMapMappenblatt_A|origin=0,0,0", "LWPOLYLINE|closed=1|points=0,0;20,0;20,10;0,10", "ATTDEF|tag=HMAP_MBNR|pos=1,1,0", "ENDBLOCK",
          "LAYOUT|name=Model",
          "INSERT|block=HMapMappenblatt_A|pos=0,0,0", "ATTRIB|tag=HMAP_MBNR|text=7-3/4|pos=1,1,0",
          "INSERT|block=HMapMappenblatt_A|pos=10,0,0", "ATTRIB|tag=HMAP_MBNR|text=B.2|pos=11,1,0"})
      Assert.Equal(Tuple.Create(2, ""), lResult)
      ' The insert at x 5 and the MText at x 25 go to one sheet each. The text at x 15 and the
      ' line lying wholly within 10..20 go to both unchanged. The polyline from 5 to 25 is clipped
      ' to each sheet and keeps its OD record, with unset fields empty. "7-3/4" gives V7034 and
      ' "B.2" gives VB2.
      Assert.Equal({"V7034.dwg: INSERT P_VM 5,5,0 P x1 r0",
                    "V7034.dwg: LINE S 12,2,0 18,8,0",
                    "V7034.dwg: LWPOLYLINE S 5,2,0 20,2,0 OD ATT=CAD,,,,,",
                    "V7034.dwg: TEXT T 15,5,0",
                    "VB2.dwg: LINE S 12,2,0 18,8,0",
                    "VB2.dwg: LWPOLYLINE S 10,2,0 25,2,0 OD ATT=CAD,,,,,",
                    "VB2.dwg: MTEXT T 25,5,0",
                    "VB2.dwg: TEXT T 15,5,0"}, SheetFiles())
   End Sub

   <Theory>
   <InlineData("a1", "Mappenblattnummer 'a1' mehr als einmal vorhanden")>
   <InlineData("", "Fehler (unbekannt) bei Zugriff auf Extents bzw. Attribute des Mappenblatt-Blocks")>
   Public Sub Sheets_ADuplicateOrUnnumberedSheetIsReportedAndStopsTheSplit(SecondNumber As String, Message As String)
      ' The second sheet lies apart at x 40..60; "a1" is reported as a duplicate of "A1" although
      ' the case differs, and an empty number cannot be used.
      Dim lResult As Tuple(Of Integer, String) = Split(
         {"HMAPDWG|version=1", "LAYOUT|name=Model", "LINE|from=1,1,0|to=2,2,0"},
         {"HMAPDWG|version=1", "BLOCK|name=HMapMappenblatt_A|origin=0,0,0", "LWPOLYLINE|closed=1|points=0,0;20,0;20,10;0,10", "ATTDEF|tag=HMAP_MBNR|pos=1,1,0", "ENDBLOCK",
          "LAYOUT|name=Model",
          "INSERT|block=HMapMappenblatt_A|pos=0,0,0", "ATTRIB|tag=HMAP_MBNR|text=A1|pos=1,1,0",
          "INSERT|block=HMapMappenblatt_A|pos=40,0,0", "ATTRIB|tag=HMAP_MBNR|text=" & SecondNumber & "|pos=41,1,0"})
      ' A count of -1 and no files show that a bad sheet stops the whole split before any file is
      ' written.
      Assert.Equal(-1, lResult.Item1)
      Assert.Contains(Message, lResult.Item2)
      Assert.Empty(SheetFiles())
   End Sub

   <Fact>
   Public Sub Sheets_AnExistingFileIsNotOverwrittenWithoutAsking()
      ' V12.dwg already exists, and the second line at x 16 falls in sheet "1/2", whose file that
      ' is.
      Dim lOldFile As String = WriteFile(pDir, "V12.dwg", "alt")
      Dim lResult As Tuple(Of Integer, String) = Split(
         {"HMAPDWG|version=1", "LAYOUT|name=Model", "LINE|from=1,1,0|to=2,2,0", "LINE|from=16,1,0|to=17,2,0"}, Sheets)
      ' The watcher closes the question with OK; the old content stays, while V101.dwg for the
      ' first line is still written.
      Assert.StartsWith("Die Zeichnung '" & lOldFile & "' existiert bereits. Überschreiben?", lResult.Item2)
      Assert.Equal({"alt"}, File.ReadAllLines(lOldFile))
      Assert.True(File.Exists(Path.Combine(pDir, "V101.dwg")))
   End Sub

   <Fact>
   Public Sub Sheets_WithoutAValidSheetBlockGiveTheirMessageAndNoFile()
      ' The sheet block has no closed polyline and no HMAP_MBNR attribute, and its insert carries
      ' no number.
      Dim lResult As Tuple(Of Integer, String) = Split(
         {"HMAPDWG|version=1", "LAYOUT|name=Model", "LINE|from=1,1,0|to=2,2,0"},
         {"HMAPDWG|version=1", "BLOCK|name=HMapMappenblatt_A|origin=0,0,0", "LINE|from=0,0,0|to=20,10,0", "ENDBLOCK",
          "LAYOUT|name=Model", "INSERT|block=HMapMappenblatt_A|pos=0,0,0"})
      Assert.Equal(-1, lResult.Item1)
      Assert.Contains("Keine (gültigen) Mappenblatt-Bloecke vorhanden", lResult.Item2)
      Assert.Empty(SheetFiles())
   End Sub

End Class
