' Splits a source drawing into one DWG per sheet. Frame blocks in a separate split drawing each
' give a rectangle and a sheet number. Each model-space entity of the source is assigned to every
' rectangle its reference point or extents touch, and each sheet with entities is written to its
' own file built from a template, with protruding curves cut at the sheet border. splitDrawing
' drives the run through the nested MappenBlatt class, whose shared collection pMblColl carries
' the sheets between steps. The steps must run in order: collect the sheets, assign the geometry,
' create the drawings while the source database is still open, and finally reset pMblColl.
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices

Public Class HMapDwgSplit

    '#############################################################################
    ' splitDrawing:     Splitten einer Zeichnung, Import auf variable Originalblattgröße
    '
    ' Parameters:       ByRef SourceFileName As String, -->
    '                       Quelle, --> Pfad UND Namen des zu splittenden dwg (temporäre Datei!)
    '                  ByVal DestDir As String -->
    '                       Zielverzeichnis für die aufgesplitteten Zeichnungsdateien
    '                  ByVal TemplateDwgName As String -->
    '                       Template-Zeichnung für die aufgesplitteten Zeichnungsdateien
    '                  ByVal SplitDwgName As String, -->
    '                       Dateiname Splitbasis --> Pfad UND Namen (Original!)
    '                  ByVal SplitBlockName As String, -->
    '                       Blockname für Mappenblatt-Blöcke in Splitbasis
    '                  ByVal SplitBlock_MappenBlattAttName As String, -->
    '                       Attributsbez. Mappenblattnummer bei Splitblock
    '                  ByVal AutoOverwrite As Boolean, -->
    '                       Bestehende Dateien automatisch überschreiben?
    '                  ByVal SplitTolerance as double --> (neu für V2012)
    '                       Toleranz des Splittens (manchmal wird eine Geometrie noch entdeckt, obwohl diese nicht betroffen ist.
    '                       mit er Toleranz werden diese Betroffenen auf geometrische Extends (MBL) geprüft und weg geworfen
    '
    ' Returns: Anzahl erzeugte Zeichnungen, Fehler --> -1
    '
    '#############################################################################
    Public Shared Function splitDrawing(ByRef SourceFileName As String, _
                                        ByVal DestDir As String, _
                                        ByVal TemplateDwgName As String, _
                                        ByVal SplitDwgName As String, _
                                        ByVal SplitBlockName As String, _
                                        ByVal SplitBlock_MappenBlattAttName As String, _
                                        ByVal AutoOverwrite As Boolean, _
                                        ByVal SplitTolerance As Double) As Integer
        '
        '---------------------------------------------------------------------------'
        Dim MappenblattCnt As Integer = -1

        '========================================
        'Prüfungen Eingabeparameter
        If SourceFileName Is Nothing OrElse Not My.Computer.FileSystem.FileExists(SourceFileName) Then
            ' Each parameter check logs a message and returns -1 before any database is opened or
            ' the shared sheet collection is filled. TemplateDwgName gets no check here; an
            ' unreadable template makes createDrawing fail for every sheet, which in turn yields
            ' -1.
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Keine Quellzeichnung als Parameter uebergeben", "TORTERIO.HMap.HMapDwgSplit.splitDrawing",,,,)
            Return MappenblattCnt
        End If
        If DestDir Is Nothing OrElse DestDir.Length = 0 OrElse Not My.Computer.FileSystem.DirectoryExists(DestDir) Then
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Zielverzeichnis ungueltig oder existiert nicht ('" & DestDir & "')", "TORTERIO.HMap.HMapDwgSplit.splitDrawing",,,,)
            Return MappenblattCnt
        End If
        If SplitDwgName Is Nothing OrElse SplitDwgName.Length = 0 OrElse Not My.Computer.FileSystem.FileExists(SplitDwgName) Then
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Dateiname für Splitting ungueltig ('" & SplitDwgName & "')", "TORTERIO.HMap.HMapDwgSplit.splitDrawing",,,,)
            Return MappenblattCnt
        End If
        If SplitBlockName Is Nothing OrElse SplitBlockName.Trim.Length = 0 Then
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Blockname für Splitting ungueltig ('" & SplitBlockName & "')", "TORTERIO.HMap.HMapDwgSplit.splitDrawing",,,,)
            Return MappenblattCnt
        End If
        If SplitBlock_MappenBlattAttName Is Nothing OrElse SplitBlock_MappenBlattAttName.Trim.Length = 0 Then
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Attributsbezeichnung für Splitting-Mappenblattnummer ungueltig ('" & SplitBlock_MappenBlattAttName & "')", "TORTERIO.HMap.HMapDwgSplit.splitDrawing",,,,)
            Return MappenblattCnt
        End If

        '========================================
        Dim retVal As Boolean = True

        '*****************************************
        '*****************************************
        '##############################################################
        '    Zuordnen der Elementgeometrien auf das passende Mappenblatt
        '##############################################################
        '  - MblNrColl mit Ecken aufbauen
        '  - für jedes Element schauen ob in Extents passend
        '
        '*****************************************
        '**
        '* Öffnen der Quellzeichnung
        Dim SrcDB As Database = Nothing
        Dim SrcTr As Transaction = Nothing
        If retVal Then
            Try
                ' The source is read fully into memory but kept alive until after all sheet
                ' drawings exist, because createDrawing clones the collected ObjectIds straight
                ' out of this database.
                SrcDB = New Database(False, True)
                SrcDB.ReadDwgFile(SourceFileName, FileOpenMode.OpenForReadAndReadShare, True, "")
                SrcDB.CloseInput(False)
            Catch ex As Exception
                retVal = False
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Zugriff auf Temporaer-Datei für Splitting ('" & SourceFileName & "')", "TORTERIO.HMap.HMapDwgSplit.splitDrawing", ex)
            End Try
        End If

        '*****************************************
        '**
        '* Öffnen der Splitting-Zeichnung
        Dim SpltDB As Database = Nothing
        Dim SpltTr As Transaction = Nothing
        If retVal Then
            Try
                ' The split drawing is needed only long enough to read the frame blocks. Each
                ' sheet keeps just its number and extents, so this database can be closed before
                ' the source geometry is processed.
                SpltDB = New Database(False, True)
                SpltDB.ReadDwgFile(SplitDwgName, FileOpenMode.OpenForReadAndReadShare, False, "")
                SpltTr = SpltDB.TransactionManager.StartTransaction()
                retVal = (SpltDB IsNot Nothing AndAlso SpltTr IsNot Nothing)
            Catch ex As Exception
                retVal = False
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Zugriff auf Datei für Splitting ('" & SplitDwgName & "')", "TORTERIO.HMap.HMapDwgSplit.splitDrawing", ex)
            End Try
        End If

        '*****************************************
        '*****************************************
        '* gültige Mappenblatt-Block-"Objekte" holen
        '*      - Mappenblatt-Block muss direkt in ModelSpace sein
        '*      - geprüft wird - wenn keine gültigen vorhanden, dann Schluss
        If retVal Then
            Try
                '..aus Splitbasis (dort überprüfen!)
                Dim SplitBlockNameUC As String = SplitBlockName.Trim.ToUpper
                ' Only block references placed directly in model space are examined; frames nested
                ' inside other blocks are not found.
                Dim ModSpSrcTr As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(SpltTr, SpltDB, OpenMode.ForRead)
                Dim EntSrcTr As BlockTableRecordEnumerator = ModSpSrcTr.GetEnumerator
                Do While EntSrcTr.MoveNext
                    Dim EntId As ObjectId = EntSrcTr.Current
                    If EntId.IsValid AndAlso Not EntId.IsErased AndAlso EntId.ObjectClass.DxfName.ToUpper = "INSERT" Then
                        Dim EntBlRef As BlockReference = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(SpltTr, EntId, OpenMode.ForRead)
                        ' Both sides are upper-cased and compared with Like, so the block name
                        ' matches regardless of case and may hold wildcard characters such as * or
                        ' ?.
                        If TORTERIOAcadConn.TORTERIOAcTools.getBlockName(SpltTr, EntBlRef, True).ToUpper Like SplitBlockNameUC Then
                            ' A valid sheet registers itself in the shared pMblColl from inside
                            ' the constructor; an invalid one is simply dropped after its flag is
                            ' read.
                            Dim TestMbl As New MappenBlatt(SpltTr, EntBlRef, SplitBlock_MappenBlattAttName)
                            ' A single bad frame block aborts the whole split. Causes are a
                            ' missing or empty number attribute, no extents, or a duplicate
                            ' number. The loop still continues, though, so every faulty frame gets
                            ' logged in one run.
                            If Not TestMbl.pIsValid Then
                                retVal = False
                            End If
                        End If
                    End If
                Loop
                '--> check Kollektion da, aber ungültig!
                If MappenBlatt.pMblColl Is Nothing OrElse Not (MappenBlatt.pMblColl.Count > 0) Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Keine (gültigen) Mappenblatt-Bloecke vorhanden ('" & SplitDwgName & "')", "TORTERIO.HMap.HMapDwgSplit.splitDrawing",,,,)
                    retVal = False
                End If
            Catch ex As Exception
                retVal = False
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Zugriff auf Mappenblatt-Bloecke in Datei für Splitting ('" & SplitDwgName & "')", "TORTERIO.HMap.HMapDwgSplit.splitDrawing", ex)
            End Try
        End If

        '*****************************************
        '* schließen von der geöffneten ZeichnungsDateien
        If SpltTr IsNot Nothing Then
            ' The transaction only read data, so disposing it without a commit loses nothing.
            SpltTr.Dispose()
            SpltTr = Nothing
        End If
        If SpltDB IsNot Nothing Then
            If Not SpltDB.IsDisposed Then
                Try
                    Try
                        ' CloseInput is wrapped in its own swallowed Try, so a failure there
                        ' cannot skip the Dispose in the Finally.
                        SpltDB.CloseInput(True)
                    Catch ex As Exception : End Try
                Finally
                    SpltDB.Dispose()
                End Try
            End If
            SpltDB = Nothing
        End If

        '*****************************************
        '*****************************************
        '*****************************************
        '* gültige Geometrie-Bloecke in den Mappenblatt-Instance holen
        '*      - nur relevante Geometrie (welche irgendwo betroffen ist)
        Try
            ' An open error or an invalid sheet block above ends the split here: no sheet drawing
            ' is written and -1 is returned.
            If Not retVal Then Exit Try
            SrcTr = SrcDB.TransactionManager.StartTransaction()
            '..aus Quellzeichnung
            Dim ModSpSrcTr As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(SrcTr, SrcDB, OpenMode.ForRead)
            Dim EntSrcTr As BlockTableRecordEnumerator = ModSpSrcTr.GetEnumerator
            Do While EntSrcTr.MoveNext
                Dim EntId As ObjectId = EntSrcTr.Current
                If EntId.IsValid AndAlso Not EntId.IsErased Then
                    Dim Ent As Entity = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(SrcTr, EntId, OpenMode.ForRead)
                    ' assignGeometry returns False both for unsupported entity types and for
                    ' entities that touch no sheet. Such an entity is logged by handle and left
                    ' out of every output file, but the split goes on.
                    If Not MappenBlatt.assignGeometry(Ent) Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Splitting aufgetreten, Element '&h" & Hex(Ent.Handle.Value) & "' nicht zurodenbar.", "TORTERIO.HMap.HMapDwgSplit.splitDrawing",,,, )
                    End If
                End If
            Loop
            ' The ObjectIds collected per sheet stay usable after this transaction ends, because
            ' SrcDB itself stays open until the sheet drawings are written.
            If SrcTr IsNot Nothing Then
                SrcTr.Dispose()
                SrcTr = Nothing
            End If

            '*****************************************
            '* Zeichnungen je Mappenblatt erzeugen
            Dim CreatedCnt As Integer = 0
            Dim CreateOk As Boolean = True
            ' Sheets that received no entities produce no file and are not counted. For example,
            ' with five sheets of which three hold entities, a fully successful run returns 3.
            For Each Mbl As MappenBlatt In MappenBlatt.pMblColl
                If Mbl.hasElements() Then
                    If Not Mbl.createDrawing(TemplateDwgName, DestDir, SplitTolerance, AutoOverwrite) Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Splitting aufgetreten", "TORTERIO.HMap.HMapDwgSplit.splitDrawing",,,,)
                        CreateOk = False
                    Else
                        CreatedCnt += 1
                    End If
                End If
            Next
            ' A single failed sheet turns the whole result into -1, even though the files of the
            ' other sheets are already on disk.
            If CreateOk Then
                MappenblattCnt = CreatedCnt
            End If
        Catch ex As Exception
            ' Any exception in the assignment or creation phase leaves MappenblattCnt at -1.
            TORTERIOTools.TORTERIOMessaging.MessageAdd("Unbekannter Fehler bei Splitting aufgetreten", "TORTERIO.HMap.HMapDwgSplit.splitDrawing", ex)
        Finally
            If SrcTr IsNot Nothing Then
                SrcTr.Dispose()
                SrcTr = Nothing
            End If
        End Try

        '*****************************************
        '*  schließen der ZeichnungsDateien
        If SrcDB IsNot Nothing Then
            ' After the source is disposed, the call below clears the shared sheet collection on
            ' every path past the input checks. Without it, the next call would still hold this
            ' run's sheets and report every sheet number as a duplicate.
            SrcDB.Dispose()
            SrcDB = Nothing
        End If

        '*****************************************
        '*  löschen der Blöcke (dann kann das nicht doppelte löschen mehrmals ausgeführt werden)
        MappenBlatt.myCollectionFinalize()

        Return MappenblattCnt

    End Function


    '******************************************************************************
    ' -----------------------------------------------------------
    '
    ' private class for Mappenblatt (MblNr, Extents)
    '
    ' -----------------------------------------------------------
    '******************************************************************************
    Private Class MappenBlatt

        '**********************************************
        '*** co-, contra-structors
        '  Extents, MblNr, woher (Table, Block), ValidStatus
        Private pExtMin As Point3d
        ''' <summary>
        ''' pExtMin and pExtMax hold the frame's extents without its attributes. All overlap and
        ''' trim tests use only their X and Y values.
        ''' </summary>
        Private pExtMax As Point3d
        Private pMblNr As String = ""
        ''' <summary>
        ''' Set to True only once the sheet has been added to pMblColl under a fresh key.
        ''' </summary>
        Friend pIsValid As Boolean = False
        ''' <summary>
        ''' The upper-cased number is the collection key, so "a12" and "A12" count as the same sheet
        ''' and the second one is rejected as a duplicate.
        ''' </summary>
        Private pKey As String = ""
        ''' <summary>
        ''' Holds ids from the source database. One entity can appear in the collections of several
        ''' sheets when it overlaps all of them.
        ''' </summary>
        Private pObjIdColl As ObjectIdCollection = New ObjectIdCollection
        ''' <summary>
        ''' Built lazily by getClipPoly and never added to a database, so myFinalize must dispose
        ''' it.
        ''' </summary>
        Private pClipPoly As Autodesk.AutoCAD.DatabaseServices.Polyline = Nothing
        ''' <summary>
        ''' Shared by all instances and across calls to splitDrawing. It holds every valid sheet,
        ''' keyed by pKey, until myCollectionFinalize sets it back to Nothing.
        ''' </summary>
        Friend Shared pMblColl As Collection = Nothing

        ''' <summary>
        ''' Reads the number attribute, then the frame extents without attributes, and registers the
        ''' sheet under its upper-cased number. If the attribute is missing or blank, or the extents
        ''' cannot be computed, pIsValid stays False and the Finally logs a generic error, since no
        ''' other message was written on those paths.
        ''' </summary>
        Friend Sub New(ByRef TrAct As Transaction, ByRef BlRef As BlockReference, ByVal MblNr_AttName As String)
            '
            Dim TmpError As Boolean = False
            Try
                Dim AttRef As AttributeReference = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(TrAct, BlRef.AttributeCollection, MblNr_AttName, OpenMode.ForRead)
                If AttRef IsNot Nothing AndAlso AttRef.TextString.Trim.Length > 0 Then
                    If TORTERIOAcadConn.TORTERIOAcTools.getBlockRefExtentsWithoutAttReferences(BlRef, pExtMin, pExtMax) Then
                        '*** Wert der Mappenblattnummer übernehmen
                        pMblNr = AttRef.TextString.Trim
                        pKey = pMblNr.ToUpper
                        '*** in Collection geben
                        If pMblColl Is Nothing Then
                            pMblColl = New Collection()
                        End If
                        If pMblColl.Contains(pKey) Then
                            TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Zuordnung Mappenblattnummer '" & pMblNr & "' mehr als einmal vorhanden.", "TORTERIO.HMap.HMapDwgSplit.MappenBlatt.New",,,,)
                            TmpError = True
                        Else
                            pMblColl.Add(Me, pKey)
                            pIsValid = True
                        End If
                    End If
                End If
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Zugriff auf Extents bzw. Attribute des Mappenblatt-Blocks in Datei für Splitting " & _
                                                "(BlockHandle: &h'" & Hex(BlRef.Handle.Value) & "')", "TORTERIO.HMap.HMapDwgSplit.splitDrawing", ex)
                TmpError = True
            Finally
                If Not pIsValid AndAlso Not TmpError Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler (unbekannt) bei Zugriff auf Extents bzw. Attribute des Mappenblatt-Blocks in Datei für Splitting " & _
                                                     "(BlockHandle: &h'" & Hex(BlRef.Handle.Value) & "')", "TORTERIO.HMap.HMapDwgSplit.splitDrawing",,,,)
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Releases the cached clip rectangle, the only non-managed object an instance owns.
        ''' </summary>
        Friend Sub myFinalize()
            '*** aufräumen des instance-objects
            '*** aufräumen des Clip-Rechtecks (pClipPoly) (als DBOject zu entsorgen)
            If pClipPoly IsNot Nothing Then
                pClipPoly.Dispose()
                pClipPoly = Nothing
            End If
        End Sub
        ''' <summary>
        ''' Disposes each sheet's clip rectangle and drops the collection, so the next split starts
        ''' with no sheets.
        ''' </summary>
        Friend Shared Sub myCollectionFinalize()
            If pMblColl IsNot Nothing Then
                '- alle aufräumen
                For Each tmp As MappenBlatt In pMblColl
                    tmp.myFinalize()
                Next
                pMblColl = Nothing
            End If
        End Sub

        '**********************************************
        '*** Methoden
        Private Function isValidForGeomExtents(ByRef MinPnt As Geometry.Point3d, ByRef MaxPnt As Geometry.Point3d) As Boolean
            ' This is an inclusive rectangle overlap test on X and Y. Sheet (0,0)-(100,50) and
            ' curve extents (90,40)-(120,60) give 120>=0, 60>=0, 90<=100 and 40<=50, so the result
            ' is True. A point at (100,50) also passes, so anything lying on a shared border goes
            ' to both neighbouring sheets.
            Dim retVal As Boolean = False
            If MaxPnt.X >= pExtMin.X Then
                If MaxPnt.Y >= pExtMin.Y Then
                    If MinPnt.X <= pExtMax.X Then
                        If MinPnt.Y <= pExtMax.Y Then
                            retVal = True
                        End If
                    End If
                End If
            End If
            Return retVal
        End Function
        Friend Function hasElements() As Boolean
            Return (pObjIdColl IsNot Nothing AndAlso pObjIdColl.Count > 0)
        End Function
        ''' <summary>
        ''' Writes one sheet drawing in two passes. The first clones all assigned entities into a
        ''' copy of the template; the second cuts each curve that protrudes beyond the sheet at the
        ''' border and keeps only the pieces inside. It returns False on a declined overwrite or on
        ''' any exception.
        ''' </summary>
        Friend Function createDrawing(ByVal TemplateFileName As String, ByVal DestDir As String, ByVal Tolerance As Double, ByVal AutoOverwrite As Boolean) As Boolean
            '
            Dim retVal As Boolean = False
            '
            '---------------------------------------------------------------------------'
            If pObjIdColl IsNot Nothing AndAlso pObjIdColl.Count > 0 Then
                ' Every id in pObjIdColl comes from the one source database, so the first id's
                ' database serves as the clone source for all of them.
                Dim OutDB As Database = pObjIdColl.Item(0).Database
                '
                '*****************************************
                '* Öffnen neue Zeichnung
                Dim WrkDB As Database = New Database(False, True)
                Dim WrkTr As Transaction = Nothing
                Try
                    '*****************************************
                    '*****************************************
                    '* wegen der Unterstützung über hinausragenden Daten in der Zeichnungsdatei, ist ein Umweg über DWG und Template
                    '  (würde so über dxf nicht gehen) --> also zuerst ohne Geometrien, das Template öffnen und als neue titlename.dwg speichern
                    WrkDB.ReadDwgFile(TemplateFileName, FileOpenMode.OpenTryForReadShare, True, "")
                    ' The name is "V" plus the sheet number with "/", "\" and "." removed and "-"
                    ' turned into "0". For example, "12-3/A" becomes "V1203A.dwg".
                    Dim TempDrawing As String = My.Computer.FileSystem.CombinePath(DestDir, "V" & pMblNr.Replace("/", "").Replace("\", "").Replace("-", "0").Replace(".", "") & ".dwg")
                    ' Without AutoOverwrite an existing file is only replaced when the user agrees;
                    ' otherwise this sheet fails and the file stays as it is.
                    If Not AutoOverwrite AndAlso My.Computer.FileSystem.FileExists(TempDrawing) AndAlso _
                       MsgBox("Die Zeichnung '" & TempDrawing & "' existiert bereits. Überschreiben?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then
                        Return False
                    End If
                    ' The template is first saved unchanged under the target name and closed, then
                    ' reopened without sharing. The geometry is therefore cloned into a database
                    ' that already is the target file.
                    WrkDB.SaveAs(TempDrawing, True, DwgVersion.AC1032, Nothing)
                    WrkDB.CloseInput(True)
                    WrkDB.Dispose()
                    WrkDB = Nothing

                    WrkDB = New Database(False, True)
                    WrkDB.ReadDwgFile(TempDrawing, FileOpenMode.OpenForReadAndWriteNoShare, False, "")
                    WrkTr = WrkDB.TransactionManager.StartTransaction()
                    Dim WrkModelSpaceObjId As ObjectId = TORTERIOAcadConn.TORTERIOAcTools.getModelSpaceID(WrkDB)
                    Dim NewIdMap As Autodesk.AutoCAD.DatabaseServices.IdMapping = New IdMapping
                    ' DuplicateRecordCloning.Ignore keeps the template's own symbol-table records
                    ' whenever a cloned entity refers to a record of the same name.
                    OutDB.WblockCloneObjects(pObjIdColl, WrkModelSpaceObjId, NewIdMap, Autodesk.AutoCAD.DatabaseServices.DuplicateRecordCloning.Ignore, False)
                    If NewIdMap IsNot Nothing Then
                        NewIdMap.Dispose()
                        NewIdMap = Nothing
                    End If
                    ' The cloned entities are committed before the trimming pass starts a new
                    ' transaction on the same database.
                    WrkTr.Commit()
                    If WrkTr IsNot Nothing Then
                        WrkTr.Dispose()
                        WrkTr = Nothing
                    End If

                    '---------------------------
                    '
                    '******************
                    'hinausragende Geometrie auf die Maße der Zeichnung stutzen
                    WrkTr = WrkDB.TransactionManager.StartTransaction
                    ' Pieces appended during this pass are recorded here, so the enumerator skips
                    ' them if it reaches them later in model space.
                    Dim EraseObjColl As ObjectIdCollection = New ObjectIdCollection
                    ' Model space is opened for read only; it is upgraded to write below on the
                    ' first curve that actually gets cut.
                    Dim WrkModSp As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(WrkTr, WrkDB, OpenMode.ForRead)
                    Dim tmpObjEnum As BlockTableRecordEnumerator = WrkModSp.GetEnumerator
                    Do While tmpObjEnum.MoveNext
                        Dim ObjId As ObjectId = tmpObjEnum.Current
                        If ObjId.IsValid AndAlso Not ObjId.IsErased AndAlso Not EraseObjColl.Contains(ObjId) Then
                            Dim ent As DBObject = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(WrkTr, ObjId, OpenMode.ForRead)
                            ' Only curves are trimmed. Texts and block references that reach past
                            ' the border are kept whole.
                            If TypeOf (ent) Is Autodesk.AutoCAD.DatabaseServices.Curve Then
                                Dim crv As Autodesk.AutoCAD.DatabaseServices.Curve = ent
                                ' Tolerance widens the sheet rectangle, so a curve counts as
                                ' protruding only if it sticks out by more than Tolerance. With
                                ' pExtMax.X = 100 and Tolerance = 0.01, a curve ending at X =
                                ' 100.005 gives 99.995 <= 100 and is left as it is.
                                Dim ents As Extents3d = CType(ent, Entity).GeometricExtents
                                '--> obbiges, nur wenn überhaupt Schnittpunkte vorhanden sind und segmentiert werden kann
                                If (ents.MinPoint.X + Tolerance < pExtMin.X) OrElse _
                                   (ents.MinPoint.Y + Tolerance < pExtMin.Y) OrElse _
                                   (ents.MaxPoint.X - Tolerance > pExtMax.X) OrElse _
                                   (ents.MaxPoint.Y - Tolerance > pExtMax.Y) Then
                                    'Überprüfung, dass hinausragend!!!!!!!!!
                                    '--> selektieren der Schnittstellen mit dem Rand
                                    Dim vrtColl As Point3dCollection = getIntPnts(crv)
                                    ' getIntPnts returns Nothing when the curve does not cross the
                                    ' border. That happens when only its bounding box reaches
                                    ' outside, and such a curve is kept untouched.
                                    If vrtColl IsNot Nothing AndAlso vrtColl.Count > 0 Then
                                        '*** IntPnts moven auf das Objekt
                                        ' (auf grund des Outputs von getIntersec-Funktion genauigkeitsproblem in den Nachkommastellen)
                                        Dim vrtColl2 As Point3dCollection = New Point3dCollection
                                        For Each tpnt As Geometry.Point3d In vrtColl
                                            ' Each intersection point is pulled back onto the
                                            ' curve along Z without extending the curve, so
                                            ' GetSplitCurves gets split points that lie exactly on
                                            ' it.
                                            Dim tpnt2 As Point3d = crv.GetClosestPointTo(tpnt, New Vector3d(0, 0, 1), False)
                                            vrtColl2.Add(tpnt2)
                                        Next
                                        '******************
                                        '--> segmentieren
                                        Dim CrvSplt As DBObjectCollection = crv.GetSplitCurves(vrtColl2)
                                        ' GetSplitCurves returns new pieces that belong to no
                                        ' database. A piece is kept only if its extents fit the
                                        ' sheet plus tolerance; all others are disposed. For
                                        ' example, with the sheet at X 0..100, a line from (50,25)
                                        ' to (150,25) is split at (100,25), and only the 50..100
                                        ' piece is kept.
                                        If CrvSplt IsNot Nothing AndAlso CrvSplt.Count > 0 Then
                                            If Not WrkModSp.IsWriteEnabled Then
                                                WrkModSp = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(WrkTr, WrkDB, OpenMode.ForWrite)
                                            End If
                                            For Each ENT1 As Entity In CrvSplt
                                                Dim ents1 As Extents3d = ENT1.GeometricExtents
                                                If (ents1.MinPoint.X + Tolerance >= pExtMin.X) AndAlso _
                                                   (ents1.MinPoint.Y + Tolerance >= pExtMin.Y) AndAlso _
                                                   (ents1.MaxPoint.X - Tolerance <= pExtMax.X) AndAlso _
                                                   (ents1.MaxPoint.Y - Tolerance <= pExtMax.Y) Then
                                                    ' A full copy of the original curve is appended
                                                    ' first and the piece is appended next. SwapIdWith
                                                    ' then exchanges their identities, including xdata
                                                    ' and extension dictionary, so the kept piece takes
                                                    ' over the copy's ObjectId along with what was
                                                    ' swapped from it.
                                                    Dim NthAddedObjId As ObjectId = duplicateObject(crv, WrkModSp)
                                                    Dim NthAddedEnt As Autodesk.AutoCAD.DatabaseServices.Curve = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(WrkTr, NthAddedObjId, OpenMode.ForWrite)
                                                    WrkModSp.AppendEntity(ENT1)
                                                    WrkTr.AddNewlyCreatedDBObject(ENT1, True)
                                                    NthAddedEnt.SwapIdWith(ENT1.ObjectId, True, True)
                                                    ' After the swap, this object is the full-length
                                                    ' copy, which now sits under the piece's former id,
                                                    ' and it is erased.
                                                    NthAddedEnt.Erase()
                                                    ' After the swap, ENT1.ObjectId is the id taken over
                                                    ' from the copy; it is recorded so the loop does not
                                                    ' treat this piece again.
                                                    EraseObjColl.Add(ENT1.ObjectId)
                                                Else
                                                    ENT1.Dispose()
                                                End If
                                            Next
                                            '--> Erase original Entity
                                            If crv.ObjectId.IsValid AndAlso Not crv.IsErased Then
                                                If Not crv.IsWriteEnabled Then
                                                    TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(WrkTr, crv.ObjectId, OpenMode.ForWrite).Erase()
                                                Else
                                                    crv.Erase()
                                                End If
                                            End If
                                        Else
                                            ' When splitting yields nothing, the curve stays in
                                            ' the drawing uncut.
                                            Diagnostics.Debug.Print("da hat's was, eigentlich ragt das Element hinaus, hat aber keine Schnittpunkte?")
                                        End If
                                    Else
                                        Diagnostics.Debug.Print("da hat's was, eigentlich ragt das Element hinaus, hat aber keine Schnittpunkte?")
                                    End If
                                End If
                            End If
                        End If
                    Loop
                    ' CloseInput(True) releases the file that was read from, so SaveAs can write
                    ' back to the same path.
                    WrkTr.Commit()
                    WrkTr.Dispose()
                    WrkTr = Nothing
                    WrkDB.CloseInput(True)
                    WrkDB.SaveAs(TempDrawing, True, DwgVersion.AC1032, Nothing)
                    WrkDB.Dispose()
                    WrkDB = Nothing
                    '*****************************************
                    '* ------------------------------------------
                    retVal = True
                Catch ex As Exception
                    ' After a failure, the target file can remain on disk holding only the
                    ' template content or the untrimmed clones.
                    TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Splitting aufgetreten (MblNr.: " & pMblNr & ")", "TORTERIO.HMap.HMapDwgSplit.Mappenblatt.createDrawing", ex)
                Finally
                    ' The early Return False after a declined overwrite also passes through here,
                    ' so the template database opened for it gets disposed.
                    If WrkTr IsNot Nothing Then
                        WrkTr.Dispose()
                        WrkTr = Nothing
                    End If
                    If WrkDB IsNot Nothing Then
                        If Not WrkDB.IsDisposed Then
                            WrkDB.Dispose()
                        End If
                        WrkDB = Nothing
                    End If
                End Try
            End If

            Return retVal
        End Function

        ''' <summary>
        ''' Makes a full copy of SourceEnt inside ModSp by cloning it into a scratch database and
        ''' then cloning it again into the target model space. It returns the new id, or
        ''' ObjectId.Null if SourceEnt is Nothing, if the copy cannot be found in the mapping, or if
        ''' any step throws.
        ''' </summary>
        Private Shared Function duplicateObject(ByRef SourceEnt As Entity, ByRef ModSp As BlockTableRecord) As ObjectId
            Dim retval As ObjectId = ObjectId.Null
            If SourceEnt IsNot Nothing Then
                ' The scratch database is created with default objects, so it has a model space to
                ' receive the first clone.
                Dim singleDB As Database = New Database(True, True)
                Try
                    Dim singleModSpId As ObjectId = TORTERIOAcadConn.TORTERIOAcTools.getModelSpaceID(singleDB)
                    Dim tIdColl As ObjectIdCollection = New ObjectIdCollection
                    tIdColl.Add(SourceEnt.ObjectId)
                    Dim NewIdMap1 As Autodesk.AutoCAD.DatabaseServices.IdMapping = New IdMapping
                    SourceEnt.Database.WblockCloneObjects(tIdColl, singleModSpId, NewIdMap1, Autodesk.AutoCAD.DatabaseServices.DuplicateRecordCloning.Ignore, False)
                    Dim NewId1 As ObjectId
                    ' The mapping also holds pairs for records the entity refers to, so the entry
                    ' whose key is the source id must be looked up.
                    For Each mapping1 As IdPair In NewIdMap1
                        If mapping1.Key = SourceEnt.ObjectId Then
                            NewId1 = mapping1.Value
                            Exit For
                        End If
                    Next
                    If NewIdMap1 IsNot Nothing Then
                        NewIdMap1.Dispose()
                        NewIdMap1 = Nothing
                    End If

                    Dim tIdColl2 As ObjectIdCollection = New ObjectIdCollection
                    tIdColl2.Add(NewId1)
                    Dim NewIdMap2 As Autodesk.AutoCAD.DatabaseServices.IdMapping = New IdMapping
                    singleDB.WblockCloneObjects(tIdColl2, ModSp.ObjectId, NewIdMap2, Autodesk.AutoCAD.DatabaseServices.DuplicateRecordCloning.Ignore, False)
                    Dim NewId2 As ObjectId
                    For Each mapping2 As IdPair In NewIdMap2
                        If mapping2.Key = NewId1 Then
                            NewId2 = mapping2.Value
                            Exit For
                        End If
                    Next
                    If NewIdMap2 IsNot Nothing Then
                        NewIdMap2.Dispose()
                        NewIdMap2 = Nothing
                    End If

                    ' NewId2 stays ObjectId.Null when the second mapping has no entry for NewId1,
                    ' and IsValid then fails.
                    If NewId2.IsValid Then
                        retval = NewId2
                    End If
                Catch ex As System.Exception
                    ' Exceptions are only printed to the debug output; the caller receives
                    ' ObjectId.Null.
                    Diagnostics.Debug.Print("Error in 'duplicateObject'")
                Finally
                    If singleDB IsNot Nothing Then
                        singleDB.Dispose()
                        singleDB = Nothing
                    End If
                End Try
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd("The Object could not be cloned", "TORTERIO.HMap.HMapDwgSplit.MappenBlatt.duplicateObject",,,,)
            End If
            Return retval
        End Function

        ''' <summary>
        ''' Builds the sheet rectangle once as a closed four-vertex polyline at zero elevation, from
        ''' pExtMin counter-clockwise, and caches it for all later intersection calls of this sheet.
        ''' </summary>
        Private Function getClipPoly() As Autodesk.AutoCAD.DatabaseServices.Polyline
            If pClipPoly Is Nothing Then
                Dim RetPline As New Autodesk.AutoCAD.DatabaseServices.Polyline
                RetPline.AddVertexAt(0, New Point2d(pExtMin.X, pExtMin.Y), 0, 0, 0)
                RetPline.AddVertexAt(1, New Point2d(pExtMax.X, pExtMin.Y), 0, 0, 0)
                RetPline.AddVertexAt(2, New Point2d(pExtMax.X, pExtMax.Y), 0, 0, 0)
                RetPline.AddVertexAt(3, New Point2d(pExtMin.X, pExtMax.Y), 0, 0, 0)
                RetPline.Closed = True
                pClipPoly = RetPline
            End If
            Return pClipPoly
        End Function
        ''' <summary>
        ''' Intersects the curve with the sheet rectangle, counting only points on both objects and
        ''' passing pClipPlane, the XY plane through the origin. An exception is logged and leaves
        ''' the empty collection in place.
        ''' </summary>
        Private Function getIntPnts(ByRef Curve As Autodesk.AutoCAD.DatabaseServices.Curve) As Point3dCollection
            Dim RetPntColl As Point3dCollection = New Point3dCollection
            Try
                RetPntColl = TORTERIOAcadConn.TORTERIOAcTools.getIntersectPoints(Curve, getClipPoly(), Intersect.OnBothOperands, pClipPlane)
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd("Error finding IntersectionPoints for Entity '&h" & Hex(Curve.Handle.Value) & "' (MblNr.: " & pMblNr & ")", "TORTERIO.HMap.HMapDwgSplit.Mappenblatt.createDrawing", ex)
            End Try
            ' An empty result is returned as Nothing, so the caller needs only one check.
            If RetPntColl.Count = 0 Then
                RetPntColl.Dispose()
                RetPntColl = Nothing
            End If
            Return RetPntColl
        End Function
        ''' <summary>
        ''' The XY plane through the origin, shared by all sheets as the plane argument for
        ''' intersections.
        ''' </summary>
        Private Shared pClipPlane As Plane = New Plane(New Point3d(0, 0, 0), New Vector3d(1, 0, 0), New Vector3d(0, 1, 0))

        ''' <summary>
        ''' Picks a reference box for the entity and adds its id to every sheet that box touches.
        ''' Block references, DBText and MText use a single point, so a block inserted at (250,10)
        ''' goes only to sheets containing that point, whatever its geometry covers. Curves use
        ''' their geometric extents. Every other type is rejected and logged.
        ''' </summary>
        Friend Shared Function assignGeometry(ByRef SourceEnt As Entity) As Boolean
            Dim retVal As Boolean = False
            '
            '---------------------------------------------------------------------------'
            If SourceEnt IsNot Nothing AndAlso pMblColl IsNot Nothing Then
                Dim ContinueFlg As Boolean = True
                Dim PnMin, PnMax As Point3d

                '*****************************************
                '* MinMaxPunkte des Elementes ermitteln
                If ContinueFlg Then
                    ' The match is on the exact type name, so a type derived from BlockReference
                    ' or DBText does not reach these cases and is handled only if it is a Curve.
                    Select Case SourceEnt.GetType.Name
                        Case GetType(BlockReference).Name
                            PnMin = CType(SourceEnt, BlockReference).Position
                            PnMax = PnMin
                        Case GetType(DBText).Name
                            PnMin = TORTERIOAcadConn.TORTERIOAcTools.getTextPositionPoint(CType(SourceEnt, DBText))
                            PnMax = PnMin
                        Case GetType(MText).Name
                            PnMin = CType(SourceEnt, MText).Location
                            PnMax = PnMin
                        Case Else
                            If TypeOf (SourceEnt) Is Autodesk.AutoCAD.DatabaseServices.Curve Then
                                ' allgemein unter curve einbauen, da diese alle linienähnlichen entities
                                Dim tmps As Extents3d = SourceEnt.GeometricExtents
                                PnMin = tmps.MinPoint
                                PnMax = tmps.MaxPoint
                            Else
                                TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Splitting aufgetreten, Elementtyp '" & SourceEnt.GetType.Name & "' nicht unterstuetzt.", "TORTERIO.HMap.HMapDwgSplit.MappenBlatt.assignGeometry", ,,,)
                                ContinueFlg = False
                            End If
                    End Select
                End If

                '*****************************************
                '* Zuweisen zu den MblNrn des entsprechenden Extents
                If ContinueFlg Then
                    ' The entity is added to every overlapping sheet, and the result is True if at
                    ' least one sheet took it.
                    For Each tmp As MappenBlatt In pMblColl
                        If tmp.isValidForGeomExtents(PnMin, PnMax) Then
                            tmp.pObjIdColl.Add(SourceEnt.ObjectId)
                            retVal = True
                        End If
                    Next
                End If
            End If

            Return retVal
        End Function

    End Class


End Class
