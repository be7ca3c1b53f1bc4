' Stand-in for AutoCAD's Autodesk.AutoCAD.Windows (plain replacement for the host; not Autodesk code).
Imports System.Runtime.CompilerServices

Namespace Autodesk.AutoCAD.Windows

    ''' <summary>The host's main window (a Windows Forms form in the stand-in).</summary>
    Public Class Window
        Friend ReadOnly Form As System.Windows.Forms.Form

        Friend Sub New(form As System.Windows.Forms.Form)
            Me.Form = form
        End Sub

        Public Sub Focus()
            Form.Activate()
        End Sub
    End Class

    ''' <summary>Location and size of a window.</summary>
    Public Module WindowExtension
        <Extension>
        Public Function GetLocation(window As Window) As System.Drawing.Point
            Return window.Form.Location
        End Function

        <Extension>
        Public Function GetSize(window As Window) As System.Drawing.Size
            Return window.Form.Size
        End Function
    End Module

End Namespace
