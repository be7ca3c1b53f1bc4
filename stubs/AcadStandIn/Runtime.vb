' Stand-in for AutoCAD's Autodesk.AutoCAD.Runtime (plain replacement for the host; not Autodesk code).
Namespace Autodesk.AutoCAD.Runtime

    ''' <summary>Command flags (only the values the plug-in uses).</summary>
    Public Enum CommandFlags
        Modal = 0
        Session = &H200000
    End Enum

    ''' <summary>Marks a public method as a command that the host can run by its global name.</summary>
    <AttributeUsage(AttributeTargets.Method)>
    Public Class CommandMethodAttribute
        Inherits Attribute

        Public Sub New(globalName As String)
            Me.New(globalName, CommandFlags.Modal)
        End Sub

        Public Sub New(globalName As String, flags As CommandFlags)
            Me.GlobalName = globalName
            Me.Flags = flags
        End Sub

        Public ReadOnly Property GlobalName As String
        Public ReadOnly Property Flags As CommandFlags
    End Class

    ''' <summary>Run-time class description of a database object.</summary>
    Public Class RXClass
        Friend Sub New(dxfName As String, name As String)
            Me.DxfName = dxfName
            Me.Name = name
        End Sub

        Public ReadOnly Property DxfName As String
        Public ReadOnly Property Name As String
    End Class

End Namespace
