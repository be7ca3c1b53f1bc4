' Reader and writer of the stand-in's plain-text drawing format (see stubs/README.md; not Autodesk code).
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

''' <summary>Reads and writes drawings as UTF-8 text, one record per line: KEYWORD|key=value|...</summary>
Friend Module DwgTextFile
    Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    ''' <summary>Fills an empty (reset) database from the lines of a file.</summary>
    Friend Sub Read(db As Database, lines As String())
        Dim owner As BlockTableRecord = Nothing, lastEnt As Entity = Nothing, lastInsert As BlockReference = Nothing
        Dim headerSeen = False
        db.LayerTableObj.Insert(New LayerTableRecord With {.Name = "0"})
        For n = 1 To lines.Length
            Dim text = lines(n - 1)
            If text.Trim() = "" OrElse text.TrimStart().StartsWith("#") Then Continue For
            Try
                Dim kw As String = Nothing
                Dim f = ParseLine(text, kw)
                If Not headerSeen Then
                    ' This stub reads only its own line-based text format, which must start with
                    ' an HMAPDWG record of version 1; AutoCAD opens binary DWG files instead.
                    If kw <> "HMAPDWG" OrElse Opt(f, "version", "") <> "1" Then Throw New InvalidDataException("first line must be HMAPDWG|version=1")
                    headerSeen = True
                    Continue For
                End If
                Select Case kw
                    Case "LAYER"
                        GetLayer(db, Req(f, "name"))
                    Case "ODTABLE"
                        Dim fields = Opt(f, "fields", "")
                        ' Only field names are kept for an ObjectData table, and every value is
                        ' read and written as plain text, unlike Map 3D, whose field definitions
                        ' carry a data type.
                        db.ODTables.Add(New ODTableDef(Req(f, "name"), If(fields = "", New String() {}, fields.Split(","c).Select(Function(x) x.Trim())), Opt(f, "description", "")))
                    Case "BLOCK"
                        owner = GetBlock(db, Req(f, "name"))
                        owner.Origin = Pt(Opt(f, "origin", "0,0,0"))
                        lastEnt = Nothing : lastInsert = Nothing
                    Case "ENDBLOCK"
                        owner = Nothing : lastEnt = Nothing : lastInsert = Nothing
                    Case "LAYOUT"
                        owner = db.AddLayoutSpace(Req(f, "name"))
                        lastEnt = Nothing : lastInsert = Nothing
                    Case "OD"
                        If lastEnt Is Nothing Then Throw New InvalidDataException("OD without an entity above")
                        Dim def = db.FindODTable(Req(f, "table"))
                        If def Is Nothing Then Throw New InvalidDataException("OD table not declared: " & f("table"))
                        lastEnt.ODRecords.Add(New ODRecord(def.Name, def.Fields.Select(Function(k) Opt(f, k, ""))))
                    Case "ATTRIB"
                        If lastInsert Is Nothing Then Throw New InvalidDataException("ATTRIB without an INSERT above")
                        lastInsert.AttributeCollection.AppendAttribute(DirectCast(MakeEntity(db, kw, f), AttributeReference))
                    Case Else
                        Dim e = MakeEntity(db, kw, f)
                        If owner Is Nothing Then Throw New InvalidDataException(kw & " outside BLOCK or LAYOUT")
                        owner.Append(e)
                        lastEnt = e : lastInsert = TryCast(e, BlockReference)
                End Select
            Catch ex As Exception
                Throw New InvalidDataException("Line " & n & ": " & ex.Message, ex)
            End Try
        Next
        If Not headerSeen Then Throw New InvalidDataException("first line must be HMAPDWG|version=1")
        db.AddLayoutSpace("Model")
    End Sub

    Private Function MakeEntity(db As Database, kw As String, f As Dictionary(Of String, String)) As Entity
        Dim e As Entity
        Select Case kw
            Case "LINE"
                e = New Line(Pt(Req(f, "from")), Pt(Req(f, "to")))
            Case "LWPOLYLINE"
                Dim p As New Polyline With {.Elevation = Num(Opt(f, "elevation", "0")), .Closed = Opt(f, "closed", "0") = "1"}
                ' Each vertex keeps only X and Y, so bulges and widths are neither read nor
                ' written, although AutoCAD's lightweight polylines store both per vertex.
                For Each s In Req(f, "points").Split(";"c)
                    Dim c = s.Split(","c)
                    p.Verts.Add(New Point2d(Num(c(0)), Num(c(1))))
                Next
                e = p
            Case "POLYLINE3D"
                Dim p As New Polyline3d With {.Closed = Opt(f, "closed", "0") = "1"}
                p.Points.AddRange(Req(f, "points").Split(";"c).Select(AddressOf Pt))
                e = p
            Case "INSERT"
                ' GetBlock creates an empty block definition when the named block is not defined
                ' yet. An INSERT may therefore come before its BLOCK, or name a block that is
                ' never defined, and the drawing still loads. AutoCAD needs an existing block
                ' table record for a block reference.
                e = New BlockReference(Pt(Req(f, "pos")), GetBlock(db, Req(f, "block")).ObjectId) With {
                    .ScaleFactors = Sc(Opt(f, "scale", "1,1,1")), .Rotation = Num(Opt(f, "rotation", "0"))}
            Case "TEXT", "ATTDEF", "ATTRIB"
                Dim t As DBText
                If kw = "ATTDEF" Then
                    t = New AttributeDefinition With {.Tag = Req(f, "tag"), .Constant = Opt(f, "constant", "0") = "1", .Prompt = Opt(f, "prompt", "")}
                ElseIf kw = "ATTRIB" Then
                    t = New AttributeReference With {.Tag = Req(f, "tag")}
                Else
                    t = New DBText()
                End If
                t.TextString = Opt(f, "text", "")
                t.Position = Pt(Req(f, "pos"))
                t.AlignmentPoint = Pt(Opt(f, "align", f("pos")))
                t.Height = Num(Opt(f, "height", "2.5"))
                t.Rotation = Num(Opt(f, "rotation", "0"))
                t.HorizontalMode = CType(CInt(Opt(f, "hmode", "0")), TextHorizontalMode)
                t.VerticalMode = CType(CInt(Opt(f, "vmode", "0")), TextVerticalMode)
                e = t
            Case "MTEXT"
                e = New MText With {.Contents = Opt(f, "text", ""), .Location = Pt(Req(f, "pos")),
                                    .TextHeight = Num(Opt(f, "height", "2.5")), .Width = Num(Opt(f, "width", "0"))}
            Case Else
                Throw New InvalidDataException("unknown keyword " & kw)
        End Select
        e.Layer = Opt(f, "layer", "0")
        GetLayer(db, e.Layer)
        Return e
    End Function

    Private Sub GetLayer(db As Database, name As String)
        If db.LayerTableObj.Find(name) Is Nothing Then db.LayerTableObj.Insert(New LayerTableRecord With {.Name = name})
    End Sub

    Private Function GetBlock(db As Database, name As String) As BlockTableRecord
        Dim b = TryCast(db.BlockTableObj.Find(name), BlockTableRecord)
        If b Is Nothing Then
            b = New BlockTableRecord With {.Name = name}
            db.BlockTableObj.Insert(b)
        End If
        Return b
    End Function

    ''' <summary>Splits a line at unescaped "|" and unescapes \\, \| and \n; the first part is the keyword.</summary>
    Private Function ParseLine(line As String, ByRef keyword As String) As Dictionary(Of String, String)
        Dim parts As New List(Of String), sb As New StringBuilder()
        Dim i = 0
        While i < line.Length
            Dim c = line(i)
            If c = "\"c AndAlso i + 1 < line.Length Then
                i += 1
                sb.Append(If(line(i) = "n"c, vbLf, line(i).ToString()))
            ElseIf c = "|"c Then
                parts.Add(sb.ToString()) : sb.Clear()
            Else
                sb.Append(c)
            End If
            i += 1
        End While
        parts.Add(sb.ToString())
        keyword = parts(0).Trim().ToUpperInvariant()
        Dim f As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each p In parts.Skip(1)
            Dim k = p.IndexOf("="c)
            If k < 0 Then Throw New InvalidDataException("field without '=': " & p)
            f(p.Substring(0, k).Trim()) = p.Substring(k + 1)
        Next
        Return f
    End Function

    Private Function Req(f As Dictionary(Of String, String), key As String) As String
        If Not f.ContainsKey(key) Then Throw New InvalidDataException("missing field " & key)
        Return f(key)
    End Function

    Private Function Opt(f As Dictionary(Of String, String), key As String, def As String) As String
        Dim v As String = Nothing
        Return If(f.TryGetValue(key, v), v, def)
    End Function

    Private Function Num(s As String) As Double
        Return Double.Parse(s.Trim(), NumberStyles.Float, Inv)
    End Function

    Private Function Pt(s As String) As Point3d
        Dim c = s.Split(","c)
        Return New Point3d(Num(c(0)), Num(c(1)), If(c.Length > 2, Num(c(2)), 0))
    End Function

    Private Function Sc(s As String) As Scale3d
        Dim p = Pt(s)
        Return New Scale3d(p.X, p.Y, p.Z)
    End Function

    ''' <summary>The whole drawing as text: layers, OD tables, blocks, then each layout with its entities.</summary>
    Friend Function Write(db As Database) As String
        Dim sb As New StringBuilder()
        Rec(sb, "HMAPDWG", "version", "1")
        For Each r In Live(db.LayerTableObj.RecordIds)
            Rec(sb, "LAYER", "name", DirectCast(r, LayerTableRecord).Name)
        Next
        For Each t In db.ODTables
            Dim kv As New List(Of String) From {"name", t.Name, "fields", String.Join(",", t.Fields)}
            If t.Description <> "" Then kv.AddRange({"description", t.Description})
            Rec(sb, "ODTABLE", kv.ToArray())
        Next
        For Each b As BlockTableRecord In Live(db.BlockTableObj.RecordIds)
            If b.IsLayout Then Continue For
            Rec(sb, "BLOCK", "name", b.Name, "origin", FmtPt(b.Origin))
            WriteEntities(sb, db, b)
            sb.AppendLine("ENDBLOCK")
        Next
        For Each l As Layout In Live(db.Layouts)
            Rec(sb, "LAYOUT", "name", l.LayoutName)
            WriteEntities(sb, db, DirectCast(l.BlockTableRecordId.Target, BlockTableRecord))
        Next
        Return sb.ToString()
    End Function

    Private Sub WriteEntities(sb As StringBuilder, db As Database, btr As BlockTableRecord)
        For Each e As Entity In Live(btr.EntityIds)
            WriteEntity(sb, e)
            Dim br = TryCast(e, BlockReference)
            If br IsNot Nothing Then
                For Each a As Entity In Live(br.AttIds)
                    WriteEntity(sb, a)
                Next
            End If
            For Each r In e.ODRecords
                Dim def = db.FindODTable(r.TableName)
                Dim kv As New List(Of String) From {"table", r.TableName}
                For i = 0 To r.Values.Count - 1
                    kv.Add(def.Fields(i)) : kv.Add(r.Values(i))
                Next
                Rec(sb, "OD", kv.ToArray())
            Next
        Next
    End Sub

    Private Sub WriteEntity(sb As StringBuilder, e As Entity)
        Select Case True
            Case TypeOf e Is Line
                Dim l = DirectCast(e, Line)
                Rec(sb, "LINE", "layer", e.Layer, "from", FmtPt(l.StartPoint), "to", FmtPt(l.EndPoint))
            Case TypeOf e Is Polyline
                Dim p = DirectCast(e, Polyline)
                Rec(sb, "LWPOLYLINE", "layer", e.Layer, "closed", If(p.Closed, "1", "0"), "elevation", Fmt(p.Elevation),
                    "points", String.Join(";", p.Verts.Select(Function(v) Fmt(v.X) & "," & Fmt(v.Y))))
            Case TypeOf e Is Polyline3d
                Dim p = DirectCast(e, Polyline3d)
                Rec(sb, "POLYLINE3D", "layer", e.Layer, "closed", If(p.Closed, "1", "0"), "points", String.Join(";", p.Points.Select(AddressOf FmtPt)))
            Case TypeOf e Is BlockReference
                Dim b = DirectCast(e, BlockReference), s = b.ScaleFactors
                Rec(sb, "INSERT", "layer", e.Layer, "block", b.Name, "pos", FmtPt(b.Position),
                    "scale", Fmt(s.X) & "," & Fmt(s.Y) & "," & Fmt(s.Z), "rotation", Fmt(b.Rotation))
            Case TypeOf e Is AttributeDefinition
                Dim a = DirectCast(e, AttributeDefinition)
                Dim kv As New List(Of String) From {"layer", e.Layer, "tag", a.Tag, "text", a.TextString, "pos", FmtPt(a.Position),
                                                    "height", Fmt(a.Height), "constant", If(a.Constant, "1", "0")}
                If a.Prompt <> "" Then kv.AddRange({"prompt", a.Prompt})
                Rec(sb, "ATTDEF", TextExtras(a, kv, False))
            Case TypeOf e Is AttributeReference
                Dim a = DirectCast(e, AttributeReference)
                Rec(sb, "ATTRIB", TextExtras(a, New List(Of String) From {"layer", e.Layer, "tag", a.Tag, "text", a.TextString,
                                                                     "pos", FmtPt(a.Position), "height", Fmt(a.Height)}, False))
            Case TypeOf e Is DBText
                Dim t = DirectCast(e, DBText)
                Rec(sb, "TEXT", TextExtras(t, New List(Of String) From {"layer", e.Layer, "text", t.TextString, "pos", FmtPt(t.Position),
                                                                   "height", Fmt(t.Height), "rotation", Fmt(t.Rotation)}, True))
            Case TypeOf e Is MText
                Dim m = DirectCast(e, MText)
                Rec(sb, "MTEXT", "layer", e.Layer, "text", m.Contents, "pos", FmtPt(m.Location), "height", Fmt(m.TextHeight), "width", Fmt(m.Width))
        End Select
    End Sub

    ''' <summary>Adds rotation (when not yet written and not 0) and, for other than default alignment, align/hmode/vmode.</summary>
    Private Function TextExtras(t As DBText, kv As List(Of String), rotationWritten As Boolean) As String()
        If Not rotationWritten AndAlso t.Rotation <> 0 Then kv.AddRange({"rotation", Fmt(t.Rotation)})
        If Not t.IsDefaultAlignment Then kv.AddRange({"align", FmtPt(t.AlignmentPoint), "hmode", CInt(t.HorizontalMode).ToString(), "vmode", CInt(t.VerticalMode).ToString()})
        Return kv.ToArray()
    End Function

    Private Iterator Function Live(ids As IEnumerable(Of ObjectId)) As IEnumerable(Of DBObject)
        For Each id In ids
            If id.Target IsNot Nothing AndAlso Not id.Target.Erased Then Yield id.Target
        Next
    End Function

    Private Sub Rec(sb As StringBuilder, keyword As String, ParamArray kv As String())
        sb.Append(keyword)
        For i = 0 To kv.Length - 2 Step 2
            sb.Append("|"c).Append(Esc(kv(i))).Append("="c).Append(Esc(kv(i + 1)))
        Next
        sb.AppendLine()
    End Sub

    Private Function Esc(s As String) As String
        Return If(s, "").Replace("\", "\\").Replace("|", "\|").Replace(vbCrLf, "\n").Replace(vbLf, "\n")
    End Function

    Private Function Fmt(d As Double) As String
        Return d.ToString("R", Inv)
    End Function

    Private Function FmtPt(pt As Point3d) As String
        Return Fmt(pt.X) & "," & Fmt(pt.Y) & "," & Fmt(pt.Z)
    End Function
End Module
