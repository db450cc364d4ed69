''' <summary>
''' When a transaction carries a server-message payload, copies the first such payload into a
''' client-side server message: severity as its string form, text unchanged, and four message types
''' mapped one to one. It then passes the message to the caller's delegate, once per call. A type
''' outside those four leaves the new message's type at its default value.
''' </summary>
Friend Class MessageHandler

    Public Shared Sub CheckForMessages(ByVal TrO As Transaction, ByVal messageDelegate As ClientSession.messageDelegate)
        If TrO.containsPayloadType(TransDef.eTransType.serverMessage) Then
            Dim swm = TrO.findFirstPayloadType(Of TransDef.ServerMessageRX)()
            Dim sm As New ClientSession.ServerMessage
            sm.SeverityText = swm.Severity.ToString
            sm.Text = swm.Text
            Select Case swm.Type
                Case TransDef.eMessageType.Other
                    sm.Type = ClientSession.eMessageType.Other
                Case TransDef.eMessageType.DongleWarning
                    sm.Type = ClientSession.eMessageType.DongleWarning
                Case TransDef.eMessageType.Relogon
                    sm.Type = ClientSession.eMessageType.Relogon
                Case TransDef.eMessageType.TSConnectionNotOK
                    sm.Type = ClientSession.eMessageType.TSConnectionNotOK
            End Select
            messageDelegate.Invoke(sm)
        End If
    End Sub

End Class
