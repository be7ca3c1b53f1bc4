Namespace Global.TORTERIO.TORTERIOTools

   ''' <summary>Sammlung aller Meldungen der Anwendung; jede Meldung erhält eine fortlaufende ID.</summary>
   ''' <remarks>
   ''' Die Aufrufer merken sich MessagesLastID vor einer Aktion und zeigen danach mit MessagesShow
   ''' nur die Meldungen an, die seitdem dazugekommen sind.
   ''' </remarks>
   Public Class TORTERIOMessaging

      ''' <summary>Meldungstypen, aufsteigend nach Schwere</summary>
      Public Enum MsgTypes
         ''' <summary>Fehler</summary>
         Err = 1
         ''' <summary>Fehler, der an den Hersteller zu melden ist (z.B. nicht unterstützte Konvertierung)</summary>
         F = 2
      End Enum

      ''' <summary>eine gesammelte Meldung</summary>
      Private Class Message
         Public ID As Long
         Public Text As String
         Public Source As String
         Public Ex As Exception
         Public MsgType As MsgTypes
         Public Time As DateTime
         Public Tag As Object
      End Class

      Private Shared pMessages As New List(Of Message)
      Private Shared pLastID As Long = 0

      ''' <summary>Meldung hinzufügen</summary>
      ''' <param name="Text">Meldungstext</param>
      ''' <param name="Source">Herkunft (Namespace.Klasse.Methode)</param>
      ''' <param name="Ex">aufgetretene Exception (oder Nothing)</param>
      ''' <param name="MsgType">Meldungstyp</param>
      ''' <param name="WriteTrace">Meldung zusätzlich in die Trace-Ausgabe schreiben</param>
      ''' <param name="Tag">beliebiges Objekt, das mit der Meldung abgelegt wird</param>
      ''' <returns>ID der neuen Meldung</returns>
      Public Shared Function MessageAdd(ByVal Text As String, ByVal Source As String,
                                        Optional ByVal Ex As Exception = Nothing,
                                        Optional ByVal MsgType As MsgTypes = MsgTypes.Err,
                                        Optional ByVal WriteTrace As Boolean = False,
                                        Optional ByVal Tag As Object = Nothing) As Long
         Dim lMsg As New Message
         SyncLock pMessages
            pLastID += 1
            lMsg.ID = pLastID
            lMsg.Text = Text
            lMsg.Source = Source
            lMsg.Ex = Ex
            lMsg.MsgType = MsgType
            lMsg.Time = Now
            lMsg.Tag = Tag
            pMessages.Add(lMsg)
         End SyncLock
         If WriteTrace Then
            Trace.WriteLine(getMessageText(lMsg, True), MsgType.ToString)
         End If
         Return lMsg.ID
      End Function

      ''' <summary>Meldung hinzufügen (Form mit Trace-Angabe vor dem Meldungstyp)</summary>
      Public Shared Function MessageAdd(ByVal Text As String, ByVal Source As String, ByVal Ex As Exception,
                                        ByVal WriteTrace As Boolean,
                                        Optional ByVal MsgType As MsgTypes = MsgTypes.Err) As Long
         Return MessageAdd(Text, Source, Ex, MsgType, WriteTrace, Nothing)
      End Function

      ''' <summary>ID der letzten Meldung, die mindestens so schwer wie MsgType ist (0, wenn keine)</summary>
      Public Shared Function MessagesLastID(Optional ByVal MsgType As MsgTypes = MsgTypes.Err) As Long
         SyncLock pMessages
            For lIdx As Integer = pMessages.Count - 1 To 0 Step -1
               If pMessages(lIdx).MsgType >= MsgType Then
                  Return pMessages(lIdx).ID
               End If
            Next
         End SyncLock
         Return 0
      End Function

      ''' <summary>Meldungen nach AfterId, die mindestens so schwer wie MsgType sind</summary>
      Private Shared Function MessagesGet(ByVal AfterId As Long, ByVal MsgType As MsgTypes) As List(Of Message)
         SyncLock pMessages
            Return pMessages.FindAll(Function(pMsg As Message) pMsg.ID > AfterId AndAlso pMsg.MsgType >= MsgType)
         End SyncLock
      End Function

      ''' <summary>zeigt die Meldungen nach AfterId, die mindestens so schwer wie MsgType sind, in einem Dialog</summary>
      ''' <param name="Owner">Besitzerfenster des Dialogs (oder Nothing)</param>
      ''' <param name="ShowStackTrace">Aufrufliste der Exceptions mit anzeigen</param>
      ''' <param name="ShowTime">Zeitpunkt jeder Meldung mit anzeigen</param>
      ''' <param name="RemoveShown">angezeigte Meldungen danach aus der Sammlung entfernen</param>
      ''' <returns>Anzahl der angezeigten Meldungen</returns>
      Public Shared Function MessagesShow(ByVal AfterId As Long, ByVal MsgType As MsgTypes, ByVal Owner As IWin32Window,
                                          ByVal ShowStackTrace As Boolean, ByVal ShowTime As Boolean, ByVal RemoveShown As Boolean) As Integer
         Dim lMsgs As List(Of Message) = MessagesGet(AfterId, MsgType)
         If lMsgs.Count > 0 Then
            Dim lText As New System.Text.StringBuilder
            For Each lMsg As Message In lMsgs
               If ShowTime Then
                  lText.Append(Format(lMsg.Time, "HH:mm:ss") & " ")
               End If
               lText.AppendLine(getMessageText(lMsg, ShowStackTrace))
            Next
            MessageBox.Show(Owner, lText.ToString, "HMap - Meldungen (" & lMsgs.Count & ")", MessageBoxButtons.OK,
                            If(lMsgs.Exists(Function(pMsg As Message) pMsg.MsgType = MsgTypes.F), MessageBoxIcon.Stop, MessageBoxIcon.Error))
            If RemoveShown Then
               SyncLock pMessages
                  pMessages.RemoveAll(Function(pMsg As Message) lMsgs.Contains(pMsg))
               End SyncLock
            End If
         End If
         Return lMsgs.Count
      End Function

      ''' <summary>Text einer Meldung mit Herkunft und Exception-Text</summary>
      Private Shared Function getMessageText(ByVal Msg As Message, ByVal WithStackTrace As Boolean) As String
         Dim lRet As String = Msg.Text
         If Msg.Source IsNot Nothing AndAlso Msg.Source.Length > 0 Then
            lRet &= vbCrLf & "   (" & Msg.Source & ")"
         End If
         If Msg.Ex IsNot Nothing Then
            lRet &= vbCrLf & "   " & Msg.Ex.Message
            If WithStackTrace AndAlso Msg.Ex.StackTrace IsNot Nothing Then
               lRet &= vbCrLf & Msg.Ex.StackTrace
            End If
         End If
         Return lRet
      End Function

   End Class

End Namespace
