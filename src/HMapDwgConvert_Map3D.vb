Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Gis.Map
Imports Autodesk.Gis.Map.ObjectData
Imports Autodesk.Gis.Map.Project

''' <summary>Zugriff auf Map 3D: Projekt der aktuellen Zeichnung und ObjectData</summary>
Public Class HMapDwgConvert_Map3D

   ''' <summary>Map-3D-Projekt der aktuellen Zeichnung</summary>
   Public Shared Function getActiveProject() As Object
      Return HostMapApplicationServices.Application.ActiveProject
   End Function

   ''' <summary>Verweis auf das Projekt freigeben (das Projekt selbst gehört Map 3D)</summary>
   Public Shared Sub releaseActiveProject(ByRef MapProj As Object)
      MapProj = Nothing
   End Sub

   ''' <summary>ObjectData-Datensatz der Tabelle TableName an das Objekt hängen</summary>
   ''' <param name="MapProj">Map-3D-Projekt der Zeichnung des Objekts</param>
   ''' <param name="TrAct">offene Transaktion der Zeichnung</param>
   ''' <param name="ObjID">Objekt, das den Datensatz erhält</param>
   ''' <param name="TableName">ObjectData-Tabelle; fehlt sie, wird sie mit den Feldern aus Values definiert</param>
   ''' <param name="Values">Werte nach Feldnamen (Felder ohne Wert bleiben leer)</param>
   ''' <returns>Ident, ob der Datensatz geschrieben wurde</returns>
   Public Shared Function convertItem_SetObjectData(ByRef MapProj As Object, ByRef TrAct As Transaction, ByRef ObjID As ObjectId,
                                                    ByVal TableName As String, ByVal Values As Dictionary(Of String, String)) As Boolean
      Dim lProj As ProjectModel = CType(MapProj, ProjectModel)
      Dim lTables As Tables = lProj.ODTables
      If Not lTables.IsTableDefined(TableName) Then
         Dim lFieldDefs As FieldDefinitions = lProj.MapUtility.NewODFieldDefinitions()
         For Each lFieldName As String In Values.Keys
            lFieldDefs.AddColumn(FieldDefinition.Create(lFieldName, lFieldName, ""), lFieldDefs.Count)
         Next
         lTables.Add(TableName, lFieldDefs, TableName, True)
      End If

      Dim lValues As New Dictionary(Of String, String)(Values, StringComparer.OrdinalIgnoreCase)
      Dim lTable As Table = lTables(TableName)
      Using lRecord As Record = Record.Create()
         lTable.InitRecord(lRecord)
         For lIdx As Integer = 0 To lTable.FieldDefinitions.Count - 1
            Dim lFieldName As String = lTable.FieldDefinitions(lIdx).Name
            If lValues.ContainsKey(lFieldName) Then
               lRecord(lIdx).Assign(lValues(lFieldName))
            End If
         Next
         lTable.AddRecord(lRecord, ObjID)
      End Using
      Return True
   End Function

End Class
