Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Windows

Namespace Global.TORTERIO.TORTERIOAcadConn

   ''' <summary>Aufrufe, deren Form sich zwischen den AutoCAD-Versionen unterscheidet (hier: Erweiterungsmethoden ab AutoCAD 2015)</summary>
   Public Class AcadVersionSpecific

      ''' <summary>Zeichnung, die vor openAcadDocument aktuell war</summary>
      Private Shared pPreviousDocument As Document = Nothing

      ''' <summary>öffnet eine Zeichnung als Dokument; es wird zur aktuellen Zeichnung</summary>
      ''' <param name="DocColl">Dokumentensammlung der Sitzung</param>
      ''' <param name="FileName">Pfad und Name der Zeichnung</param>
      ''' <param name="ForReadOnly">nur lesend öffnen</param>
      ''' <returns>das geöffnete Dokument</returns>
      Public Shared Function openAcadDocument(ByRef DocColl As DocumentCollection, ByVal FileName As String, ByVal ForReadOnly As Boolean) As Document
         pPreviousDocument = DocColl.MdiActiveDocument
         Dim lDoc As Document = DocColl.Open(FileName, ForReadOnly)
         DocColl.MdiActiveDocument = lDoc
         Return lDoc
      End Function

      ''' <summary>schliesst ein Dokument</summary>
      ''' <param name="DocColl">Dokumentensammlung der Sitzung</param>
      ''' <param name="Doc">zu schliessendes Dokument</param>
      ''' <param name="Discard">ohne Speichern schliessen (sonst unter seinem Namen speichern)</param>
      ''' <param name="ActivatePrevious">die vor openAcadDocument aktuelle Zeichnung wieder aktivieren</param>
      Public Shared Sub closeAcadDocument(ByRef DocColl As DocumentCollection, ByRef Doc As Document, ByVal Discard As Boolean, ByVal ActivatePrevious As Boolean)
         If Discard Then
            Doc.CloseAndDiscard()
         Else
            Doc.CloseAndSave(Doc.Name)
         End If
         If ActivatePrevious AndAlso pPreviousDocument IsNot Nothing Then
            DocColl.MdiActiveDocument = pPreviousDocument
         End If
         pPreviousDocument = Nothing
      End Sub

      ''' <summary>Bildschirmposition des AutoCAD-Hauptfensters</summary>
      Public Shared Function getAppWindowLocation(ByRef AcadWindow As Window) As Point
         Return AcadWindow.GetLocation()
      End Function

      ''' <summary>Grösse des AutoCAD-Hauptfensters</summary>
      Public Shared Function getAppWindowSize(ByRef AcadWindow As Window) As Size
         Return AcadWindow.GetSize()
      End Function

   End Class

End Namespace
