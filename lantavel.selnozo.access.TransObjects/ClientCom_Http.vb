' Sends a Transaction to a server by HTTP POST and reads the reply back into the same object. send
' picks the address through the default property, then either hands the transaction to the
' settings' UseAlternativeTLS object or posts it itself, as raw compressed bytes or as a Base64
' form field. A shared list records the addresses whose Base64 replies set
' ParentNodeSupportsBinaryTransactions, so the first call to an address goes Base64 and later
' calls go binary. The constructor writes process-wide ServicePointManager settings, so the most
' recently built instance decides them for every request in the process.
Imports System.Text
Imports System.IO
Imports System.Net
Imports System.Threading

''' <summary>
''' Internet specific communciation logic
''' </summary>
Public Class ClientCom_HTTP
    Inherits ClientCom_Base

    Private Const _SERVERMETHODNAME As String = "doTransaction122"
    Private Const _BINARYMETHODNAME As String = "BinaryTransaction"
    Private Shared _encoder As New UTF8Encoding
    ''' <summary>
    ''' Count of requests in flight across all instances, raised on entry to each POST method and
    ''' lowered in its Finally, with Interlocked so concurrent sends keep it exact.
    ''' </summary>
    Private Shared _ConnCtr As Integer = 0
    Private _alwaysUsePrimaryURI As Boolean
    Private _alwaysUseFailoverURI As Boolean
    ''' <summary>
    ''' Shared by all instances and read or changed only under SyncLock; addresses are added here
    ''' but never removed.
    ''' </summary>
    Private Shared ReadOnly _NodesSupportingBinaryTransactions As New List(Of String)

    Public Sub New(ByVal settings As ClientSettings, ByVal capacityCache As CapacityCache, ByVal piggyBackDataProvider As IPiggyBackDataProvider, Optional ByVal comCheckerInternalRelogonDelegate As RelogonDelegate = Nothing, Optional ByVal AlwaysUsePrimaryURI As Boolean = False, Optional ByVal AlwaysUseFailoverURI As Boolean = False, Optional ByVal useItalianRelayConfig As Boolean = False)
        MyBase.New(settings, capacityCache, piggyBackDataProvider)
        _alwaysUsePrimaryURI = AlwaysUsePrimaryURI
        _alwaysUseFailoverURI = AlwaysUseFailoverURI
        Me.ComCheckerInternalRelogonDelegate = comCheckerInternalRelogonDelegate
        ' ServicePointManager values are static, so they apply to every later request in the
        ' process, not only to this instance.
        If useItalianRelayConfig Then
            System.Net.ServicePointManager.Expect100Continue = True
            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Else
            Net.ServicePointManager.Expect100Continue = False
        End If
        ' Relay mode allows 128 connections per host and every other mode allows 16, so relay
        ' clients can run many more concurrent requests.
        Select Case settings.ConnectionMode
            Case eConnectionMode.Relay
                Net.ServicePointManager.DefaultConnectionLimit = 128
            Case Else
                Net.ServicePointManager.DefaultConnectionLimit = 16
        End Select
    End Sub

    ''' <summary>
    ''' Caculates the current server address depending on the transaction type
    ''' </summary>
    Protected Default ReadOnly Property CurrentServerAddress(ByVal tType As TransDef.eTransType) As String
        Get
            If Me.ClientSettings Is Nothing Then
                Throw New ApplicationException("Cannot determine URI without client settings")
            End If
            Dim currentURI As Uri = Nothing
            ' The order of checks decides the winner: with both flags set, the primary URI is
            ' used. Each fallback case needs FallbackURI to be non-null, else it falls through to
            ' later checks and finally to ServerUri. For example, with
            ' UseSecondaryConnectionForAdminTransactions set, a reprint stays on the primary while
            ' any type outside IsHandledByRelay goes to the fallback.
            If _alwaysUsePrimaryURI Then
                currentURI = Me.ClientSettings.ServerUri
            ElseIf _alwaysUseFailoverURI AndAlso Not Me.ClientSettings.FallbackURI Is Nothing Then
                currentURI = Me.ClientSettings.FallbackURI
            ElseIf Me.ClientSettings.RunningOnSecondaryNode AndAlso Not Me.ClientSettings.FallbackURI Is Nothing Then
                currentURI = Me.ClientSettings.FallbackURI
            ElseIf Me.ClientSettings.UseSecondaryConnectionForAdminTransactions AndAlso Not Me.ClientSettings.FallbackURI Is Nothing AndAlso Not IsHandledByRelay(tType) Then
                currentURI = Me.ClientSettings.FallbackURI
            Else
                ''Default to primary
                currentURI = Me.ClientSettings.ServerUri
            End If
            ' ServerUri itself may be Nothing, so the chosen URI is checked here rather than in
            ' each branch.
            If currentURI Is Nothing Then
                Throw New ApplicationException("Could not determine URL")
            End If
            Return currentURI.ToString()
        End Get
    End Property

    ''' <summary>
    ''' True for the seven listed types; the address logic treats every other type as an admin
    ''' transaction.
    ''' </summary>
    Private ReadOnly Property IsHandledByRelay(ByVal transType As TransDef.eTransType) As Boolean
        Get
            Select Case transType
                Case TransDef.eTransType.scan,
                     TransDef.eTransType.clientSync_DL,
                     TransDef.eTransType.clientSync_UL,
                     TransDef.eTransType.comTest,
                     TransDef.eTransType.reprint,
                     TransDef.eTransType.reprintSpecialTicket,
                     TransDef.eTransType.sharedMediumScan
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    Protected Overrides Sub send(ByVal TrO As Transaction)
        'define URI
        Dim serverAddress As String = Me(TrO.Header.transactionType)

        ' When an alternative TLS object is present, it performs the whole exchange and the
        ' binary-support list is neither read nor updated.
        If ClientSettings.UseAlternativeTLS Is Nothing Then
            If IsSupportingBinaryTransactions(serverAddress) Then
                PlainBinaryCom(TrO, serverAddress)
            Else
                B64Com(TrO, serverAddress)
            End If
        Else
            ClientSettings.UseAlternativeTLS.Communicate(TrO, serverAddress)
        End If

    End Sub

    Private Sub PlainBinaryCom(TrO As Transaction, serverAddress As String)
        Dim WReq As System.Net.HttpWebRequest
        Interlocked.Increment(_ConnCtr)
        Try
            ' Serializing before the request is created means a serialization error sends nothing
            ' to the server.
            Dim buff() As Byte = TrO.serializeAndCompress()
            WReq = DirectCast(System.Net.WebRequest.Create(serverAddress & "/" & _BINARYMETHODNAME), HttpWebRequest)
            WReq.Timeout = GetTimeout_ms(TrO.Header.transactionType)

            'configure request
            WReq.Method = "POST"
            ' With write buffering off, the body streams straight to the socket, so ContentLength
            ' must equal buff.Length exactly or the request fails.
            WReq.ContentLength = buff.Length
            WReq.ContentType = "multipart/form-data"
            WReq.KeepAlive = True
            WReq.AllowWriteStreamBuffering = False
            'write transaction to requeststream
            Using RS As Stream = WReq.GetRequestStream()
                'convert TrO into byteStream
                RS.Write(buff, 0, buff.Length)
                RS.Close()
            End Using

            'read answer into TrO
            Using HttpResp As HttpWebResponse = DirectCast(WReq.GetResponse(), HttpWebResponse)
                Using RS As Stream = HttpResp.GetResponseStream()
                    ' True tells the deserializer the reply is in binary form; B64Com passes False
                    ' for the same call.
                    TrO.deSerializeFromRawHTTPStream(RS, CInt(HttpResp.ContentLength), True)
                End Using
                HttpResp.Close()
            End Using
        Finally
            Interlocked.Decrement(_ConnCtr)
            WReq = Nothing
        End Try
    End Sub

    Private Sub B64Com(TrO As Transaction, serverAddress As String)
        Dim WReq As System.Net.HttpWebRequest
        Interlocked.Increment(_ConnCtr)
        Try
            Dim buff() As Byte = TrO.serializeAndCompress()
            WReq = DirectCast(System.Net.WebRequest.Create(serverAddress & "/" & _SERVERMETHODNAME), HttpWebRequest)
            WReq.Timeout = GetTimeout_ms(TrO.Header.transactionType)
            'configure request
            WReq.Method = "POST"
            WReq.ContentType = "application/x-www-form-urlencoded"
            WReq.KeepAlive = True
            WReq.AllowWriteStreamBuffering = True
            'write transaction to requeststream
            Using RS As Stream = WReq.GetRequestStream()
                'convert TrO into byteStream
                Dim tmpBuff() As Byte = _encoder.GetBytes("serTrans=" & Convert.ToBase64String(buff).Replace("+", "-"))
                RS.Write(tmpBuff, 0, tmpBuff.Length)
                RS.Close()
            End Using
            'read answer into TrO
            Using HttpResp As HttpWebResponse = DirectCast(WReq.GetResponse(), HttpWebResponse)
                Using RS As Stream = HttpResp.GetResponseStream()
                    TrO.deSerializeFromRawHTTPStream(RS, CInt(HttpResp.ContentLength), False)
                    ' A Base64 reply flagging binary support switches the address to binary: from
                    ' then on send chooses PlainBinaryCom for it. The key is the exact address
                    ' string, so one server reached through two different strings is tracked
                    ' twice.
                    If TrO.Header.ParentNodeSupportsBinaryTransactions Then
                        IsSupportingBinaryTransactions(serverAddress) = True
                    End If
                End Using
                HttpResp.Close()
            End Using
        Finally
            Interlocked.Decrement(_ConnCtr)
            WReq = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Both accessors lock the shared list, so concurrent sends see a consistent list. The setter
    ''' adds an address only if it is absent, so no address appears twice.
    ''' </summary>
    Private Property IsSupportingBinaryTransactions(serveraddress As String) As Boolean
        Get
            SyncLock _NodesSupportingBinaryTransactions
                If _NodesSupportingBinaryTransactions.Contains(serveraddress) Then
                    Return True
                Else
                    Return False
                End If
            End SyncLock
        End Get
        Set(value As Boolean)
            SyncLock _NodesSupportingBinaryTransactions
                If Not _NodesSupportingBinaryTransactions.Contains(serveraddress) Then
                    _NodesSupportingBinaryTransactions.Add(serveraddress)
                End If
            End SyncLock
        End Set
    End Property

End Class
