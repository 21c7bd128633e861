' Listens for TCP connections on the address and port read through GetRegKey and hands each
' accepted socket to a new ClsClient. Accepting is asynchronous: the constructor starts the first
' accept, and each callback completes it and at once starts the next, so one accept is pending at
' a time.
Imports System.Net.Sockets
Imports System.Net

Friend Class ClsListener
    Private mServer As TcpListener
    Private mServerAR As IAsyncResult

    Sub New()
        Dim lIPAddress As IPAddress = IPAddress.Any
        Dim lServerPort As Integer
        ' An address or port that does not parse is logged and the constructor throws, so no
        ' listener is created with a fallback value.
        If Not System.Net.IPAddress.TryParse(GetRegKey("ServerIP", "127.0.0.1"), lIPAddress) Then
            lIPAddress = System.Net.IPAddress.Loopback
            AddLog("L'adresse IP : """ & GetRegKey("ServerIP", "127.0.0.1") & """ n'est pas valide.", EventLogEntryType.Error)
            Throw New Exception
        End If
        If Not Integer.TryParse(GetRegKey("ServerPort", "8000"), lServerPort) Then
            lServerPort = 8000
            AddLog("Le numéro de port """ & GetRegKey("ServerPort", "8000") & """ n'est pas valide", EventLogEntryType.Error)
            Throw New Exception
        End If
        Dim lEP As New System.Net.IPEndPoint(lIPAddress, lServerPort)
        Try
            mServer = New TcpListener(lEP)
        Catch ex As Exception
            AddLog(ex.ToString, EventLogEntryType.Error)
            Throw ex
        End Try

        mServer.Start()
        mServer.BeginAcceptTcpClient(New System.AsyncCallback(AddressOf DoAcceptSocketCallback), mServer)
    End Sub

    Private Sub DoAcceptSocketCallback(ByVal pRes As IAsyncResult)
        Dim lServer As TcpListener = pRes.AsyncState
        Dim lClient As ClsClient
        Try
            ' The ClsClient starts its own thread, so the local reference is not kept; an accept
            ' failure is ignored.
            lClient = New ClsClient(lServer.EndAcceptTcpClient(pRes))
        Catch ex As Exception

        End Try
        Try
            ' Re-arming keeps the accept chain going; after CloseListener has cleared mServer, the
            ' failure here is swallowed and the chain stops.
            mServer.BeginAcceptTcpClient(New System.AsyncCallback(AddressOf DoAcceptSocketCallback), mServer)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub CloseListener()
        mServer.Stop()
        mServer = Nothing
        GC.Collect()
    End Sub
End Class
