''' <summary>Konstanten der Konvertierungsregeln (DXF-Objekttypen, Z-Wert-Typen, Quellen der Attributsbefüllung)</summary>
''' <remarks>Als Const deklariert, da sie auch in Attributen (Description) verwendet werden.</remarks>
Public Module HMapDwgConvert_Constants

   ''' <summary>DXF-Name einer Blockreferenz</summary>
   Public Const cDXFName_INSERT As String = "INSERT"
   ''' <summary>DXF-Name einer (leichten) Polylinie</summary>
   Public Const cDXFName_LWPOLYLINE As String = "LWPOLYLINE"
   ''' <summary>DXF-Name einer Linie</summary>
   Public Const cDXFName_LINE As String = "LINE"
   ''' <summary>DXF-Name einer 3D-Polylinie (AutoCAD führt sie unter "POLYLINE")</summary>
   Public Const cDXFName_3DPOLYLINE As String = "POLYLINE"

   ''' <summary>Z-Wert-Typ: Objekt auf Z = 0</summary>
   Public Const cDwgConvItem_DestZType_Z0 As String = "Z = 0"
   ''' <summary>Z-Wert-Typ: Z der Originalgeometrie</summary>
   Public Const cDwgConvItem_DestZType_ZIsOriginal As String = "Z = Wert der Originalgeometrie"
   ''' <summary>Z-Wert-Typ: Z aus einem Höhenattribut (siehe DestZType_AttName)</summary>
   Public Const cDwgConvItem_DestZType_ZInAttr As String = "Z = Wert aus Attribut-Höhe (eines VM-Blocks)"
   ''' <summary>Z-Wert-Typ: Z aus einer Dgm-Höhe</summary>
   Public Const cDwgConvItem_DestZType_ZInDgmHoehe As String = "Z = Wert aus Dgm-Höhe"

   ''' <summary>Quelle der Attributsbefüllung: Attribut des Quellblocks (DEST=&lt;&lt;ATT:SRC&gt;&gt;)</summary>
   Public Const cDwgConvItem_SourceType_ATT As String = "ATT"
   ''' <summary>Quelle der Attributsbefüllung: globale Attribute (DEST=&lt;&lt;GLOBAL:Eigenschaft&gt;&gt;)</summary>
   Public Const cDwgConvItem_SourceType_GLOBAL As String = "GLOBAL"

   ''' <summary>Anzeigename der Eigenschaft DestBlockScaleAbsolut</summary>
   Public Const cDwgConvItem_DestBlockScaleAbsolut As String = "BlockSkalierung absolut"
   ''' <summary>Anzeigename der Eigenschaft DestBlockScaleRelative</summary>
   Public Const cDwgConvItem_DestBlockScaleRelative As String = "BlockSkalierung relativ"

End Module
