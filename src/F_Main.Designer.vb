<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class F_Main
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(F_Main))
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.CMD_SplittingFile_Select = New System.Windows.Forms.Button()
        Me.TXT_SplittingDwgName = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.CMD_ConfigFile_Select = New System.Windows.Forms.Button()
        Me.TXT_ConfigName = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.CMD_TemplateFile_Select = New System.Windows.Forms.Button()
        Me.TXT_TemplateDwgName = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.FDLG_TemplateFile_Select = New System.Windows.Forms.OpenFileDialog()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.CMD_DwgConvert = New System.Windows.Forms.Button()
        Me.CMD_DeleteSettings = New System.Windows.Forms.Button()
        Me.CMD_SaveSettings = New System.Windows.Forms.Button()
        Me.CHK_DeleteSourceElements = New System.Windows.Forms.CheckBox()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.Panel5 = New System.Windows.Forms.Panel()
        Me.Panel7 = New System.Windows.Forms.Panel()
        Me.CMD_HighlightObjects = New System.Windows.Forms.Button()
        Me.CMD_AnalyseDrawing_Current = New System.Windows.Forms.Button()
        Me.DGV_DwgItems = New System.Windows.Forms.DataGridView()
        Me.CHK_AnalyseModelspaceOnly = New System.Windows.Forms.CheckBox()
        Me.Splitter2 = New System.Windows.Forms.Splitter()
        Me.Panel8 = New System.Windows.Forms.Panel()
        Me.DGV_AllConfig = New System.Windows.Forms.DataGridView()
        Me.Splitter1 = New System.Windows.Forms.Splitter()
        Me.TTMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.PG_ConversionDetails = New System.Windows.Forms.PropertyGrid()
        Me.Panel6 = New System.Windows.Forms.Panel()
        Me.FDLG_ConfigFile_Select = New System.Windows.Forms.OpenFileDialog()
        Me.FDLG_SplittingFile_Select = New System.Windows.Forms.OpenFileDialog()
        Me.Panel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.Panel5.SuspendLayout()
        Me.Panel7.SuspendLayout()
        CType(Me.DGV_DwgItems, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel8.SuspendLayout()
        CType(Me.DGV_AllConfig, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel3.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.CMD_SplittingFile_Select)
        Me.Panel1.Controls.Add(Me.TXT_SplittingDwgName)
        Me.Panel1.Controls.Add(Me.Label3)
        Me.Panel1.Controls.Add(Me.CMD_ConfigFile_Select)
        Me.Panel1.Controls.Add(Me.TXT_ConfigName)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Controls.Add(Me.CMD_TemplateFile_Select)
        Me.Panel1.Controls.Add(Me.TXT_TemplateDwgName)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(676, 67)
        Me.Panel1.TabIndex = 0
        '
        'CMD_SplittingFile_Select
        '
        Me.CMD_SplittingFile_Select.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_SplittingFile_Select.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_SplittingFile_Select.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_SplittingFile_Select.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_SplittingFile_Select.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CMD_SplittingFile_Select.Image = CType(resources.GetObject("CMD_SplittingFile_Select.Image"), System.Drawing.Image)
        Me.CMD_SplittingFile_Select.Location = New System.Drawing.Point(649, 43)
        Me.CMD_SplittingFile_Select.Margin = New System.Windows.Forms.Padding(1)
        Me.CMD_SplittingFile_Select.Name = "CMD_SplittingFile_Select"
        Me.CMD_SplittingFile_Select.Size = New System.Drawing.Size(24, 20)
        Me.CMD_SplittingFile_Select.TabIndex = 30
        Me.TTMain.SetToolTip(Me.CMD_SplittingFile_Select, "Konfigurationsdatei wählen/bestimmen")
        Me.CMD_SplittingFile_Select.UseVisualStyleBackColor = True
        '
        'TXT_SplittingDwgName
        '
        Me.TXT_SplittingDwgName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_SplittingDwgName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_SplittingDwgName.Enabled = False
        Me.TXT_SplittingDwgName.Location = New System.Drawing.Point(100, 43)
        Me.TXT_SplittingDwgName.Name = "TXT_SplittingDwgName"
        Me.TXT_SplittingDwgName.Size = New System.Drawing.Size(548, 20)
        Me.TXT_SplittingDwgName.TabIndex = 29
        Me.TTMain.SetToolTip(Me.TXT_SplittingDwgName, "Konfigurations-Datei (inkl. gesamtem Pfad), in welcher die Konvertierung definier" & "t ist")
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(-2, 46)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(113, 18)
        Me.Label3.TabIndex = 28
        Me.Label3.Text = "Teilungs-DWG:"
        '
        'CMD_ConfigFile_Select
        '
        Me.CMD_ConfigFile_Select.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_ConfigFile_Select.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_ConfigFile_Select.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_ConfigFile_Select.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_ConfigFile_Select.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CMD_ConfigFile_Select.Image = CType(resources.GetObject("CMD_ConfigFile_Select.Image"), System.Drawing.Image)
        Me.CMD_ConfigFile_Select.Location = New System.Drawing.Point(649, 22)
        Me.CMD_ConfigFile_Select.Margin = New System.Windows.Forms.Padding(1)
        Me.CMD_ConfigFile_Select.Name = "CMD_ConfigFile_Select"
        Me.CMD_ConfigFile_Select.Size = New System.Drawing.Size(24, 20)
        Me.CMD_ConfigFile_Select.TabIndex = 27
        Me.TTMain.SetToolTip(Me.CMD_ConfigFile_Select, "Konfigurationsdatei wählen/bestimmen")
        Me.CMD_ConfigFile_Select.UseVisualStyleBackColor = True
        '
        'TXT_ConfigName
        '
        Me.TXT_ConfigName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_ConfigName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_ConfigName.Enabled = False
        Me.TXT_ConfigName.Location = New System.Drawing.Point(100, 22)
        Me.TXT_ConfigName.Name = "TXT_ConfigName"
        Me.TXT_ConfigName.Size = New System.Drawing.Size(548, 20)
        Me.TXT_ConfigName.TabIndex = 26
        Me.TTMain.SetToolTip(Me.TXT_ConfigName, "Konfigurations-Datei (inkl. gesamtem Pfad), in welcher die Konvertierung definier" & "t ist")
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(-2, 25)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(113, 18)
        Me.Label2.TabIndex = 25
        Me.Label2.Text = "Konvertierung-CFG:"
        '
        'CMD_TemplateFile_Select
        '
        Me.CMD_TemplateFile_Select.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_TemplateFile_Select.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_TemplateFile_Select.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_TemplateFile_Select.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_TemplateFile_Select.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CMD_TemplateFile_Select.Image = CType(resources.GetObject("CMD_TemplateFile_Select.Image"), System.Drawing.Image)
        Me.CMD_TemplateFile_Select.Location = New System.Drawing.Point(649, 1)
        Me.CMD_TemplateFile_Select.Margin = New System.Windows.Forms.Padding(1)
        Me.CMD_TemplateFile_Select.Name = "CMD_TemplateFile_Select"
        Me.CMD_TemplateFile_Select.Size = New System.Drawing.Size(24, 20)
        Me.CMD_TemplateFile_Select.TabIndex = 24
        Me.TTMain.SetToolTip(Me.CMD_TemplateFile_Select, "Vorlagedatei wählen")
        Me.CMD_TemplateFile_Select.UseVisualStyleBackColor = True
        '
        'TXT_TemplateDwgName
        '
        Me.TXT_TemplateDwgName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TXT_TemplateDwgName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TXT_TemplateDwgName.Enabled = False
        Me.TXT_TemplateDwgName.Location = New System.Drawing.Point(100, 1)
        Me.TXT_TemplateDwgName.Name = "TXT_TemplateDwgName"
        Me.TXT_TemplateDwgName.Size = New System.Drawing.Size(548, 20)
        Me.TXT_TemplateDwgName.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(-2, 4)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(113, 18)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Vorlagenzeichnung:"
        '
        'FDLG_TemplateFile_Select
        '
        Me.FDLG_TemplateFile_Select.DefaultExt = "*.dwg"
        Me.FDLG_TemplateFile_Select.Filter = "DWT-Vorlagedateien (*.dwt)|*.dwt|DWG-Zeichnungsdateien (*.dwg)|*.dwg"
        Me.FDLG_TemplateFile_Select.InitialDirectory = "C:\"
        Me.FDLG_TemplateFile_Select.SupportMultiDottedExtensions = True
        Me.FDLG_TemplateFile_Select.Title = "HMapDwgConvert - Vorlagendatei auswählen"
        '
        'Panel2
        '
        Me.Panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel2.Controls.Add(Me.CMD_DwgConvert)
        Me.Panel2.Controls.Add(Me.CMD_DeleteSettings)
        Me.Panel2.Controls.Add(Me.CMD_SaveSettings)
        Me.Panel2.Controls.Add(Me.CHK_DeleteSourceElements)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel2.Location = New System.Drawing.Point(0, 454)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(1060, 24)
        Me.Panel2.TabIndex = 1
        '
        'CMD_DwgConvert
        '
        Me.CMD_DwgConvert.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_DwgConvert.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_DwgConvert.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_DwgConvert.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_DwgConvert.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CMD_DwgConvert.Location = New System.Drawing.Point(513, 1)
        Me.CMD_DwgConvert.Margin = New System.Windows.Forms.Padding(1)
        Me.CMD_DwgConvert.Name = "CMD_DwgConvert"
        Me.CMD_DwgConvert.Size = New System.Drawing.Size(544, 20)
        Me.CMD_DwgConvert.TabIndex = 28
        Me.CMD_DwgConvert.Text = "KONVERTIEREN"
        Me.CMD_DwgConvert.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.TTMain.SetToolTip(Me.CMD_DwgConvert, "Konvertierung starten" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Es wird eine neue Zeichnung geöffnet und die Elemente, für die es eine Übers" & "etzungs-" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "regel gibt, werden in der neuen Zeichnung angelegt.")
        Me.CMD_DwgConvert.UseVisualStyleBackColor = True
        '
        'CMD_DeleteSettings
        '
        Me.CMD_DeleteSettings.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_DeleteSettings.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_DeleteSettings.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_DeleteSettings.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CMD_DeleteSettings.Location = New System.Drawing.Point(1, 1)
        Me.CMD_DeleteSettings.Margin = New System.Windows.Forms.Padding(1)
        Me.CMD_DeleteSettings.Name = "CMD_DeleteSettings"
        Me.CMD_DeleteSettings.Size = New System.Drawing.Size(157, 20)
        Me.CMD_DeleteSettings.TabIndex = 27
        Me.CMD_DeleteSettings.Text = "Löschen"
        Me.CMD_DeleteSettings.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.TTMain.SetToolTip(Me.CMD_DeleteSettings, "Einstellungen/Konfiguration löschen" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Löscht nur den Inhalt der Anzeige, die Konfigurationsdatei bleibt erhalten")
        Me.CMD_DeleteSettings.UseVisualStyleBackColor = True
        '
        'CMD_SaveSettings
        '
        Me.CMD_SaveSettings.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_SaveSettings.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_SaveSettings.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_SaveSettings.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CMD_SaveSettings.Location = New System.Drawing.Point(159, 1)
        Me.CMD_SaveSettings.Margin = New System.Windows.Forms.Padding(1)
        Me.CMD_SaveSettings.Name = "CMD_SaveSettings"
        Me.CMD_SaveSettings.Size = New System.Drawing.Size(157, 20)
        Me.CMD_SaveSettings.TabIndex = 26
        Me.CMD_SaveSettings.Text = "Speichern"
        Me.CMD_SaveSettings.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.TTMain.SetToolTip(Me.CMD_SaveSettings, "Einstellungen/Konfiguration speichern")
        Me.CMD_SaveSettings.UseVisualStyleBackColor = True
        '
        'CHK_DeleteSourceElements
        '
        Me.CHK_DeleteSourceElements.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CHK_DeleteSourceElements.Location = New System.Drawing.Point(378, 0)
        Me.CHK_DeleteSourceElements.Name = "CHK_DeleteSourceElements"
        Me.CHK_DeleteSourceElements.Size = New System.Drawing.Size(143, 24)
        Me.CHK_DeleteSourceElements.TabIndex = 34
        Me.CHK_DeleteSourceElements.Text = "Quell-Elemente löschen"
        Me.TTMain.SetToolTip(Me.CHK_DeleteSourceElements, resources.GetString("CHK_DeleteSourceElements.ToolTip"))
        Me.CHK_DeleteSourceElements.UseVisualStyleBackColor = True
        '
        'Panel4
        '
        Me.Panel4.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel4.Location = New System.Drawing.Point(0, 67)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(676, 3)
        Me.Panel4.TabIndex = 3
        '
        'Panel5
        '
        Me.Panel5.Controls.Add(Me.Panel7)
        Me.Panel5.Controls.Add(Me.Splitter2)
        Me.Panel5.Controls.Add(Me.Panel8)
        Me.Panel5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel5.Location = New System.Drawing.Point(0, 70)
        Me.Panel5.Name = "Panel5"
        Me.Panel5.Size = New System.Drawing.Size(676, 381)
        Me.Panel5.TabIndex = 4
        '
        'Panel7
        '
        Me.Panel7.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel7.Controls.Add(Me.CMD_HighlightObjects)
        Me.Panel7.Controls.Add(Me.CMD_AnalyseDrawing_Current)
        Me.Panel7.Controls.Add(Me.DGV_DwgItems)
        Me.Panel7.Controls.Add(Me.CHK_AnalyseModelspaceOnly)
        Me.Panel7.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel7.Location = New System.Drawing.Point(0, 0)
        Me.Panel7.Name = "Panel7"
        Me.Panel7.Size = New System.Drawing.Size(676, 302)
        Me.Panel7.TabIndex = 33
        '
        'CMD_HighlightObjects
        '
        Me.CMD_HighlightObjects.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_HighlightObjects.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_HighlightObjects.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_HighlightObjects.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_HighlightObjects.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CMD_HighlightObjects.Image = CType(resources.GetObject("CMD_HighlightObjects.Image"), System.Drawing.Image)
        Me.CMD_HighlightObjects.Location = New System.Drawing.Point(649, 24)
        Me.CMD_HighlightObjects.Margin = New System.Windows.Forms.Padding(1)
        Me.CMD_HighlightObjects.Name = "CMD_HighlightObjects"
        Me.CMD_HighlightObjects.Size = New System.Drawing.Size(24, 20)
        Me.CMD_HighlightObjects.TabIndex = 32
        Me.TTMain.SetToolTip(Me.CMD_HighlightObjects, "Highlight der markierten Objekte")
        Me.CMD_HighlightObjects.UseVisualStyleBackColor = True
        '
        'CMD_AnalyseDrawing_Current
        '
        Me.CMD_AnalyseDrawing_Current.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CMD_AnalyseDrawing_Current.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.CMD_AnalyseDrawing_Current.FlatAppearance.MouseOverBackColor = System.Drawing.Color.SkyBlue
        Me.CMD_AnalyseDrawing_Current.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CMD_AnalyseDrawing_Current.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.CMD_AnalyseDrawing_Current.Location = New System.Drawing.Point(100, 1)
        Me.CMD_AnalyseDrawing_Current.Margin = New System.Windows.Forms.Padding(1)
        Me.CMD_AnalyseDrawing_Current.Name = "CMD_AnalyseDrawing_Current"
        Me.CMD_AnalyseDrawing_Current.Size = New System.Drawing.Size(573, 21)
        Me.CMD_AnalyseDrawing_Current.TabIndex = 25
        Me.CMD_AnalyseDrawing_Current.Text = "Analyse"
        Me.CMD_AnalyseDrawing_Current.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.TTMain.SetToolTip(Me.CMD_AnalyseDrawing_Current, "Einlesen der Struktur/Elemente der " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "zu konvertierenden DWG-Datei")
        Me.CMD_AnalyseDrawing_Current.UseVisualStyleBackColor = True
        '
        'DGV_DwgItems
        '
        Me.DGV_DwgItems.AllowUserToAddRows = False
        Me.DGV_DwgItems.AllowUserToDeleteRows = False
        Me.DGV_DwgItems.AllowUserToOrderColumns = True
        Me.DGV_DwgItems.AllowUserToResizeRows = False
        Me.DGV_DwgItems.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DGV_DwgItems.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGV_DwgItems.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.DGV_DwgItems.Location = New System.Drawing.Point(1, 24)
        Me.DGV_DwgItems.Name = "DGV_DwgItems"
        Me.DGV_DwgItems.RowHeadersVisible = False
        Me.DGV_DwgItems.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DGV_DwgItems.ShowCellErrors = False
        Me.DGV_DwgItems.ShowCellToolTips = False
        Me.DGV_DwgItems.ShowEditingIcon = False
        Me.DGV_DwgItems.ShowRowErrors = False
        Me.DGV_DwgItems.Size = New System.Drawing.Size(647, 275)
        Me.DGV_DwgItems.TabIndex = 31
        '
        'CHK_AnalyseModelspaceOnly
        '
        Me.CHK_AnalyseModelspaceOnly.Enabled = False
        Me.CHK_AnalyseModelspaceOnly.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CHK_AnalyseModelspaceOnly.Location = New System.Drawing.Point(1, 1)
        Me.CHK_AnalyseModelspaceOnly.Name = "CHK_AnalyseModelspaceOnly"
        Me.CHK_AnalyseModelspaceOnly.Size = New System.Drawing.Size(104, 24)
        Me.CHK_AnalyseModelspaceOnly.TabIndex = 33
        Me.CHK_AnalyseModelspaceOnly.Text = "Modellbereich"
        Me.TTMain.SetToolTip(Me.CHK_AnalyseModelspaceOnly, "Wenn aktiviert, wird nur der Modellbereich analysiert/konvertiert")
        Me.CHK_AnalyseModelspaceOnly.UseVisualStyleBackColor = True
        '
        'Splitter2
        '
        Me.Splitter2.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Splitter2.Location = New System.Drawing.Point(0, 302)
        Me.Splitter2.Name = "Splitter2"
        Me.Splitter2.Size = New System.Drawing.Size(676, 4)
        Me.Splitter2.TabIndex = 35
        Me.Splitter2.TabStop = False
        '
        'Panel8
        '
        Me.Panel8.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel8.Controls.Add(Me.DGV_AllConfig)
        Me.Panel8.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel8.Location = New System.Drawing.Point(0, 306)
        Me.Panel8.Name = "Panel8"
        Me.Panel8.Size = New System.Drawing.Size(676, 75)
        Me.Panel8.TabIndex = 34
        '
        'DGV_AllConfig
        '
        Me.DGV_AllConfig.AllowUserToAddRows = False
        Me.DGV_AllConfig.AllowUserToDeleteRows = False
        Me.DGV_AllConfig.AllowUserToOrderColumns = True
        Me.DGV_AllConfig.AllowUserToResizeRows = False
        Me.DGV_AllConfig.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DGV_AllConfig.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGV_AllConfig.Location = New System.Drawing.Point(1, 1)
        Me.DGV_AllConfig.Name = "DGV_AllConfig"
        Me.DGV_AllConfig.RowHeadersVisible = False
        Me.DGV_AllConfig.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DGV_AllConfig.ShowCellErrors = False
        Me.DGV_AllConfig.ShowCellToolTips = False
        Me.DGV_AllConfig.ShowEditingIcon = False
        Me.DGV_AllConfig.ShowRowErrors = False
        Me.DGV_AllConfig.Size = New System.Drawing.Size(672, 71)
        Me.DGV_AllConfig.TabIndex = 32
        '
        'Splitter1
        '
        Me.Splitter1.Dock = System.Windows.Forms.DockStyle.Right
        Me.Splitter1.Location = New System.Drawing.Point(676, 0)
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(4, 451)
        Me.Splitter1.TabIndex = 5
        Me.Splitter1.TabStop = False
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.PG_ConversionDetails)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Right
        Me.Panel3.Location = New System.Drawing.Point(680, 0)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(380, 451)
        Me.Panel3.TabIndex = 6
        '
        'PG_ConversionDetails
        '
        Me.PG_ConversionDetails.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PG_ConversionDetails.Location = New System.Drawing.Point(0, 0)
        Me.PG_ConversionDetails.Name = "PG_ConversionDetails"
        Me.PG_ConversionDetails.Size = New System.Drawing.Size(380, 451)
        Me.PG_ConversionDetails.TabIndex = 0
        Me.PG_ConversionDetails.ToolbarVisible = False
        '
        'Panel6
        '
        Me.Panel6.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel6.Location = New System.Drawing.Point(0, 451)
        Me.Panel6.Name = "Panel6"
        Me.Panel6.Size = New System.Drawing.Size(1060, 3)
        Me.Panel6.TabIndex = 7
        '
        'FDLG_ConfigFile_Select
        '
        Me.FDLG_ConfigFile_Select.CheckFileExists = False
        Me.FDLG_ConfigFile_Select.DefaultExt = "*.DwgConf"
        Me.FDLG_ConfigFile_Select.Filter = "DWG-Convert Konfigurationsdatei (*.DwgConf)|*.DwgConf"
        Me.FDLG_ConfigFile_Select.InitialDirectory = "C:\"
        Me.FDLG_ConfigFile_Select.SupportMultiDottedExtensions = True
        Me.FDLG_ConfigFile_Select.Title = "HMapDwgConvert - Konfigurationsdatei auswählen"
        '
        'FDLG_SplittingFile_Select
        '
        Me.FDLG_SplittingFile_Select.DefaultExt = "*.dwg"
        Me.FDLG_SplittingFile_Select.Filter = "DWT-Vorlagedateien (*.dwt)|*.dwt|DWG-Zeichnungsdateien (*.dwg)|*.dwg"
        Me.FDLG_SplittingFile_Select.InitialDirectory = "C:\"
        Me.FDLG_SplittingFile_Select.SupportMultiDottedExtensions = True
        Me.FDLG_SplittingFile_Select.Title = "HMapDwgConvert - Vorlagendatei auswählen"
        '
        'F_Main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1060, 478)
        Me.Controls.Add(Me.Panel5)
        Me.Controls.Add(Me.Panel4)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Splitter1)
        Me.Controls.Add(Me.Panel3)
        Me.Controls.Add(Me.Panel6)
        Me.Controls.Add(Me.Panel2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Name = "F_Main"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "HMap - DwgConvert"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.Panel5.ResumeLayout(False)
        Me.Panel7.ResumeLayout(False)
        CType(Me.DGV_DwgItems, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel8.ResumeLayout(False)
        CType(Me.DGV_AllConfig, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel3.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents TXT_TemplateDwgName As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents CMD_TemplateFile_Select As System.Windows.Forms.Button
    Friend WithEvents FDLG_TemplateFile_Select As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Panel4 As System.Windows.Forms.Panel
    Friend WithEvents Panel5 As System.Windows.Forms.Panel
    Friend WithEvents CMD_AnalyseDrawing_Current As System.Windows.Forms.Button
    Friend WithEvents Splitter1 As System.Windows.Forms.Splitter
    Friend WithEvents TTMain As System.Windows.Forms.ToolTip
    Friend WithEvents DGV_DwgItems As System.Windows.Forms.DataGridView
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents Panel6 As System.Windows.Forms.Panel
    Friend WithEvents CMD_SaveSettings As System.Windows.Forms.Button
    Friend WithEvents CMD_ConfigFile_Select As System.Windows.Forms.Button
    Friend WithEvents TXT_ConfigName As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents PG_ConversionDetails As System.Windows.Forms.PropertyGrid
    Friend WithEvents DGV_AllConfig As System.Windows.Forms.DataGridView
    Friend WithEvents Panel8 As System.Windows.Forms.Panel
    Friend WithEvents Panel7 As System.Windows.Forms.Panel
    Friend WithEvents Splitter2 As System.Windows.Forms.Splitter
    Friend WithEvents FDLG_ConfigFile_Select As System.Windows.Forms.OpenFileDialog
    Friend WithEvents CMD_DeleteSettings As System.Windows.Forms.Button
    Friend WithEvents CMD_HighlightObjects As System.Windows.Forms.Button
    Friend WithEvents CHK_AnalyseModelspaceOnly As System.Windows.Forms.CheckBox
    Friend WithEvents CMD_DwgConvert As System.Windows.Forms.Button
    Friend WithEvents CHK_DeleteSourceElements As System.Windows.Forms.CheckBox
    Friend WithEvents CMD_SplittingFile_Select As System.Windows.Forms.Button
    Friend WithEvents TXT_SplittingDwgName As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents FDLG_SplittingFile_Select As System.Windows.Forms.OpenFileDialog
End Class
