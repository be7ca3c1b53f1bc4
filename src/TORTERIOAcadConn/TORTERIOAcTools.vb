Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOTools

Namespace Global.TORTERIO.TORTERIOAcadConn

   ''' <summary>Hilfsfunktionen für den Zugriff auf Zeichnungsdatenbanken (immer über die übergebene Transaktion)</summary>
   Public Module TORTERIOAcTools

      ''' <summary>Objekt zur ObjectId in der Transaktion öffnen</summary>
      Public Function getObjectByObjectID(ByRef TrAct As Transaction, ByVal ObjID As ObjectId, Optional ByVal OpenMode As OpenMode = OpenMode.ForRead) As DBObject
         Return TrAct.GetObject(ObjID, OpenMode)
      End Function

      ''' <summary>ObjectId des ModelSpace der Zeichnung</summary>
      Public Function getModelSpaceID(ByRef Db As Database) As ObjectId
         Return SymbolUtilityServices.GetBlockModelSpaceId(Db)
      End Function

      ''' <summary>ModelSpace der Zeichnung in der Transaktion öffnen</summary>
      Public Function getModelSpace(ByRef TrAct As Transaction, ByRef Db As Database, Optional ByVal OpenMode As OpenMode = OpenMode.ForRead) As BlockTableRecord
         Return CType(TrAct.GetObject(getModelSpaceID(Db), OpenMode), BlockTableRecord)
      End Function

      ''' <summary>ObjectId des Layers; ist er in der Zeichnung nicht vorhanden, wird er angelegt</summary>
      Public Function createLayer(ByRef TrAct As Transaction, ByRef Db As Database, ByVal LayerName As String) As ObjectId
         Dim lLayTab As LayerTable = CType(TrAct.GetObject(Db.LayerTableId, OpenMode.ForRead), LayerTable)
         If lLayTab.Has(LayerName) Then
            Return lLayTab(LayerName)
         End If
         lLayTab.UpgradeOpen()
         Dim lLayer As New LayerTableRecord
         lLayer.Name = LayerName
         Dim lRet As ObjectId = lLayTab.Add(lLayer)
         TrAct.AddNewlyCreatedDBObject(lLayer, True)
         Return lRet
      End Function

      ''' <summary>Blockreferenz der Blockdefinition BlockName in Space einfügen</summary>
      ''' <param name="WithAttributes">für jede nicht konstante Attributdefinition eine Attributreferenz mit dem Vorgabetext anlegen</param>
      ''' <returns>ObjectId der neuen Blockreferenz (ObjectId.Null, falls die Blockdefinition fehlt)</returns>
      Public Function BlockRefInsert(ByRef TrAct As Transaction, ByRef Space As BlockTableRecord, ByVal BlockName As String,
                                     ByVal Position As Point3d, ByVal LayerId As ObjectId, ByVal Scale As Scale3d,
                                     ByVal Rotation As Double, ByVal WithAttributes As Boolean) As ObjectId
         Dim lBlkTab As BlockTable = CType(TrAct.GetObject(Space.Database.BlockTableId, OpenMode.ForRead), BlockTable)
         If BlockName Is Nothing OrElse Not lBlkTab.Has(BlockName) Then
            TORTERIOMessaging.MessageAdd("Blockdefinition '" & BlockName & "' in Zeichnung nicht vorhanden", "TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert", Nothing, True)
            Return ObjectId.Null
         End If
         Dim lBlkDefId As ObjectId = lBlkTab(BlockName)
         Dim lBlkRef As New BlockReference(Position, lBlkDefId)
         lBlkRef.LayerId = LayerId
         lBlkRef.ScaleFactors = Scale
         lBlkRef.Rotation = Rotation
         Dim lRet As ObjectId = Space.AppendEntity(lBlkRef)
         TrAct.AddNewlyCreatedDBObject(lBlkRef, True)

         If WithAttributes Then
            Dim lBlkDef As BlockTableRecord = CType(TrAct.GetObject(lBlkDefId, OpenMode.ForRead), BlockTableRecord)
            For Each lEntId As ObjectId In lBlkDef
               Dim lAttDef As AttributeDefinition = TryCast(TrAct.GetObject(lEntId, OpenMode.ForRead), AttributeDefinition)
               If lAttDef IsNot Nothing AndAlso Not lAttDef.Constant Then
                  Dim lAttRef As New AttributeReference
                  lAttRef.SetAttributeFromBlock(lAttDef, lBlkRef.BlockTransform)
                  lAttRef.TextString = lAttDef.TextString
                  lBlkRef.AttributeCollection.AppendAttribute(lAttRef)
                  TrAct.AddNewlyCreatedDBObject(lAttRef, True)
               End If
            Next
         End If
         Return lRet
      End Function

      ''' <summary>Attributreferenzen mit der Bezeichnung Tag (ohne Beachtung der Gross-/Kleinschreibung), lesend geöffnet</summary>
      Private Function getAttRefsByTag(ByRef TrAct As Transaction, ByVal AttColl As AttributeCollection, ByVal Tag As String) As List(Of AttributeReference)
         Dim lRet As New List(Of AttributeReference)
         For Each lAttId As ObjectId In AttColl
            Dim lAttRef As AttributeReference = CType(TrAct.GetObject(lAttId, OpenMode.ForRead), AttributeReference)
            If String.Compare(lAttRef.Tag, Tag.Trim, True) = 0 Then
               lRet.Add(lAttRef)
            End If
         Next
         Return lRet
      End Function

      ''' <summary>erste Attributreferenz mit der Bezeichnung Tag (ohne Beachtung der Gross-/Kleinschreibung), Nothing wenn keine</summary>
      Public Function BlockRefGetAttRef(ByRef TrAct As Transaction, ByVal AttColl As AttributeCollection, ByVal Tag As String, Optional ByVal OpenMode As OpenMode = OpenMode.ForRead) As AttributeReference
         Dim lAttRef As AttributeReference = getAttRefsByTag(TrAct, AttColl, Tag).FirstOrDefault
         If lAttRef IsNot Nothing AndAlso OpenMode = OpenMode.ForWrite Then
            lAttRef.UpgradeOpen()
         End If
         Return lAttRef
      End Function

      ''' <summary>Wert des Attributs mit der Bezeichnung Tag ("" wenn keines)</summary>
      Public Function BlockRefGetAttValue(ByRef TrAct As Transaction, ByVal AttColl As AttributeCollection, ByVal Tag As String) As String
         Dim lAttRef As AttributeReference = BlockRefGetAttRef(TrAct, AttColl, Tag)
         If lAttRef Is Nothing Then
            Return ""
         End If
         Return lAttRef.TextString
      End Function

      ''' <summary>Wert des Attributs mit der Bezeichnung Tag setzen</summary>
      ''' <param name="AllWithTag">alle Attribute mit dieser Bezeichnung setzen (sonst nur das erste)</param>
      ''' <returns>Ident, ob ein Attribut gesetzt wurde</returns>
      Public Function BlockRefSetAttValue(ByRef TrAct As Transaction, ByVal AttColl As AttributeCollection, ByVal Tag As String, ByVal Value As String, ByVal AllWithTag As Boolean) As Boolean
         Dim lAttRefs As List(Of AttributeReference) = getAttRefsByTag(TrAct, AttColl, Tag)
         If Not AllWithTag Then
            lAttRefs = lAttRefs.Take(1).ToList
         End If
         For Each lAttRef As AttributeReference In lAttRefs
            lAttRef.UpgradeOpen()
            lAttRef.TextString = Value
         Next
         Return lAttRefs.Count > 0
      End Function

      ''' <summary>Name des Blocks einer Blockreferenz</summary>
      ''' <param name="EffectiveName">bei dynamischen Blöcken den Namen der dynamischen Blockdefinition statt des anonymen Namens</param>
      Public Function getBlockName(ByRef TrAct As Transaction, ByRef BlRef As BlockReference, ByVal EffectiveName As Boolean) As String
         If EffectiveName Then
            Return CType(TrAct.GetObject(BlRef.DynamicBlockTableRecord, OpenMode.ForRead), BlockTableRecord).Name
         End If
         Return BlRef.Name
      End Function

      ''' <summary>Ausdehnung der Geometrie der Blockdefinition (ohne Attributdefinitionen und -referenzen), mit Position, Skalierung und Drehung der Blockreferenz</summary>
      ''' <returns>False, wenn die Blockdefinition keine solche Geometrie enthält</returns>
      Public Function getBlockRefExtentsWithoutAttReferences(ByRef BlRef As BlockReference, ByRef ExtMin As Point3d, ByRef ExtMax As Point3d) As Boolean
         Dim lExt As Extents3d
         Dim lFound As Boolean = False
         Using lTrAct As Transaction = BlRef.Database.TransactionManager.StartTransaction()
            Dim lBlkDef As BlockTableRecord = CType(lTrAct.GetObject(BlRef.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
            For Each lEntId As ObjectId In lBlkDef
               Dim lEnt As Entity = TryCast(lTrAct.GetObject(lEntId, OpenMode.ForRead), Entity)
               If lEnt IsNot Nothing AndAlso Not TypeOf lEnt Is AttributeDefinition Then
                  ' alle Ecken transformieren, da die Blockreferenz gedreht sein kann
                  Dim lEntExt As Extents3d = lEnt.GeometricExtents
                  For Each lX As Double In {lEntExt.MinPoint.X, lEntExt.MaxPoint.X}
                     For Each lY As Double In {lEntExt.MinPoint.Y, lEntExt.MaxPoint.Y}
                        For Each lZ As Double In {lEntExt.MinPoint.Z, lEntExt.MaxPoint.Z}
                           Dim lPnt As Point3d = New Point3d(lX, lY, lZ).TransformBy(BlRef.BlockTransform)
                           If lFound Then
                              lExt.AddPoint(lPnt)
                           Else
                              lExt = New Extents3d(lPnt, lPnt)
                              lFound = True
                           End If
                        Next
                     Next
                  Next
               End If
            Next
         End Using
         If lFound Then
            ExtMin = lExt.MinPoint
            ExtMax = lExt.MaxPoint
         End If
         Return lFound
      End Function

      ''' <summary>Einfügepunkt eines Textes (bei ausgerichteten Texten der Ausrichtungspunkt)</summary>
      Public Function getTextPositionPoint(ByVal Text As DBText) As Point3d
         If Text.IsDefaultAlignment Then
            Return Text.Position
         End If
         Return Text.AlignmentPoint
      End Function

      ''' <summary>Schnittpunkte zweier Objekte, projiziert auf die Ebene ProjPlane</summary>
      Public Function getIntersectPoints(ByVal Ent1 As Entity, ByVal Ent2 As Entity, ByVal IntersectType As Intersect, ByVal ProjPlane As Plane) As Point3dCollection
         Dim lRet As New Point3dCollection
         Ent1.IntersectWith(Ent2, IntersectType, ProjPlane, lRet, IntPtr.Zero, IntPtr.Zero)
         Return lRet
      End Function

   End Module

End Namespace
