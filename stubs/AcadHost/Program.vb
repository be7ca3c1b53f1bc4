' Host program of the AutoCAD / Map 3D stand-in: loads a plug-in, opens a drawing and runs one command (not Autodesk code).
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports AcApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

''' <summary>mono AcadHost.exe &lt;plug-in dll&gt; &lt;drawing&gt; &lt;command&gt;</summary>
Module Program

    <STAThread>
    Function Main(args As String()) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("Aufruf: mono AcadHost.exe <Plug-in.dll> <Zeichnung.dwg> <Befehl>")
            Return 1
        End If

        ' 1. Main window: a plain form with a summary of the drawing.
        Application.EnableVisualStyles()
        Dim mainForm As New Form With {
            .Text = "AutoCAD (Stand-in) - " & IO.Path.GetFileName(args(1)),
            .Size = New Drawing.Size(1600, 900),
            .StartPosition = FormStartPosition.CenterScreen}
        Dim summary As New TextBox With {.Multiline = True, .ReadOnly = True, .Dock = DockStyle.Fill, .ScrollBars = ScrollBars.Both}
        mainForm.Controls.Add(summary)

        ' 2. Register the window and open the drawing as the current document.
        AcApp.SetMainWindow(mainForm)
        Dim doc = AcApp.DocumentManager.Open(args(1), False)
        summary.Text = Describe(doc)

        ' 3. Load the plug-in as NETLOAD does and find the command; the plug-in's own references
        '    come from its folder, whatever version they were built against.
        Dim pluginDir = IO.Path.GetDirectoryName(IO.Path.GetFullPath(args(0)))
        AddHandler AppDomain.CurrentDomain.AssemblyResolve,
            Function(sender, e)
                Dim file = IO.Path.Combine(pluginDir, New AssemblyName(e.Name).Name & ".dll")
                Return If(IO.File.Exists(file), Assembly.LoadFrom(file), Nothing)
            End Function
        Dim command As MethodInfo = FindCommand(Assembly.LoadFrom(args(0)), args(2))
        If command Is Nothing Then
            Console.Error.WriteLine("Unbekannter Befehl: " & args(2))
            Return 2
        End If
        AddHandler mainForm.Shown, Sub() RunCommand(command)

        ' 4. Run until the main window closes.
        Application.Run(mainForm)
        Return 0
    End Function

    ''' <summary>The public method of the plug-in whose CommandMethod attribute names the command (Nothing if none).</summary>
    Friend Function FindCommand(plugin As Assembly, name As String) As MethodInfo
        For Each t In plugin.GetExportedTypes()
            For Each m In t.GetMethods(BindingFlags.Public Or BindingFlags.Static Or BindingFlags.Instance)
                Dim a = m.GetCustomAttribute(Of CommandMethodAttribute)()
                If a IsNot Nothing AndAlso String.Equals(a.GlobalName, name, StringComparison.OrdinalIgnoreCase) Then Return m
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>Invokes the command; like AutoCAD, a non-session command runs with the current document locked.</summary>
    Friend Sub RunCommand(command As MethodInfo)
        Dim flags = command.GetCustomAttribute(Of CommandMethodAttribute)().Flags
        Dim target = If(command.IsStatic, Nothing, Activator.CreateInstance(command.DeclaringType))
        Dim lock = If((flags And CommandFlags.Session) = 0, AcApp.DocumentManager.MdiActiveDocument?.LockDocument(), Nothing)
        Try
            command.Invoke(target, Nothing)
        Catch ex As TargetInvocationException
            Console.Error.WriteLine("Fehler im Befehl: " & ex.InnerException.ToString())
        Finally
            lock?.Dispose()
        End Try
    End Sub

    ''' <summary>One line per layout with its number of entities.</summary>
    Private Function Describe(doc As Document) As String
        Dim lines As New List(Of String) From {doc.Name}
        For Each lid In doc.Database.Layouts
            Dim l = DirectCast(lid.Target, Layout)
            Dim btr = DirectCast(l.BlockTableRecordId.Target, BlockTableRecord)
            lines.Add(l.LayoutName & ": " & btr.Count(Function(id) Not id.IsErased) & " Objekte")
        Next
        Return String.Join(Environment.NewLine, lines)
    End Function

End Module
