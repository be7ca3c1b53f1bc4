' Scans the entities of the active AutoCAD drawing, groups them into rows of an object grid by
' layout, layer, object type and block name, and creates new entities in a destination drawing
' from conversion definitions held in a second grid. getDrawingObjects builds one DwgObjItem per
' entity. Each DwgObjItem constructor merges itself into a matching object row and links that row
' to a matching DwgConvItem row, or paints it red. Both grids are reached through shared pDGV
' fields that the two initDgv methods must set first. convertItem then dispatches on source type,
' target type and Z mode, and writes the globalVariables values as ObjectData.
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn

Public Class HMapDwgConvert
   ''' <summary>
   ''' Holds the form opened by the most recent command call. Each call replaces it with a new
   ''' instance, so a window opened earlier stays on screen but is no longer referenced here.
   ''' </summary>
   Private Shared pAppFormObj As F_Main = Nothing

   ''' <summary>Start der Anwendung (Befehl HMapDwgConvert)</summary>
   <Autodesk.AutoCAD.Runtime.CommandMethod("HMapDwgConvert", Autodesk.AutoCAD.Runtime.CommandFlags.Session)> _
   Public Shared Sub startHMapDwgConvert()
      ' CommandFlags.Session runs this command in the application context rather than a document
      ' context. Code reached from the form must therefore lock a document itself before working
      ' on it, as getDrawingObjects does.
      Try
         pAppFormObj = New F_Main
         pAppFormObj.TopLevel = True
         pAppFormObj.setLocation(Autodesk.AutoCAD.ApplicationServices.Core.Application.MainWindow)
         ' Show is non-modal, so the command returns at once while the form stays usable next to
         ' the drawing.
         pAppFormObj.Show()
      Catch ex As Exception
         ' Any failure while creating, positioning or showing the form is reported in a critical
         ' message box instead of escaping into AutoCAD.
         MsgBox("Fehler bei Start von HMapDwgConvert" & vbCrLf & ex.Message, MsgBoxStyle.Critical)
      End Try
   End Sub

   ''' <summary>Ermittlung aller Objekte der aktuellen Zeichnung (und Eintrag in die DataGridView der DwgObjItems)</summary>
   ''' <param name="ModelSpaceOnly">nur Objekte aus dem ModelSpace ermitteln</param>
   ''' <returns>Liste der gefundenen Objekte (Nothing, falls kein Dokument vorhanden)</returns>
   Public Shared Function getDrawingObjects(ByVal ModelSpaceOnly As Boolean) As List(Of HMapDwgConvert.DwgObjItem)
      ' When no current document is found, the function logs the fact and returns Nothing rather
      ' than an empty list, so callers can tell the two cases apart.
      Dim lAcadDoc As ApplicationServices.Document = TORTERIOAcConn.AcadDocument_Current
      Dim lRet As New List(Of HMapDwgConvert.DwgObjItem)
      ' The object grid is emptied before anything else, even when no document is open, so rows
      ' from an earlier scan are gone. DwgObjItem.initDgv must have set pDGV before this call.
      DwgObjItem.pDGV.Rows.Clear()

      If Not lAcadDoc Is Nothing Then
         Dim lDocLock As ApplicationServices.DocumentLock = Nothing
         Dim lTrAct As Transaction = Nothing
         Try
            ' The lock is required because the command runs in session context. The lock and the
            ' transaction are both released in the Finally block, the transaction first.
            lDocLock = lAcadDoc.LockDocument()
            ' The transaction is never committed. Disposing it at the end aborts it, so the scan
            ' leaves the drawing unchanged.
            lTrAct = lAcadDoc.TransactionManager.StartTransaction()
            Dim lBlkTab As BlockTable = CType(getObjectByObjectID(lTrAct, lAcadDoc.Database.BlockTableId, OpenMode.ForRead), BlockTable)
            ' Walks every block table record but keeps only layout blocks, meaning model space and
            ' the paper-space layouts. Ordinary block definitions are skipped, so entities nested
            ' inside block definitions are not listed.
            For Each lBlkId As ObjectId In lBlkTab
               If lBlkId.IsValid AndAlso Not lBlkId.IsErased Then
                  Dim lBlkTabRec As BlockTableRecord = CType(getObjectByObjectID(lTrAct, lBlkId, OpenMode.ForRead), BlockTableRecord)
                  ' With ModelSpaceOnly set, only the record whose upper-cased name equals
                  ' *MODEL_SPACE passes. Example: a drawing with model space and two paper layouts
                  ' yields three records when the flag is False and one when it is True.
                  If lBlkTabRec.IsLayout AndAlso (Not ModelSpaceOnly OrElse lBlkTabRec.Name.ToUpper = "*MODEL_SPACE") Then
                     For Each lObjId As ObjectId In lBlkTabRec
                        If lObjId.IsValid AndAlso Not lObjId.IsErased Then
                           Try
                              ' The constructor raises an exception on failure and also registers
                              ' the item in the object grid. The item goes into the returned list
                              ' only when its object id is still valid.
                              Dim lItem As New HMapDwgConvert.DwgObjItem(lObjId, lTrAct)
                              If Not lItem Is Nothing AndAlso lItem.isValid Then
                                 lRet.Add(lItem)
                              End If
                           Catch ex As Exception
                              ' A failing entity is logged with its handle in hexadecimal and then
                              ' skipped, so one bad entity does not stop the scan. Example: handle
                              ' 4660 is reported as &h1234.
                              Call TORTERIOMessaging.MessageAdd("Unbekannter Fehler bei Zugriff auf Element (Handle: &h" & Hex(lObjId.Handle.Value) & ")", "TORTERIO.HMap.HMapDwgConvert.getDrawingObjects", ex, True)
                           End Try
                        End If
                     Next
                  End If
               End If
            Next
         Catch ex As Exception
            ' Errors outside the per-entity handler, such as a failure to open the block table,
            ' end the scan. The list returned then holds only the items collected before the
            ' error.
            Call TORTERIOMessaging.MessageAdd("Unbekannter Fehler bei Zugriff auf Zeichnung aufgetreten)", "TORTERIO.HMap.HMapDwgConvert.getDrawingObjects", ex, True)
         Finally
            ' Disposing the transaction before the lock means its objects are released while the
            ' document is still locked.
            If Not lTrAct Is Nothing Then
               lTrAct.Dispose()
               lTrAct = Nothing
            End If
            If Not lDocLock Is Nothing Then
               lDocLock.Dispose()
               lDocLock = Nothing
            End If
         End Try
      Else
         Call TORTERIOMessaging.MessageAdd("Kein gültiges Document angegeben", "TORTERIO.HMap.HMapDwgConvert.getDrawingObjects", Nothing, True)
         ' Nothing, rather than an empty list, signals that no document was available.
         lRet = Nothing
      End If

      Return lRet
   End Function

   ''' <summary>Globale Attribute (Werte für Blockattribute und ObjectData)</summary>
   Public Class globalVariables
      ''' <summary>
      ''' These values back a property grid. The Browsable, DisplayName, Description and Category
      ''' attributes on each property decide how it appears there.
      ''' </summary>
      Private pErsteller As String = ""
      Private pDatum As String = ""
      Private pBestMet As String = ""
      ''' <summary>
      ''' Defaults to the date on which the instance is created, formatted as a four-digit year, a
      ''' two-digit month and a two-digit day without separators. This matches the format the
      ''' ERFADAT description asks for.
      ''' </summary>
      Private pErfaDat As String = Format(Now, "yyyyMMdd")
      Private pErfaNam As String = ""
      ''' <summary>
      ''' These three values are constants exposed through read-only properties, so every ObjectData
      ''' record written in a run carries the same KATEGORIE, GRUPPE and HERKUNFT values.
      ''' </summary>
      Private Const pKategorie As String = "-"
      Private Const pGruppe As String = "-"
      Private Const pHerkunft As String = "MAG_STPL_STVE"

      ''' <summary>
      ''' Ersteller and Datum are not part of getValues_ObjectData. They reach a drawing only when a
      ''' DestBlockAttConverts line names them by their exact property name and they are looked up
      ''' through reflection.
      ''' </summary>
      <System.ComponentModel.Browsable(True), _
      System.ComponentModel.DisplayName("Ersteller"), _
      System.ComponentModel.Description("Name des/der Ersteller(s)"), _
      System.ComponentModel.Category("globale Attribute")> _
      Public Property Ersteller() As String
         Get
            Return pErsteller
         End Get
         Set(ByVal Value As String)
            pErsteller = Value
         End Set
      End Property

      <System.ComponentModel.Browsable(True), _
      System.ComponentModel.DisplayName("Datum"), _
      System.ComponentModel.Description("Datum der Vermessung/Planerstellung (Format: JJJJMMTT, keine Bindestriche oder andere Datumstrennzeichen)"), _
      System.ComponentModel.Category("globale Attribute")> _
      Public Property Datum() As String
         Get
            Return pDatum
         End Get
         Set(ByVal Value As String)
            pDatum = Value
         End Set
      End Property

      ''' <summary>
      ''' The drop-down for this value comes from BESTMET_Converter, which allows only the listed
      ''' entries.
      ''' </summary>
      <System.ComponentModel.Browsable(True), _
      System.ComponentModel.DisplayName("BESTMET"), _
      System.ComponentModel.Description(""), _
      System.ComponentModel.Category("globale Attribute - ObjectData"), _
      System.ComponentModel.TypeConverter(GetType(BESTMET_Converter))> _
      Public Property BestMet() As String
         Get
            Return pBestMet
         End Get
         Set(ByVal Value As String)
            pBestMet = Value
         End Set
      End Property

      <System.ComponentModel.Browsable(True), _
      System.ComponentModel.DisplayName("ERFADAT"), _
      System.ComponentModel.Description("Erfassungsdatum (Format: JJJJMMTT)"), _
      System.ComponentModel.Category("globale Attribute - ObjectData")> _
      Public Property ErfaDat() As String
         Get
            Return pErfaDat
         End Get
         Set(ByVal Value As String)
            pErfaDat = Value
         End Set
      End Property

      ''' <summary>
      ''' ERFANAM_Converter offers a list of suggestions but, unlike BESTMET_Converter, also accepts
      ''' typed text that is not on the list.
      ''' </summary>
      <System.ComponentModel.Browsable(True), _
      System.ComponentModel.DisplayName("ERFANAM"), _
      System.ComponentModel.Description("Name des/der Ersteller(s)"), _
      System.ComponentModel.Category("globale Attribute - ObjectData"), _
      System.ComponentModel.TypeConverter(GetType(ERFANAM_Converter))> _
      Public Property ErfaNam() As String
         Get
            Return pErfaNam
         End Get
         Set(ByVal Value As String)
            pErfaNam = Value
         End Set
      End Property

      ''' <summary>
      ''' ReadOnly(True) blocks editing in the property grid. The value cannot change in any case,
      ''' because the getter returns a constant.
      ''' </summary>
      <System.ComponentModel.Browsable(True), _
      System.ComponentModel.ReadOnly(True), _
      System.ComponentModel.DisplayName("KATEGORIE"), _
      System.ComponentModel.Description(""), _
      System.ComponentModel.Category("globale Attribute - ObjectData")> _
      Public ReadOnly Property Kategorie() As String
         Get
            Return pKategorie
         End Get
      End Property

      <System.ComponentModel.Browsable(True), _
      System.ComponentModel.ReadOnly(True), _
      System.ComponentModel.DisplayName("GRUPPE"), _
      System.ComponentModel.Description(""), _
      System.ComponentModel.Category("globale Attribute - ObjectData")> _
      Public ReadOnly Property Gruppe() As String
         Get
            Return pGruppe
         End Get
      End Property

      <System.ComponentModel.Browsable(True), _
      System.ComponentModel.ReadOnly(True), _
      System.ComponentModel.DisplayName("HERKUNFT"), _
      System.ComponentModel.Description(""), _
      System.ComponentModel.Category("globale Attribute - ObjectData")> _
      Public ReadOnly Property Herkunft() As String
         Get
            Return pHerkunft
         End Get
      End Property

      ''' <summary>Ermittlung der Werte, welche als ObjectData geschrieben werden</summary>
      Friend Function getValues_ObjectData() As Dictionary(Of String, String)
         ' The keys are the ObjectData field names. A new dictionary is built on each call, so it
         ' always reflects the current property values, and Add would throw if a key were
         ' repeated.
         Dim lRet As New Dictionary(Of String, String)
         lRet.Add("BESTMET", pBestMet)
         lRet.Add("ERFADAT", pErfaDat)
         lRet.Add("ERFANAM", pErfaNam)
         lRet.Add("KATEGORIE", pKategorie)
         lRet.Add("GRUPPE", pGruppe)
         lRet.Add("HERKUNFT", pHerkunft)
         Return lRet
      End Function

      ''' <summary>Auswahlwerte für BESTMET</summary>
      Friend Class BESTMET_Converter
         Inherits System.ComponentModel.StringConverter

         ''' <summary>
         ''' Shared and built lazily on the first request, so every instance and every property grid
         ''' uses the same list of choices.
         ''' </summary>
         Friend Shared pTypes As Collection = Nothing

         ''' <summary>
         ''' Returning True makes the property grid accept only values from the standard list.
         ''' </summary>
         Public Overrides Function GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
         End Function

         Public Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
         End Function

         ''' <summary>
         ''' The property grid calls this when it opens the drop-down. The shared list is wrapped in
         ''' a new StandardValuesCollection on each call.
         ''' </summary>
         Public Overrides Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(getValueCollection())
         End Function

         Private Function getValueCollection() As Collection
            ' The list is filled only once. Later calls return the same collection, so any change
            ' made to pTypes through the Friend field shows up in every grid.
            If pTypes Is Nothing Then
               pTypes = New Collection
               pTypes.Add("Geodaesie")
               pTypes.Add("CAD")
            End If
            Return pTypes
         End Function
      End Class

      ''' <summary>Auswahlwerte für ERFANAM (freie Eingabe möglich)</summary>
      Friend Class ERFANAM_Converter
         Inherits System.ComponentModel.StringConverter

         Friend Shared pTypes As Collection = Nothing

         ''' <summary>
         ''' Returning False lets the user type a name that is not on the list, so the entries are
         ''' only shortcuts.
         ''' </summary>
         Public Overrides Function GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return False
         End Function

         Public Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
         End Function

         Public Overrides Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(getValueCollection())
         End Function

         Private Function getValueCollection() As Collection
            If pTypes Is Nothing Then
               pTypes = New Collection
               pTypes.Add("MusMa")
               pTypes.Add("BspAn")
               pTypes.Add("TstKl")
               pTypes.Add("DemUs")
            End If
            Return pTypes
         End Function
      End Class
   End Class

   ''' <summary>Klasse für Ausgabe von Objekten von Zeichnung in DGV und Konvert-Config</summary>
   <Serializable()> _
   Public Class DwgItem
      ''' <summary>
      ''' The source properties are read-only in the grid but can be set in code. DwgObjItem fills
      ''' them from the entity and DwgConvItem fills them from a grid row. They are the keys that
      ''' match drawing objects to conversion definitions.
      ''' </summary>
      Private pSourceLayoutname As String = ""
      <System.ComponentModel.Browsable(True),
      System.ComponentModel.ReadOnly(True),
      System.ComponentModel.DisplayName("LayoutName"), _
      System.ComponentModel.Description("Layoutname, in welchem das Objekt gespeichert ist"), _
      System.ComponentModel.Category("QuellInfo-Filter")> _
      Public Property SourceLayoutname() As String
         Get
            Return pSourceLayoutname
         End Get
         Set(ByVal Value As String)
            pSourceLayoutname = Value
         End Set
      End Property

      Private pSourceObjDxfName As String = ""
      <System.ComponentModel.Browsable(True),
      System.ComponentModel.ReadOnly(True),
      System.ComponentModel.DisplayName("ObjektTypName"), _
      System.ComponentModel.Description("Objekttyp"), _
      System.ComponentModel.Category("QuellInfo-Filter")> _
      Public Property SourceObjDxfName() As String
         Get
            Return pSourceObjDxfName
         End Get
         Set(ByVal Value As String)
            pSourceObjDxfName = Value
         End Set
      End Property

      Private pSourceObjLayerName As String = ""
      <System.ComponentModel.Browsable(True),
      System.ComponentModel.ReadOnly(True),
      System.ComponentModel.DisplayName("LayerName"), _
      System.ComponentModel.Description("Name des Layers, auf welchem das Objekt erzeugt wurde"), _
      System.ComponentModel.Category("QuellInfo-Filter")> _
      Public Property SourceObjLayerName() As String
         Get
            Return pSourceObjLayerName
         End Get
         Set(ByVal Value As String)
            pSourceObjLayerName = Value
         End Set
      End Property

      ''' <summary>
      ''' Stays empty unless the entity is exactly a BlockReference.
      ''' </summary>
      Private pSourceObjBlockName As String = ""
      <System.ComponentModel.Browsable(True), _
      System.ComponentModel.ReadOnly(True),
      System.ComponentModel.DisplayName("BlockName"), _
      System.ComponentModel.Description("Blockname (nur bei ObjektTypName = 'INSERT')"), _
      System.ComponentModel.Category("QuellInfo-Filter")> _
      Public Property SourceObjBlockName() As String
         Get
            Return pSourceObjBlockName
         End Get
         Set(ByVal Value As String)
            pSourceObjBlockName = Value
         End Set
      End Property

      ''' <summary>
      ''' Holds the distinct attribute tags as a comma-terminated list, for example PNR,HOEHE, so
      ''' the last tag is also followed by a comma.
      ''' </summary>
      Private pSourceObjAttNames As String = ""
      <System.ComponentModel.Browsable(True), _
      System.ComponentModel.ReadOnly(True),
      System.ComponentModel.DisplayName("Attributsbezeichnungen"), _
      System.ComponentModel.Description("Attributsbezeichnungen (nur bei ObjektTypName = 'INSERT')"), _
      System.ComponentModel.Category("QuellInfo-Filter")> _
      Public Property SourceObjAttNames() As String
         Get
            Return pSourceObjAttNames
         End Get
         Set(ByVal Value As String)
            pSourceObjAttNames = Value
         End Set
      End Property

   End Class


   ''' <summary>Verwaltung der gefundenen Objekte</summary>
   Public Class DwgObjItem
      Inherits DwgItem
      ''' <summary>Spaltenname der DWG-Konvert-Confgurations-Spalte (pDgv), mit welcher die Konvert-Definition gelistet wird</summary>
      Friend Const DwgConfItemColumnName As String = "DwgConvItem"

      ''' <summary>Objekt-Id des Objekts in der Zeichnung</summary>
      Friend pObjID As ObjectId

      'NEU
      ''' <summary>DataGridView, in welcher DwgObjItem geladen sind</summary>
      Friend Shared pDGV As DataGridView = Nothing

      Private pDwgName As String = ""

      Private pIsBlockRef As Boolean = False
      Private pHasAttributes As Boolean = False

      Private pDwgConvItemRow As DataGridViewRow = Nothing

      ''' <summary>Konstruktor mit Identifikation des Objekts via ObjID</summary>
      ''' <param name="ObjID">AcadObjekt-ID des Objekts, welches konvertiert werden sol</param>
      Friend Sub New(ByRef ObjID As ObjectId, ByRef TrAct As Transaction)
         ' Reads the entity and fills the DwgItem source properties. It then merges itself into a
         ' row of the object grid and links that row to a matching conversion definition. Both
         ' shared grids must already be initialised.
         Try
            pObjID = ObjID
            pDwgName = pObjID.Database.Filename

            ' The DXF class name, such as INSERT or LWPOLYLINE, is read from the id without
            ' opening the object. convertItem later uses it to pick the conversion method.
            SourceObjDxfName = ObjID.ObjectClass.DxfName
            Dim lEnt As Entity = getObjectByObjectID(TrAct, ObjID)

            'LayoutName ermitteln
            Dim lLayOwnerId As ObjectId = lEnt.OwnerId
            ' The owner is the block table record that holds the entity. For model space and paper
            ' layouts the layout's name is stored, for example Model; for any other owner record
            ' the block definition's own name is used.
            Dim lOwner As DBObject = getObjectByObjectID(TrAct, lLayOwnerId)
            If TypeOf lOwner Is BlockTableRecord Then
               Dim lBlockTableRecord As BlockTableRecord = DirectCast(lOwner, BlockTableRecord)
               If lBlockTableRecord.IsLayout Then
                  Dim lLayout As Layout = DirectCast(getObjectByObjectID(TrAct, lBlockTableRecord.LayoutId), Layout)
                  SourceLayoutname = lLayout.LayoutName
               Else
                  SourceLayoutname = lBlockTableRecord.Name
               End If
            End If

            'Layer
            SourceObjLayerName = lEnt.Layer

            'BlockName ermitteln
            If lEnt.GetType.Equals(GetType(BlockReference)) Then
               ' The check above compares exact types, so only a plain BlockReference sets this
               ' flag. Derived types are treated like any other entity and get no block name or
               ' attribute tags.
               pIsBlockRef = True
               Dim lBlkRef As BlockReference = DirectCast(lEnt, BlockReference)

               SourceObjBlockName = lBlkRef.Name

               'Ermittlung der Attributsbezeichnungen des Quellblocks
               If Not lBlkRef.AttributeCollection Is Nothing AndAlso lBlkRef.AttributeCollection.Count > 0 Then
                  pHasAttributes = True

                  ' Reset before collecting so that the list holds only the tags of this
                  ' reference.
                  SourceObjAttNames = ""
                  For Each lAttId As ObjectId In lBlkRef.AttributeCollection
                     If lAttId.IsValid AndAlso Not lAttId.IsErased Then
                        Dim lAttRef As AttributeReference = DirectCast(getObjectByObjectID(TrAct, lAttId), AttributeReference)

                        'eintragen, falls noch nicht geschehen
                        If Not ("," & SourceObjAttNames & ",").Contains("," & lAttRef.Tag & ",") Then
                           ' Wrapping both the list and the tag in commas matches whole tags only.
                           ' Example: with the list PNR, and the tag PN, the probe string ,PNR,,
                           ' does not contain ,PN,, so PN is added. A second PNR is found and
                           ' skipped.
                           SourceObjAttNames = SourceObjAttNames & lAttRef.Tag & ","
                        End If
                     End If
                  Next
               End If

            End If

            'Eintrag in DataGridView (pDGV)
            Dim lNewDGVRow As DataGridViewRow = Nothing
            ' The array carries a count of 0 and the button text NEU. It becomes the row only if
            ' no existing row matches; the count is then corrected below, and the text changes to
            ' EDIT once a link is found.
            Dim lColValues() As String = getDgvColumnData()

            'Pruefung, ob Zeile bereits vorhanden (NUR die Spalten vergleichen, die zur Identifikation gegeben waren. Darf NIE mehr als 1 Zeile treffen
            For Each lDGVRow As DataGridViewRow In pDGV.Rows
               Dim lIstGleich As Boolean = True
               ' With the seven columns set by initDgv, the loop covers columns 1 to 4: layout,
               ' layer, object type and block name. The count column 0, the attribute column 5 and
               ' the button column 6 are left out, so block references that differ only in their
               ' attribute tags share a row.
               For lCol As Integer = 1 To pDGV.Columns.Count - 3
                  'Cells[0] NIE mitvergleichen!!
                  If lDGVRow.Cells(lCol).Value.ToString <> lColValues(lCol) Then
                     lIstGleich = False
                     Exit For
                  End If
               Next
               If lIstGleich Then
                  ' The first matching row is taken. Merging relies on rows being unique on these
                  ' four columns.
                  lNewDGVRow = lDGVRow
                  Exit For
               End If
            Next

            If lNewDGVRow Is Nothing Then       'Neue Zeile erzeugen
               ' Rows.Add returns the index of the new row. The count cell's Tag then starts the
               ' list of items that this row stands for.
               Dim lAddAt As Integer = pDGV.Rows.Add(lColValues)
               lNewDGVRow = pDGV.Rows(lAddAt)
               lNewDGVRow.Cells(0).Tag = New List(Of HMapDwgConvert.DwgObjItem)
            End If

            'Objekt als InputData für Cells(0) hinzufügen
            DirectCast(lNewDGVRow.Cells(0).Tag, List(Of HMapDwgConvert.DwgObjItem)).Add(Me)

            ' The count cell shows how many entities the row groups. Example: the third LINE found
            ' on the same layout and layer sets it to 3.
            lNewDGVRow.Cells(0).Value = DirectCast(lNewDGVRow.Cells(0).Tag, List(Of HMapDwgConvert.DwgObjItem)).Count

            'Farbinfo (fehlende Konvertdaten bzw. vorhandene Konvertdaten aktualisieren)
            If lNewDGVRow.Cells(DwgConfItemColumnName).Tag Is Nothing Then
               ' Only rows with no link yet search the conversion grid. That grid has no count
               ' column, so its column lCol-1 is compared with column lCol here: conversion
               ' columns 0 to 3 against object columns 1 to 4. The first match is stored in the
               ' button cell's Tag, and the button text becomes EDIT.
               For Each lDGVRow As DataGridViewRow In DwgConvItem.pDGV.Rows
                  Dim lIstGleich As Boolean = True
                  For lCol As Integer = 1 To pDGV.Columns.Count - 3
                     'Cells[0] NIE mitvergleichen!!
                     If lDGVRow.Cells(lCol - 1).Value.ToString <> lNewDGVRow.Cells(lCol).Value.ToString Then
                        lIstGleich = False
                        Exit For
                     End If
                  Next
                  If lIstGleich Then
                     lNewDGVRow.Cells(DwgConfItemColumnName).Tag = lDGVRow
                     lNewDGVRow.Cells(DwgConfItemColumnName).Value = "EDIT"       'TXT_TAG_EDITDATA
                     Exit For
                  End If
               Next
            End If

            'Pruefung, ob DwgItem der Konvertdefinition zugeordnet werden kann
            If lNewDGVRow.Cells(DwgConfItemColumnName).Tag Is Nothing Then
               ' Rows that are still unlinked are painted red. The DwgConvItem constructor that
               ' takes a row resets this colour when a definition is created for it.
               For Each lCell As DataGridViewCell In lNewDGVRow.Cells
                  lCell.Style.BackColor = Color.Red
               Next
            End If

         Catch ex As Exception
            ' The id is cleared and the error is passed on, so getDrawingObjects reports it with
            ' the object's handle and leaves this item out of its list.
            pObjID = ObjectId.Null
            Throw
         End Try

      End Sub

      ''' <summary>Ident, ob DwgObjItem gültig</summary>
      Friend Function isValid() As Boolean
         ' False when the constructor cleared the id after a failure.
         isValid = pObjID.IsValid
      End Function

      ''' <summary>Ident, ob es sich beim ObjItem mit BlockReference handelt</summary>
      Friend Function isBlockReference() As Boolean
         isBlockReference = pIsBlockRef
      End Function

      ''' <summary>Ident, ob das BlockReference Attribute haelt</summary>
      Friend Function hasAttributes() As Boolean
         hasAttributes = pHasAttributes
      End Function

      ''' <summary>Markierung bzw. Einblenden (quasi "suchen") des Objekts in der Zeichnung</summary>
      Friend Function highlight(ByRef TrAct As Transaction) As Boolean
         ' Returns True once Highlight has run, and False if the id cannot be opened as an Entity
         ' in the given transaction.
         highlight = True
         Try
            ' The caller supplies an open transaction on the drawing that was scanned, because
            ' pObjID belongs to that database.
            Dim lObj As Entity = DirectCast(getObjectByObjectID(TrAct, pObjID), Entity)
            lObj.Highlight()
         Catch ex As Exception
            highlight = False
         End Try
      End Function

      'NEU 20.10.2010
      ''' <summary>Initialisierung der pDgv-DataGridView für ConfControl (BlockList)</summary>
      ''' <param name="DGV">ConfControl (Listen-)DataGridView</param>
      Friend Shared Sub initDgv(ByRef DGV As DataGridView)
         ' Stores the grid in the shared field used by getDrawingObjects and by every DwgObjItem
         ' constructor, then rebuilds its columns. It must run before any scan.
         pDGV = DGV
         'Kopfdaten aufbauen
         pDGV.DataSource = Nothing

         ' DataSource is set to Nothing first, because a data-bound DataGridView does not allow
         ' rows and columns to be cleared or added by hand.
         pDGV.Rows.Clear()
         pDGV.Columns.Clear()

         'DataGridView - fuer DwgObjItemList
         pDGV.Columns.Add("Anz", "Anz.")         'Tags: TXT_ANZSEL & cFlagDGVCopyDgvToClipBoard
         ' This column order must stay in step with getDgvColumnData and with the index ranges
         ' used in the constructor's comparisons. The DwgConvItem row constructor also reads these
         ' column names as keys.
         pDGV.Columns.Add("SourceLayoutName", "Layout")
         pDGV.Columns.Add("SourceObjLayerName", "Layername")
         pDGV.Columns.Add("SourceObjDxfName", "ObjektTypName")
         pDGV.Columns.Add("SourceObjBlockName", "Blockname")
         pDGV.Columns.Add("SourceObjAttNames", "Attribute")
         ' The last column is a button column named DwgConvItem. Its Tag links the row to its
         ' conversion row, and its text shows NEU or EDIT.
         Dim lAddCol As DataGridViewColumn = New DataGridViewButtonColumn
         lAddCol.Name = DwgConfItemColumnName : lAddCol.HeaderText = "Konvert."         'TXT_STRING_CONF_TNAM
         pDGV.Columns.Add(lAddCol)

         pDGV.Columns(0).Width = 30            'Anzahl
         pDGV.Columns(1).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
         pDGV.Columns(2).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
         pDGV.Columns(3).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
         pDGV.Columns(4).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
         pDGV.Columns(5).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
         pDGV.Columns(6).Width = 60

      End Sub

      ''' <summary>Ermittlung der zu schreibenden Datenwerthe fuer DataGridView (bzw. Config-Objekt) </summary>
      ''' <returns>Datenwertearray passend zu pDgv.ColumnCount (unbestimmt, in Schleife "pDGV.ColumnCount, besser dynamisch mit .length durchgehen</returns>
      Private Function getDgvColumnData() As String()
         ' Declared with an upper bound of ColumnCount, so the array has one slot more than the
         ' grid has columns. The seven values fill indices 0 to 6 in column order, and the last
         ' slot stays Nothing.
         Dim lRet(pDGV.ColumnCount) As String
         Dim lCnt As Integer = 0
         ' The count starts at 0 because the constructor sets the real count after adding the item
         ' to the row's list.
         lRet(lCnt) = "0" : lCnt += 1                         'wird von der aufrufenden Routine bedarfsweise angepasst
         lRet(lCnt) = Me.SourceLayoutname : lCnt += 1
         lRet(lCnt) = Me.SourceObjLayerName : lCnt += 1
         lRet(lCnt) = Me.SourceObjDxfName : lCnt += 1
         lRet(lCnt) = Me.SourceObjBlockName : lCnt += 1
         lRet(lCnt) = Me.SourceObjAttNames : lCnt += 1
         lRet(lCnt) = "NEU"                                  'TXT_DWGCONV_SETSTATE_NEW
         Return lRet
      End Function

   End Class


   ''' <summary>Verwaltung der Konvertierungsobjekte für Dwg-nach-Dwg-Konvertierung</summary>
   <Serializable()> _
   Public Class DwgConvItem
      Inherits DwgItem
      'Include All Features of DwgItem

      'NEU
      Friend Shared pDGV As DataGridView = Nothing

      ''' <summary>
      ''' Cache for getZValuesByAttNames: the last collection built, the attribute-name string it
      ''' was built for, and the transaction it was built in. The cache is reused only when both the
      ''' string and the transaction match.
      ''' </summary>
      Private pLastPntColl As Collection = Nothing
      Private pLastPntColl_HeightAttributesStr As String = ""
      ''' <summary>Transaktion der Konvertierung, in welcher pLastPntColl ermittelt wurde</summary>
      Private pLastPntColl_TrAct As Transaction = Nothing

      ''' <summary>
      ''' Leaves every property at its default and adds no grid row.
      ''' </summary>
      Public Sub New()
      End Sub

      ''' <summary>Konstruktor mit Übernahme der Quellinfos aus einer Zeile der DwgObjItem-Liste</summary>
      ''' <param name="DwgObjItemRow">Zeile der DwgObjItem-DataGridView</param>
      Public Sub New(ByRef DwgObjItemRow As DataGridViewRow)
         ' Copies the four source keys from the object row by column name. SourceObjAttNames is
         ' not copied, and a cell with no value leaves the default empty string.
         If Not DwgObjItemRow.Cells("SourceLayoutName").Value Is Nothing Then
            SourceLayoutname = DwgObjItemRow.Cells("SourceLayoutName").Value.ToString
         End If
         If Not DwgObjItemRow.Cells("SourceObjLayerName").Value Is Nothing Then
            SourceObjLayerName = DwgObjItemRow.Cells("SourceObjLayerName").Value.ToString
         End If
         If Not DwgObjItemRow.Cells("SourceObjDxfName").Value Is Nothing Then
            SourceObjDxfName = DwgObjItemRow.Cells("SourceObjDxfName").Value.ToString
         End If
         If Not DwgObjItemRow.Cells("SourceObjBlockName").Value Is Nothing Then
            SourceObjBlockName = DwgObjItemRow.Cells("SourceObjBlockName").Value.ToString
         End If

         'in Konvert-Liste eintragen und mit DwgObjItem-Zeile verbinden
         Dim lNewRow As DataGridViewRow = addToDgv()
         ' The new conversion row is stored in the object row's button Tag. This is the same link
         ' the DwgObjItem constructor sets when it finds an existing definition.
         DwgObjItemRow.Cells("DwgConvItem").Tag = lNewRow
         DwgObjItemRow.Cells("DwgConvItem").Value = "EDIT"

         'Farbmarkierung zurücksetzen
         For Each lCell As DataGridViewCell In DwgObjItemRow.Cells
            ' Resets the red marking of unlinked rows to the grid's default back colour.
            If lCell.Style.BackColor <> DwgObjItemRow.DataGridView.DefaultCellStyle.BackColor Then
               lCell.Style.BackColor = DwgObjItemRow.DataGridView.DefaultCellStyle.BackColor
            End If
         Next
      End Sub

      ''' <summary>Eintrag des Konvertierungsobjekts in die pDgv-DataGridView</summary>
      ''' <returns>neu erzeugte Zeile</returns>
      Friend Function addToDgv() As DataGridViewRow
         ' Requires DwgConvItem.initDgv to have set the shared conversion grid first.
         Dim lAddAt As Integer = pDGV.Rows.Add(getDgvColumnData())
         ' Making the first cell current selects the new row, so the definition just added is the
         ' one shown.
         pDGV.CurrentCell = pDGV.Rows(lAddAt).Cells(0)
         ' The row Tag holds this item, so a row can be mapped back to its DwgConvItem.
         pDGV.Rows(lAddAt).Tag = Me
         Return pDGV.Rows(lAddAt)
      End Function


      ''' <summary>
      ''' The target type is picked from ObjTypeNameConverter. Together with SourceObjDxfName it
      ''' selects the method that convertItem calls.
      ''' </summary>
      Private pDestObjDxfName As String = ""
      <System.ComponentModel.Browsable(True), _
      System.ComponentModel.DisplayName("ObjektTypName"), _
      System.ComponentModel.Description("Objekttyp, der erzeugt werden muss"), _
      System.ComponentModel.Category("Ziel"), _
      System.ComponentModel.TypeConverter(GetType(ObjTypeNameConverter))> _
      Public Property DestObjDxfName() As String
         Get
            Return pDestObjDxfName
         End Get
         Set(ByVal Value As String)
            pDestObjDxfName = Value
         End Set
      End Property

      ''' <summary>
      ''' getDestLayerID resolves this name in the destination drawing for every converted object.
      ''' </summary>
      Private pDestObjLayerName As String = ""
      <System.ComponentModel.Browsable(True), _
      System.ComponentModel.DisplayName("LayerName"), _
      System.ComponentModel.Description("Name des Layers, auf welchem das Objekt erzeugt wurde"), _
      System.ComponentModel.Category("Ziel"), _
      System.ComponentModel.TypeConverter(GetType(LayerNameConverter))> _
      Public Property DestObjLayerName() As String
         Get
            Return pDestObjLayerName
         End Get
         Set(ByVal Value As String)
            pDestObjLayerName = Value
         End Set
      End Property

      ''' <summary>
      ''' The block definition inserted for INSERT sources. Its choices come from
      ''' BlockNameConverter.pBlockNames.
      ''' </summary>
      Private pDestObjBlockName As String = ""
      <System.ComponentModel.Browsable(True), _
      System.ComponentModel.DisplayName("BlockName"), _
      System.ComponentModel.Description("Blockname (nur bei ObjektTypName = 'INSERT')"), _
      System.ComponentModel.Category("Ziel (BlockDefinitionen)"), _
      System.ComponentModel.TypeConverter(GetType(BlockNameConverter))> _
      Public Property DestObjBlockName() As String
         Get
            Return pDestObjBlockName
         End Get
         Set(ByVal Value As String)
            pDestObjBlockName = Value
         End Set
      End Property

      Private pDestObjAttNames As String = ""
      <System.ComponentModel.Browsable(True), _
      System.ComponentModel.ReadOnly(True),
      System.ComponentModel.DisplayName("Attributsbezeichnungen"), _
      System.ComponentModel.Description("Attributsbezeichnungen (nur bei ObjektTypName = 'INSERT')"), _
      System.ComponentModel.Category("Ziel (BlockDefinitionen)")> _
      Public Property DestObjAttNames() As String
         Get
            Return pDestObjAttNames
         End Get
         Set(ByVal Value As String)
            pDestObjAttNames = Value
         End Set
      End Property

      ''' <summary>
      ''' Parsed line by line in convertItem_INSERT_to_INSERT. Each line has the form
      ''' Target=&lt;&lt;Source&gt;&gt;, where the source is an attribute of the source block or a
      ''' globalVariables property.
      ''' </summary>
      Private pDestBlockAttConverts As String = ""
      <System.ComponentModel.Browsable(True), _
      System.ComponentModel.DisplayName("Block Attributsbefüllung"), _
      System.ComponentModel.Description("Angaben, wie im Zielblock die Attribute zu befüllen sind, dabei wird das Attribut im neuen Block angegeben und nachfolgend der Wert, aus welchem dieses zu befüllen ist (Mehrfachangaben in mehreren Zeilen teilen)." & vbCrLf & _
      "Beispiel um aus dem Quellblock den Attributsinhalt von PNR in den Zielblock in das Attribut PUNKT zu schreiben:" & vbCrLf & _
      "PUNKT=<<ATT:PNR>>" & vbCrLf & _
      "...und für den Zugriff auf globale Attribute (das Datum aus dem Dialog 'globale Attribute' in das Attribut PPDAT schreiben:" & vbCrLf & _
      "PPDAT=<<GLOBAL:Datum>>"), _
      System.ComponentModel.Category("Ziel (BlockDefinitionen)"), _
      System.ComponentModel.Editor(GetType(System.ComponentModel.Design.MultilineStringEditor), GetType(System.Drawing.Design.UITypeEditor))> _
      Public Property DestBlockAttConverts() As String
         Get
            Return pDestBlockAttConverts
         End Get
         Set(ByVal Value As String)
            pDestBlockAttConverts = Value
         End Set
      End Property

      ''' <summary>
      ''' Holds one of the ZType constants. Each convert method branches on it to decide how Z is
      ''' set.
      ''' </summary>
      Private pDestZType As String = ""
      <System.ComponentModel.Browsable(True), _
      System.ComponentModel.DisplayName("Z-Wert"), _
      System.ComponentModel.Description("Legt fest, ob ein Objekt auf Z=0, auf Z von Attribut-Höhe, von Dgm-Höhe oder von der Originalgeometrie kommt"), _
      System.ComponentModel.Category("Ziel (3D)"), _
      System.ComponentModel.TypeConverter(GetType(ZTypeConverter))> _
      Public Property DestZType() As String
         Get
            Return pDestZType
         End Get
         Set(ByVal Value As String)
            pDestZType = Value
         End Set
      End Property

      ''' <summary>
      ''' Used only by the attribute Z mode. It is a list of tag names separated by commas or
      ''' semicolons.
      ''' </summary>
      Private pDestZType_AttName As String = ""
      <System.ComponentModel.Browsable(True), _
      System.ComponentModel.DisplayName("Z-Wert Attribut der Höhenangabe"),
      System.ComponentModel.Description("Attribut des Quellblocks, aus welchem die Höhe auszulesen ist. Nur gültig für DestZType = 'Z = Wert aus Attribut-Höhe (eines VM-Blocks)'" & vbCrLf & _
      "Mehrfachangaben (nur in Ausnahmefällen, z.B. um 2D-Poly zu 3D-Poly zu konvertieren, durch Komma getrennt)"), _
      System.ComponentModel.Category("Ziel (3D)")> _
      Public Property DestZType_AttName() As String
         Get
            Return pDestZType_AttName
         End Get
         Set(ByVal Value As String)
            pDestZType_AttName = Value
         End Set
      End Property


      ''' <summary>
      ''' -1 means unset. The setter accepts only -1 or a positive value.
      ''' </summary>
      Private pDestBlockScaleAbsolut As Double = -1
      <System.ComponentModel.Browsable(True), _
      System.ComponentModel.DisplayName("BlockSkalierung absolut"), _
      System.ComponentModel.Description("Blockskalierung absolut: der eingefügte Block wird mit diesem Skalierfaktor eingesetzt; ist der Wert -1, wird dieser nicht berücksichtigt" & vbCrLf &
         "Sind beide Eigenschaften angegeben ('" & cDwgConvItem_DestBlockScaleAbsolut & "' und '" & cDwgConvItem_DestBlockScaleRelative & "'), dann gilt der Absolutwert!"),
      System.ComponentModel.Category("Ziel (BlockDefinitionen)")> _
      Public Property DestBlockScaleAbsolut() As Double
         Get
            Return pDestBlockScaleAbsolut
         End Get
         Set(ByVal Value As Double)
            ' A rejected value, such as 0 or -2, brings up a message box and leaves the old value
            ' in place. No exception is thrown.
            If Value > 0 OrElse Value = -1 Then
               pDestBlockScaleAbsolut = Value
            Else
               MsgBox("ungültiger Wert für '" & cDwgConvItem_DestBlockScaleAbsolut & "', erlaubte Werte sind -1 oder >0")
            End If
         End Set
      End Property

      Private pDestBlockScaleRelative As Double = -1
      <System.ComponentModel.Browsable(True), _
      System.ComponentModel.DisplayName("BlockSkalierung relativ"), _
      System.ComponentModel.Description("Blockskalierung relativ: der eingefügte Block übernimmt die Skalierung des Quellblocks * diesem Faktor; ist der Wert -1, wird dieser nicht berücksichtigt" & vbCrLf &
         "Sind beide Eigenschaften angegeben ('" & cDwgConvItem_DestBlockScaleAbsolut & "' und '" & cDwgConvItem_DestBlockScaleRelative & "'), dann gilt der Absolutwert!"),
      System.ComponentModel.Category("Ziel (BlockDefinitionen)")> _
      Public Property DestBlockScaleRelative() As Double
         Get
            Return pDestBlockScaleRelative
         End Get
         Set(ByVal Value As Double)
            ' Same rule as for the absolute scale: only -1 or a value above zero is stored.
            If Value > 0 OrElse Value = -1 Then
               pDestBlockScaleRelative = Value
            Else
               MsgBox("ungültiger Wert für '" & cDwgConvItem_DestBlockScaleRelative & "', erlaubte Werte sind -1 oder >0")
            End If
         End Set
      End Property

      ''' <summary>Ident, ob Klasse alle Pflichtdatenangaben hat</summary>
      Friend Function hasAllInfos() As Boolean
         ' Only the target type and the target layer must be non-empty. Block name, Z mode and
         ' scales are not checked.
         hasAllInfos = (Not pDestObjDxfName Is Nothing AndAlso pDestObjDxfName.Length > 0) AndAlso (Not pDestObjLayerName Is Nothing AndAlso pDestObjLayerName.Length > 0)
      End Function

      ''' <summary>Konvertierung des Objekts in neues Objekt in anderer Zeichnung.</summary>
      Friend Function convertItem(ByRef MapProj As Object, ByRef SourceObj As HMapDwgConvert.DwgObjItem, ByRef SourceTrAct As Transaction, ByRef DestAcadDocDB As Database, ByRef DestTrAct As Transaction, ByRef GlobalVars As HMapDwgConvert.globalVariables) As Boolean
         ' Stays False unless the chosen method reports success. Unsupported combinations are
         ' logged and also return False.
         convertItem = False
         Try
            ' Dispatch is on the source DXF name first. INSERT always goes to the block method,
            ' whatever DestObjDxfName holds; LWPOLYLINE branches on the target type; LINE can only
            ' go to LINE.
            Select Case SourceObj.SourceObjDxfName
               Case cDXFName_INSERT     'ist Block
                  convertItem = convertItem_INSERT_to_INSERT(MapProj, SourceObj, SourceTrAct, DestAcadDocDB, DestTrAct, GlobalVars)

               Case cDXFName_LWPOLYLINE    'Polylinie
                  Select Case DestObjDxfName
                     Case cDXFName_LWPOLYLINE        'versuchen eine Polylinie in eine Polylinie zu konvertieren
                        convertItem = convertItem_LWPOLYLINE_to_LWPOLYLINE(MapProj, SourceObj, SourceTrAct, DestAcadDocDB, DestTrAct, GlobalVars)
                     Case cDXFName_3DPOLYLINE        'versuchen eine Polylinie in eine Polylinie3D zu konvertieren
                        convertItem = convertItem_LWPOLYLINE_to_3DPOLYLINE(MapProj, SourceObj, SourceTrAct, DestAcadDocDB, DestTrAct, GlobalVars)
                     Case cDXFName_LINE              'Polylinie in eine Linie von ihrem Anfangs- zu ihrem Endpunkt
                        ' Reuses the line method, which reads only the curve's start and end
                        ' points, so the intermediate vertices of the polyline are dropped.
                        convertItem = convertItem_LINE_to_LINE(MapProj, SourceObj, SourceTrAct, DestAcadDocDB, DestTrAct, GlobalVars)
                     Case Else
                        Call TORTERIOMessaging.MessageAdd("Fehler bei Objektkonvertierung aufgetreten, Konvertierung von " & cDXFName_LWPOLYLINE & " nach " & DestObjDxfName & " nicht unterstützt, bitte an TORTERIO-Solutions GmbH übermitteln", "TORTERIO.HMap.HMapDwgConvert.DwgConvItem.convertItem", Nothing, True, TORTERIOMessaging.MsgTypes.F)
                  End Select

               Case cDXFName_LINE          'Linie kann von Linie oder Polyline kommen (z.B. SsHinweisLinien)
                  Select Case DestObjDxfName
                     Case cDXFName_LINE        'versuchen eine Linie in eine Linie zu konvertieren
                        convertItem = convertItem_LINE_to_LINE(MapProj, SourceObj, SourceTrAct, DestAcadDocDB, DestTrAct, GlobalVars)

                     Case Else
                        Call TORTERIOMessaging.MessageAdd("Fehler bei Objektkonvertierung aufgetreten, Konvertierung von " & cDXFName_LINE & " nach " & DestObjDxfName & " nicht unterstützt, bitte an TORTERIO-Solutions GmbH übermitteln", "TORTERIO.HMap.HMapDwgConvert.DwgConvItem.convertItem", Nothing, True, TORTERIOMessaging.MsgTypes.F)
                  End Select

               Case Else
                  Call TORTERIOMessaging.MessageAdd("Fehler bei Objektkonvertierung aufgetreten, Konvertierung von " & SourceObj.SourceObjDxfName & " nicht unterstützt, bitte an TORTERIO-Solutions GmbH übermitteln", "TORTERIO.HMap.HMapDwgConvert.DwgConvItem.convertItem", Nothing, True, TORTERIOMessaging.MsgTypes.F)
            End Select

         Catch ex As Exception
            ' Exceptions from the conversion methods are caught here, logged together with the
            ' exception, and turned into False.
            Call TORTERIOMessaging.MessageAdd("Fehler bei Objektkonvertierung aufgetreten", "TORTERIO.HMap.HMapDwgConvert.DwgConvItem.convertItem", ex, True)
            convertItem = False
         End Try

      End Function

      ''' <summary>Konvertierung der Quell-Blockreferenz in eine Block-Referenz in der Ziel-Zeichnung</summary>
      ''' <param name="MapProj">MAP3D-Projekt</param>
      ''' <param name="SourceObj">Zu kopierendes DwgObjItem</param>
      ''' <param name="SourceTrAct">SourceTraAct der Quellzeichnung</param>
      ''' <param name="DestAcadDocDB">Zielzeichnung</param>
      ''' <param name="DestTrAct">DestTraAct der Zielzeichnung</param>
      ''' <returns>Ident, ob Create ordnungsgemäss erfolgte</returns>
      Private Function convertItem_INSERT_to_INSERT(ByRef MapProj As Object, _
                                                    ByRef SourceObj As DwgObjItem, _
                                                    ByRef SourceTrAct As Transaction, _
                                                    ByRef DestAcadDocDB As Database, _
                                                    ByRef DestTrAct As Transaction, _
                                                    ByRef GlobalVars As HMapDwgConvert.globalVariables) As Boolean
         ' lObjID starts as ObjectId.Null. If no Z branch inserts a block, IsValid below is False
         ' and the function returns False without writing attributes or ObjectData.
         convertItem_INSERT_to_INSERT = False
         Dim lObjID As ObjectId

         'definieren
         Dim lAcadBlkRef As BlockReference = CType(getObjectByObjectID(SourceTrAct, SourceObj.pObjID, OpenMode.ForRead), BlockReference)

         ' The destination model space is opened for write because the new reference is appended
         ' to it.
         Dim lDestModSp As BlockTableRecord = getDestSpace(DestAcadDocDB, DestTrAct, OpenMode.ForWrite)
         Dim lDestLayerID As ObjectId = getDestLayerID(DestAcadDocDB, DestTrAct)
         ' Position, scale and rotation are taken from the source reference. Only the block name,
         ' the layer and, where set, the scale or Z change.
         Dim lDestBlockInsertPnt As Point3d = lAcadBlkRef.Position
         Dim lDestBlockScale As Scale3d = lAcadBlkRef.ScaleFactors

         'ggf. Scale übersteuern / anpassen
         If Me.DestBlockScaleAbsolut > 0 Then         'absolut
            ' The absolute scale wins over the relative one. With absolute 2 the result is (2,2,2)
            ' whatever the source scale; with absolute -1 and relative 0.5, a source scale of
            ' (4,4,1) becomes (2,2,0.5). With both at -1 the source scale is kept.
            lDestBlockScale = New Scale3d(Me.DestBlockScaleAbsolut, Me.DestBlockScaleAbsolut, Me.DestBlockScaleAbsolut)
         ElseIf Me.DestBlockScaleRelative > 0 Then    'relativ
            lDestBlockScale = New Scale3d(lAcadBlkRef.ScaleFactors.X * Me.DestBlockScaleRelative, lAcadBlkRef.ScaleFactors.Y * Me.DestBlockScaleRelative, lAcadBlkRef.ScaleFactors.Z * Me.DestBlockScaleRelative)
         End If

         'Z-Wert setzen
         Select Case Me.DestZType
            Case cDwgConvItem_DestZType_Z0
               ' X and Y are kept and Z is forced to 0.
               lDestBlockInsertPnt = New Point3d(lDestBlockInsertPnt.X, lDestBlockInsertPnt.Y, 0)
               lObjID = BlockRefInsert(DestTrAct, lDestModSp, Me.DestObjBlockName, lDestBlockInsertPnt, lDestLayerID, lDestBlockScale, lAcadBlkRef.Rotation, True)

            Case cDwgConvItem_DestZType_ZIsOriginal
               ' The source insertion point is used unchanged, including its Z.
               lObjID = BlockRefInsert(DestTrAct, lDestModSp, Me.DestObjBlockName, lDestBlockInsertPnt, lDestLayerID, lDestBlockScale, lAcadBlkRef.Rotation, True)

            Case cDwgConvItem_DestZType_ZInAttr
               ' An empty attribute list skips the insert entirely, so nothing is created in this
               ' mode.
               If Not Me.DestZType_AttName Is Nothing AndAlso Me.DestZType_AttName.Trim.Length > 0 Then
                  ' Commas and semicolons are both accepted as separators. Example: HOEHE,Z;H
                  ' gives three names, tried in that order.
                  Dim lAtts() As String = Me.DestZType_AttName.Replace(",", ";").Split(New Char() {";"c})

                  Dim lNewZ As String = ""
                  For Each lAtt As String In lAtts
                     If lAtt.Trim.Length > 0 Then
                        lNewZ = BlockRefGetAttValue(SourceTrAct, lAcadBlkRef.AttributeCollection, lAtt)
                        ' The first attribute with non-blank text wins, and the remaining names
                        ' are not read.
                        If lNewZ.Trim.Length > 0 Then       'erstes Attribut mit Wert
                           Exit For
                        End If
                     End If
                  Next

                  'Z-Wert aus ObjektData ermitteln (falls noch keine Höhe ermittelt werden konnte
                  If lNewZ = "" Then
                     'Infos aus ObjectData ermitteln
                     Dim lModSp As BlockTableRecord = getModelSpace(SourceTrAct, SourceObj.pObjID.Database)
                     ' When none of this block's attributes held a height, the heights collected
                     ' from all model-space blocks with these tags are searched for one at the
                     ' same X/Y, rounded to three decimals.
                     Dim lPntDat As Collection = getZValuesByAttNames(SourceTrAct, lModSp, Me.DestZType_AttName)
                     If lPntDat.Contains(ZPointValue.getKey(lDestBlockInsertPnt.X, lDestBlockInsertPnt.Y)) Then
                        Dim lZValDat As ZPointValue = CType(lPntDat.Item(ZPointValue.getKey(lDestBlockInsertPnt.X, lDestBlockInsertPnt.Y)), ZPointValue)
                        lNewZ = lZValDat.pPnt.Z.ToString
                     End If
                  End If

                  ' Val reads a leading number with a period as the decimal separator, so a comma
                  ' is turned into a period first: 12,5 becomes 12.5. Text without a leading
                  ' number gives 0.
                  Dim lZVal As Double = Val(lNewZ.Replace(",", "."))

                  lDestBlockInsertPnt = New Point3d(lDestBlockInsertPnt.X, lDestBlockInsertPnt.Y, lZVal)
                  lObjID = BlockRefInsert(DestTrAct, lDestModSp, Me.DestObjBlockName, lDestBlockInsertPnt, lDestLayerID, lDestBlockScale, lAcadBlkRef.Rotation, True)
               End If

            ' No block is inserted for the Dgm-height type, so the function returns False.
            Case cDwgConvItem_DestZType_ZInDgmHoehe

            Case Else
               ' Any other DestZType value is logged, and nothing is inserted.
               Call TORTERIOMessaging.MessageAdd("Konvertierung von '" & cDXFName_INSERT & "' nach '" & Me.DestObjDxfName & "' ist nicht implementiert", "TORTERIO.HMap.HMapDwgConvert.DwgConvItem.convertItem_INSERT", Nothing, True)
         End Select

         If lObjID.IsValid Then
            Dim lAcadBlkRef_Dest As BlockReference

            'Blockattribute übertragen (falls neue Attribute zu generieren sind) - Dest-Attribute existieren noch nicht!
            If Me.DestBlockAttConverts.Trim.Length > 0 Then
               ' The new reference is read back through the destination transaction. Attribute
               ' lines are processed only when the reference has attributes.
               lAcadBlkRef_Dest = CType(DestTrAct.GetObject(lObjID, OpenMode.ForRead), BlockReference)
               If Not lAcadBlkRef_Dest.AttributeCollection Is Nothing AndAlso lAcadBlkRef_Dest.AttributeCollection.Count > 0 Then
                  ' Carriage returns are removed and the text is split on line feeds, so both CRLF
                  ' and LF line ends from the multiline editor work. Blank lines and lines without
                  ' = are skipped.
                  Dim lAttLines() As String = Split(Me.DestBlockAttConverts.Replace(vbCr, ""), vbLf)
                  For Each lAttLine As String In lAttLines
                     If lAttLine.Trim.Length > 0 AndAlso lAttLine.Contains("=") Then
                        ' Only the first two parts are used: A=B=C yields the target A and the
                        ' source B.
                        Dim lAttName() As String = lAttLine.Split(New Char() {"="c})
                        Dim lDestAttName As String = lAttName(0).Trim
                        ' All angle brackets are removed, so <<ATT:PNR>> becomes ATT:PNR before
                        ' the prefix test.
                        Dim lSourceAttDef As String = lAttName(1).Replace("<", "").Replace(">", "")

                        ' The text is upper-cased before it is tested against the prefix constant.
                        ' Replace then removes the prefix using text comparison, and the remaining
                        ' name is passed on as written.
                        If lSourceAttDef.ToUpper.StartsWith(cDwgConvItem_SourceType_ATT & ":") Then
                           Dim lSourceAttName As String = Replace(lSourceAttDef, cDwgConvItem_SourceType_ATT & ":", "", , , CompareMethod.Text)
                           Dim lSourceAttValue As String = BlockRefGetAttValue(SourceTrAct, lAcadBlkRef.AttributeCollection, lSourceAttName)

                           'und wegschreiben
                           Call BlockRefSetAttValue(DestTrAct, lAcadBlkRef_Dest.AttributeCollection, lDestAttName, lSourceAttValue, False)

                        ElseIf lSourceAttDef.ToUpper.StartsWith(cDwgConvItem_SourceType_GLOBAL & ":") Then     'Wert aus globalen Attributen holen
                           Dim lSourceGlobalAttName As String = Replace(lSourceAttDef, cDwgConvItem_SourceType_GLOBAL & ":", "", , , CompareMethod.Text)

                           Try
                              ' GetProperty matches the public property name case-sensitively.
                              ' Datum is found, but datum returns Nothing, and the GetValue call
                              ' that follows then fails into the Catch, which logs the whole line.
                              Dim lPropInfo As System.Reflection.PropertyInfo = GlobalVars.GetType().GetProperty(lSourceGlobalAttName)
                              Dim lGlobalValue As String = lPropInfo.GetValue(GlobalVars, Nothing).ToString

                              'und wegschreiben
                              Call BlockRefSetAttValue(DestTrAct, lAcadBlkRef_Dest.AttributeCollection, lDestAttName, lGlobalValue, False)
                           Catch ex As Exception
                              Call TORTERIOMessaging.MessageAdd("Fehler bei Auswertung der Werte aus den globalen Attributen ('" & lAttLine & "')", "TORTERIO.HMap.HMapDwgConvert.DwgConvItem.convertItem_INSERT", ex, True)
                           End Try
                        Else
                           ' Lines whose source matches neither prefix are logged and skipped.
                           Call TORTERIOMessaging.MessageAdd("Fehler in der Attributsübertragung ('" & lAttLine & "')", "TORTERIO.HMap.HMapDwgConvert.DwgConvItem.convertItem_INSERT", Nothing, True)
                        End If
                     End If
                  Next
               End If
            End If

            'ObjectData übertragen
            If convertItem_SetObjectData(MapProj, DestTrAct, lObjID, GlobalVars) Then
               ' The result depends only on the ObjectData step. Failures in the attribute
               ' transfer are logged but do not change it.
               convertItem_INSERT_to_INSERT = True
            Else
               convertItem_INSERT_to_INSERT = False
            End If
         End If
      End Function

      ''' <summary>Konvertierung der Quell-LWPOLYLINE in eine LWPOLYLINE in der Ziel-Zeichnung</summary>
      ''' <param name="MapProj">MAP3D-Projekt</param>
      ''' <param name="SourceObj">Zu kopierendes DwgObjItem</param>
      ''' <param name="SourceTrAct">SourceTraAct der Quellzeichnung</param>
      ''' <param name="DestAcadDocDB">Zielzeichnung</param>
      ''' <param name="DestTrAct">DestTraAct der Zielzeichnung</param>
      ''' <returns>Ident, ob Create ordnungsgemäss erfolgte</returns>
      Private Function convertItem_LWPOLYLINE_to_LWPOLYLINE(ByRef MapProj As Object, _
                                                            ByRef SourceObj As DwgObjItem, _
                                                            ByRef SourceTrAct As Transaction, _
                                                            ByRef DestAcadDocDB As Database, _
                                                            ByRef DestTrAct As Transaction, _
                                                            ByRef GlobalVars As HMapDwgConvert.globalVariables) As Boolean
         ' Of the Z modes, only Z=0 creates a polyline. The three others are logged as
         ' configuration errors.
         convertItem_LWPOLYLINE_to_LWPOLYLINE = False

         Dim lAcadPoly As Curve = CType(getObjectByObjectID(SourceTrAct, SourceObj.pObjID, OpenMode.ForRead), Curve)
         Dim lDestModSp As BlockTableRecord = getDestSpace(DestAcadDocDB, DestTrAct, OpenMode.ForWrite)
         Dim lDestLayerID As ObjectId = getDestLayerID(DestAcadDocDB, DestTrAct)

         'Z-Wert setzen
         Select Case Me.DestZType
            Case cDwgConvItem_DestZType_Z0
               'Z=0
               Dim lPoly As New DatabaseServices.Polyline
               Dim lColl3dPnts As New Point3dCollection
               ' GetStretchPoints yields the curve's grip points. Each becomes a vertex in the
               ' same order with zero bulge and width, so arc segments of the source become
               ' straight segments.
               lAcadPoly.GetStretchPoints(lColl3dPnts)
               If Not lColl3dPnts Is Nothing AndAlso lColl3dPnts.Count > 0 Then
                  Dim lIndex As Integer = 0
                  For Each lPnt3D As Point3d In lColl3dPnts
                     ' lIndex grows 0, 1, 2 and so on, so each vertex is added after the previous
                     ' one.
                     lPoly.AddVertexAt(lIndex, New Point2d(lPnt3D.X, lPnt3D.Y), 0, 0, 0)
                     lIndex += 1
                  Next

                  'geschlossen??
                  If lAcadPoly.Closed Then
                     ' The closed flag is copied, so a closed source keeps its closing segment
                     ' without an extra vertex.
                     lPoly.Closed = True
                  End If

                  lPoly.LayerId = lDestLayerID

                  'aufzeichnen
                  lDestModSp.AppendEntity(lPoly)
                  ' AddNewlyCreatedDBObject registers the new entity with the transaction. Without
                  ' it the entity would not be saved when the destination transaction is
                  ' committed.
                  DestTrAct.AddNewlyCreatedDBObject(lPoly, True)

                  'Kontrolleinfo
                  Dim lNewObjId As ObjectId = lPoly.ObjectId
                  ' A valid id means the append gave the entity a database id. Only then is
                  ' ObjectData written and True returned.
                  If lNewObjId.IsValid Then      'erfolgreich hinzugefügt -> ObjectData
                     If convertItem_SetObjectData(MapProj, DestTrAct, lPoly.ObjectId, GlobalVars) Then
                        convertItem_LWPOLYLINE_to_LWPOLYLINE = True
                     End If
                  End If      'lNewObjId.IsValid
               Else
                  Call TORTERIOMessaging.MessageAdd("Fehler bei Ermittlung der Koordinaten von Element (Handle: &h" & Hex(SourceObj.pObjID.Handle.Value) & ").", "TORTERIO.HMap.HMapDwgConvert.HMapDwgConvert.convertItem_LWPOLYLINE", Nothing, True)
               End If

            Case cDwgConvItem_DestZType_ZIsOriginal
               Dim lErrMess As String = "Fehler bei Konfiguration: Konvertierung nach " & cDXFName_LWPOLYLINE & " kann nicht mit Typ '" & cDwgConvItem_DestZType_ZIsOriginal & "' durchgeführt werden."
               Call TORTERIOMessaging.MessageAdd(lErrMess, "TORTERIO.HMap.HMapDwgConvert.HMapDwgConvert.convertItem_" & cDXFName_LWPOLYLINE, Nothing, True)
            Case cDwgConvItem_DestZType_ZInAttr
               Dim lErrMess As String = "Fehler bei Konfiguration: Konvertierung nach " & cDXFName_LWPOLYLINE & " kann nicht mit Typ '" & cDwgConvItem_DestZType_ZInAttr & "' durchgeführt werden."
               Call TORTERIOMessaging.MessageAdd(lErrMess, "TORTERIO.HMap.HMapDwgConvert.HMapDwgConvert.convertItem_" & cDXFName_LWPOLYLINE, Nothing, True)
            Case cDwgConvItem_DestZType_ZInDgmHoehe
               Dim lErrMess As String = "Fehler bei Konfiguration: Konvertierung nach " & cDXFName_LWPOLYLINE & " kann nicht mit Typ '" & cDwgConvItem_DestZType_ZInDgmHoehe & "' durchgeführt werden."
               Call TORTERIOMessaging.MessageAdd(lErrMess, "TORTERIO.HMap.HMapDwgConvert.HMapDwgConvert.convertItem_" & cDXFName_LWPOLYLINE, Nothing, True)
            Case Else
               Call TORTERIOMessaging.MessageAdd("Konvertierung von '" & cDXFName_LWPOLYLINE & "' nach '" & Me.DestObjDxfName & "' mit DestZType='" & Me.DestZType & "' ist nicht implementiert", "TORTERIO.HMap.HMapDwgConvert.DwgConvItem.convertItem_INSERT", Nothing, True)
         End Select

      End Function

      ''' <summary>Konvertierung der Quell-LWPOLYLINE in eine 3DPOLYLINE in der Ziel-Zeichnung</summary>
      ''' <param name="MapProj">MAP3D-Projekt</param>
      ''' <param name="SourceObj">Zu kopierendes DwgObjItem</param>
      ''' <param name="SourceTrAct">SourceTraAct der Quellzeichnung</param>
      ''' <param name="DestAcadDocDB">Zielzeichnung</param>
      ''' <param name="DestTrAct">DestTraAct der Zielzeichnung</param>
      ''' <returns>Ident, ob Create ordnungsgemäss erfolgte</returns>
      Private Function convertItem_LWPOLYLINE_to_3DPOLYLINE(ByRef MapProj As Object, _
                                                            ByRef SourceObj As DwgObjItem, _
                                                            ByRef SourceTrAct As Transaction, _
                                                            ByRef DestAcadDocDB As Database, _
                                                            ByRef DestTrAct As Transaction, _
                                                            ByRef GlobalVars As HMapDwgConvert.globalVariables) As Boolean
         convertItem_LWPOLYLINE_to_3DPOLYLINE = False

         Dim lAcadPoly As Curve = CType(getObjectByObjectID(SourceTrAct, SourceObj.pObjID, OpenMode.ForRead), Curve)
         Dim lDestModSp As BlockTableRecord = getDestSpace(DestAcadDocDB, DestTrAct, OpenMode.ForWrite)
         Dim lDestLayerID As ObjectId = getDestLayerID(DestAcadDocDB, DestTrAct)

         'Z-Wert setzen
         Select Case Me.DestZType
            Case cDwgConvItem_DestZType_Z0
               'Z=0
               Dim lColl3dPnts As New Point3dCollection
               ' Each grip point of the source curve is read in order, ready to be flattened
               ' below.
               lAcadPoly.GetStretchPoints(lColl3dPnts)
               If Not lColl3dPnts Is Nothing AndAlso lColl3dPnts.Count > 0 Then
                  Dim lCollPnts As New Point3dCollection
                  For Each lPnt3D As Point3d In lColl3dPnts
                     ' Each grip point is copied with Z forced to 0, while X and Y are kept.
                     lCollPnts.Add(New Point3d(lPnt3D.X, lPnt3D.Y, 0))
                  Next

                  ' A SimplePoly 3D polyline is built directly from the point list, and the closed
                  ' flag is copied from the source curve.
                  Dim lPoly As New DatabaseServices.Polyline3d(Poly3dType.SimplePoly, lCollPnts, lAcadPoly.Closed)
                  lPoly.LayerId = lDestLayerID
                  'aufzeichnen
                  lDestModSp.AppendEntity(lPoly)
                  DestTrAct.AddNewlyCreatedDBObject(lPoly, True)

                  'Kontrolleinfo
                  Dim lNewObjId As ObjectId = lPoly.ObjectId
                  If lNewObjId.IsValid Then      'erfolgreich hinzugefügt -> ObjectData
                     If convertItem_SetObjectData(MapProj, DestTrAct, lPoly.ObjectId, GlobalVars) Then
                        convertItem_LWPOLYLINE_to_3DPOLYLINE = True
                     End If
                  End If      'lNewObjId.IsValid
               Else
                  Call TORTERIOMessaging.MessageAdd("Fehler bei Ermittlung der Koordinaten von Element (Handle: &h" & Hex(SourceObj.pObjID.Handle.Value) & ").", "TORTERIO.HMap.HMapDwgConvert.HMapDwgConvert.convertItem_LWPOLYLINE_to_3DPOLYLINE", Nothing, True)
               End If

            Case cDwgConvItem_DestZType_ZIsOriginal
               Dim lColl3dPnts As New Point3dCollection
               lAcadPoly.GetStretchPoints(lColl3dPnts)
               If Not lColl3dPnts Is Nothing AndAlso lColl3dPnts.Count > 0 Then
                  ' The points are used as returned, so their Z values come from the source curve.
                  Dim lPoly As New DatabaseServices.Polyline3d(Poly3dType.SimplePoly, lColl3dPnts, lAcadPoly.Closed)
                  lPoly.LayerId = lDestLayerID
                  'aufzeichnen
                  lDestModSp.AppendEntity(lPoly)
                  DestTrAct.AddNewlyCreatedDBObject(lPoly, True)

                  'Kontrolleinfo
                  Dim lNewObjId As ObjectId = lPoly.ObjectId
                  If lNewObjId.IsValid Then      'erfolgreich hinzugefügt -> ObjectData
                     If convertItem_SetObjectData(MapProj, DestTrAct, lPoly.ObjectId, GlobalVars) Then
                        convertItem_LWPOLYLINE_to_3DPOLYLINE = True
                     End If
                  End If      'lNewObjId.IsValid
               Else
                  Call TORTERIOMessaging.MessageAdd("Fehler bei Ermittlung der Koordinaten von Element (Handle: &h" & Hex(SourceObj.pObjID.Handle.Value) & ").", "TORTERIO.HMap.HMapDwgConvert.HMapDwgConvert.convertItem_LWPOLYLINE_to_3DPOLYLINE", Nothing, True)
               End If

            Case cDwgConvItem_DestZType_ZInAttr
               'Z aus Attribut einsetzen
               Dim lModSp As BlockTableRecord = getModelSpace(SourceTrAct, SourceObj.pObjID.Database)
               ' Heights come from blocks in the source model space that carry one of the named
               ' tags, keyed by their rounded insertion X/Y.
               Dim lPntDat As Collection = getZValuesByAttNames(SourceTrAct, lModSp, Me.DestZType_AttName)
               ' Without any such block, nothing is created and the function returns False.
               If lPntDat Is Nothing OrElse lPntDat.Count = 0 Then
                  Call TORTERIOMessaging.MessageAdd("Fehler bei Ermittlung der Höhenwerte aus Blockattributen (Keine Blöcke mit den Attribut(en) gefunden: '" & Me.DestZType_AttName & "').", "TORTERIO.HMap.HMapDwgConvert.HMapDwgConvert.convertItem_LWPOLYLINE_to_3DPOLYLINE", Nothing, True)
               Else
                  Dim lColl3dPnts As New Point3dCollection
                  lAcadPoly.GetStretchPoints(lColl3dPnts)
                  If Not lColl3dPnts Is Nothing AndAlso lColl3dPnts.Count > 0 Then
                     Dim lPntColl As New Point3dCollection
                     For Each lPnt3D As Point3d In lColl3dPnts
                        ' When the keys match, the vertex takes the block's whole point, so it
                        ' moves to the block's exact X/Y as well as taking its Z. Example: vertex
                        ' (100.0004, 200, 0) has the key 100.000|200.000, and a block at (100,
                        ' 200) with attribute text 12,5 replaces it with (100, 200, 12.5).
                        If lPntDat.Contains(ZPointValue.getKey(lPnt3D.X, lPnt3D.Y)) Then
                           Dim lZValDat As ZPointValue = CType(lPntDat.Item(ZPointValue.getKey(lPnt3D.X, lPnt3D.Y)), ZPointValue)
                           lPntColl.Add(lZValDat.pPnt)
                        Else
                           ' A vertex with no block at its position keeps its original point,
                           ' including its Z.
                           lPntColl.Add(lPnt3D)
                        End If
                     Next

                     'Polyline aufbauen
                     Dim lPoly As New DatabaseServices.Polyline3d(Poly3dType.SimplePoly, lPntColl, lAcadPoly.Closed)
                     lPoly.LayerId = lDestLayerID
                     'aufzeichnen
                     lDestModSp.AppendEntity(lPoly)
                     DestTrAct.AddNewlyCreatedDBObject(lPoly, True)

                     'Kontrolleinfo
                     Dim lNewObjId As ObjectId = lPoly.ObjectId
                     If lNewObjId.IsValid Then      'erfolgreich hinzugefügt -> ObjectData
                        If convertItem_SetObjectData(MapProj, DestTrAct, lPoly.ObjectId, GlobalVars) Then
                           convertItem_LWPOLYLINE_to_3DPOLYLINE = True
                        End If
                     End If      'lNewObjId.IsValid

                  Else
                     Call TORTERIOMessaging.MessageAdd("Fehler bei Ermittlung der Koordinaten von Element (Handle: &h" & Hex(SourceObj.pObjID.Handle.Value) & ").", "TORTERIO.HMap.HMapDwgConvert.HMapDwgConvert.convertItem_LWPOLYLINE_to_3DPOLYLINE", Nothing, True)
                  End If
               End If

            ' Nothing is created for the Dgm-height type.
            Case cDwgConvItem_DestZType_ZInDgmHoehe

            Case Else
               Call TORTERIOMessaging.MessageAdd("Konvertierung von '" & cDXFName_LWPOLYLINE & "' nach '" & Me.DestObjDxfName & "' ist nicht implementiert", "TORTERIO.HMap.HMapDwgConvert.DwgConvItem.convertItem_LWPOLYLINE_to_3DPOLYLINE", Nothing, True)
         End Select
      End Function

      ''' <summary>Konvertierung der Quell-LINE (oder -LWPOLYLINE) in eine LINE in der Ziel-Zeichnung</summary>
      ''' <param name="MapProj">MAP3D-Projekt</param>
      ''' <param name="SourceObj">Zu kopierendes DwgObjItem</param>
      ''' <param name="SourceTrAct">SourceTraAct der Quellzeichnung</param>
      ''' <param name="DestAcadDocDB">Zielzeichnung</param>
      ''' <param name="DestTrAct">DestTraAct der Zielzeichnung</param>
      ''' <returns>Ident, ob Create ordnungsgemäss erfolgte</returns>
      Private Function convertItem_LINE_to_LINE(ByRef MapProj As Object, _
                                                ByRef SourceObj As DwgObjItem, _
                                                ByRef SourceTrAct As Transaction, _
                                                ByRef DestAcadDocDB As Database, _
                                                ByRef DestTrAct As Transaction, _
                                                ByRef GlobalVars As HMapDwgConvert.globalVariables) As Boolean
         convertItem_LINE_to_LINE = False

         ' The source is opened as a Curve, so both LINE and LWPOLYLINE sources work. Only
         ' StartPoint and EndPoint are used.
         Dim lAcadPoly As Curve = CType(getObjectByObjectID(SourceTrAct, SourceObj.pObjID, OpenMode.ForRead), Curve)
         Dim lDestModSp As BlockTableRecord = getDestSpace(DestAcadDocDB, DestTrAct, OpenMode.ForWrite)
         Dim lDestLayerID As ObjectId = getDestLayerID(DestAcadDocDB, DestTrAct)

         'Z-Wert setzen
         Select Case Me.DestZType
            Case cDwgConvItem_DestZType_Z0
               'Z=0
               Dim lLine As New DatabaseServices.Line
               ' Both ends keep their X and Y and are flattened to Z=0.
               lLine.StartPoint = New Point3d(lAcadPoly.StartPoint.X, lAcadPoly.StartPoint.Y, 0)
               lLine.EndPoint = New Point3d(lAcadPoly.EndPoint.X, lAcadPoly.EndPoint.Y, 0)
               lLine.LayerId = lDestLayerID
               'aufzeichnen
               lDestModSp.AppendEntity(lLine)
               DestTrAct.AddNewlyCreatedDBObject(lLine, True)

               'Kontrolleinfo
               Dim lNewObjId As ObjectId = lLine.ObjectId
               If lNewObjId.IsValid Then      'erfolgreich hinzugefügt -> ObjectData
                  If convertItem_SetObjectData(MapProj, DestTrAct, lLine.ObjectId, GlobalVars) Then
                     convertItem_LINE_to_LINE = True
                  End If
               End If      'lNewObjId.IsValid

            Case cDwgConvItem_DestZType_ZIsOriginal
               Dim lLine As New DatabaseServices.Line
               ' Both ends are taken with their original Z.
               lLine.StartPoint = lAcadPoly.StartPoint
               lLine.EndPoint = lAcadPoly.EndPoint
               lLine.LayerId = lDestLayerID
               'aufzeichnen
               lDestModSp.AppendEntity(lLine)
               DestTrAct.AddNewlyCreatedDBObject(lLine, True)

               'Kontrolleinfo
               Dim lNewObjId As ObjectId = lLine.ObjectId
               If lNewObjId.IsValid Then      'erfolgreich hinzugefügt -> ObjectData
                  If convertItem_SetObjectData(MapProj, DestTrAct, lLine.ObjectId, GlobalVars) Then
                     convertItem_LINE_to_LINE = True
                  End If
               End If      'lNewObjId.IsValid

            Case cDwgConvItem_DestZType_ZInAttr
               'Z aus Attribut einsetzen
               Dim lModSp As BlockTableRecord = getModelSpace(SourceTrAct, SourceObj.pObjID.Database)
               ' Same height source as the 3D polyline method: blocks in the source model space,
               ' keyed by their rounded insertion X/Y.
               Dim lPntDat As Collection = getZValuesByAttNames(SourceTrAct, lModSp, Me.DestZType_AttName)
               If lPntDat Is Nothing OrElse lPntDat.Count = 0 Then
                  Call TORTERIOMessaging.MessageAdd("Fehler bei Ermittlung der Höhenwerte aus Blockattributen (Keine Blöcke mit den Attribut(en) gefunden: '" & Me.DestZType_AttName & "').", "TORTERIO.HMap.HMapDwgConvert.HMapDwgConvert.convertItem_LWPOLYLINE_to_3DPOLYLINE", Nothing, True)
               Else
                  'Linie aufbauen
                  Dim lColl3dPnts As New Point3dCollection
                  ' Only the start and end points go into the list, so indices 0 and 1 always
                  ' exist when they are read below.
                  lColl3dPnts.Add(lAcadPoly.StartPoint)
                  lColl3dPnts.Add(lAcadPoly.EndPoint)
                  If Not lColl3dPnts Is Nothing AndAlso lColl3dPnts.Count > 0 Then

                     Dim lPntColl As New Point3dCollection
                     For Each lPnt3D As Point3d In lColl3dPnts
                        ' Same lookup as for 3D polylines: an end that lies at a block position
                        ' takes that block's point.
                        If lPntDat.Contains(ZPointValue.getKey(lPnt3D.X, lPnt3D.Y)) Then
                           Dim lZValDat As ZPointValue = CType(lPntDat.Item(ZPointValue.getKey(lPnt3D.X, lPnt3D.Y)), ZPointValue)
                           lPntColl.Add(lZValDat.pPnt)
                        Else
                           lPntColl.Add(lPnt3D)
                        End If
                     Next

                     Dim lLine As New DatabaseServices.Line
                     lLine.StartPoint = lPntColl(0)
                     lLine.EndPoint = lPntColl(1)
                     lLine.LayerId = lDestLayerID
                     'aufzeichnen
                     lDestModSp.AppendEntity(lLine)
                     DestTrAct.AddNewlyCreatedDBObject(lLine, True)

                     'Kontrolleinfo
                     Dim lNewObjId As ObjectId = lLine.ObjectId
                     If lNewObjId.IsValid Then      'erfolgreich hinzugefügt -> ObjectData
                        If convertItem_SetObjectData(MapProj, DestTrAct, lLine.ObjectId, GlobalVars) Then
                           convertItem_LINE_to_LINE = True
                        End If
                     End If      'lNewObjId.IsValid

                  Else
                     Call TORTERIOMessaging.MessageAdd("Fehler bei Ermittlung der Koordinaten von Element (Handle: &h" & Hex(SourceObj.pObjID.Handle.Value) & ").", "TORTERIO.HMap.HMapDwgConvert.HMapDwgConvert.convertItem_LINE_to_LINE", Nothing, True)
                  End If
               End If

            ' Nothing is created for the Dgm-height type.
            Case cDwgConvItem_DestZType_ZInDgmHoehe

            Case Else
               Call TORTERIOMessaging.MessageAdd("Konvertierung von '" & cDXFName_LINE & "' nach '" & Me.DestObjDxfName & "' ist nicht implementiert", "TORTERIO.HMap.HMapDwgConvert.DwgConvItem.convertItem_LINE_to_LINE", Nothing, True)
         End Select

      End Function

      ''' <summary>Schreiben der ObjectData (in allen möglichen DestDB - nie direkt AcConn)</summary>
      Private Shared Function convertItem_SetObjectData(ByRef MapProj As Object, _
                                                        ByRef TrAct As Transaction, _
                                                        ByRef ObjID As ObjectId, _
                                                        ByRef GlobalVars As HMapDwgConvert.globalVariables) As Boolean
         convertItem_SetObjectData = False
         Try
            ' Passes the new id, the table name ATT and the six values from getValues_ObjectData
            ' to HMapDwgConvert_Map3D. Any exception is logged with the id's handle and returns
            ' False.
            convertItem_SetObjectData = HMapDwgConvert_Map3D.convertItem_SetObjectData(MapProj, TrAct, ObjID, "ATT", GlobalVars.getValues_ObjectData)

         Catch ex As Exception
            Call TORTERIOMessaging.MessageAdd("Fehler in der Objektdaten-Übertragung (Handle: '&h" & Hex(ObjID.Handle.Value) & "')", "TORTERIO.HMap.HMapDwgConvert.DwgConvItem.convertItem_SetObjectData", Nothing, True)
            convertItem_SetObjectData = False
         End Try
      End Function

      ''' <summary>
      ''' Always returns the model space of the destination database, opened with the requested
      ''' mode.
      ''' </summary>
      Private Function getDestSpace(ByRef DestAcadDocDB As Database, ByRef DestTrAct As Transaction, ByVal OpenMode As OpenMode) As BlockTableRecord
         getDestSpace = getModelSpace(DestTrAct, DestAcadDocDB, OpenMode)
      End Function

      ''' <summary>
      ''' Resolved again for every converted object, through createLayer with DestObjLayerName.
      ''' </summary>
      Private Function getDestLayerID(ByRef DestAcadDocDB As Database, ByRef DestTrAct As Transaction) As ObjectId
         getDestLayerID = createLayer(DestTrAct, DestAcadDocDB, Me.DestObjLayerName)
      End Function


      ''' <summary>Ermittlung der Z-Werte der Attribute, welche in der AttNames-Liste stehen (in ModelSpace)</summary>
      ''' <param name="TrAct"></param>
      ''' <param name="ModSp"></param>
      ''' <param name="AttNames">durch ";" oder "," getrennte Attributsbezeichnungen</param>
      ''' <returns>Collection mit den gefundenen Z-Koordinaten und zugehörigen X/Y-Werten</returns>
      ''' <remarks>Achtung: es gibt momentan erst die Implementierung für Attribut-Objekte (Def-Attribut wird ignoriert).
      ''' Die Punkte gelten nur innerhalb derselben Transaktion (eines Konvertierungslaufs); jeder neue Lauf liest sie neu.</remarks>
      Private Function getZValuesByAttNames(ByRef TrAct As Transaction, _
                                            ByRef ModSp As BlockTableRecord, _
                                            ByVal AttNames As String) As Microsoft.VisualBasic.Collection
         getZValuesByAttNames = Nothing

         'LastPntColl zufällig aktuell?
         If Not pLastPntColl Is Nothing AndAlso pLastPntColl_HeightAttributesStr = AttNames AndAlso pLastPntColl_TrAct Is TrAct Then      'diese Attlist lade ich schon
            ' The cache is reused only for the exact same attribute string and the same
            ' transaction object. The same names in a different order or case cause a new
            ' collection to be built.
            getZValuesByAttNames = pLastPntColl
         Else
            getZValuesByAttNames = New Collection
            ' Tags are upper-cased and wrapped in commas so that only whole names match. Example:
            ' HOEHE;Z becomes ,HOEHE,Z, and a tag H does not match.
            Dim lAttListe As String = "," & AttNames.ToUpper.Replace(";", ",") & ","
            For Each lId As ObjectId In ModSp
               ' Only INSERT entities owned directly by the given space are read. References
               ' nested inside block definitions are not visited.
               If lId.ObjectClass.DxfName = "INSERT" Then
                  Dim lBref As BlockReference = CType(getObjectByObjectID(TrAct, lId), BlockReference)

                  If Not lBref.AttributeCollection Is Nothing AndAlso lBref.AttributeCollection.Count > 0 Then
                     For Each lAttId As ObjectId In lBref.AttributeCollection
                        Dim lAttRef As AttributeReference = CType(getObjectByObjectID(TrAct, lAttId), AttributeReference)
                        ' The comparison ignores case because both sides are upper-cased.
                        If lAttListe.Contains("," & lAttRef.Tag.ToUpper & ",") Then
                           ' The height is stored at the block's insertion point, not at the
                           ' attribute's own position.
                           Dim lPnt As Point3d = lBref.Position
                           'Ergänzen
                           Dim lZValue As New ZPointValue(lPnt.X, lPnt.Y, Val(Replace(lAttRef.TextString, ",", ".")))
                           'wenn nicht vorhanden, dann ergänzen
                           If Not getZValuesByAttNames.Contains(lZValue.Key) Then
                              ' If two blocks share the same rounded X/Y, the first one visited
                              ' keeps its height and later ones are ignored. Only the first
                              ' matching tag of each block is used.
                              getZValuesByAttNames.Add(lZValue, lZValue.Key)
                           End If
                           'hier killen, damit mehrer AttributeDefinitionNamen verwendet werden können ...
                           Exit For
                        End If
                     Next   'Attrib
                  End If      'ATTRIB
               End If      'INSERT
            Next      'ModelSpace

            'pLastPntColl abchecken
            pLastPntColl = getZValuesByAttNames
            ' Storing the transaction ties the cache to one conversion run, so a new transaction
            ' forces a rebuild.
            pLastPntColl_HeightAttributesStr = AttNames
            pLastPntColl_TrAct = TrAct
         End If
      End Function

      ''' <summary>Initialisierung der pDgv-DataGridView für die Konvertierungsdefinitionen</summary>
      ''' <param name="DGV">DataGridView der Konvertierungsdefinitionen</param>
      Friend Shared Sub initDgv(ByRef DGV As DataGridView)
         ' Sets the shared conversion grid used by addToDgv and by the link search in the
         ' DwgObjItem constructor, then rebuilds ten columns.
         pDGV = DGV
         'Kopfdaten aufbauen
         pDGV.DataSource = Nothing

         pDGV.Rows.Clear()
         pDGV.Columns.Clear()

         ' Columns 0 to 3 must remain the four source keys, in the same order as object-grid
         ' columns 1 to 4, because the DwgObjItem constructor compares them by position.
         pDGV.Columns.Add("SourceLayoutName", "Layout")
         pDGV.Columns.Add("SourceObjLayerName", "Layername")
         pDGV.Columns.Add("SourceObjDxfName", "ObjektTypName")
         pDGV.Columns.Add("SourceObjBlockName", "Blockname")
         pDGV.Columns.Add("DestObjLayerName", "Layername")
         pDGV.Columns.Add("DestObjDxfName", "ObjektTypName")
         pDGV.Columns.Add("DestObjBlockName", "Blockname")
         pDGV.Columns.Add("DestObjAttNames", "Attribut-Konv.")
         pDGV.Columns.Add("DestBlockScaleAbsolut", "BlockSkalierung absolut")
         pDGV.Columns.Add("DestBlockScaleRelative", "BlockSkalierung relativ")

         pDGV.Columns(0).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
         pDGV.Columns(1).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
         pDGV.Columns(2).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
         pDGV.Columns(3).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
         pDGV.Columns(4).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
         pDGV.Columns(5).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
         pDGV.Columns(6).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
         pDGV.Columns(7).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
         pDGV.Columns(8).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
         pDGV.Columns(9).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
      End Sub

      ''' <summary>Ermittlung der zu schreibenden Datenwerte fuer die DataGridView der Konvertierungsdefinitionen</summary>
      ''' <returns>Datenwertearray passend zu pDgv.ColumnCount</returns>
      Private Function getDgvColumnData() As String()
         ' Same upper-bound rule as in DwgObjItem: eleven slots for ten columns, with the last
         ' slot left Nothing. Index 7 holds DestBlockAttConverts, shown under the Attribut-Konv.
         ' header.
         Dim lRet(pDGV.ColumnCount) As String
         Dim lCnt As Integer = 0
         lRet(lCnt) = Me.SourceLayoutname : lCnt += 1
         lRet(lCnt) = Me.SourceObjLayerName : lCnt += 1
         lRet(lCnt) = Me.SourceObjDxfName : lCnt += 1
         lRet(lCnt) = Me.SourceObjBlockName : lCnt += 1
         lRet(lCnt) = Me.DestObjLayerName : lCnt += 1
         lRet(lCnt) = Me.DestObjDxfName : lCnt += 1
         lRet(lCnt) = Me.DestObjBlockName : lCnt += 1
         lRet(lCnt) = Me.DestBlockAttConverts : lCnt += 1
         ' The scales are stored as text, so an unset scale appears as -1.
         lRet(lCnt) = Me.DestBlockScaleAbsolut.ToString : lCnt += 1
         lRet(lCnt) = Me.DestBlockScaleRelative.ToString : lCnt += 1
         Return lRet
      End Function

      ''' <summary>Klasse zum Z-Collection aufbauen</summary>
      Private Class ZPointValue
         ''' <summary>
         ''' Pairs a point with its X/Y key so that it can be stored and looked up in a keyed Visual
         ''' Basic Collection.
         ''' </summary>
         Friend pPnt As Point3d
         Private pKey As String = ""
         Public Sub New(ByVal X As Double, ByVal Y As Double, ByVal Z As Double)
            pPnt = New Point3d(X, Y, Z)
            pKey = getKey(X, Y)
         End Sub
         Public ReadOnly Property Key() As String
            Get
               Return pKey
            End Get
         End Property
         Public Shared Function getKey(ByVal X As Double, ByVal Y As Double) As String
            ' Both coordinates are rounded to three decimals and joined with |, so points within
            ' that rounding share a key. Example: X 1234.5678 and Y 10 give 1234.568|10.000; the
            ' decimal separator follows the current culture.
            Return Format(X, "0.000") & "|" & Format(Y, "0.000")
         End Function
      End Class

      ''' <summary>Auswahlliste der Layernamen</summary>
      Friend Class LayerNameConverter
         Inherits System.ComponentModel.StringConverter

         ''' <summary>
         ''' The drop-down lists whatever collection has been assigned to this shared field. The
         ''' converter itself does not fill it.
         ''' </summary>
         Friend Shared pLayerNames As Collection = Nothing

         ''' <summary>
         ''' Exclusive, so only layer names from the list can be chosen.
         ''' </summary>
         Public Overrides Function GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
         End Function

         Public Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
         End Function

         Public Overrides Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(pLayerNames)
         End Function
      End Class

      ''' <summary>Auswahlliste der Blocknamen</summary>
      Friend Class BlockNameConverter
         Inherits System.ComponentModel.StringConverter

         ''' <summary>
         ''' As with the layer names, the list is whatever collection has been assigned to this
         ''' shared field, and only listed names can be chosen.
         ''' </summary>
         Friend Shared pBlockNames As Collection = Nothing

         Public Overrides Function GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
         End Function

         Public Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
         End Function

         Public Overrides Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(pBlockNames)
         End Function
      End Class

      ''' <summary>Auswahlliste der Zielobjekttypen (abhängig vom Quellobjekttyp)</summary>
      Friend Class ObjTypeNameConverter
         Inherits System.ComponentModel.StringConverter

         Public Overrides Function GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
         End Function

         Public Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
         End Function

         Public Overrides Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As StandardValuesCollection
            ' context.Instance is the DwgConvItem being edited in the property grid, so the
            ' targets offered depend on its source type.
            Dim lCurrInstance As DwgConvItem = CType(context.Instance, DwgConvItem)
            Return New StandardValuesCollection(getObjTypeNames(lCurrInstance))
         End Function

         Private Function getObjTypeNames(ByRef CurrInstance As DwgConvItem) As Collection
            Dim lRet As New Collection
            ' cDXFName_INSERT offers only itself. cDXFName_LWPOLYLINE offers line, polyline and 3D
            ' polyline. Any other type, such as a LINE source, offers just its own name, which
            ' matches the LINE-to-LINE branch of convertItem.
            Select Case CurrInstance.SourceObjDxfName.ToUpper
               Case cDXFName_INSERT
                  lRet.Add(cDXFName_INSERT)
               Case cDXFName_LWPOLYLINE
                  lRet.Add(cDXFName_LINE)
                  lRet.Add(cDXFName_LWPOLYLINE)
                  lRet.Add(cDXFName_3DPOLYLINE)
               Case Else
                  lRet.Add(CurrInstance.SourceObjDxfName)
            End Select
            Return lRet
         End Function
      End Class

      ''' <summary>Auswahlliste der Z-Wert-Typen</summary>
      Friend Class ZTypeConverter
         Inherits System.ComponentModel.StringConverter

         Friend Shared pZTypes As Collection = Nothing

         Public Overrides Function GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
         End Function

         Public Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
         End Function

         Public Overrides Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As StandardValuesCollection
            Return New StandardValuesCollection(getValueCollection())
         End Function

         Private Function getValueCollection() As Collection
            ' Only three Z modes are offered, and the Dgm-height type is not among them, so it
            ' cannot be picked in the grid.
            If pZTypes Is Nothing Then
               pZTypes = New Collection
               pZTypes.Add(cDwgConvItem_DestZType_Z0)
               pZTypes.Add(cDwgConvItem_DestZType_ZIsOriginal)
               pZTypes.Add(cDwgConvItem_DestZType_ZInAttr)
            End If
            Return pZTypes
         End Function
      End Class
   End Class

End Class
