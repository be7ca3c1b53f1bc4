' Converts objects of the current AutoCAD drawing into a copy of a template drawing, and can then
' split that result by map-sheet blocks. On load, the form restores the last template, rule and
' splitting files from My.Settings, and assigning those text boxes runs their TextChanged
' handlers. Those handlers read the template's block, layer and attribute names and deserialize
' the XML conversion rules into DGV_AllConfig. Each DGV_DwgItems row keeps its DwgObjItem list in
' the Tag of its first cell, and a link to a rule row in the Tag of its "DwgConvItem" cell;
' PG_ConversionDetails edits that linked rule. CMD_DwgConvert_Click copies the template to the
' temp folder and converts every linked object inside two transactions. It then saves the result
' and passes it to HMapDwgSplit.splitDrawing, collecting errors through MessageAdd and showing
' them once at the end.
Imports TORTERIO.HMap.HMapDwgConvert
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOAcadConn.AcadVersionSpecific
Imports System.ComponentModel
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.GraphicsInterface
Imports acApp = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports acGi = Autodesk.AutoCAD.GraphicsInterface
Imports Autodesk
Imports System.IO

Public Class F_Main

    ''' <summary>
    ''' Path of the template last read successfully. TXT_TemplateFile_TextChanged compares it with
    ''' the stored setting to decide whether the template must be read again.
    ''' </summary>
    Dim pTemplatePreviousFileName As String = ""
    ''' <summary>
    ''' Layer names of the current template. getTemplateData fills this collection, which is then
    ''' handed to DwgConvItem.LayerNameConverter.
    ''' </summary>
    Dim pTemplateLayerNames As Collection = Nothing
    ''' <summary>
    ''' Block names of the current template. getTemplateData fills this collection, which is then
    ''' handed to DwgConvItem.BlockNameConverter.
    ''' </summary>
    Dim pTemplateBlockNames As Collection = Nothing
    ''' <summary>
    ''' Comma-terminated lists of attribute tags, keyed by upper-case block name. For example, a
    ''' block with non-constant attributes NR and TEXT is stored as "NR,TEXT,". The list is looked
    ''' up when a rule's destination block changes.
    ''' </summary>
    Dim pTemplateAttNames As Collection = Nothing
    ''' <summary>
    ''' Compared with the stored splitting setting in TXT_SplittingDwgName_TextChanged.
    ''' </summary>
    Dim pSplittingPreviousFileName As String = ""

    ''' <summary>
    ''' Rule file last deserialized. readConfigData skips reading when the text box names this file
    ''' again, ignoring case.
    ''' </summary>
    Dim pConfigPreviousFileName As String = ""

    Dim pSelectedRowIndex As Integer = -1

    ''' <summary>
    ''' Both grids get their columns before anything else runs, because the assignments below raise
    ''' handlers that clear rows or add rule rows to DGV_AllConfig.
    ''' </summary>
    Private Sub F_Main_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' Datagrid initialisieren
        DwgObjItem.initDgv(DGV_DwgItems)
        DwgConvItem.initDgv(DGV_AllConfig)

        ' Also raises CHK_AnalyseModelspaceOnly_CheckedChanged when the saved value differs from
        ' the unchecked default. A checked default in the designer raised that handler in
        ' InitializeComponent, which saved True over the stored value before it was read here.
        CHK_AnalyseModelspaceOnly.Checked = My.Settings.FORM_CheckModelspaceOnly

        ' Each stored path is restored only if the file still exists. Assigning the text raises
        ' the matching TextChanged handler, which reads the template or the rules straight away.
        If My.Settings.FORM_TemplateFile_LastSelect.Length > 0 Then
            Dim pFileName As String = My.Settings.FORM_TemplateFile_LastSelect
            If My.Computer.FileSystem.FileExists(pFileName) Then
                TXT_TemplateDwgName.Text = My.Settings.FORM_TemplateFile_LastSelect
            End If
        End If

        ' The rule file is set after the modelspace checkbox. This way the clearing done by
        ' CHK_AnalyseModelspaceOnly_CheckedChanged cannot wipe the rule rows that
        ' TXT_ConfigName_TextChanged adds.
        If My.Settings.FORM_ConfigFile_LastSelect.Length > 0 Then
            Dim pFileName As String = My.Settings.FORM_ConfigFile_LastSelect
            If My.Computer.FileSystem.FileExists(pFileName) Then
                TXT_ConfigName.Text = My.Settings.FORM_ConfigFile_LastSelect
            End If
        End If

        ' Assigning this text raises TXT_SplittingDwgName_TextChanged, which only writes the name
        ' back into the setting.
        If My.Settings.FORM_SplittingFile_LastSelect.Length > 0 Then
            Dim pFileName As String = My.Settings.FORM_SplittingFile_LastSelect
            If My.Computer.FileSystem.FileExists(pFileName) Then
                TXT_SplittingDwgName.Text = My.Settings.FORM_SplittingFile_LastSelect
            End If
        End If
    End Sub

    ''' <summary>
    ''' Centres the form on the AutoCAD window. The window centre is its location plus half its
    ''' size, and the form's location is that centre minus half the form's size. Example: a window
    ''' at (100,50) sized 1600x900 with an 800x600 form gives centre (900,500) and form location
    ''' (500,200). The halves are computed with "/" and rounded when they become integer Size
    ''' values, so an odd width can shift the result by one pixel.
    ''' </summary>
    Public Function setLocation(ByRef AcadWindow As Autodesk.AutoCAD.Windows.Window) As Point
        Dim retVal As Point
        Dim pAcadWindowLocation As Point = getAppWindowLocation(AcadWindow)
        Dim pAcadWindowSize As Size = getAppWindowSize(AcadWindow)

        'Mittelpunkt des Fensters ermitteln   (Laenge gehalbiert aufzählen)
        pAcadWindowLocation = Point.Add(pAcadWindowLocation, New Size(pAcadWindowSize.Width / 2, pAcadWindowSize.Height / 2))
        pAcadWindowLocation = Point.Subtract(pAcadWindowLocation, New Size(Me.Width / 2, Me.Height / 2))
        Me.Location = pAcadWindowLocation

        Return retVal
    End Function

    Private Sub CMD_AnalyseDrawing_Click(sender As Object, e As EventArgs) Handles CMD_AnalyseDrawing_Current.Click
        'Zeichnungsinhalt analysieren, entsprechende Daten in DGV_DwgItems eintragen ud im Hintergrund hinterlegen:
        'Dabei zB alle Punkte, die auf einer bestimmten Layer Block enthalten, in den Hintergrund als Tag eintragen
        'Aufsummieren (Punkte, Beschriftungen), dann hier eintragen      - nicht in situ; select muss über einen Button erfolgen

        Dim pLastMessagedID As Long = MessagesLastID(MsgTypes.Err)
        ' Collects the drawing's objects, passing the modelspace checkbox state to
        ' getDrawingObjects.
        Dim pObjItems As List(Of DwgObjItem)
        pObjItems = getDrawingObjects(CHK_AnalyseModelspaceOnly.Checked)
        ' A last error ID above the one taken before the call means errors were added during the
        ' analysis. MessagesShow gets the old ID so it can list just those new errors.
        If MessagesLastID(MsgTypes.Err) > pLastMessagedID Then
            'There are new messages
            MessagesShow(pLastMessagedID, MsgTypes.Err, Nothing, False, False, False)
        End If
    End Sub

    ''' <summary>
    ''' Gathers the object lists of all selected rows and highlights them in one transaction on the
    ''' current document. It then hands focus to AutoCAD and waits on the command line before
    ''' returning to the form.
    ''' </summary>
    Private Sub CMD_HighlightObjects_Click(sender As Object, e As EventArgs) Handles CMD_HighlightObjects.Click
        'ausgewählte Objekte hervorheben
        If DGV_DwgItems.SelectedRows IsNot Nothing AndAlso DGV_DwgItems.SelectedRows.Count > 0 Then
            'Hintergrund zusammensuchen
            Dim pObjects As New List(Of DwgObjItem)
            For Each pRow As DataGridViewRow In DGV_DwgItems.SelectedRows
                'Hintergrund einsammeln
                If pRow.Cells(0).Tag IsNot Nothing AndAlso TypeOf pRow.Cells(0).Tag Is List(Of DwgObjItem) Then
                    pObjects.AddRange(TryCast(pRow.Cells(0).Tag, List(Of DwgObjItem)))
                End If
            Next

            If pObjects.Count > 0 Then
                'Hintergrundobjekte highlighten
                Dim pAcadDocument As Autodesk.AutoCAD.ApplicationServices.Document = AcadDocument_Current
                'zusammenzupackende Objekte holen
                Dim pAcadTrans As Transaction = Nothing
                Try
                    ' This transaction is only used to open the objects for highlighting. It is
                    ' never committed, so disposing it in Finally ends it without changing the
                    ' drawing.
                    pAcadTrans = pAcadDocument.TransactionManager.StartTransaction()
                    For Each pObjItem As DwgObjItem In pObjects
                        pObjItem.highlight(pAcadTrans)
                    Next

                    ' The form goes behind AutoCAD and focus moves there so the highlight is
                    ' visible. GetString blocks until the user ends the prompt; Regen then redraws
                    ' the view, and focus and the form return afterwards.
                    Me.SendToBack()
                    AcSetFocus()
                    pAcadDocument.Editor.GetString("<Enter> für Rückkehr zu HMapDwgConvert")
                    pAcadDocument.Editor.Regen()
                    AcSendCommandPrompt()
                    AcSetFocus()
                    Me.BringToFront()

                Catch ex As Exception
                    Me.BringToFront()
                    MsgBox("Fehler beim Hervorheben der Objekte" & vbCrLf & ex.Message, MsgBoxStyle.Critical)
                Finally
                    If pAcadTrans IsNot Nothing Then
                        pAcadTrans.Dispose()
                        pAcadTrans = Nothing
                    End If
                End Try
            Else
                MsgBox("Keine Objekte in Datenzeile verfügbar")
            End If
        Else
            MsgBox("Keine Objekte/Datenzeile selektiert")
        End If

    End Sub

    ''' <summary>
    ''' Runs the whole conversion in four stages, each gated on the previous one: copy the template
    ''' to a temp file, convert the linked objects into it, save it, then split it into sheet
    ''' drawings. Each stage sets pOKDebug, and only a True value lets the next stage run.
    ''' </summary>
    Private Sub CMD_DwgConvert_Click(sender As Object, e As EventArgs) Handles CMD_DwgConvert.Click
        'ausgewählte Elemente tatsasächlich konvertieren

        Me.BringToFront()

        ' Error ID taken before the run. The check at the end compares against it, so only errors
        ' from this run are shown.
        Dim pLastMessagedID As Long = MessagesLastID(MsgTypes.Err)

        Dim pAcadDocument As Autodesk.AutoCAD.ApplicationServices.Document = AcadDocument_Current
        'vom Ausführenden Document den Lock holen, damit auch alle Änderungen in dieser und jeder anderen Datenquelle möglich sind (Query und alle Änderungen am GIS)
        'und in anderen Zeichnungen nicht ausgeführt wird
        'Schreibsperre für die einzige offene Zeichnung setzen
        Dim pAcadDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Dim pTransCurr As Transaction = Nothing

        ' The result drawing has its own document, lock, database and transaction. Finally
        ' releases each of them, and closes the document unsaved when the run fails.
        Dim pResultDrawingAcDocument As Autodesk.AutoCAD.ApplicationServices.Document = Nothing
        Dim pResultDwgLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Dim pResultDatabase As Database = Nothing
        'pAcadDocLock gilt auch für pAcadDatabase, da identisch
        Dim pResultTransaction As Transaction = Nothing

        ' Nothing runs unless the template file exists. Otherwise only the error message at the
        ' end is added.
        If TXT_TemplateDwgName.Text IsNot Nothing AndAlso TXT_TemplateDwgName.Text.Length > 0 AndAlso My.Computer.FileSystem.FileExists(TXT_TemplateDwgName.Text) Then
            'globale Variablen abfragen
            Dim pInputVariables As New F_GlobalAttributes
            Dim pGlobalVars As New globalVariables
            pInputVariables.SelectedObject = pGlobalVars
            ' The dialog edits pGlobalVars through its SelectedObject, and that object is then
            ' passed to every convertItem call. Cancelling the dialog ends the run with an error
            ' message.
            If pInputVariables.ShowDialog = DialogResult.OK Then
                'Weiter machen
                Me.BringToFront()

                'temporäres Duplikat der Vorlagenzeichnung anlegen

                Dim pOKDebug As Boolean = True
                Dim pNewFileName As String = ""

                Dim pMap3DProject As Object = Nothing

                'temporäre Result-DWG anlegen
                Try
                    If pOKDebug Then
                        Try
                            'im temporären Verzeichnis anlegen
                            pNewFileName = My.Computer.FileSystem.CombinePath(My.Computer.FileSystem.SpecialDirectories.Temp, My.Computer.FileSystem.GetFileInfo(pAcadDocument.Database.Filename).Name)
                            'alle temporären Dateien löschen
                            If My.Computer.FileSystem.FileExists(pNewFileName) Then
                                My.Computer.FileSystem.DeleteFile(pNewFileName)
                            End If

                            'Kopie der Vorlagenzeichnung anlegen
                            My.Computer.FileSystem.CopyFile(TXT_TemplateDwgName.Text, pNewFileName)
                            ' Success is judged by the copied file being present, not only by
                            ' CopyFile returning without an exception.
                            pOKDebug = My.Computer.FileSystem.FileExists(pNewFileName)

                        Catch ex As Exception
                            ' Copying to the plain name failed, for example because that file is
                            ' still open. This loop looks for the first free or deletable name
                            ' with a two-digit suffix, 00 to 99. pNewOk becomes False once such a
                            ' name is found, and that ends the loop. The template is then copied
                            ' to that name.
                            Dim pOverwrite As Integer = 0
                            Do
                                ' Left(..., Length - 4) drops a four-character extension such as
                                ' ".dwg". So Area.dwg leads to the candidates Area00.dwg,
                                ' Area01.dwg and so on, up to Area99.dwg.
                                Dim pNewOverwrite As String = Microsoft.VisualBasic.Left(pNewFileName, pNewFileName.Length - 4) & Format(pOverwrite, "00") & ".dwg"
                                Dim pNewOk As Boolean = True
                                ' An existing candidate is used only if it can be deleted. A
                                ' candidate that stays in place, for example because it is open,
                                ' is skipped and the counter moves on.
                                If My.Computer.FileSystem.FileExists(pNewOverwrite) Then
                                    'temporäre Datei löschen
                                    Try
                                        'alle temporären Dateien löschen
                                        My.Computer.FileSystem.DeleteFile(pNewOverwrite)
                                        If Not My.Computer.FileSystem.FileExists(pNewOverwrite) Then
                                            pNewFileName = pNewOverwrite
                                            pNewOk = False
                                        End If
                                    Catch ex1 As Exception
                                        'do nothing
                                    End Try
                                Else
                                    pNewFileName = pNewOverwrite
                                    pNewOk = False
                                End If

                                If Not pNewOk Then
                                    Exit Do
                                End If
                                pOverwrite += 1
                            Loop While pOverwrite < 100
                            ' pNewFileName changes only when a free or deleted candidate was
                            ' found. If none was, it still names the plain file, and the copy is
                            ' retried only when that file does not exist; otherwise the original
                            ' exception is logged.
                            If Not My.Computer.FileSystem.FileExists(pNewFileName) Then
                                My.Computer.FileSystem.CopyFile(TXT_TemplateDwgName.Text, pNewFileName)
                                pOKDebug = My.Computer.FileSystem.FileExists(pNewFileName)
                            Else
                                MessageAdd("Fehler beim Kopieren der Vorlagenzeichnung aufgetreten (temporaere Zeichnung '" & pNewFileName & "' konnte nicht erzeugt werden", "TORTERIO.HMap.HMapDwgConvert.F_Main.CMD_DwgConvert", ex, MsgTypes.Err, False, Nothing)
                                pOKDebug = False
                            End If

                        End Try

                    End If

                    If pOKDebug Then
                        ' Reset before the conversion, so that any exception in this block leaves
                        ' the flag False. Finally then closes the result drawing unsaved.
                        pOKDebug = False

                        'TransactionsManager aufbauen
                        ' Deleting the source elements changes the current drawing, so it is locked first.
                        If CHK_DeleteSourceElements.Checked Then
                            pAcadDocLock = pAcadDocument.LockDocument()
                        End If
                        'neuen Hintergrund-Transaction aufbauen
                        pTransCurr = pAcadDocument.TransactionManager.StartTransaction()

                        pResultDrawingAcDocument = openAcadDocument(AcadDocCOLL, pNewFileName, False)
                        ' The result drawing is a separate document, so it is locked before its
                        ' database is written.
                        pResultDwgLock = pResultDrawingAcDocument.LockDocument
                        pResultDatabase = pResultDrawingAcDocument.Database

                        'neuen Hintergrund-Transaction aufbauen
                        pResultTransaction = pResultDatabase.TransactionManager.StartTransaction()

                        Me.BringToFront()
                        ' The project object obtained here is released in Finally, whether or not
                        ' the run succeeds.
                        pMap3DProject = HMapDwgConvert_Map3D.getActiveProject()

                        'alle Items mit Bedingungen Sammeln, abarbeiten und Konvertieren
                        Dim pConvSuccessCnt As Integer = 0
                        Dim pConvErrorCnt As Integer = 0
                        ' IDs of the source objects that converted successfully. Only these are
                        ' erased when deletion is checked.
                        Dim pResultDwgObjIDs As New Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection
                        ' A row is converted only when its first cell holds an object list and its
                        ' "DwgConvItem" cell links a rule row. The rule itself is that rule row's
                        ' Tag.
                        For Each pRow As DataGridViewRow In DGV_DwgItems.Rows
                            If pRow.Cells(0).Tag IsNot Nothing AndAlso TypeOf pRow.Cells(0).Tag Is List(Of DwgObjItem) Then

                                'Element ist zu konvertieren
                                If pRow.Cells("DwgConvItem").Tag IsNot Nothing Then
                                    ' Making the row current, refreshing and pumping messages
                                    ' shows progress in the grid during the blocking loop.
                                    ' BringToFront keeps the form above the newly opened result
                                    ' drawing.
                                    DGV_DwgItems.CurrentCell = DGV_DwgItems.Rows(pRow.Index).Cells(0)
                                    DGV_DwgItems.Refresh()
                                    Application.DoEvents()
                                    Me.BringToFront()
                                    Application.DoEvents()

                                    Dim pConvRow As DataGridViewRow = pRow.Cells("DwgConvItem").Tag
                                    ' If the linked row's Tag is not a DwgConvItem, pConvItem is
                                    ' Nothing and the call below throws. The Catch then logs the
                                    ' error and the result drawing is closed unsaved.
                                    Dim pConvItem As DwgConvItem = TryCast(pConvRow.Tag, DwgConvItem)
                                    'auf all dieses Objekt betreffenden Objekte ausführen
                                    For Each pObjItem As DwgObjItem In TryCast(pRow.Cells(0).Tag, List(Of DwgObjItem))
                                        ' Each object counts once. A True result adds the object's
                                        ' ID for later deletion; a False result counts as an
                                        ' error, and the loop goes on with the next object.
                                        If pConvItem.convertItem(pMap3DProject, pObjItem, pTransCurr, pResultDatabase, pResultTransaction, pGlobalVars) Then
                                            pConvSuccessCnt += 1
                                            pResultDwgObjIDs.Add(pObjItem.pObjID)
                                        Else
                                            pConvErrorCnt += 1
                                        End If
                                    Next
                                End If
                            End If
                        Next

                        ' The converted source objects are erased in pTransCurr, so they go with its commit.
                        If CHK_DeleteSourceElements.Checked Then
                            For Each pObjID As Autodesk.AutoCAD.DatabaseServices.ObjectId In pResultDwgObjIDs
                                ' Each converted source object is opened for write in the source
                                ' transaction and erased there.
                                getObjectByObjectID(pTransCurr, pObjID, OpenMode.ForWrite).Erase()
                            Next
                        End If

                        ' The source transaction commits before the result transaction. If the
                        ' result commit then throws, the source changes, including erasures, are
                        ' already committed.
                        If pTransCurr IsNot Nothing Then
                            pTransCurr.Commit()
                        End If

                        If pResultTransaction IsNot Nothing Then
                            pResultTransaction.Commit()
                        End If

                        ' Example: 12 objects of which 10 convert gives "12 Objekte zu
                        ' konvertieren", followed by "10 konvertiert, 2 fehlerhaft".
                        MsgBox((pConvSuccessCnt + pConvErrorCnt).ToString & " Objekte zu konvertieren" & vbCrLf & pConvSuccessCnt.ToString & " konvertiert, " & pConvErrorCnt.ToString & " fehlerhaft")

                        pOKDebug = True
                    End If

                Catch ex As Exception
                    ' Any failure is logged here. pOKDebug stays False, so the result drawing is
                    ' closed unsaved and neither the save stage nor the split stage runs.
                    MessageAdd("Unbekannter Fehler beim Konvertieren aufgetreten", "TORTERIO.HMap.HMapDwgConvert.F_Main.CMD_DwgConvert", ex, MsgTypes.Err, False, Nothing)

                Finally
                    ' Release order: the project first, then both transactions (disposing an
                    ' uncommitted transaction rolls it back), then the locks that those
                    ' transactions wrote under.
                    If pMap3DProject IsNot Nothing Then
                        HMapDwgConvert_Map3D.releaseActiveProject(pMap3DProject)
                    End If
                    If pTransCurr IsNot Nothing Then
                        pTransCurr.Dispose()
                        pTransCurr = Nothing
                    End If
                    If pResultTransaction IsNot Nothing Then
                        pResultTransaction.Dispose()
                        pResultTransaction = Nothing
                    End If


                    'Lock freigeben und pDwgLock danach auf Nothing setzen
                    If pAcadDocLock IsNot Nothing Then
                        pAcadDocLock.Dispose()
                        pAcadDocLock = Nothing
                    End If


                    'pResultDatabase wird in    pResultAcDocument geschlossen
                    If pResultDwgLock IsNot Nothing Then
                        pResultDwgLock.Dispose()
                        pResultDwgLock = Nothing
                    End If
                    ' A run that failed after the result drawing was opened closes it unsaved,
                    ' and the drawing that was current before is current again.
                    If Not pOKDebug AndAlso pResultDrawingAcDocument IsNot Nothing Then
                        closeAcadDocument(acApp.DocumentManager, pResultDrawingAcDocument, True, True)
                    End If
                End Try

                If pOKDebug Then
                    ' pResultAcDocument.CloseAndSave(pNewFileName) ist einfacher, allerdings konnte nicht festgestellt werden, ob das Open des einen Files (ursprüngliche Dwg- oder Tempel-Dwg) vorher erfolgreich war
                    Try
                        'Datenbank unter temporärem Namen speichern, schliessen und zurückkopieren
                        ' GetTempFileName creates an empty file; it is deleted with the copy below.
                        Dim pEmptyTempName As String = System.IO.Path.GetTempFileName
                        ' Appends ".DWG" to the empty temp file's name. For example, tmp1A2B.tmp
                        ' becomes tmp1A2B.tmp.DWG.
                        Dim pSaveTempName As String = pEmptyTempName & ".DWG"

                        ' The opened temp copy's path is noted before SaveAs so the saved result
                        ' can be copied back over it once the document is closed.
                        Dim pTempFileName As String = pResultDatabase.Filename
                        'Datenbank als temporärer File aufbewahren
                        pResultDatabase.SaveAs(pSaveTempName, DwgVersion.Current)

                        ' Closing the document releases the temp copy, so CopyFile with overwrite
                        ' True can replace it.
                        closeAcadDocument(acApp.DocumentManager, pResultDrawingAcDocument, True, True)

                        'die temporären Daten überschreiben
                        My.Computer.FileSystem.CopyFile(pSaveTempName, pTempFileName, True)
                        My.Computer.FileSystem.DeleteFile(pSaveTempName)
                        My.Computer.FileSystem.DeleteFile(pEmptyTempName)

                    Catch ex As Exception
                        MessageAdd("Fehler beim Konvertieren aufgetreten (temporaere Zeichnung '" & pNewFileName & "' konnte nicht gespeichert werden", "TORTERIO.HMap.HMapDwgConvert.F_Main.CMD_DwgConvert", ex, MsgTypes.Err, False, Nothing)
                        ' A failed save blocks the split stage.
                        pOKDebug = False
                    End Try

                End If

                'nun die Mappenblätter hinausschneiden und in File speichern

                If pOKDebug Then
                    If TXT_SplittingDwgName.Text IsNot Nothing AndAlso TXT_SplittingDwgName.Text.Length > 0 Then
                        'Objekte nun in die Template-Zeichnung nach Zellen/Flächen aufzuteilen und nach verschiedenen Criterien zu splitten
                        Dim pNewDrawingPath As String = ""
                        Dim pCreatedFileCnt As Integer = 0
                        If My.Computer.FileSystem.FileExists(TXT_SplittingDwgName.Text) Then
                            ' The sheet drawings are written to the current drawing's folder, not
                            ' to the temp folder.
                            pNewDrawingPath = My.Computer.FileSystem.GetFileInfo(pAcadDocument.Database.Filename).Directory.FullName
                            Dim pSplitBlockName As String = "HMapMappenblatt_*"
                            Dim pSplitAttrName As String = "HMAP_MBNR"
                            Dim pSplitFuzzyFactor As Double = 0.00005  'Faktor für die Bestimmung der äquidistanten Linie(n) zur Kante der Zellen
                            Dim pCopyOtherContent As Boolean = False
                            ' Splits the saved temp copy using the template, the splitting
                            ' drawing, the block-name pattern, the attribute name, the
                            ' other-content flag and the fuzzy factor. The returned count is the
                            ' number of drawings created.
                            Dim pNewDrawingsCnt As Integer = HMapDwgSplit.splitDrawing(pNewFileName, pNewDrawingPath, TXT_TemplateDwgName.Text, TXT_SplittingDwgName.Text,
                                                      pSplitBlockName, pSplitAttrName,
                                                      pCopyOtherContent, pSplitFuzzyFactor)
                            ' A count of zero or less is treated as a failure. The summary box
                            ' below still appears, showing zero files.
                            If pNewDrawingsCnt > 0 Then
                                pCreatedFileCnt += pNewDrawingsCnt
                            Else
                                MessageAdd("Fehler bei Erzeugung der Mappenblatt-geschnittenen Ergebniszeichnung(en), Abbruch", "TORTERIO.HMap.HMapDwgConvert.F_Main.CMD_DwgConvert", Nothing, MsgTypes.Err, False, Nothing)
                            End If
                        Else
                            MessageAdd("Mappenblattdatei für Splitten nach Mappenblatt existiert nicht, Abbruch", "TORTERIO.HMap.HMapDwgConvert.F_Main.CMD_DwgConvert", Nothing, MsgTypes.Err, False, Nothing)
                        End If
                        ' This box is also shown when the splitting file does not exist; it then
                        ' reports zero files and an empty folder path.
                        MsgBox(pCreatedFileCnt.ToString & " Blattschnittdatei(en) erzeugt, Verzeichnis: " & vbCrLf & pNewDrawingPath)
                    End If
                End If
            Else
                MessageAdd("Keine globale Variable eingegeben (bzw. Dialog nicht mit OK beendet), Abbruch", "TORTERIO.HMap.HMapDwgConvert.F_Main.CMD_DwgConvert", Nothing, MsgTypes.Err, False, Nothing)
            End If

            ' Reached after both the OK path and the cancel path, so the dialog is always disposed
            ' once it has been created.
            If pInputVariables IsNot Nothing Then
                pInputVariables.Dispose()
                pInputVariables = Nothing
            End If
        Else
            MessageAdd("Keine oder ungültige Angabe für Template-DWG", "TORTERIO.HMap.HMapDwgConvert.F_Main.CMD_DwgConvert", Nothing, MsgTypes.Err, False, Nothing)
        End If

        ' Errors from every stage of this run are shown together here, once.
        If MessagesLastID(MsgTypes.Err) > pLastMessagedID Then
            'There are new messages
            MessagesShow(pLastMessagedID, MsgTypes.Err, Nothing, False, False, False)
        End If
        Me.BringToFront()

    End Sub

    ''' <summary>
    ''' Opens the file dialog on the current template and its folder. A chosen file goes into the
    ''' text box, whose TextChanged handler reads the template.
    ''' </summary>
    Private Sub CMD_TemplateFileSelect(sender As Object, e As EventArgs) Handles CMD_TemplateFile_Select.Click
        If TXT_TemplateDwgName.Text IsNot Nothing AndAlso TXT_TemplateDwgName.Text.Length > 0 Then
            FDLG_TemplateFile_Select.FileName = TXT_TemplateDwgName.Text
            FDLG_TemplateFile_Select.InitialDirectory = My.Computer.FileSystem.GetFileInfo(TXT_TemplateDwgName.Text).DirectoryName
        End If
        If FDLG_TemplateFile_Select.ShowDialog = DialogResult.OK Then
            If FDLG_TemplateFile_Select.FileName <> "" Then
                TXT_TemplateDwgName.Text = FDLG_TemplateFile_Select.FileName
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the file dialog on the current splitting file and its folder. The chosen name is
    ''' handled by TXT_SplittingDwgName_TextChanged.
    ''' </summary>
    Private Sub CMD_SplittingFileSelect(sender As Object, e As EventArgs) Handles CMD_SplittingFile_Select.Click
        If TXT_SplittingDwgName.Text IsNot Nothing AndAlso TXT_SplittingDwgName.Text.Length > 0 Then
            FDLG_SplittingFile_Select.FileName = TXT_SplittingDwgName.Text
            FDLG_SplittingFile_Select.InitialDirectory = My.Computer.FileSystem.GetFileInfo(TXT_SplittingDwgName.Text).DirectoryName
        End If
        If FDLG_SplittingFile_Select.ShowDialog = DialogResult.OK Then
            If FDLG_SplittingFile_Select.FileName <> "" Then
                TXT_SplittingDwgName.Text = FDLG_SplittingFile_Select.FileName
            End If
        End If
    End Sub

    ''' <summary>
    ''' Choosing a file sets TXT_ConfigName, which reads the rules through
    ''' TXT_ConfigName_TextChanged.
    ''' </summary>
    Private Sub CMD_ConfigFile_Select_Click(sender As Object, e As EventArgs) Handles CMD_ConfigFile_Select.Click
        If TXT_ConfigName.Text IsNot Nothing AndAlso TXT_ConfigName.Text.Length > 0 Then
            FDLG_ConfigFile_Select.FileName = TXT_ConfigName.Text
        End If
        If FDLG_ConfigFile_Select.ShowDialog = DialogResult.OK Then
            If FDLG_ConfigFile_Select.FileName <> "" Then
                TXT_ConfigName.Text = FDLG_ConfigFile_Select.FileName
            End If
        End If
    End Sub

    ''' <summary>
    ''' Also runs on every keystroke. Rules are read only when the text names an existing file, and
    ''' readConfigData skips the file it read last.
    ''' </summary>
    Private Sub TXT_ConfigName_TextChanged(sender As Object, e As EventArgs) Handles TXT_ConfigName.TextChanged
        If My.Computer.FileSystem.FileExists(TXT_ConfigName.Text) Then
            readConfigData(TXT_ConfigName.Text)
        End If
    End Sub

    ''' <summary>
    ''' Clears only the grids. pConfigPreviousFileName keeps its value, so the same rule file is not
    ''' read again until a different file has been chosen in between.
    ''' </summary>
    Private Sub CMD_DeleteSettings_Click(sender As Object, e As EventArgs) Handles CMD_DeleteSettings.Click
        'die Einstellungen (Anzeige) löschen
        DGV_DwgItems.Rows.Clear()
        DGV_AllConfig.Rows.Clear()
    End Sub

    ''' <summary>
    ''' Changing the analysis scope makes any earlier analysis invalid. Both grids are therefore
    ''' cleared, and the new choice is saved at once.
    ''' </summary>
    Private Sub CHK_AnalyseModelspaceOnly_CheckedChanged(sender As Object, e As EventArgs) Handles CHK_AnalyseModelspaceOnly.CheckedChanged
        'bei jedem Wechsel des Modelspace-Analysewertes die Anzeige löschen

        'die Einstellungen (Anzeige) löschen
        DGV_DwgItems.Rows.Clear()
        DGV_AllConfig.Rows.Clear()
        My.Settings.FORM_CheckModelspaceOnly = CHK_AnalyseModelspaceOnly.Checked
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Writes the rule rows to the file named in the box. saveConfigData reports any problem
    ''' itself.
    ''' </summary>
    Private Sub CMD_SaveSettings_Click(sender As Object, e As EventArgs) Handles CMD_SaveSettings.Click
        'Übersetzungsregeln speichern
        saveConfigData(TXT_ConfigName.Text)
    End Sub

    ''' <summary>
    ''' Only existing files ending in .DWT or .DWG, in any case, are read. The template is read
    ''' again when the text differs from the stored last choice, or when the last successful read
    ''' differs from it. If all three names already match, nothing is reread.
    ''' </summary>
    Private Sub TXT_TemplateFile_TextChanged(sender As Object, e As EventArgs) Handles TXT_TemplateDwgName.TextChanged
        'initialize Template
        If TXT_TemplateDwgName.Text.Length > 0 AndAlso
                (TXT_TemplateDwgName.Text.ToUpper.EndsWith(".DWT") OrElse TXT_TemplateDwgName.Text.ToUpper.EndsWith(".DWG")) AndAlso
                My.Computer.FileSystem.FileExists(TXT_TemplateDwgName.Text) Then
            'DWG-Datei Template gewählt
            If pTemplatePreviousFileName <> My.Settings.FORM_TemplateFile_LastSelect OrElse TXT_TemplateDwgName.Text <> My.Settings.FORM_TemplateFile_LastSelect Then
                'neue Vorlagedatei ausgewählt
                DGV_DwgItems.Rows.Clear()
                ' On success the name is stored and saved, and the collections are handed to the
                ' converters. On failure the setting keeps its old value, while DGV_DwgItems has
                ' already been cleared.
                If getTemplateData(TXT_TemplateDwgName.Text, pTemplateBlockNames, pTemplateLayerNames) Then
                    My.Settings.FORM_TemplateFile_LastSelect = TXT_TemplateDwgName.Text
                    My.Settings.Save()
                    'Blöcke lesen und als Namen (Vorlage hinterlegen)
                    DwgConvItem.BlockNameConverter.pBlockNames = pTemplateBlockNames
                    'Layer lesen und als Namen (Vorlage) hinterlegen
                    DwgConvItem.LayerNameConverter.pLayerNames = pTemplateLayerNames
                    pTemplatePreviousFileName = My.Settings.FORM_TemplateFile_LastSelect
                Else
                    MsgBox("Fehler beim Einlesen der Vorlagendatei", MsgBoxStyle.Critical)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' A valid name is written to the setting without calling Save here. It reaches disk with the
    ''' next My.Settings.Save in this form.
    ''' </summary>
    Private Sub TXT_SplittingDwgName_TextChanged(sender As Object, e As EventArgs) Handles TXT_SplittingDwgName.TextChanged
        If TXT_SplittingDwgName.Text.Length > 0 AndAlso
                (TXT_SplittingDwgName.Text.ToUpper.EndsWith(".DWT") OrElse TXT_SplittingDwgName.Text.ToUpper.EndsWith(".DWG")) AndAlso
                My.Computer.FileSystem.FileExists(TXT_SplittingDwgName.Text) Then
            'DWG-Datei für Teilung gewählt
            If pSplittingPreviousFileName <> My.Settings.FORM_SplittingFile_LastSelect OrElse TXT_SplittingDwgName.Text <> My.Settings.FORM_SplittingFile_LastSelect Then
                'neue Teilungsdatei ausgewählt
                My.Settings.FORM_SplittingFile_LastSelect = TXT_SplittingDwgName.Text
            End If
        Else
            ' A non-empty name that is not an existing DWG or DWT clears the stored choice. An
            ' empty box leaves the stored choice unchanged.
            If TXT_SplittingDwgName.Text Is Nothing OrElse TXT_SplittingDwgName.Text.Length > 0 Then
                My.Settings.FORM_SplittingFile_LastSelect = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the template into a side database without opening it as a document, and collects its
    ''' block, layer and attribute names. BlockNames and LayerNames are ByRef and are created when
    ''' Nothing, so the caller's fields receive the new collections. The result is True only if at
    ''' least one layer was read; an error returns False and may leave the collections partly
    ''' filled.
    ''' </summary>
    Private Function getTemplateData(ByVal TemplateFileName As String,
                        ByRef BlockNames As Collection,
                        ByRef LayerNames As Collection) As Boolean
        getTemplateData = False

        If My.Computer.FileSystem.FileExists(TemplateFileName) Then
            If BlockNames Is Nothing Then
                BlockNames = New Collection
            Else
                BlockNames.Clear()
            End If
            If LayerNames Is Nothing Then
                LayerNames = New Collection
            Else
                LayerNames.Clear()
            End If
            If pTemplateAttNames Is Nothing Then
                pTemplateAttNames = New Collection
            Else
                pTemplateAttNames.Clear()
            End If

            ' Database(False, True) builds an empty database with no default objects and no
            ' document, ready for ReadDwgFile.
            Dim pTemplateTmpDatabase As New Autodesk.AutoCAD.DatabaseServices.Database(False, True)
            Dim pTemplateTmpTransact As Transaction = Nothing

            Try
                ' OpenTryForReadShare lets a template that is open elsewhere still be read.
                pTemplateTmpDatabase.ReadDwgFile(TemplateFileName, FileOpenMode.OpenTryForReadShare, False, "")
                pTemplateTmpTransact = pTemplateTmpDatabase.TransactionManager.StartTransaction
                'Blocknamen auslesen
                Dim pBlockTable As Autodesk.AutoCAD.DatabaseServices.BlockTable = pTemplateTmpTransact.GetObject(pTemplateTmpDatabase.BlockTableId, OpenMode.ForRead)
                'Listen und Zusammenfassungen Sammeln und behandeln
                For Each pBlockOid As Autodesk.AutoCAD.DatabaseServices.ObjectId In pBlockTable
                    Dim pBlockDef As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = pTemplateTmpTransact.GetObject(pBlockOid, OpenMode.ForRead)
                    'Layer triffts auch gleich, anonymer Namen, externe Namen, Layout-Blockdefinitionen auslassen
                    If Not pBlockDef.IsAnonymous AndAlso Not pBlockDef.IsAProxy AndAlso Not pBlockDef.IsFromExternalReference AndAlso Not pBlockDef.IsFromOverlayReference AndAlso Not pBlockDef.IsLayout Then
                        BlockNames.Add(pBlockDef.Name)
                        'zugehörige Attributnamen finden
                        Dim pAttNamesString As String = ""
                        For Each pEntityID As Autodesk.AutoCAD.DatabaseServices.ObjectId In pBlockDef
                            ' Checking the DXF class name first means only attribute definitions
                            ' are opened. Constant attributes are left out because they get no
                            ' value per insert.
                            If pEntityID.ObjectClass.DxfName = "ATTDEF" Then
                                Dim pAttDef As AttributeDefinition = pTemplateTmpTransact.GetObject(pEntityID, OpenMode.ForRead)
                                If Not (pAttDef.Constant) Then
                                    pAttNamesString = pAttNamesString & pAttDef.Tag & ","
                                End If
                            End If
                        Next
                        ' Keyed by the upper-case block name, which
                        ' PG_ConversionDetails_PropertyValueChanged uses for its lookup. Block
                        ' names are unique within a block table, so no key is added twice.
                        pTemplateAttNames.Add(pAttNamesString, pBlockDef.Name.ToUpper)
                    End If
                Next

                'Layernamen auslesen
                Dim pLayerTable As Autodesk.AutoCAD.DatabaseServices.LayerTable = pTemplateTmpTransact.GetObject(pTemplateTmpDatabase.LayerTableId, OpenMode.ForRead)
                For Each pLayerOid As Autodesk.AutoCAD.DatabaseServices.ObjectId In pLayerTable
                    Dim pLayer As Autodesk.AutoCAD.DatabaseServices.LayerTableRecord = pTemplateTmpTransact.GetObject(pLayerOid, OpenMode.ForRead)
                    If Not pLayer.IsAProxy Then
                        LayerNames.Add(pLayer.Name)
                    End If
                Next
                ' True only when the layer table yields at least one non-proxy layer.
                getTemplateData = LayerNames IsNot Nothing AndAlso LayerNames.Count > 0
            Catch ex As Exception
                'einfach weitermachen
            Finally
                If pTemplateTmpTransact IsNot Nothing Then
                    pTemplateTmpTransact.Dispose()
                    pTemplateTmpTransact = Nothing
                End If
                If pTemplateTmpDatabase IsNot Nothing AndAlso Not pTemplateTmpDatabase.IsDisposed Then
                    Try
                        ' CloseInput(True) finishes reading and releases the template file. Its
                        ' errors are ignored so that Dispose always runs.
                        pTemplateTmpDatabase.CloseInput(True)
                    Catch ex As Exception
                        'do nothing
                    Finally
                        pTemplateTmpDatabase.Dispose()
                        pTemplateTmpDatabase = Nothing
                    End Try
                End If
            End Try

        End If

    End Function

    ''' <summary>
    ''' Writes only the rules whose hasAllInfos is True, as an XML List(Of DwgConvItem). The file is
    ''' deleted first and then created new. Example: three rule rows with one incomplete gives a
    ''' file holding two rules. It returns True only after a successful write; no complete rule
    ''' means no file is touched.
    ''' </summary>
    Private Function saveConfigData(ByVal FileName As String) As Boolean
        saveConfigData = False
        If FileName IsNot Nothing AndAlso FileName.Trim.Length > 0 Then
            'Config-Daten sammeln und in Datei speichern

            'Konvertierungsregeln sammeln
            Dim pConfigItems As New List(Of DwgConvItem)
            For Each pRow As DataGridViewRow In DGV_AllConfig.Rows
                Dim pConvItem As DwgConvItem = TryCast(pRow.Tag, DwgConvItem)
                If pConvItem IsNot Nothing AndAlso pConvItem.hasAllInfos Then
                    pConfigItems.Add(pConvItem)
                End If
            Next

            If pConfigItems.Count > 0 Then
                'Datei löschen und neue mit Werten erstellen
                Try
                    If My.Computer.FileSystem.FileExists(FileName) Then
                        My.Computer.FileSystem.DeleteFile(FileName)
                    End If
                    Dim mySerializer As New System.Xml.Serialization.XmlSerializer(GetType(List(Of DwgConvItem)))
                    Dim myFileStream As New FileStream(FileName, FileMode.CreateNew, IO.FileAccess.Write, IO.FileShare.None)
                    mySerializer.Serialize(myFileStream, pConfigItems)
                    myFileStream.Close()
                    saveConfigData = True
                Catch ex As Exception
                    MsgBox("Fehler beim Speichern der Config-Einstellungen aufgetreten" & vbCrLf & ex.Message)
                End Try
            Else
                MsgBox("Keine Einstellungen vorhanden, die gespeichert werden könnten")
            End If
        Else
            MsgBox("Kein (gültiger) Dateiname angegeben ('" & FileName & "')")
        End If

    End Function

    ''' <summary>
    ''' Deserializes the rules and lets each one add itself to the grid through addToDgv. Both grids
    ''' are cleared first, so a file that fails to read leaves them empty. A successful read stores
    ''' the name in the settings and in pConfigPreviousFileName and returns the list; a skipped or
    ''' failed read returns Nothing.
    ''' </summary>
    Private Function readConfigData(ByVal FileName As String) As List(Of DwgConvItem)
        readConfigData = Nothing
        If FileName IsNot Nothing AndAlso FileName.Trim.Length > 0 Then
            'Config-Daten aus Datei lesen
            If My.Computer.FileSystem.FileExists(FileName) Then
                'nur laden, wenn die FileDatei anders ist
                If pConfigPreviousFileName.ToUpper <> TXT_ConfigName.Text.ToUpper Then
                    'nur für neue Konfigurationsdatei lesen etc
                    Dim myFileStream As FileStream = Nothing
                    Try
                        DGV_DwgItems.Rows.Clear()
                        DGV_AllConfig.Rows.Clear()

                        Dim mySerializer As New System.Xml.Serialization.XmlSerializer(GetType(List(Of DwgConvItem)))
                        myFileStream = New FileStream(FileName, FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                        myFileStream.Position = 0
                        Dim pConvItems As List(Of DwgConvItem) = DirectCast(mySerializer.Deserialize(myFileStream), List(Of DwgConvItem))
                        For Each pConvItem As DwgConvItem In pConvItems
                            pConvItem.addToDgv()
                        Next
                        readConfigData = pConvItems
                        My.Settings.FORM_ConfigFile_LastSelect = FileName
                        My.Settings.Save()
                        pConfigPreviousFileName = FileName
                    Catch ex As Exception
                        MsgBox("Fehler beim Einlesen der Config-Datei ('" & FileName & "')" & vbCrLf & ex.Message, MsgBoxStyle.Critical)
                    Finally
                        If myFileStream IsNot Nothing Then
                            myFileStream.Close()
                        End If
                    End Try
                End If
            Else
                MsgBox("Kein (gültiger) Dateiname angegeben ('" & FileName & "' existiert nicht)")
            End If
        Else
            MsgBox("Kein Dateiname angegeben")
        End If
    End Function

    ''' <summary>
    ''' A click in a button cell shows the row's rule in the property grid, creating the rule first
    ''' if the row has none. Clicks in other cells empty the property grid.
    ''' </summary>
    Private Sub DGV_DwgItems_CellContentClick(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DGV_DwgItems.CellContentClick

        'Systemexceptionen abhandeln
        If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
            Dim pCurrDgview As DataGridView = DirectCast(sender, DataGridView)
            Dim pCurrCell As DataGridViewCell = pCurrDgview.Rows(e.RowIndex).Cells(e.ColumnIndex)
            'Reaktion je nach Column 
            If pCurrCell.GetType.Equals(GetType(DataGridViewButtonCell)) Then
                'Editieren gedrückt, Detaileinstellungen anzeigen
                Dim pDwgConvItemRow As DataGridViewRow = TryCast(DGV_DwgItems.Rows(e.RowIndex).Cells("DwgConvItem").Tag, DataGridViewRow)

                ' A missing link, or a link without a rule, gets a new DwgConvItem built on this
                ' row. The link is then read back from the row's "DwgConvItem" cell.
                If pDwgConvItemRow Is Nothing OrElse pDwgConvItemRow.Tag Is Nothing Then
                    'ohne Einstellungen neu anlegen
                    Dim pDwgConvItem As New DwgConvItem(DGV_DwgItems.Rows(e.RowIndex))
                    pDwgConvItemRow = TryCast(DGV_DwgItems.Rows(e.RowIndex).Cells("DwgConvItem").Tag, DataGridViewRow)
                End If
                ' Makes the rule row current in its own grid, so it is marked while its rule is
                ' shown for editing.
                pDwgConvItemRow.DataGridView.CurrentCell = pDwgConvItemRow.Cells(0)
                PG_ConversionDetails.SelectedObject = pDwgConvItemRow.Tag
            Else
                PG_ConversionDetails.SelectedObject = Nothing
            End If

        End If

    End Sub

    ''' <summary>
    ''' Mirrors edited rule properties into the matching cells of the rule row. For a new block
    ''' name, the attribute names come from the template. They are empty when no template is
    ''' loaded or the block is not in it.
    ''' </summary>
    Private Sub PG_ConversionDetails_PropertyValueChanged(ByVal s As Object,
                  ByVal e As System.Windows.Forms.PropertyValueChangedEventArgs) Handles PG_ConversionDetails.PropertyValueChanged

        ' The edited rule is found through the current analysis row, not through the property
        ' grid's object.
        If DGV_DwgItems.CurrentRow IsNot Nothing Then
            Dim pDwgConvItemRow As DataGridViewRow = TryCast(DGV_DwgItems.CurrentRow.Cells("DwgConvItem").Tag, DataGridViewRow)
            If pDwgConvItemRow IsNot Nothing Then
                ' Only these five properties are mirrored into the rule row's cells; any other
                ' property changes only the object. For DestObjBlockName, the attribute list is
                ' replaced only when the name really changes, and the lookup uses the upper-case
                ' key written by getTemplateData.
                Select Case e.ChangedItem.PropertyDescriptor.Name
                    Case "DestObjDxfName"
                        pDwgConvItemRow.Cells("DestObjDxfName").Value = e.ChangedItem.Value
                    Case "DestObjLayerName"
                        pDwgConvItemRow.Cells("DestObjLayerName").Value = e.ChangedItem.Value
                    Case "DestObjBlockName"
                        'DestObjAttNames weiterleiten
                        If pDwgConvItemRow.Cells("DestObjBlockName").Value.ToString <> e.ChangedItem.Value.ToString Then
                            'neuer Block gefragt
                            pDwgConvItemRow.Cells("DestObjBlockName").Value = e.ChangedItem.Value
                            If pTemplateAttNames IsNot Nothing AndAlso pTemplateAttNames.Contains(e.ChangedItem.Value.ToString.ToUpper) Then
                                DirectCast(PG_ConversionDetails.SelectedObject, DwgConvItem).DestObjAttNames = pTemplateAttNames(e.ChangedItem.Value.ToString.ToUpper)
                            Else
                                DirectCast(PG_ConversionDetails.SelectedObject, DwgConvItem).DestObjAttNames = ""
                            End If
                        End If
                    Case "DestBlockScaleAbsolut"
                        pDwgConvItemRow.Cells("DestBlockScaleAbsolut").Value = e.ChangedItem.Value
                    Case "DestBlockScaleRelative"
                        pDwgConvItemRow.Cells("DestBlockScaleRelative").Value = e.ChangedItem.Value
                End Select
            End If
        End If

    End Sub
End Class
