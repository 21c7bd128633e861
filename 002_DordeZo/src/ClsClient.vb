' Serves one accepted TCP connection on its own thread and turns the byte commands it receives
' into a per-client log file. The constructor starts the thread and greets the client.
' ProSubThread then polls the socket, appends what arrives to mLstData, and keeps parsing the
' front of that buffer until a pass consumes nothing. Entries wait in mLstLog until a STARTUP_LOG
' message creates the file through CreateLog, after which WriteLog drains that queue ahead of each
' new entry. Close can be reached from the protocol, from corrupt data or from ProErrThread; it
' releases the socket and the file and sets mClient to Nothing, which ends the receive loop and
' makes Send do nothing.
Imports System.Net.Sockets

Friend Class ClsClient
    Inherits ClsBaseThread

    ''' <summary>
    ''' Only Close sets this to Nothing; the receive loop tests it to know when to stop, and Send
    ''' quietly does nothing once it is gone.
    ''' </summary>
    Private mClient As System.Net.Sockets.TcpClient = Nothing
    Private mStream As System.IO.StreamWriter = Nothing
    ''' <summary>
    ''' Entries logged before the file exists wait here in arrival order, and the first WriteLog
    ''' call made with the file open writes them out before its own entry.
    ''' </summary>
    Private mLstLog As New Queue(Of ClsLogItem)
    ''' <summary>
    ''' Bytes build up here across reads, so a command split over several reads is parsed only once
    ''' enough of it has arrived.
    ''' </summary>
    Private mLstData As New List(Of Byte)

    Sub New(ByVal pSocket As System.Net.Sockets.TcpClient)
        ' The base constructor starts the thread before mClient is assigned below, which is why
        ' ProSubThread first waits for mClient.
        MyBase.New("Client " & pSocket.Client.RemoteEndPoint.ToString)

        mClient = pSocket
        mClient.NoDelay = True
        'J'envois un octet pour dire aux client que je suis ok
        Send(New Byte() {COMMENCE_LOG, COM_OK})
    End Sub

    ''' <summary>
    ''' An InvalidOperationException from the socket closes the whole client; any other write error
    ''' is ignored and those bytes are lost.
    ''' </summary>
    Private Sub Send(ByVal pData As Byte())
        Try
            If mClient Is Nothing Or pData Is Nothing Then Exit Sub
            mClient.GetStream.Write(pData, 0, pData.Length)
        Catch ex As System.InvalidOperationException
            Close()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Each step is guarded on its own, so a failing socket close still lets the log file be
    ''' closed; a log-file error is swallowed too, as when no file was ever created and mStream is
    ''' Nothing.
    ''' </summary>
    Private Sub Close()
        Try
            mClient.GetStream.Close()
        Catch ex As Exception

        End Try
        Try
            mClient.Close()
        Catch ex As Exception

        End Try

        mClient = Nothing

        Try
            mStream.WriteLine("")
            mStream.WriteLine("{0}  Arrêt du journal", Now)
            mStream.Flush()
        Catch ex As Exception

        End Try
        Try
            mStream.Close()
        Catch ex As Exception

        End Try
        mStream = Nothing
    End Sub

    ''' <summary>
    ''' pBoucle marks the recursive calls made while draining the queue, so a queued entry does not
    ''' start another drain.
    ''' </summary>
    Private Sub WriteLog(Optional ByVal pLog As ClsLogItem = Nothing, Optional ByVal pBoucle As Boolean = False)
        If mStream Is Nothing Then
            mLstLog.Enqueue(pLog)
        Else
            ' The queue is emptied first so the file keeps entries in the order they were logged.
            Do While mLstLog.Count > 0 And pBoucle = False
                WriteLog(mLstLog.Dequeue, True)
            Loop
            If pLog Is Nothing Then Exit Sub

            Dim lngMax As Integer
            ' The source letter is picked by ProgramSource and the priority label by Prio; a Prio
            ' outside 0 to 5 throws and is written as NDef.
            Dim lstSource() As String = {"S", "C"}
            Dim lstPrio() As String = {"", "High", "Low", "Info", "Warning", "Error"}
            'Si pas de priorité connu
            Dim lPrio As String = ""
            Try
                lPrio = lstPrio(pLog.Prio)
            Catch ex As Exception
                lPrio = "NDef"
            End Try

            'Trouve la longueur maximal des priorité
            lngMax = 0
            ' The widest label is Warning, so lngMax is 7 and a priority of Error is padded to
            ' Error plus two spaces, which keeps the source column aligned.
            For Each lL As String In lstPrio
                If lngMax < lL.Length Then lngMax = lL.Length
            Next

            Try
                Dim lMes As String()
                If pLog.Message.Contains(vbCrLf) Then
                    Dim lItem As String
                    ' Splitting on the CR and LF characters separately leaves an empty piece
                    ' between them, and the length test below skips it: a message a CR LF b gives
                    ' a, empty, b, and only a and b are written.
                    lMes = pLog.Message.Split(vbCrLf.ToCharArray)
                    mStream.WriteLine("{0}{1} {2,-" & lngMax & "} ({3}) {4}", lstSource(pLog.ProgramSource), pLog.Heure, lPrio, pLog.Source, lMes(0))
                    ' Continuation lines are indented by the width of a timestamp plus the
                    ' priority column so they sit under the message text.
                    lItem = Space(Now.ToString.Length + 3 + lngMax) & "{0}"
                    For i As Integer = 1 To lMes.Length - 1
                        If lMes(i).Length > 0 Then
                            mStream.WriteLine(lItem, lMes(i))
                        End If
                    Next
                Else
                    mStream.WriteLine("{0}{1} {2,-" & lngMax & "} ({3}) {4}", lstSource(pLog.ProgramSource), pLog.Heure, lPrio, pLog.Source, pLog.Message)
                End If
                mStream.Flush()
            Catch ex As Exception

            End Try
        End If
    End Sub

    Private Sub CreateLog(ByVal pProgName As String, ByVal pVersion As String, ByVal pComment As String)
        ' The program name reported by the client is made safe for a file name before it names the
        ' log; GetLogFilename returns the open writer.
        mStream = GetLogFilename(ToFileNamePart(pProgName))
        mStream.WriteLine("{0}  Démarrage du journal à partir de l'hôte {1}", Now, mClient.Client.RemoteEndPoint)
        mStream.WriteLine("Programme client : {0}, {1}, {2}", pProgName, pVersion, pComment)
        mStream.WriteLine("Programme serveur : {0}, {1}, {2}", My.Resources.AppName, My.Resources.AppVer, My.Resources.AppComment)
    End Sub

    ''' <summary>
    ''' Each character the file system rejects in a name becomes an underscore, and a name made only
    ''' of dots, such as .., becomes __; Nothing is returned unchanged and an empty string stays
    ''' empty.
    ''' </summary>
    Private Shared Function ToFileNamePart(ByVal pName As String) As String
        If pName Is Nothing Then Return pName
        Dim lChars As Char() = pName.ToCharArray
        Dim lInvalid As Char() = System.IO.Path.GetInvalidFileNameChars
        For i As Integer = 0 To lChars.Length - 1
            If Array.IndexOf(lInvalid, lChars(i)) >= 0 Then lChars(i) = "_"c
        Next
        Dim lName As String = New String(lChars)
        If lName.Length > 0 AndAlso lName.Trim("."c).Length = 0 Then lName = lName.Replace("."c, "_"c)
        Return lName
    End Function

