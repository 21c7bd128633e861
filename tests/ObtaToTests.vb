Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports ObtaTo = LanvoZo.ObtaTo.ObtaTo
Imports EPrio = LanvoZo.ObtaTo.ObtaTo.EPrio

''' <summary>
''' The library in this test process, against DordeZo's own listener started here. The process reads
''' its settings from a temporary store; each test writes its own port and journal folder into it.
''' </summary>
Public Class ObtaToTests
    ''' <summary>
    ''' Connect and Deconnect are shared events, so these lists collect every raise in the process;
    ''' Server's constructor clears them so each test sees only its own.
    ''' </summary>
    Private Shared ReadOnly Connects As New List(Of String)
    Private Shared ReadOnly Deconnects As New List(Of String)

    ''' <summary>
    ''' The shared constructor runs once, before any test in the class, so the settings that Server
    ''' writes go to a temporary store and the handlers are added only once.
    ''' </summary>
    Shared Sub New()
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", NewStore(NewFolder()))
        AddHandler ObtaTo.Connect, Sub(pName, pVersion, pComment) Connects.Add(pName & "|" & pVersion & "|" & pComment)
        AddHandler ObtaTo.Deconnect, Sub(pRaison, pDescription, pComment) Deconnects.Add(pRaison.ToString & "|" & pDescription & "|" & pComment)
    End Sub

    ''' <summary>
    ''' Runs DordeZo's listener inside this process, so tests can reach its client threads directly.
    ''' </summary>
    Private NotInheritable Class Server
        Implements IDisposable
        Public ReadOnly Port As Integer = FreePort()
        Public ReadOnly Journal As String = NewFolder()
        Private mListener As DordeZo.ClsListener

        ''' <summary>
        ''' The settings are written before the listener or CreateLog reads them. With pListen False
        ''' the port stays closed until Listen, so a test can start the library first or put a fake
        ''' TcpListener on the port.
        ''' </summary>
        Public Sub New(Optional ByVal pListen As Boolean = True)
            Using lKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Software\LanvoZo\Journalisation")
                lKey.SetValue("ServerPort", CStr(Port))
                lKey.SetValue("ClientPort", CStr(Port))
                lKey.SetValue("ServeurLogPath", Journal)
            End Using
            Connects.Clear()
            Deconnects.Clear()
            If pListen Then Listen()
        End Sub

        Public Sub Listen()
            mListener = New DordeZo.ClsListener
        End Sub

        ''' <summary>
        ''' The journal's lines, once the session has ended it.
        ''' </summary>
        Public Function EndedJournal() As String()
            ' Waits until every journal in the folder ends with Arrêt du journal; Single then
            ' requires exactly one journal.
            Assert.True(WaitFor(Function() Ended(Journal)))
            Return Journals(Journal).Single.Split(vbLf)
        End Function

        ''' <summary>
        ''' CloseLog ends the library's session first; then the listener and each DordeZo client
        ''' thread still registered are stopped, so the next test starts without a leftover session.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ObtaTo.CloseLog()
            If mListener IsNot Nothing Then mListener.CloseListener()
            For Each lClient As DordeZo.ClsClient In DordeZo.ClsBaseThread.GetObjects(Of DordeZo.ClsClient)()
                lClient.StopThread(True, True)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Returns, for each ending, the index of the first line that ends with it, or -1 if no line
    ''' does; the tests compare these indices with their sorted order to check the sequence.
    ''' </summary>
    Private Shared Function Lines(ByVal pJournal As String(), ByVal ParamArray pEnds() As String) As Integer()
        Return pEnds.Select(Function(e) Array.FindIndex(pJournal, Function(l) l.EndsWith(e))).ToArray
    End Function

    ''' <summary>
    ''' CreateLog keeps trying until a listener appears, then raises Connect once with the server's
    ''' name, version and comment.
    ''' </summary>
    <Fact>
    Public Sub L1_CreateLogConnectsOnceTheServerListens()
        Using lServer As New Server(False)
            ObtaTo.CreateLog("L1", "1.0", "essai")
            ' For 2.5 seconds there is no listener, and Connect must not be raised.
            Threading.Thread.Sleep(2500)
            Assert.Empty(Connects)
            lServer.Listen()
            Assert.True(WaitFor(Function() Connects.Count > 0))
            Assert.Equal("DordeZo|V1.00|Logging Service / Service de Journalisation", Connects.Single)
        End Using
    End Sub

    <Fact>
    Public Sub L2_EntriesReachTheJournalInTheirOrder()
        Using lServer As New Server
            ' Logged before CreateLog, yet it must reach the journal ahead of the later entries.
            ObtaTo.AddLog("Avant", "avant CreateLog", EPrio.Basse)
            ObtaTo.CreateLog("L2", "1.0")
            ObtaTo.AddLog("Src", "normale")
            ObtaTo.AddLog("Src", "haute", EPrio.Haute)
            Assert.True(WaitFor(Function() Connects.Count > 0))
            ' The format arguments come before the priority; the journal must show the formatted
            ' text 1 + 2 = 3.
            ObtaTo.AddLog("Src", "{0} + {1} = {2}", 1, 2, 3, EPrio.Erreur)
            ObtaTo.CloseLog()
            ' Normal priority leaves the 8-character priority column blank, so the run of spaces
            ' picks out that line.
            Dim lOrder As Integer() = Lines(lServer.EndedJournal, "Low     (Avant) avant CreateLog", "        (Src) normale", "High    (Src) haute", "Error   (Src) 1 + 2 = 3")
            ' An index above 0 rules out both -1 (not found) and the first header line.
            Assert.True(lOrder(0) > 0)
            Assert.Equal(lOrder.OrderBy(Function(i) i), lOrder)
        End Using
    End Sub

    <Fact>
    Public Sub L3_CloseLogEndsTheJournalAndTheThread()
        Using lServer As New Server
            ObtaTo.CreateLog("L3", "1.0")
            Assert.True(WaitFor(Function() Connects.Count > 0))
            ' The journal must show the ID and text given here as an Info entry, then the close
            ' with its fixed comment, then the stop line, in that order.
            ObtaTo.CloseLog(True, 7, "fin")
            Dim lOrder As Integer() = Lines(lServer.EndedJournal, "Info    (Fermeture) ID 7, fin", "code (FinPrg) commentaire : Fin du programme, application end", "Arrêt du journal")
            Assert.True(lOrder(0) > 0)
            Assert.Equal(lOrder.OrderBy(Function(i) i), lOrder)
            ' The library's thread object must drop out of GetObjects once the log is closed.
            Assert.True(WaitFor(Function() LanvoZo.ObtaTo.ClsBaseThread.GetObjects(Of ObtaTo).Count = 0))
        End Using
    End Sub

    <Fact>
    Public Sub L4_DisconnectionIsReportedAndTheLibraryConnectsAgain()
        ' DordeZo ends the session, as when the service stops.
        Using lServer As New Server
            ObtaTo.CreateLog("L4", "1.0")
            Assert.True(WaitFor(Function() Connects.Count = 1))
            ' Stopping the server's thread for this session ends it the way a service stop does;
            ' the library raises Deconnect with the FinPrg reason and connects again, which makes
            ' Connect's count 2.
            DordeZo.ClsBaseThread.GetObjects(Of DordeZo.ClsClient)().Single.StopThread()
            Assert.True(WaitFor(Function() Connects.Count = 2))
            Assert.Equal("FinPrg|Fin du programme, application end|Fin du programme, application end", Deconnects.Single)
        End Using
        ' A server that sends a byte the protocol does not know.
        Using lServer As New Server(False)
            ' A fake listener takes the port that Server left closed, so the test controls every
            ' byte the library receives.
            Dim lFake As New TcpListener(Net.IPAddress.Loopback, lServer.Port)
            lFake.Start()
            ObtaTo.CreateLog("L4", "1.0")
            Using lSession As TcpClient = lFake.AcceptTcpClient
                lSession.GetStream.WriteByte(&H33)
                Dim lAnswer As New IO.MemoryStream
                lSession.GetStream.CopyTo(lAnswer)
                ' The library answers with a close that begins 12-03, the same bytes DordeZo sends
                ' for corrupt data, then hangs up, which ends CopyTo.
                Assert.Contains("12-03-", BitConverter.ToString(lAnswer.ToArray))
            End Using
            Assert.Equal("CorruptData|Erreur de transmission, transmission error|Erreur lors de la réception", Deconnects.Single)
            ' After the error the library tries again, which shows as a pending connection on the
            ' fake listener.
            Assert.True(WaitFor(Function() lFake.Pending))
            lFake.Stop()
        End Using
        ' A server whose close comes in the same read as its startup answer.
        Using lServer As New Server(False)
            Dim lFake As New TcpListener(Net.IPAddress.Loopback, lServer.Port)
            lFake.Start()
            ObtaTo.CreateLog("L4", "1.0")
            Using lSession As TcpClient = lFake.AcceptTcpClient
                ' The startup answer and a close with an empty comment are written in one call, so
                ' both can arrive in the same read.
                Dim lReply As Byte() = Peer.StartupAnswer.Concat({&H12, 1, 0}).ToArray
                lSession.GetStream.Write(lReply, 0, lReply.Length)
                Assert.True(WaitFor(Function() Deconnects.Count > 0))
            End Using
            ' Both events must come from that one read, and the empty comment appears as the last,
            ' empty field.
            Assert.Equal("DordeZo|V1.00|Logging Service / Service de Journalisation", Connects.Single)
            Assert.Equal("FinPrg|Fin du programme, application end|", Deconnects.Single)
            lFake.Stop()
        End Using
        ' A server that drops the connection without a word.
        Assert.True(WaitFor(Function() LanvoZo.ObtaTo.ClsBaseThread.GetObjects(Of ObtaTo).Count = 0))
        Using lServer As New Server(False)
            Dim lFake As New TcpListener(Net.IPAddress.Loopback, lServer.Port)
            lFake.Start()
            ObtaTo.CreateLog("L4", "1.0")
            ' Accepts the connection and closes it at once, without a greeting.
            lFake.AcceptTcpClient.Close()
            Assert.True(WaitFor(Function()
                                    ' Each poll logs an entry, so the library has data to send
                                    ' over the dropped connection; the wait ends when it connects
                                    ' again.
                                    ObtaTo.AddLog("Src", "après la coupure")
                                    Return lFake.Pending
                                End Function))
            lFake.Stop()
        End Using
    End Sub

    ''' <summary>
    ''' Calls GetNextLog until CountNextLog reports none left, so entries from earlier tests do not
    ''' reach the panel or control.
    ''' </summary>
    Private Shared Sub DrainTrace()
        Do While ObtaTo.CountNextLog > 0
            ObtaTo.GetNextLog()
        Loop
    End Sub

    <Fact>
    Public Sub L5_LogConsoleDrawsTheLastEntries()
        DrainTrace()
        Dim lOut As New IO.StringWriter
        Dim lConsole As IO.TextWriter = Console.Out
        ' Console output goes to a StringWriter so the panel's drawing can be matched as text.
        Console.SetOut(lOut)
        Try
            Dim lPanel As New ObtaTo.LogConsole(0, 10)
            For i As Integer = 0 To 8
                ' i Mod 6 runs through the six priority values, so entries 6 to 8 reuse values 0
                ' to 2.
                ObtaTo.AddLog("Src", "message " & i, CType(i Mod 6, EPrio))
            Next
            ' Clears the drawing made while entries were added, so only the redraw caused by
            ' setting Ligne to 0 is checked.
            lOut.GetStringBuilder.Clear()
            lPanel.Ligne = 0
        Finally
            Console.SetOut(lConsole)
        End Try
        Dim lLetters As String() = {" ", "H", "b", "I", "!", "X"}
        ' The expected output is 80 asterisks, the header and 80 dashes, then only entries 2 to 8,
        ' each with its message padded to 47 characters; the anchors leave no room for entries 0
        ' and 1.
        Dim lExpected As String = "^\*{80}P\|       Heure       \|  Source  \|                    Message                    -{80}"
        For i As Integer = 2 To 8
            lExpected &= Regex.Escape(lLetters(i Mod 6)) & "\|[^|]+\|Src       \|" & Regex.Escape(Left("message " & i & Space(47), 47))
        Next
        Assert.Matches(lExpected & "$", lOut.ToString)
    End Sub

    <Fact>
    Public Sub L6_EventLogListsTheEntriesWithTheirIcons()
        DrainTrace()
        Using lForm As New Form, lControl As New LanvoZo.ObtaTo.EventLog With {.Dock = DockStyle.Fill}
            lForm.Controls.Add(lControl)
            lForm.Show()
            ' GetValues returns the values in ascending order, so the items follow that order too.
            Dim lPrios As EPrio() = CType([Enum].GetValues(GetType(EPrio)), EPrio())
            For Each lPrio As EPrio In lPrios
                ObtaTo.AddLog("Src", lPrio.ToString, lPrio)
            Next
            Assert.True(WaitFor(Function()
                                    Application.DoEvents()
                                    Return lControl.LV.Items.Count = lPrios.Length
                                End Function))
            Assert.Equal(6, lControl.ImgLst.Images.Count)
            Dim lItems As ListViewItem() = lControl.LV.Items.Cast(Of ListViewItem).ToArray
            ' Each item's image index is its priority's number, and column 3 holds the message,
            ' which here is the priority name.
            Assert.Equal(lPrios.Select(Function(p) CInt(p)), lItems.Select(Function(i) i.ImageIndex))
            Assert.Equal(lPrios.Select(Function(p) p.ToString), lItems.Select(Function(i) i.SubItems(3).Text))
        End Using
    End Sub
End Class
