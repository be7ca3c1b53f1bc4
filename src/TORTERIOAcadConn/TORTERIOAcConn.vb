Imports Autodesk.AutoCAD.ApplicationServices
Imports acApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

Namespace Global.TORTERIO.TORTERIOAcadConn

   ''' <summary>Verbindung zur laufenden AutoCAD-Sitzung (aktuelle Zeichnung, Dokumente, Fokus)</summary>
   Public Class TORTERIOAcConn

      ''' <summary>aktuelle (aktive) Zeichnung der Sitzung, Nothing ohne offene Zeichnung</summary>
      Public Shared ReadOnly Property AcadDocument_Current As Document
         Get
            Return acApp.DocumentManager.MdiActiveDocument
         End Get
      End Property

      ''' <summary>Sammlung der offenen Zeichnungen der Sitzung</summary>
      Public Shared ReadOnly Property AcadDocCOLL As DocumentCollection
         Get
            Return acApp.DocumentManager
         End Get
      End Property

      ''' <summary>setzt den Fokus auf das AutoCAD-Hauptfenster (z.B. für Eingaben in der Befehlszeile)</summary>
      Public Shared Sub AcSetFocus()
         acApp.MainWindow.Focus()
      End Sub

      ''' <summary>gibt in der Befehlszeile der aktuellen Zeichnung wieder die Befehlsaufforderung aus</summary>
      Public Shared Sub AcSendCommandPrompt()
         If AcadDocument_Current IsNot Nothing Then
            AcadDocument_Current.Editor.PostCommandPrompt()
         End If
      End Sub

   End Class

End Namespace
