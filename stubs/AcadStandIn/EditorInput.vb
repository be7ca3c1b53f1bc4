' Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput (plain replacement for the host; not Autodesk code).
Namespace Autodesk.AutoCAD.EditorInput

    Public Enum PromptStatus
        OK = 5100
        Cancel = -5002
        None = 5000
    End Enum

    ''' <summary>The result of a prompt.</summary>
    Public Class PromptResult
        Friend Sub New(status As PromptStatus, stringResult As String)
            Me.Status = status : Me.StringResult = stringResult
        End Sub

        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property StringResult As String
    End Class

    ''' <summary>The command line: the console (stdout/stdin) in the stand-in.</summary>
    Public Class Editor
        Friend Sub New()
        End Sub

        ''' <summary>Writes the prompt and reads one line; end of input gives Cancel.</summary>
        Public Function GetString(prompt As String) As PromptResult
            Console.Out.WriteLine(prompt)
            Console.Out.Flush()
            Dim line = Console.In.ReadLine()
            If line Is Nothing Then Return New PromptResult(PromptStatus.Cancel, "")
            Return New PromptResult(PromptStatus.OK, line)
        End Function

        Public Sub Regen()
            Console.Out.WriteLine("Regen")
        End Sub

        Public Sub PostCommandPrompt()
            Console.Out.WriteLine("Befehl: ")
        End Sub
    End Class

End Namespace
