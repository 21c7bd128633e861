' Collects log entries from any thread through the shared AddLog calls and forwards them over TCP
' to a log server, using one background ClsBaseThread instance held in msObject. Every entry goes
' into a ten-entry trace queue and is raised through NewLog, which LogConsole uses to draw a live
' panel on the console. Each entry is also either buffered in msLstLog until CreateLog has built a
' running instance, or handed to that instance, which queues it in mLstItems until a socket exists
' and then sends it. ProSubThread connects to the address read through GetRegKey and sends a
' version request. It then loops: it drains queued entries, repeats the request every 30 seconds,
' reads server bytes into mLstData and parses them in ReadData. The handshake uses 0x00/0x01
' version messages, a 0x10 frame with the local name, version and comment, and a 0x11 reply that
' raises Connect; a 0x12 frame closes the link with a reason and raises Deconnect.
Imports System.Threading
Public Class ObtaTo
    Inherits ClsBaseThread

    ''' <summary>
    ''' Selects the one-character marker and the colours that LogConsole draws before each entry;
    ''' Normal is drawn as a blank in the current colours.
    ''' </summary>
    Public Enum EPrio
        Normal
        Haute
        Basse
        Information
        Avertissement
        Erreur
    End Enum
    ''' <summary>
    ''' Sent as a single byte in 0x12 close frames: Close casts it to Byte and ReadData casts the
    ''' received byte back, so these numeric values are what travels on the wire.
    ''' </summary>
    Public Enum ECloseRaison
        Inconnu
        FinPrg
        VersionIncompatible
        CorruptData
        ProgErr
    End Enum

    ''' <summary>
    ''' Connect is raised with the server's name, version and comment from the 0x11 reply; Deconnect
    ''' is raised with the reason, its GetDescription text and the server's text.
    ''' </summary>
    Public Delegate Sub EvtConnect(ByVal pRemoteName As String, ByVal pRemoteVersion As String, ByVal pRemoteComment As String)
    Public Delegate Sub EvtDeconnect(ByVal pRaison As ECloseRaison, ByVal pDescription As String, ByVal pServerComment As String)
    Friend Delegate Sub EvtNewLog(ByVal pNewEvent As ClsLogItem)

    ''' <summary>
    ''' Entries logged while no running instance exists; the private AddLog() flushes them into the
    ''' instance, oldest first, before any newer entry is passed on.
    ''' </summary>
    Private Shared msLstLog As New System.Collections.Generic.Queue(Of ClsLogItem)()
    ''' <summary>
    ''' The single sending instance; CreateLog sets it, and CloseLog and the private AddLog() clear
    ''' it.
    ''' </summary>
    Private Shared msObject As ObtaTo = Nothing
    ''' <summary>
    ''' The ten most recent entries, read by LogConsole through CountNextLog and GetNextLog; it is
    ''' filled whether or not an instance exists.
    ''' </summary>
    Private Shared msTraceLog As New System.Collections.Generic.Queue(Of ClsLogItem)()


    ''' <summary>
    ''' Evènement levé lors de la connection du client
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Event Connect As EvtConnect
    ''' <summary>
    ''' Evènement levé lors de la deconnection du client
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Event Deconnect As EvtDeconnect
    ''' <summary>
    ''' Crée un log
    ''' </summary>
    ''' <param name="ProgramName">Nom de l'application</param>
    ''' <param name="Version">Version de l'application</param>
    ''' <param name="Comment">Commentaire</param>
    ''' <remarks></remarks>
    Public Shared Sub CreateLog(ByVal ProgramName As String, ByVal Version As String, Optional ByVal Comment As String = "")
        ' A second CreateLog while the instance is running is ignored, so the first program name,
        ' version and comment stay the ones sent in the handshake.
        If ((Not msObject Is Nothing) AndAlso msObject.IsRun) Then
            Exit Sub
        End If
        msObject = New ObtaTo(ProgramName, Version, Comment)
        ' Flushes entries logged before this call into the new instance; if the instance does not
        ' report IsRun yet, the private AddLog() clears msObject instead and the entries stay in
        ' msLstLog.
        AddLog()
    End Sub
    ''' <summary>
    ''' Ferme le log
    ''' </summary>
    ''' <param name="DefinitiveClose">Si vrai, ferme tous les processus</param>
    ''' <param name="CloseId">ID</param>
    ''' <param name="Commentaires">Commentaires</param>
    ''' <remarks></remarks>
    Public Shared Sub CloseLog(Optional ByVal DefinitiveClose As Boolean = False, Optional ByVal CloseId As Integer = 0, Optional ByVal Commentaires As String = "")
        If (Not msObject Is Nothing) Then
            ' Logged before the thread is stopped, so the closing entry still reaches the
            ' instance; with CloseId 5 and Commentaires "fin" the message reads "ID 5, fin".
            AddLog("Fermeture", "ID {0}, {1}", CloseId, Commentaires, EPrio.Information)
            If DefinitiveClose Then
                ' StopAllThreads stops every ClsBaseThread thread, not only this logger's.
                ClsBaseThread.StopAllThreads(False, False)
            Else
                msObject.StopThread(False, False)
            End If
            ' From here on, AddLog buffers entries in msLstLog until the next CreateLog.
            msObject = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Ajoute une journalisation
    ''' </summary>
    ''' <param name="Source">Source</param>
    ''' <param name="Message">Message</param>
    ''' <param name="Priority">Prioité</param>
    ''' <remarks></remarks>
    Public Shared Sub AddLog(ByVal Source As String, ByVal Message As String, Optional ByVal Priority As EPrio = EPrio.Normal)
        Dim vLog As New ClsLogItem(Source, Message, Priority)

        SyncLock msTraceLog
            msTraceLog.Enqueue(vLog)

            ' Keeps only the last ten entries: the eleventh enqueue drops the oldest one.
            While msTraceLog.Count > 10
                msTraceLog.Dequeue()
            End While
        End SyncLock

        ' The msLstLog lock also guards the choice between buffering and sending, so an entry
        ' cannot overtake older buffered ones while another thread flushes them.
        SyncLock msLstLog
            If msObject Is Nothing Then
                msLstLog.Enqueue(vLog)
            Else
                If msObject.IsRun Then
                    ' Older buffered entries go out first to keep the order; the SyncLock on
                    ' msLstLog inside that call is re-entered by the same thread.
                    If msLstLog.Count > 0 Then AddLog()
                    msObject.AddLog(vLog)
                Else
                    ' The instance exists but is not running yet, so the entry waits like one
                    ' logged before CreateLog.
                    msLstLog.Enqueue(vLog)
                End If
            End If
        End SyncLock

        ' NewLog handlers run on the thread that is logging; an exception thrown by one is
        ' swallowed, so a display cannot make logging fail.
        Try
            RaiseEvent NewLog(vLog)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Ajoute une journalisation
    ''' </summary>
    ''' <param name="Source">Source</param>
    ''' <param name="Message">message</param>
    ''' <param name="Object1">Paramétre pour le message</param>
    ''' <param name="Priority">Priorité</param>
    ''' <remarks></remarks>
    Public Shared Sub AddLog(ByVal Source As String, ByVal Message As String, ByVal Object1 As Object, Optional ByVal Priority As EPrio = EPrio.Normal)
        ' String.Format throws FormatException when Message holds a placeholder index beyond the
        ' given arguments, e.g. "{1}" with only Object1.
        AddLog(Source, String.Format(Message, Object1), Priority)
    End Sub
    ''' <summary>
    ''' Ajoute une journalisation
    ''' </summary>
    ''' <param name="Source">Source</param>
    ''' <param name="Message">message</param>
    ''' <param name="Object1">Paramétre pour le message</param>
    ''' <param name="Object2">Paramétre pour le message</param>
    ''' <param name="Priority">Priorité</param>
    ''' <remarks></remarks>
    Public Shared Sub AddLog(ByVal Source As String, ByVal Message As String, ByVal Object1 As Object, ByVal Object2 As Object, Optional ByVal Priority As EPrio = EPrio.Normal)
        AddLog(Source, String.Format(Message, Object1, Object2), Priority)
    End Sub
    ''' <summary>
    ''' Ajoute une journalisation
    ''' </summary>
    ''' <param name="Source">Source</param>
    ''' <param name="Message">message</param>
    ''' <param name="Object1">Paramétre pour le message</param>
    ''' <param name="Object2">Paramétre pour le message</param>
    ''' <param name="Object3">Paramétre pour le message</param>
    ''' <param name="Priority">Priorité</param>
    ''' <remarks></remarks>
    Public Shared Sub AddLog(ByVal Source As String, ByVal Message As String, ByVal Object1 As Object, ByVal Object2 As Object, ByVal Object3 As Object, Optional ByVal Priority As EPrio = EPrio.Normal)
        AddLog(Source, String.Format(Message, Object1, Object2, Object3), Priority)
    End Sub
    ''' <summary>
    ''' Ajoute une journalisation
    ''' </summary>
    ''' <param name="Source">Source</param>
    ''' <param name="Message">message</param>
    ''' <param name="ObjectArray">Tableau de paramètres</param>
    ''' <param name="Priority">Priorité</param>
    ''' <remarks></remarks>
    Public Shared Sub AddLog(ByVal Source As String, ByVal Message As String, ByVal ObjectArray() As Object, Optional ByVal Priority As EPrio = EPrio.Normal)
        ' The array fills the placeholders in order: {"a", 2} with "{0}-{1}" gives "a-2".
        AddLog(Source, String.Format(Message, ObjectArray), Priority)
    End Sub
    ''' <summary>
    ''' Evènement levé lors d'un nouveau log
    ''' </summary>
    ''' <remarks></remarks>
    Friend Shared Event NewLog As EvtNewLog
    ''' <summary>
    ''' Dequeues, so each trace entry is handed out once; Nothing means the queue is empty.
    ''' </summary>
    Friend Shared Function GetNextLog() As ClsLogItem
        SyncLock msTraceLog
            If msTraceLog.Count > 0 Then
                Return msTraceLog.Dequeue
            Else
                Return Nothing
            End If
        End SyncLock
    End Function
    ''' <summary>
    ''' LogConsole drains the trace queue while this is above zero; the count is read without taking
    ''' the msTraceLog lock.
    ''' </summary>
    Friend Shared Function CountNextLog() As Integer
        Return msTraceLog.Count
    End Function

#Region " Méthodes privées "
    ''' <summary>
    ''' Moves buffered entries from msLstLog into the instance, oldest first; an instance that
    ''' exists but is not running is dropped, so callers fall back to buffering.
    ''' </summary>
    Private Shared Sub AddLog()
        If (msObject Is Nothing) Then
            Exit Sub
        End If
        If (msObject.IsRun = False) Then
            msObject = Nothing
            Exit Sub
        End If
        SyncLock msLstLog
            While (msLstLog.Count > 0)
                msObject.AddLog(msLstLog.Dequeue())
            End While
        End SyncLock
    End Sub

#End Region

#Region " Class Logconsole "
    ''' <summary>
    ''' Draws a block of mHeight console rows starting at row mLigne: three header rows, then
    ''' mHeight - 3 entry rows, each written as exactly 80 characters.
    ''' </summary>
    Public NotInheritable Class LogConsole
        Private mLigne As Integer = 40
        Private mHeight As Integer = 10
        Private mList As New System.Collections.Generic.List(Of ClsLogItem)()
        Public Sub New(Optional ByVal pLigne As Integer = 40, Optional ByVal pHeight As Integer = 10)
            mLigne = pLigne
            mHeight = pHeight
            ' This class adds the handler and has no RemoveHandler, so the panel redraws on every
            ' new entry for as long as the event stays subscribed.
            AddHandler ObtaTo.NewLog, AddressOf ObtaTo_NewLog
            ' Takes the trace entries logged before the console existed, at most ten; they are
            ' removed from the trace queue, so a later LogConsole will not receive them.
            While (ObtaTo.CountNextLog > 0)
                mList.Add(ObtaTo.GetNextLog)
            End While
            RefreshLog()
        End Sub
        ''' <summary>
        ''' Runs on whichever thread called AddLog, so the list and the console are written from
        ''' that caller's thread.
        ''' </summary>
        Private Sub ObtaTo_NewLog(ByVal pNewEvent As ClsLogItem)
            mList.Add(pNewEvent)
            RefreshLog()
        End Sub
        Public Sub RefreshLog()
            ' The cursor and colours are saved, so normal console output resumes where it was once
            ' the panel is drawn.
            Dim PosCursor As New System.Drawing.Point(System.Console.CursorLeft, System.Console.CursorTop)
            Dim fg As System.ConsoleColor = System.Console.ForegroundColor
            Dim bg As System.ConsoleColor = System.Console.BackgroundColor

            ' mList keeps mHeight entries, although at most mHeight - 3 rows are shown.
            While mList.Count > mHeight
                mList.RemoveAt(0)
            End While

            System.Console.CursorTop = mLigne
            System.Console.CursorLeft = 0
            System.Console.Write(Space(80).Replace(" ", "*"))
            System.Console.Write("P|" & Space(7) & "Heure" & Space(7) & "|" & Space(2) & "Source" & Space(2) & "|" & Space(20) & "Message" & Space(20))
            System.Console.Write(Space(80).Replace(" ", "-"))

            Dim Log As ClsLogItem
            Dim tmpIndex As Integer = 0
            ' Rows 3 to mHeight - 1 follow the header. With mHeight 10: 5 entries give tmpIndex 0
            ' to 6, so entries 0 to 4 and then two blank rows; 8 entries give i - 2, so entries 1
            ' to 7; 10 entries give tmpIndex = i, so entries 3 to 9. The newest entry is always
            ' shown, and with Hauteur below 4 no entry row is drawn.
            For i As Integer = 3 To mHeight - 1
                If (mList.Count < mHeight) Then
                    If mHeight - mList.Count >= 3 Then
                        tmpIndex = i - 3
                    Else
                        tmpIndex = i - mHeight + mList.Count
                    End If
                Else
                    tmpIndex = i
                End If

                If tmpIndex >= mList.Count Then
                    ' The blank row is 1 + 1 + 19 + 1 + 10 + 1 + 47 = 80 characters, matching a
                    ' filled row when Heure prints as 19 characters.
                    Console.Write(" |" & Space(19) & "|" & Space(10) & "|" & Space(47))
                Else
                    Log = mList(tmpIndex)
                    Select Case Log.Prio
                        Case EPrio.Avertissement
                            System.Console.ForegroundColor = ConsoleColor.Black
                            System.Console.BackgroundColor = ConsoleColor.Yellow
                            System.Console.Write("!")
                        Case EPrio.Basse
                            System.Console.ForegroundColor = ConsoleColor.Blue
                            System.Console.BackgroundColor = ConsoleColor.Black
                            System.Console.Write("b")
                        Case EPrio.Erreur
                            System.Console.ForegroundColor = ConsoleColor.White
                            System.Console.BackgroundColor = ConsoleColor.Red
                            System.Console.Write("X")
                        Case EPrio.Haute
                            System.Console.ForegroundColor = ConsoleColor.Red
                            System.Console.BackgroundColor = ConsoleColor.Black
                            System.Console.Write("H")
                        Case EPrio.Information
                            System.Console.ForegroundColor = ConsoleColor.White
                            System.Console.BackgroundColor = ConsoleColor.Blue
                            System.Console.Write("I")
                        Case EPrio.Normal
                            System.Console.Write(" ")
                        Case Else
                            System.Console.ForegroundColor = ConsoleColor.Red
                            System.Console.BackgroundColor = ConsoleColor.Blue
                            System.Console.Write("%")
                    End Select
                    ' Colours are restored right after the marker, so only the first column is
                    ' coloured.
                    System.Console.ForegroundColor = fg
                    System.Console.BackgroundColor = bg
                    ' Source and Message are padded and then cut to 10 and 47 characters: "Net"
                    ' becomes "Net" plus seven spaces, and longer text is truncated.
                    System.Console.Write("|{0}|{1}|{2}", Log.Heure, Left(Log.Source & Space(10), 10), Left(Log.Message & Space(47), 47))
                End If
            Next
            System.Console.CursorTop = PosCursor.Y
            System.Console.CursorLeft = PosCursor.X
        End Sub
        Public Property Ligne() As Integer
            Set(ByVal value As Integer)
                ' Negative rows are ignored; any other row redraws the panel at once.
                If (value >= 0) Then
                    mLigne = value
                    RefreshLog()
                End If
            End Set
            Get
                Return mLigne
            End Get
        End Property
        Public Property Hauteur() As Integer
            Set(ByVal value As Integer)
                ' Heights that would not fit the window are ignored, e.g. 50 when WindowHeight is
                ' 40.
                If value >= 0 And value < Console.WindowHeight Then
                    mHeight = value
                    RefreshLog()
                End If
            End Set
            Get
                Return mHeight
            End Get
        End Property
    End Class
#End Region

#Region " Constructeurs & destructeur "
    ''' <summary>
    ''' The three strings are sent in this order after the 0x10 byte, once the server has answered
    ''' the version request.
    ''' </summary>
    Private Sub New(ByVal pAppName As String, ByVal pVersion As String, ByVal pComment As String)
        'nom du thread
        MyBase.New("Journalisation ObtaTo")
        mLocalParams(0) = pAppName
        mLocalParams(1) = pVersion
        mLocalParams(2) = pComment
    End Sub
#End Region

#Region " Méthodes privées "
    Private Sub AddLog(ByVal pItem As ClsLogItem)
        Try
            ' With no connection the entry is queued in mLstItems. The lock keeps the logging
            ' thread from dequeuing while another thread queues.
            SyncLock mLstItems
                If (mTCP Is Nothing) Then
                    mLstItems.Enqueue(pItem)
                Else
                    ' Sending does not wait for the 0x11 handshake reply; an open socket is
                    ' enough.
                    SendData(pItem.GetArray())
                End If
            End SyncLock
        Catch ex As Exception

        End Try
    End Sub
    'recupère les données de la class
    Private Sub ReadData()
        ' mLstData holds received bytes not yet parsed; each pass of the loop below handles the
        ' message at its head.
        If mLstData.Count = 0 Then Exit Sub

        Dim i As Integer = 0
        Dim tmpLst As New System.Collections.Generic.List(Of Byte)()

        'tant qu'il reste des données
        Do
            ' i is the buffer length before this pass. The loop repeats only if the pass shortened
            ' the buffer and bytes remain, so an incomplete message ends the loop and waits for
            ' the next read. For example, a lone 0x00 byte (i = 1) is left untouched until its
            ' second byte arrives.
            i = mLstData.Count

            Select Case mLstData(0)
                Case &H0
                    'demande pour connaitre la version du client
                    If (i >= 2) Then
                        mLstData.RemoveAt(0)
                        ' GetByte reads the byte after the opcode; a server request with value 1
                        ' is answered with {1, 1}, followed by the client's own request {0, 1}.
                        Dim r As Byte = GetByte(mLstData)
                        If r = &H1 Then
                            'Version invalide
                            SendData(New Byte() {1, 1})
                            SendData(New Byte() {0, 1})
                        End If
                    Else
                        'message inconsistant
                    End If
                Case &H1
                    If (i >= 2) Then
                        mLstData.RemoveAt(0)
                        Dim r As Byte = GetByte(mLstData)
                        If r = &H1 Then
                            'Version valide
                            If (mConnected) Then
                                'Déja connecté
                                Exit Select
                            End If
                            'envoie des paramêtres
                            tmpLst.Clear()
                            ' The 0x10 frame is the opcode followed by the encoded program name,
                            ' version and comment from the constructor; it is only sent while the
                            ' connection is not yet marked as established.
                            tmpLst.Add(&H10)
                            For j As Integer = 0 To mLocalParams.GetUpperBound(0)
                                tmpLst.AddRange(GetByteArray(mLocalParams(j)))
                            Next
                            SendData(tmpLst.ToArray())
                        End If
                    Else
                        'message inconsistant
                    End If
                Case &H11
                    'réponce du client (nom, version paratagé)
                    tmpLst.Clear()
                    ' The code works on a copy, so an incomplete reply leaves mLstData untouched
                    ' for the next read.
                    tmpLst.AddRange(mLstData)
                    tmpLst.RemoveAt(0)
                    If (tmpLst.Count = 0) Then
                        ' Mauvaise donnée reçues
                        Exit Select
                    End If
                    ' Each GetString takes one string from tmpLst; an empty list after the name or
                    ' the version means the reply was cut short.
                    Dim Name As String = GetString(tmpLst)
                    If (tmpLst.Count = 0) Then
                        'Mauvaise donnée reçues
                        Exit Select
                    End If
                    Dim Version As String = GetString(tmpLst)
                    If (tmpLst.Count = 0) Then
                        'Mauvaise donnée reçues
                        Exit Select
                    End If

                    Dim comment As String = GetString(tmpLst)
                    ' It is incomplete only when the comment used up all the bytes and the last
                    ' byte is not zero.
                    If tmpLst.Count = 0 AndAlso mLstData(mLstData.Count - 1) <> 0 Then
                        'Données incomplètes
                        Exit Select
                    End If
                    ' This removes the reply but keeps any bytes after it, so the next message is
                    ' read on the next pass.
                    While mLstData.Count > tmpLst.Count
                        mLstData.RemoveAt(0)
                    End While
                    ' A repeated reply is consumed but does not overwrite the remote parameters or
                    ' raise Connect again.
                    If (mConnected) Then
                        'Déja connecté
                        Exit Select
                    End If
                    mRemoteParams(0) = Name
                    mRemoteParams(1) = Version
                    mRemoteParams(2) = comment
                    ' Set only here; Close or a failed send clears it, and it blocks a second 0x10
                    ' frame.
                    mConnected = True
                    Try
                        RaiseEvent Connect(Name, Version, comment)
                    Catch ex As Exception

                    End Try
                Case &H12
                    'Le serveur ce déconnecte avec une raison, il envoie aussi une string 
                    tmpLst.Clear()
                    tmpLst.AddRange(mLstData)
                    ' A close frame needs at least the opcode, the reason byte and one byte of
                    ' text.
                    If (tmpLst.Count < 3) Then
                        'Mauvaises donnée reçues
                        Exit Select
                    End If
                    tmpLst.RemoveAt(0)
                    Dim Raison As ECloseRaison
                    ' CType does not check the byte against the enum, so a value outside
                    ' ECloseRaison is kept as a plain number.
                    Raison = CType(GetByte(tmpLst), ECloseRaison)
                    Dim comment As String = GetString(tmpLst)
                    If tmpLst.Count = 0 AndAlso mLstData(mLstData.Count - 1) <> 0 Then
                        'Données incomplètes
                        Exit Select
                    End If
                    ' Removes the close frame but keeps any bytes after it, in the same way as for
                    ' the 0x11 reply.
                    While tmpLst.Count < mLstData.Count
                        mLstData.RemoveAt(0)
                    End While

                    ' Close answers with its own 0x12 frame and drops the socket, which sends
                    ' ProSubThread back to its connect loop; Deconnect is raised after that.
                    Close(Raison)

                    Try
                        RaiseEvent Deconnect(Raison, GetDescription(Raison), comment)
                    Catch ex As Exception

                    End Try
                Case Else
                    ' Operation inexistante
                    mLstData.Clear()
                    Close(ECloseRaison.CorruptData)
                    RaiseEvent Deconnect(ECloseRaison.CorruptData, GetDescription(ECloseRaison.CorruptData), "Erreur lors de la réception")
            End Select
        Loop While (mLstData.Count < i And mLstData.Count > 0)
    End Sub

    Private Sub SendData(ByVal pData() As Byte)
        ' Bytes are always added to mLstSend first. While there is no socket they stay there and
        ' go out ahead of the next data sent after reconnecting. The lock keeps the threads that
        ' log and the logging thread from changing mLstSend at the same time.
        SyncLock mLstSend
            mLstSend.AddRange(pData)
            Try
                If (mTCP Is Nothing) Then
                    Exit Sub
                End If
                SyncLock mTCP
                    While (mLstSend.Count > 0)
                        Dim Data() As Byte
                        ' Writes in pieces of at most SendBufferSize bytes. With 20000 bytes
                        ' pending and a buffer size of 8192, the writes are 8192, 8192 and 3616
                        ' bytes, each removed from mLstSend only after its Write returns.
                        If (mLstSend.Count > mTCP.SendBufferSize) Then
                            Data = mLstSend.GetRange(0, mTCP.SendBufferSize).ToArray
                        Else
                            Data = mLstSend.ToArray
                        End If
                        mTCP.GetStream.Write(Data, 0, Data.Length)
                        mLstSend.RemoveRange(0, Data.Length)
                    End While
                End SyncLock
            Catch ex As Exception
                ' The connection is lost: dropping the socket makes ProSubThread connect again.
                mTCP = Nothing
                mConnected = False
            End Try
        End SyncLock

    End Sub

    Private Sub Close(Optional ByVal pReason As ECloseRaison = ECloseRaison.Inconnu)
        ' The close frame is 0x12, the reason byte, then the reason's description as GetByteArray
        ' encodes it. With no socket, SendData only buffers it, so it is sent after the next
        ' connection.
        Dim Lst As New System.Collections.Generic.List(Of Byte)()
        Lst.Add(&H12)
        Lst.Add(CType(pReason, Byte))
        Lst.AddRange(GetByteArray(GetDescription(pReason)))
        SendData(Lst.ToArray)

        Try
            If (Not mTCP Is Nothing) Then
                mTCP.Close()
            End If
        Catch ex As Exception

        End Try
        ' The socket is dropped even if closing failed, so ProSubThread sees Nothing and connects
        ' again while it is still allowed to run.
        mTCP = Nothing
        mConnected = False
    End Sub

#End Region

#Region " Méthodes protected "
    ''' <summary>
    ''' The outer loop connects, runs, and connects again whenever a failed send or a close frame
    ''' drops mTCP; both loops end once mCanRun or msCanRun is false.
    ''' </summary>
    Protected Overrides Sub ProSubThread()
        Dim TickPing As Integer = 0
        While mTCP Is Nothing And mCanRun And msCanRun
            While mTCP Is Nothing And mCanRun And msCanRun
                'On attend 1 seconde
                ClsBaseThread.Sleep(1000)

                'Vérification de l'ip et du port 
                Dim ip As Net.IPAddress = Net.IPAddress.Loopback
                ' ClientIP and ClientPort come from GetRegKey, with the loopback address and port
                ' 8000 as its defaults; any failure to connect leaves mTCP Nothing, and the
                ' attempt is repeated a second later.
                Net.IPAddress.TryParse(GetRegKey("ClientIP", "127.0.0.1"), ip)
                Dim port As Integer = 8000
                Integer.TryParse(GetRegKey("ClientPort", "8000"), port)
                Try
                    mTCP = New System.Net.Sockets.TcpClient(ip.ToString(), port)
                Catch ex As Exception
                    mTCP = Nothing
                End Try
            End While

            'On demande la version 
            SendData(New Byte() {&H0, &H1})

            ' Runs while the socket exists; SendData and Close set mTCP to Nothing to end it.
            While mTCP IsNot Nothing And mCanRun And msCanRun

                SyncLock mLstItems
                    ' Entries queued while disconnected go out first, through the same AddLog,
                    ' which now finds a socket.
                    While mLstItems.Count > 0
                        AddLog(mLstItems.Dequeue)
                    End While
                End SyncLock

                ' The difference is taken as Long and compared by absolute value. When
                ' Environment.TickCount wraps from Int32.MaxValue to a negative value, the
                ' subtraction cannot overflow and the 30-second request still fires.
                Dim d As Long = CLng(Environment.TickCount) - TickPing
                If Math.Abs(d) > 30000 Then
                    TickPing = Environment.TickCount
                    'On demande la version 
                    SendData(New Byte() {&H0, &H1})
                End If

                ' Only the bytes already available are read, so the thread does not wait in Read;
                ' when none are available it sleeps 100 ms instead of spinning.
                If mTCP.Available > 0 Then
                    'données du serveur disponible 
                    Dim b(mTCP.Available - 1) As Byte
                    mTCP.GetStream.Read(b, 0, b.Length)
                    mLstData.AddRange(b)
                Else
                    Sleep(100)
                End If

                'Exploitation des données du serveur 
                If mLstData.Count > 0 Then
                    ReadData()
                End If

            End While
        End While
        ' Reached once a stop flag is cleared, so the server receives a FinPrg close frame.
        Close(ECloseRaison.FinPrg)
    End Sub

    ''' <summary>
    ''' On a thread abort, the handler logs it, sends a FinPrg close frame and returns False; any
    ''' other exception returns True to ClsBaseThread.
    ''' </summary>
    Protected Overrides Function ProErrThread(ByVal pEx As System.Exception) As Boolean
        If TypeOf (pEx) Is ThreadAbortException Then
            ObtaTo.AddLog("ObtaTo", "Thread d'écoute avorté", ObtaTo.EPrio.Information)
            Close(ECloseRaison.FinPrg)
            Return False
        End If
        Return True
    End Function
#End Region

#Region " Variables "

    ''' <summary>
    ''' Nothing whenever there is no live connection; the instance AddLog and SendData use it to
    ''' decide between queuing and sending.
    ''' </summary>
    Private mTCP As System.Net.Sockets.TcpClient = Nothing
    ''' <summary>
    ''' Received bytes not yet parsed by ReadData; partial messages stay here between reads.
    ''' </summary>
    Private mLstData As New Generic.List(Of Byte)
    ''' <summary>
    ''' Outgoing bytes not yet written; they are kept across disconnections.
    ''' </summary>
    Private mLstSend As New Generic.List(Of Byte)
    ''' <summary>
    ''' Program name, version and comment, in that order, sent in the 0x10 frame.
    ''' </summary>
    Private mLocalParams(2) As String
    ''' <summary>
    ''' Server name, version and comment taken from the 0x11 reply.
    ''' </summary>
    Private mRemoteParams(2) As String
    ''' <summary>
    ''' Entries handed to this instance while mTCP was Nothing; ProSubThread drains them after
    ''' connecting.
    ''' </summary>
    Private mLstItems As New System.Collections.Generic.Queue(Of ClsLogItem)
    ''' <summary>
    ''' Becomes True after a 0x11 reply and blocks a second 0x10 frame or Connect event until Close
    ''' or a failed send clears it.
    ''' </summary>
    Private mConnected As Boolean = False

#End Region

End Class
