' Test data: the drawings, the template, the splitting drawing and rules, written into a test's folder.
Imports TORTERIO.HMap.HMapDwgConvert

Friend Module Drawings

   ''' <summary>
   ''' Model space: VM points 101 (10,10; HOEHE 123,45; scale 2), 102 (20,10.0002; no height) and
   ''' 103 (30,10), a height block HP at (20.0004,10) with H=56,5 placed before 102, a closed
   ''' polyline and a line on Strasse; Layout1 holds one more line.
   ''' </summary>
   Friend ReadOnly Source As String() = {
      "HMAPDWG|version=1",
      "LAYER|name=0", "LAYER|name=VM", "LAYER|name=Strasse", "LAYER|name=Hoehen",
      "BLOCK|name=VMP|origin=0,0,0",
      "LINE|from=-0.5,0,0|to=0.5,0,0",
      "ATTDEF|tag=PNR|pos=0.5,0.5,0|height=0.5",
      "ATTDEF|tag=HOEHE|pos=0.5,-0.5,0|height=0.5",
      "ENDBLOCK",
      "BLOCK|name=HP|origin=0,0,0",
      "LINE|from=0,0,0|to=0.1,0,0",
      "ATTDEF|tag=H|pos=0,0,0|height=0.5",
      "ENDBLOCK",
      "LAYOUT|name=Model",
      "INSERT|layer=VM|block=VMP|pos=10,10,0|scale=2,2,2|rotation=0.5",
      "ATTRIB|tag=PNR|text=101|pos=11,11,0",
      "ATTRIB|tag=HOEHE|text=123,45|pos=11,9,0",
      "INSERT|layer=Hoehen|block=HP|pos=20.0004,10,0",
      "ATTRIB|tag=H|text=56,5|pos=20,10,0",
      "INSERT|layer=VM|block=VMP|pos=20,10.0002,7",
      "ATTRIB|tag=PNR|text=102|pos=21,11,0",
      "ATTRIB|tag=HOEHE|text=|pos=21,9,0",
      "INSERT|layer=VM|block=VMP|pos=30,10,0",
      "ATTRIB|tag=PNR|text=103|pos=31,11,0",
      "ATTRIB|tag=HOEHE|text=99|pos=31,9,0",
      "LWPOLYLINE|layer=Strasse|closed=1|elevation=4|points=10,10;20,10;20,20",
      "LINE|layer=Strasse|from=10,10,3|to=20,10,3",
      "LAYOUT|name=Layout1",
      "LINE|layer=Strasse|from=0,0,0|to=1,1,0"}

   ''' <summary>Target layers P_VM and S_ACHSE, block VM_NEU (PUNKT, PPDAT, constant TYP) and table ATT.</summary>
   Friend ReadOnly Template As String() = {
      "HMAPDWG|version=1",
      "LAYER|name=0", "LAYER|name=P_VM", "LAYER|name=S_ACHSE",
      "ODTABLE|name=ATT|fields=BESTMET,ERFADAT,ERFANAM,KATEGORIE,GRUPPE,HERKUNFT",
      "BLOCK|name=VM_NEU|origin=0,0,0",
      "LINE|from=-1,0,0|to=1,0,0",
      "ATTDEF|tag=PUNKT|pos=1,1,0",
      "ATTDEF|tag=PPDAT|pos=1,-1,0",
      "ATTDEF|tag=TYP|text=VM|pos=1,-2,0|constant=1",
      "ENDBLOCK",
      "LAYOUT|name=Model"}

   ''' <summary>Two sheets side by side: "1-1" on 0..15 x 0..30 and "1/2" on 15..30 x 0..30.</summary>
   Friend ReadOnly Sheets As String() = {
      "HMAPDWG|version=1",
      "BLOCK|name=HMapMappenblatt_500|origin=0,0,0",
      "LWPOLYLINE|closed=1|points=0,0;15,0;15,30;0,30",
      "ATTDEF|tag=HMAP_MBNR|pos=1,1,0",
      "ENDBLOCK",
      "LAYOUT|name=Model",
      "INSERT|block=HMapMappenblatt_500|pos=0,0,0",
      "ATTRIB|tag=HMAP_MBNR|text=1-1|pos=1,1,0",
      "INSERT|block=HMapMappenblatt_500|pos=15,0,0",
      "ATTRIB|tag=HMAP_MBNR|text=1/2|pos=16,1,0"}

   ''' <summary>A rule for the model-space objects of the given layer, type and block.</summary>
   Friend Function Rule(SourceLayer As String, SourceType As String, SourceBlock As String, DestType As String, DestLayer As String,
                        ZType As String, Optional DestBlock As String = "", Optional ZAttName As String = "",
                        Optional AttConverts As String = "", Optional ScaleAbsolut As Double = -1, Optional ScaleRelative As Double = -1) As DwgConvItem
      Return New DwgConvItem With {.SourceLayoutname = "Model", .SourceObjLayerName = SourceLayer, .SourceObjDxfName = SourceType,
                                   .SourceObjBlockName = SourceBlock, .DestObjDxfName = DestType, .DestObjLayerName = DestLayer,
                                   .DestObjBlockName = DestBlock, .DestZType = ZType, .DestZType_AttName = ZAttName,
                                   .DestBlockAttConverts = AttConverts, .DestBlockScaleAbsolut = ScaleAbsolut, .DestBlockScaleRelative = ScaleRelative}
   End Function

   ''' <summary>The rules of a full conversion: points to VM_NEU, the polyline to a 3D polyline, the line to a line.</summary>
   Friend Function StandardRules() As DwgConvItem()
      Return {Rule("VM", "INSERT", "VMP", "INSERT", "P_VM", cDwgConvItem_DestZType_ZInAttr, "VM_NEU", "HOEHE;H",
                   "PUNKT=<<ATT:PNR>>" & vbCrLf & "PPDAT=<<GLOBAL:Datum>>", 1, 3),
              Rule("Strasse", "LWPOLYLINE", "", cDXFName_3DPOLYLINE, "S_ACHSE", cDwgConvItem_DestZType_ZIsOriginal),
              Rule("Strasse", "LINE", "", "LINE", "S_ACHSE", cDwgConvItem_DestZType_ZIsOriginal)}
   End Function

   ''' <summary>Writes rules as the form saves them (XML list of DwgConvItem).</summary>
   Friend Function WriteRules(Folder As String, ParamArray Rules As DwgConvItem()) As String
      Dim lPath As String = Path.Combine(Folder, "Regeln.DwgConf")
      Using lStream As New FileStream(lPath, FileMode.Create)
         Call New Xml.Serialization.XmlSerializer(GetType(List(Of DwgConvItem))).Serialize(lStream, Rules.ToList)
      End Using
      Return lPath
   End Function

End Module