#Region "Thread"
    Protected Overrides Sub ProSubThread()
        While mClient Is Nothing
            Sleep(100)
        End While
        Dim lOldKeepAlive As Integer
        Dim lOldKeepAliveAns As Integer
        Dim lLocalSocket As System.Net.Sockets.TcpClient
        lOldKeepAlive = Environment.TickCount
        lOldKeepAliveAns = Environment.TickCount
        lLocalSocket = Nothing
        ' Runs until this thread or the whole application is told to stop, or until Close clears
        ' mClient.
        Do While mCanRun And msCanRun And Not mClient Is Nothing
            lLocalSocket = mClient
            If lLocalSocket Is Nothing Then
                Exit Do
            End If

            'On attend si pas de donées
            If lLocalSocket.Available = 0 Then
                ' With nothing to read, the loop polls every 100 ms; once 60 s have passed both
                ' since the last received data and since the last probe sent or answered, it sends
                ' a new COMMENCE_LOG COM_OK probe.
                Sleep(100)
                'Si le temps entre le dernier paquet reçu et le temp ou le server à envoyer un message de keep alive dépaser alors il faut en envoyer un nouveau
                If Math.Abs(CLng(Environment.TickCount) - lOldKeepAlive) > 60000 AndAlso
                    Math.Abs(CLng(Environment.TickCount) - lOldKeepAliveAns) > 60000 Then
                    If mLstLog.Count > 0 Then
                        WriteLog()
                    End If
                    ' Sending the probe also resets this timer, so a silent client gets about one
                    ' probe a minute rather than one on every poll.
                    lOldKeepAliveAns = Environment.TickCount
                    Send(New Byte() {COMMENCE_LOG, COM_OK})
                End If
            Else
                'On reinitialise le timeout
                lOldKeepAlive = Environment.TickCount

                ' The array is sized from the bytes available at this moment, and all of it is
                ' appended to the buffer.
                Dim lTab(mClient.Available - 1) As Byte
                'On rempli le tableau avec les donnés
                lLocalSocket.GetStream.Read(lTab, 0, lTab.Length)
                'On les rajoute
                mLstData.AddRange(lTab)
                'Puis on traite les données
                Dim lPreCount As Integer = mLstData.Count
                ' Each pass handles the command at the front of mLstData, and the loop repeats
                ' while a pass removed bytes; an incomplete command leaves the buffer unchanged
                ' and ends the loop until more data arrives.
                Do
                    'Mise a jour du total
                    lPreCount = mLstData.Count
                    'Si il n'y a plus rien, on quitte
                    If lPreCount = 0 Then Exit Do

                    Select Case mLstData(0)
                        ' This is the client's two-byte keep-alive probe: the command byte is
                        ' dropped and the next byte is taken, and only COM_OK gets the COM_OK_ANS
                        ' COM_OK answer.
                        Case COMMENCE_LOG
                            'En cas d'erreur, on saute le premier byte et on réagis seulement si bon byte a la suite
                            If mLstData.Count >= 2 Then
                                mLstData.RemoveAt(0)
                                Select Case GetByte(mLstData)
                                    Case COM_OK
                                        Send(New Byte() {COM_OK_ANS, COM_OK})
                                End Select
                            End If
                        Case COM_OK_ANS
                            'En cas d'erreur, on saute le premier byte et on réagis seulement si bon byte a la suite
                            If mLstData.Count >= 2 Then
                                mLstData.RemoveAt(0)
                                'Mise à jour du dernier temps de réponse
                                Select Case GetByte(mLstData)
                                    Case COM_OK
                                        ' A valid answer to our probe counts as activity and puts
                                        ' off the next probe by another minute.
                                        lOldKeepAliveAns = Environment.TickCount
                                End Select
                            End If
                        Case STARTUP_LOG
                            '#Programme client, Version, En cas d'erreur : commentaire
                            'On choppe le min de données pour le faire (sans le byte de commande)
                            Dim lstData As New List(Of Byte)
                            Dim lVersion, lProgName, lComment As String
                            ' Parsing a copy lets an incomplete message fail without touching
                            ' mLstData; the real buffer is trimmed only after all three strings
                            ' are read.
                            lstData.AddRange(mLstData)
                            'On supprime le # de commande
                            lstData.RemoveAt(0)
                            'Si on à au minimum deux byte de stocker
                            If lstData.Count >= 3 Then
                                lProgName = GetString(lstData)
                                If lstData.Count >= 2 Then
                                    lVersion = GetString(lstData)
                                    If lstData.Count >= 1 Then
                                        lComment = GetString(lstData)
                                        'On retire les potentiels 0 inutile(s)
                                        If lstData.Count = 0 AndAlso mLstData(mLstData.Count - 1) <> 0 Then Exit Select
                                        ' The message counts as complete unless the copy was used
                                        ' up and the buffer's last byte is not 0. Bytes are then
                                        ' dropped from the front of mLstData until it is as long
                                        ' as what the copy has left, which removes exactly this
                                        ' message.
                                        Do While lstData.Count < mLstData.Count
                                            mLstData.RemoveAt(0)
                                        Loop
                                        'Si le fichier de log n'existe pas pour ce client on le crée
                                        If mStream Is Nothing Then
                                            ' Only the first STARTUP_LOG opens the file and gets a
                                            ' STARTUP_LOG_ANS carrying the server's name, version
                                            ' and comment; a later one is consumed with no reply.
                                            CreateLog(lProgName, lVersion, lComment)
                                            'On répond au client à partir du moment ou le fichier de log a été créer
                                            lstData.Clear()
                                            lstData.Add(STARTUP_LOG_ANS)
                                            lstData.AddRange(GetByteArray(My.Resources.AppName))
                                            lstData.AddRange(GetByteArray(My.Resources.AppVer))
                                            lstData.AddRange(GetByteArray(My.Resources.AppComment))
                                            Send(lstData.ToArray)
                                        End If
                                    End If
                                End If
                            End If
                        ' A close requested by the client carries a reason byte and a comment
                        ' string; they are parsed on a copy and trimmed from the buffer by the
                        ' same rule as STARTUP_LOG.
                        Case csCLOSE_LOG
                            'Attention, on compte aussi le # contrairement au commence log
                            If mLstData.Count >= 2 Then
                                Dim lstData As New List(Of Byte)
                                Dim lReaz As ECloseRaison
                                Dim lCom As String
                                lstData.AddRange(mLstData)
                                'On supprime le # de commande
                                lstData.RemoveAt(0)

                                lReaz = GetByte(lstData)
                                lCom = GetString(lstData)
                                'On retire les potentiels 0 inutile(s)
                                If lstData.Count = 0 AndAlso mLstData(mLstData.Count - 1) <> 0 Then Exit Select
                                Do While lstData.Count < mLstData.Count
                                    mLstData.RemoveAt(0)
                                Loop

                                WriteLog(New ClsLogItem("Gestion de la connection", _
                                                        String.Format("Fermeture de la connexion avec le code ({0}) commentaire : {1}", lReaz.ToString, lCom), EPrio.Normal))
                                ' This only sets mCanRun to False, without waiting; the outer loop
                                ' then exits and sends the FinPrg close message before Close.
                                StopThread()
                            End If
                        Case COMMENT_LOG
                            ' The ClsLogItem constructor reads the entry straight from mLstData
                            ' and removes its bytes itself.
                            WriteLog(New ClsLogItem(mLstData))
                        Case Else
                            ' Any unknown command byte makes the whole buffer suspect. It is
                            ' dumped in hex (bytes 10 and 255 give 0A,FF,) and then discarded, and
                            ' the client is told CorruptData before the connection is closed.
                            Dim lData As String = ""
                            For i As Integer = 0 To mLstData.Count - 1
                                lData &= Right("0" & Hex(mLstData(i)), 2) & ","
                            Next
                            WriteLog(New ClsLogItem("Communication", "Données corrompues : " & lData, EPrio.Erreur))
                            mLstData.Clear()
                            'Envois d'info au client
                            Dim lstData As New List(Of Byte)
                            lstData.Add(csCLOSE_LOG)
                            lstData.Add(ECloseRaison.CorruptData)
                            lstData.AddRange(GetByteArray(GetDescription(ECloseRaison.CorruptData)))
                            Send(lstData.ToArray)
                            Close()
                    End Select
                Loop While lPreCount <> mLstData.Count And mLstData.Count > 0
            End If
        Loop
        ' Every exit from the loop reaches this point; if Close already ran, the send below does
        ' nothing because mClient is Nothing.
        WriteLog(New ClsLogItem("Thread", "Fin de la communication", EPrio.Normal))

        'Envois d'info au client
        Dim lstData2 As New List(Of Byte)
        lstData2.Add(csCLOSE_LOG)
        lstData2.Add(ECloseRaison.FinPrg)
        lstData2.AddRange(GetByteArray(GetDescription(ECloseRaison.FinPrg)))
        Send(lstData2.ToArray)

        Close()
    End Sub

    ''' <summary>
    ''' Every branch returns False, so the base thread never restarts ProSubThread and any exception
    ''' ends this client.
    ''' </summary>
    Protected Overrides Function ProErrThread(ByVal pEx As System.Exception) As Boolean

        Dim lstData As New List(Of Byte)
        ' The base has already cancelled the abort by this point, so the client can still be sent
        ' a FinPrg close message.
        If TypeOf pEx Is System.Threading.ThreadAbortException Then
            lstData.Add(csCLOSE_LOG)
            lstData.Add(ECloseRaison.FinPrg)
            lstData.AddRange(GetByteArray(GetDescription(ECloseRaison.FinPrg)))
            Send(lstData.ToArray)
            WriteLog(New ClsLogItem("Thread", "Exception non gérée : " & pEx.ToString(), EPrio.Erreur))
            Close()
            Return False
        End If
        'Erreurs gérables
        If TypeOf pEx Is System.Net.Sockets.SocketException Then
            ' A socket error is logged and the connection is closed without sending anything over
            ' it.
            WriteLog(New ClsLogItem("Thread", "Exception gérée : " & pEx.ToString(), EPrio.Erreur))
            Close()
            Return False
        End If

        ' Any other exception tells the client ProgErr before closing.
        lstData.Add(csCLOSE_LOG)
        lstData.Add(ECloseRaison.ProgErr)
        lstData.AddRange(GetByteArray(GetDescription(ECloseRaison.ProgErr)))
        Send(lstData.ToArray)
        WriteLog(New ClsLogItem("Thread", "Exception non gérée : " & pEx.ToString(), EPrio.Erreur))
        Close()
        Return False
    End Function
#End Region

End Class
