' Jobs J1 to J8, J12 and J13: the form as the user drives it, started through the host.
Imports Autodesk.AutoCAD.ApplicationServices
Imports TORTERIO.HMap.HMapDwgConvert
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

''' <summary>
''' Drives the converter's main form the way a user would. Each test starts from the clean state
''' that HostTest's constructor sets up and opens the Source drawing through StartCommand before
''' touching the form. Text boxes are set directly, buttons are clicked with PerformClick, and grid
''' clicks and property edits are raised through the TestHost helpers, so the form's own change
''' handlers do the loading and saving. Message boxes are caught by a DialogWatcher and its Texts
''' are compared. Persisted settings are checked by reloading MySettings.Default, which every test
''' shares.
''' </summary>
Public Class FormJobsTests
   Inherits HostTest

   ''' <summary>
   ''' xUnit builds a new instance for each test, so every test gets its own temp folder with fresh
   ''' copies of the drawing and template files.
   ''' </summary>
   Private ReadOnly pDir As String = NewFolder()
   Private ReadOnly pDrawing As String = WriteFile(pDir, "Bestand.dwg", Source)
   Private ReadOnly pTemplate As String = WriteFile(pDir, "Vorlage.dwt", Template)
   ''' <summary>
   ''' This is the shared default settings object; Reset has left the three file paths empty and the
   ''' modelspace flag True before each test.
   ''' </summary>
   Private ReadOnly pSettings As Global.TORTERIO.HMap.My.MySettings = Global.TORTERIO.HMap.My.MySettings.Default

   <Fact>
   Public Sub J1_Start_ShowsTheFormCentredOnTheHostWindowWithTheDrawingOpen()
      Dim lForm As F_Main = StartCommand(pDrawing)
      Assert.True(lForm.Visible)
      ' The host window spans 100..1700 by 50..950, so its centre is (900,500); a form 600 wide
      ' and 400 high would therefore be expected at (600,300).
      Assert.Equal(New Drawing.Point(900 - CInt(lForm.Width / 2), 500 - CInt(lForm.Height / 2)), lForm.Location)
      Assert.Equal(pDrawing, TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocument_Current.Name)
   End Sub

   <Fact>
   Public Sub J2_Restore_TakesTheFilesAndTheFlagSavedByAnEarlierRun()
      Dim lRules As String = WriteRules(pDir, StandardRules)
      Dim lSheets As String = WriteFile(pDir, "Blattschnitt.dwg", Sheets)
      ' These values are saved and reloaded before the command starts, so the form must pick up
      ' the persisted values when it opens.
      pSettings.FORM_TemplateFile_LastSelect = pTemplate
      pSettings.FORM_ConfigFile_LastSelect = lRules
      pSettings.FORM_SplittingFile_LastSelect = lSheets
      pSettings.FORM_CheckModelspaceOnly = False
      pSettings.Save()
      pSettings.Reload()

      Dim lForm As F_Main = StartCommand(pDrawing)
      Assert.Equal({pTemplate, lRules, lSheets}, {lForm.TXT_TemplateDwgName.Text, lForm.TXT_ConfigName.Text, lForm.TXT_SplittingDwgName.Text})
      Assert.False(lForm.CHK_AnalyseModelspaceOnly.Checked)
      ' Three rows, one per rule of StandardRules, show that the restored rules file was also
      ' loaded, not only its name.
      Assert.Equal(3, lForm.DGV_AllConfig.Rows.Count)
   End Sub

   <Fact>
   Public Sub J3_Template_FeedsBlockAndLayerNamesAndIsSaved()
      Dim lForm As F_Main = StartCommand(pDrawing)
      lForm.TXT_TemplateDwgName.Text = pTemplate
      ' Only the template's one block and three layers are offered, so the lists come from the
      ' template and not from the open drawing with its VMP and HP blocks.
      Assert.Equal({"VM_NEU"}, DwgConvItem.BlockNameConverter.pBlockNames.Cast(Of String))
      Assert.Equal({"0", "P_VM", "S_ACHSE"}, DwgConvItem.LayerNameConverter.pLayerNames.Cast(Of String))
      ' Reloading shows that the form saved the path itself, since the test never calls Save here.
      pSettings.Reload()
      Assert.Equal(pTemplate, pSettings.FORM_TemplateFile_LastSelect)
   End Sub

   <Fact>
   Public Sub J3_Template_ThatCannotBeReadGivesItsMessageAndIsNotSaved()
      Dim lForm As F_Main = StartCommand(pDrawing)
      Using lDialogs As New DialogWatcher
         ' The file content is no drawing, so the setting keeps the empty value that Reset left.
         lForm.TXT_TemplateDwgName.Text = WriteFile(pDir, "Kaputt.dwt", "keine Zeichnung")
         Assert.Equal({"Fehler beim Einlesen der Vorlagendatei"}, lDialogs.Texts)
      End Using
      Assert.Equal("", pSettings.FORM_TemplateFile_LastSelect)
   End Sub

   <Fact>
   Public Sub J4_LoadRules_FillsTheRuleGridAndABadFileGivesItsMessage()
      Dim lForm As F_Main = StartCommand(pDrawing)
      lForm.TXT_ConfigName.Text = WriteRules(pDir, StandardRules)
      ' Columns run layout, source layer, type and block, then target layer, type and block,
      ' attribute conversions and both scales; after passing through the XML file, the conversions
      ' come back with vbLf where StandardRules used vbCrLf.
      Assert.Equal("Model|VM|INSERT|VMP|P_VM|INSERT|VM_NEU|PUNKT=<<ATT:PNR>>" & vbLf & "PPDAT=<<GLOBAL:Datum>>|1|3", RowTexts(lForm.DGV_AllConfig)(0))
      Assert.Equal(3, lForm.DGV_AllConfig.Rows.Count)

      Using lDialogs As New DialogWatcher
         lForm.TXT_ConfigName.Text = WriteFile(pDir, "Kaputt.DwgConf", "<kein/>")
         Assert.StartsWith("Fehler beim Einlesen der Config-Datei", lDialogs.Texts.Single)
      End Using
      ' The failed load also empties the grid rather than keeping the three rules loaded before.
      Assert.Equal(0, lForm.DGV_AllConfig.Rows.Count)
   End Sub

   <Fact>
   Public Sub J5_SaveRules_WritesTheCompleteRulesAndNamesWhatIsMissing()
      Dim lForm As F_Main = StartCommand(pDrawing)
      lForm.TXT_ConfigName.Text = WriteRules(pDir, StandardRules)
      ' A rule with only a source type is added beside the three loaded ones; the saved file still
      ' holds three entries, so this rule is not written.
      Call New DwgConvItem With {.SourceObjDxfName = "LINE"}.addToDgv()
      Dim lNewRules As String = Path.Combine(pDir, "Neu.DwgConf")
      lForm.TXT_ConfigName.Text = lNewRules
      lForm.CMD_SaveSettings.PerformClick()
      Using lStream As New FileStream(lNewRules, FileMode.Open)
         Assert.Equal(3, CType(New Xml.Serialization.XmlSerializer(GetType(List(Of DwgConvItem))).Deserialize(lStream), List(Of DwgConvItem)).Count)
      End Using

      Using lDialogs As New DialogWatcher
         lForm.TXT_ConfigName.Text = ""
         lForm.CMD_SaveSettings.PerformClick()
         ' Setting the name again loads that file, so the delete must come after it for the last
         ' save to find no rules.
         lForm.TXT_ConfigName.Text = lNewRules
         lForm.CMD_DeleteSettings.PerformClick()
         lForm.CMD_SaveSettings.PerformClick()
         Assert.Equal({"Kein (gültiger) Dateiname angegeben ('')", "Keine Einstellungen vorhanden, die gespeichert werden könnten"}, lDialogs.Texts)
      End Using
   End Sub

   <Fact>
   Public Sub J6_Analyse_ListsOneRowPerLayoutLayerTypeAndBlockRedWithoutRule()
      Dim lForm As F_Main = StartCommand(pDrawing)
      lForm.CHK_AnalyseModelspaceOnly.Checked = False
      lForm.TXT_ConfigName.Text = WriteRules(pDir, StandardRules)
      lForm.CMD_AnalyseDrawing_Current.PerformClick()
      ' Rows read count, layout, layer, type, block, attribute tags and rule state: the three VMP
      ' inserts collapse into one row with count 3, and with the flag off the Layout1 line gets
      ' its own row.
      Assert.Equal({"3|Model|VM|INSERT|VMP|PNR,HOEHE,|EDIT", "1|Model|Hoehen|INSERT|HP|H,|NEU", "1|Model|Strasse|LWPOLYLINE|||EDIT",
                    "1|Model|Strasse|LINE|||EDIT", "1|Layout1|Strasse|LINE|||NEU"}, RowTexts(lForm.DGV_DwgItems))
      ' Only rows without a rule (NEU) are red, here the HP insert and the Layout1 line.
      Assert.Equal({Color.Empty, Color.Red, Color.Empty, Color.Empty, Color.Red}, lForm.DGV_DwgItems.Rows.Cast(Of DataGridViewRow).Select(Function(pRow) pRow.Cells(0).Style.BackColor))
   End Sub

   <Fact>
   Public Sub J7_EditRule_MakesTheRuleAndMirrorsEditsIntoItsRow()
      Dim lForm As F_Main = StartCommand(pDrawing)
      lForm.TXT_TemplateDwgName.Text = pTemplate
      lForm.CMD_AnalyseDrawing_Current.PerformClick()
      ' No rules are loaded, so clicking the first row (the VMP inserts) creates the rule that the
      ' property grid then shows.
      ClickCell(lForm.DGV_DwgItems, "DwgConvItem", 0)
      Dim lRule As DwgConvItem = CType(lForm.PG_ConversionDetails.SelectedObject, DwgConvItem)
      Assert.Same(lRule, lForm.DGV_AllConfig.Rows(0).Tag)
      Assert.Equal("EDIT", lForm.DGV_DwgItems.Rows(0).Cells("DwgConvItem").Value)

      ' For a source INSERT only INSERT is offered as the target type, while the layers and blocks
      ' come from the template.
      Assert.Equal({"INSERT"}, DropDown(lForm.PG_ConversionDetails, "DestObjDxfName"))
      Assert.Equal({"0", "P_VM", "S_ACHSE"}, DropDown(lForm.PG_ConversionDetails, "DestObjLayerName"))
      Assert.Equal({"VM_NEU"}, DropDown(lForm.PG_ConversionDetails, "DestObjBlockName"))
      Assert.Equal(3, DropDown(lForm.PG_ConversionDetails, "DestZType").Count)
      EditProperty(lForm.PG_ConversionDetails, "DestObjLayerName", "P_VM")
      EditProperty(lForm.PG_ConversionDetails, "DestObjBlockName", "VM_NEU")
      ' The row mirrors the edits, with an empty target type and no conversions, and -1 for both
      ' scales.
      Assert.Equal("Model|VM|INSERT|VMP|P_VM||VM_NEU||-1|-1", RowTexts(lForm.DGV_AllConfig)(0))
      ' The template's VM_NEU has three attribute definitions, but the constant TYP is not listed.
      Assert.Equal("PUNKT,PPDAT,", lRule.DestObjAttNames)
   End Sub

   <Fact>
   Public Sub J7_EditRule_ABlockChosenBeforeAnyTemplateGetsNoAttributeNames()
      Dim lForm As F_Main = StartCommand(pDrawing)
      lForm.CMD_AnalyseDrawing_Current.PerformClick()
      ClickCell(lForm.DGV_DwgItems, "DwgConvItem", 0)
      EditProperty(lForm.PG_ConversionDetails, "DestObjBlockName", "VM_NEU")
      ' Without a template the target layer stays empty and the block name is kept as entered.
      Assert.Equal("Model|VM|INSERT|VMP|||VM_NEU||-1|-1", RowTexts(lForm.DGV_AllConfig)(0))
      Assert.Equal("", CType(lForm.PG_ConversionDetails.SelectedObject, DwgConvItem).DestObjAttNames)
   End Sub

   <Fact>
   Public Sub J8_Highlight_ShowsTheSelectedObjectsUntilEnter()
      Dim lForm As F_Main = StartCommand(pDrawing)
      lForm.CMD_AnalyseDrawing_Current.PerformClick()
      Dim lOut As New StringWriter
      Dim lConsoleOut As TextWriter = Console.Out
      ' Console output is captured and a single newline answers the wait for Enter; Finally
      ' restores the output even if the click throws.
      Console.SetOut(lOut)
      Console.SetIn(New StringReader(vbLf))
      Try
         lForm.DGV_DwgItems.ClearSelection()
         lForm.DGV_DwgItems.Rows(0).Selected = True
         lForm.CMD_HighlightObjects.PerformClick()
      Finally
         Console.SetOut(lConsoleOut)
      End Try
      Dim lLines As String() = lOut.ToString.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
      ' Row 0 stands for the three VMP inserts, so three highlight lines are expected.
      Assert.Equal(3, lLines.Count(Function(pLine) pLine.StartsWith("Highlight INSERT")))
      Assert.Contains("<Enter> für Rückkehr zu HMapDwgConvert", lOut.ToString)
      Assert.Contains("Regen", lLines.Last(Function(pLine) Not pLine.StartsWith("Befehl")))

      Using lDialogs As New DialogWatcher
         lForm.DGV_DwgItems.ClearSelection()
         lForm.CMD_HighlightObjects.PerformClick()
         Assert.Equal({"Keine Objekte/Datenzeile selektiert"}, lDialogs.Texts)
      End Using
   End Sub

   <Fact>
   Public Sub J12_Clear_EmptiesBothGridsAndTheFlagIsSavedAtOnce()
      Dim lForm As F_Main = StartCommand(pDrawing)
      lForm.TXT_ConfigName.Text = WriteRules(pDir, StandardRules)
      lForm.CMD_AnalyseDrawing_Current.PerformClick()
      lForm.CMD_DeleteSettings.PerformClick()
      Assert.Equal({0, 0}, {lForm.DGV_DwgItems.Rows.Count, lForm.DGV_AllConfig.Rows.Count})

      ' After a fresh analysis, turning the flag off leaves the item grid empty, and Reload shows
      ' that the flag was saved without pressing any save button.
      lForm.CMD_AnalyseDrawing_Current.PerformClick()
      lForm.CHK_AnalyseModelspaceOnly.Checked = False
      Assert.Equal(0, lForm.DGV_DwgItems.Rows.Count)
      pSettings.Reload()
      Assert.False(pSettings.FORM_CheckModelspaceOnly)
   End Sub

   <Fact>
   Public Sub J13_Messages_TheFormShowsOnlyTheNewErrors()
      Dim lForm As F_Main = StartCommand(pDrawing)
      ' With the drawing closed, each analysis fails on the missing document.
      AcApp.DocumentManager.MdiActiveDocument.CloseAndDiscard()
      Using lDialogs As New DialogWatcher
         lForm.CMD_AnalyseDrawing_Current.PerformClick()
         lForm.CMD_AnalyseDrawing_Current.PerformClick()
         Assert.Equal(2, lDialogs.Texts.Count)
         ' Splitting on the text and subtracting one counts its occurrences, so the second message
         ' must hold only its own error and not the first one again.
         Assert.All(lDialogs.Texts, Sub(pText) Assert.Equal(1, Split(pText, "Kein gültiges Document angegeben").Length - 1))
         Assert.Contains("TORTERIO.HMap.HMapDwgConvert.getDrawingObjects", lDialogs.Texts(0))
      End Using
   End Sub

End Class
