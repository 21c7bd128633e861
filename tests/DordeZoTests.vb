Imports System.IO
Imports EPrio = LanvoZo.ObtaTo.ObtaTo.EPrio

''' <summary>
''' DordeZo as its users run it: mono-service hosts Service1, with a settings store, an event log
''' folder, a journal folder and a temp folder of its own.
''' </summary>
Friend NotInheritable Class ServiceHost
    Implements IDisposable
    ''' <summary>
    ''' Root is a fresh temporary folder for each host; the lock file, settings store, event log
    ''' folder, journal folder and temp folder all sit below it, so two hosts never share state.
    ''' </summary>
    Public ReadOnly Root As String = NewFolder()
    ''' <summary>
    ''' FreePort lets the system pick a free loopback port and then releases it; the service is told
    ''' to listen there unless pServerPort replaces it.
    ''' </summary>
    Public ReadOnly Port As Integer = FreePort()
    ''' <summary>
    ''' Journal is the default ServeurLogPath and is not created here, so the service must create it
    ''' itself.
    ''' </summary>
    Public ReadOnly Journal As String = Path.Combine(Root, "journal")
    Public ReadOnly Process As Process

    ''' <summary>
    ''' Each optional argument replaces one setting: pServerIP as given, pServerPort as a string (so
    ''' D7 can pass text that is not a number) and pLogPath as the journal folder; Nothing keeps
    ''' Port and Journal.
    ''' </summary>
    Public Sub New(Optional ByVal pServerIP As String = "127.0.0.1", Optional ByVal pServerPort As String = Nothing, Optional ByVal pLogPath As String = Nothing)
        ' --no-daemon keeps mono-service in the foreground, so Process is the service itself and
        ' its Id can take signals; the -l lock file lies under Root so parallel hosts do not
        ' collide.
        Dim lStart As New ProcessStartInfo("mono-service", String.Format("--no-daemon -l:""{0}"" ""{1}""", Path.Combine(Root, "lock"), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DordeZo.exe")))
        ' ProcessStartInfo applies EnvironmentVariables only when UseShellExecute is False.
        lStart.UseShellExecute = False
        ' NewStore writes the settings into a file store under Root, and MONO_REGISTRY_PATH makes
        ' the service's registry reads find this host's values.
        lStart.EnvironmentVariables("MONO_REGISTRY_PATH") = NewStore(Root, "ServerIP", pServerIP, "ServerPort", If(pServerPort, CStr(Port)), "ServeurLogPath", If(pLogPath, Journal))
        ' With the local: type, Mono writes event log entries as files below Root/events, which
        ' EventLogText reads back.
        lStart.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & Path.Combine(Root, "events")
        ' Points the service's temp path at Root/tmp; D7 expects a journal there when the log
        ' folder cannot be created.
        lStart.EnvironmentVariables("TMPDIR") = Directory.CreateDirectory(Path.Combine(Root, "tmp")).FullName
        Process = Process.Start(lStart)
    End Sub

    ''' <summary>
    ''' The wait ends as soon as the port accepts a connection or the process has exited, so a
    ''' service that dies at start fails fast; the result is True only if the process is still
    ''' running.
    ''' </summary>
    Public Function Started() As Boolean
        Return WaitFor(Function() Accepts(Port) OrElse Process.HasExited) AndAlso Not Process.HasExited
    End Function

    ''' <summary>
    ''' USR1 pauses, USR2 continues, TERM stops. mono-service hears a signal only while its main
    ''' thread waits in poll for the next one; one sent while it still handles the last, or before it
    ''' first waits, is lost.
    ''' </summary>
    Public Sub Signal(ByVal pName As String)
        ' Waits up to 5 seconds for the process's kernel wait channel to show poll; the result is
        ' ignored, so after that time the signal is sent anyway.
        WaitFor(Function() File.ReadAllText("/proc/" & Process.Id & "/wchan").Contains("poll"), 5)
        ' Waiting for kill to exit guarantees only that the signal was sent before the test goes
        ' on, not that the service has handled it.
        Process.Start("kill", "-" & pName & " " & Process.Id).WaitForExit()
    End Sub

    ''' <summary>
    ''' Joins the text of every *.log below the events folder with LF; it returns an empty string
    ''' before anything is logged, so callers can use Contains without checking first.
    ''' </summary>
    Public Function EventLogText() As String
        Dim lEvents As String = Path.Combine(Root, "events")
        If Not Directory.Exists(lEvents) Then Return ""
        Return String.Join(vbLf, Directory.GetFiles(lEvents, "*.log", SearchOption.AllDirectories).Select(Function(f) File.ReadAllText(f)))
    End Function

    ''' <summary>
    ''' Kills a service the test left running and waits for it to exit before the next host starts.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Process.HasExited Then Process.Kill()
        Process.WaitForExit()
    End Sub
End Class

Public Class DordeZoTests
    ''' <summary>
    ''' The two bytes the tests expect at the start of the server's close; D5 also sends them,
    ''' followed by a string, as the client's own close.
    ''' </summary>
    Private Shared ReadOnly FinPrg As Byte() = {&H12, 1}

    ''' <summary>
    ''' The Peer constructor has already checked the two-byte greeting; this function then sends a
    ''' startup for pProgram and compares the reply byte for byte, and it returns the open Peer for
    ''' the caller to dispose.
    ''' </summary>
    Private Shared Function OpenJournal(ByVal pHost As ServiceHost, ByVal pProgram As String) As Peer
        OpenJournal = New Peer(pHost.Port)
        OpenJournal.Send(Startup(pProgram, "V2", "essai"))
        Assert.Equal(Peer.StartupAnswer, OpenJournal.Receive(Peer.StartupAnswer.Length))
    End Function

    ''' <summary>
    ''' TERM must send a close to each open session before the process exits, the port must stop
    ''' accepting connections and every journal must end with Arrêt du journal.
    ''' </summary>
    <Fact>
    Public Sub D1_StartListensAndStopEndsEverySession()
        Using lHost As New ServiceHost
            Assert.True(lHost.Started)
            Using lPeer As Peer = OpenJournal(lHost, "D1")
                lHost.Signal("TERM")
                ' ReceiveToEnd returns only once the server closes the socket, so this also proves
                ' the server hung up; only two bytes are compared because a comment string
                ' follows.
                Assert.Equal(FinPrg, lPeer.ReceiveToEnd.Take(2))
            End Using
            Assert.True(lHost.Process.WaitForExit(15000))
            Assert.False(Accepts(lHost.Port))
            Assert.True(Ended(lHost.Journal))
        End Using
    End Sub

    <Fact>
    Public Sub D2_PauseRefusesNewConnectionsAndContinueAcceptsThem()
        Using lHost As New ServiceHost
            Assert.True(lHost.Started)
            Using lPeer As Peer = OpenJournal(lHost, "D2")
                lHost.Signal("USR1")
                ' WaitFor retries because the listener closes some time after the signal arrives.
                Assert.True(WaitFor(Function() Not Accepts(lHost.Port)))
                lPeer.Send(Entry("Pause", "pendant la pause", EPrio.Normal))
                ' The entry still reaches the journal while the service is paused, so a pause
                ' refuses only new connections.
                Assert.True(WaitFor(Function() Journals(lHost.Journal)(0).Contains("(Pause) pendant la pause")))
                lHost.Signal("USR2")
                Assert.True(WaitFor(Function() Accepts(lHost.Port)))
                ' A stop while paused still ends the open session.
                lHost.Signal("USR1")
                ' The second pause must have taken effect before TERM, so the stop is tested from
                ' the paused state.
                Assert.True(WaitFor(Function() Not Accepts(lHost.Port)))
                lHost.Signal("TERM")
                Assert.Equal(FinPrg, lPeer.ReceiveToEnd.Take(2))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Three sessions from the same program on the same day each get their own journal, and the
    ''' slash in the program name becomes an underscore.
    ''' </summary>
    <Fact>
    Public Sub D3_EachSessionOpensAJournalOfItsOwn()
        Using lHost As New ServiceHost
            Assert.True(lHost.Started)
            For i As Integer = 1 To 3
                Using lPeer As Peer = OpenJournal(lHost, "a/b")
                    ' The close bytes followed by an empty comment (just its ending 0), so the
                    ' server ends the session at once.
                    lPeer.Send({&H12, 1, 0})
                    ' Waiting for the server's close keeps the sessions one after another.
                    lPeer.ReceiveToEnd()
                End Using
            Next
            Dim lDay As String = Format(Now, "yyyy-MM-dd")
            ' In ordinal order '-' comes before '.', so the --0 and --1 names sort ahead of the
            ' plain one.
            Assert.Equal({"a_b" & lDay & "--0.log", "a_b" & lDay & "--1.log", "a_b" & lDay & ".log"},
                         Directory.GetFiles(lHost.Journal).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal))
            Dim lLines As String() = Journals(lHost.Journal)(0).Split(vbLf)
            ' Contains is used because the line ends with the client's own port, which changes on
            ' every run.
            Assert.Contains("Démarrage du journal à partir de l'hôte 127.0.0.1:", lLines(0))
            Assert.Equal("Programme client : a/b, V2, essai", lLines(1))
            Assert.Equal("Programme serveur : DordeZo, V1.00, Logging Service / Service de Journalisation", lLines(2))
        End Using
    End Sub

    ''' <summary>
    ''' An entry sent before the startup is still written right after the three header lines, and a
    ''' message with several lines goes on below, indented to the source.
    ''' </summary>
    <Fact>
    Public Sub D4_EntriesBecomeLinesEvenWhenSentBeforeTheStartup()
        Using lHost As New ServiceHost
            Assert.True(lHost.Started)
            Using lPeer As New Peer(lHost.Port)
                lPeer.Send(Entry("Avant", "avant le démarrage", EPrio.Haute))
                lPeer.Send(Startup("D4", "1", ""))
                lPeer.Receive(Peer.StartupAnswer.Length)
                lPeer.Send(Entry("Src", "ligne 1" & vbCrLf & "ligne 2", EPrio.Avertissement))
                ' Waiting for the last text line means that every entry has been written before
                ' the Using closes the connection.
                Assert.True(WaitFor(Function() Journals(lHost.Journal)(0).Contains("ligne 2")))
            End Using
            Dim lLines As String() = Journals(lHost.Journal)(0).Split(vbLf)
            ' The priority word is padded to 8 characters, High with four spaces and Warning with
            ' one, before the source in parentheses.
            Assert.Matches("^C.+ High    \(Avant\) avant le démarrage$", lLines(3))
            Assert.Matches("^C.+ Warning \(Src\) ligne 1$", lLines(4))
            ' The continuation line is padded with spaces to the column where (Src) begins on the
            ' line above.
            Assert.Equal(Space(lLines(4).IndexOf("(")) & "ligne 2", lLines(5))
        End Using
    End Sub

    <Fact>
    Public Sub D5_TheClientsCloseEndsTheSession()
        Using lHost As New ServiceHost
            Assert.True(lHost.Started)
            Using lPeer As Peer = OpenJournal(lHost, "D5")
                ' FinPrg followed by a 0-terminated comment, encoded with the client library's own
                ' GetByteArray.
                lPeer.Send(FinPrg.Concat(LanvoZo.ObtaTo.MdlFriend.GetByteArray("au revoir")).ToArray)
                Assert.Equal(FinPrg, lPeer.ReceiveToEnd.Take(2))
            End Using
            Assert.True(WaitFor(Function() Ended(lHost.Journal)))
            Dim lJournal As String = Journals(lHost.Journal)(0)
            ' The \n between the two lines shows that the end-of-thread line follows the close
            ' line directly.
            Assert.Matches("\(Gestion de la connection\) Fermeture de la connexion avec le code \(FinPrg\) commentaire : au revoir\n.*\(Thread\) Fin de la communication\n", lJournal)
        End Using
    End Sub

    <Fact>
    Public Sub D6_CorruptDataEndsTheSession()
        Using lHost As New ServiceHost
            Assert.True(lHost.Started)
            Using lPeer As Peer = OpenJournal(lHost, "D6")
                ' Bytes the protocol rejects make the server send a close with an error comment
                ' and then hang up.
                lPeer.Send({&H33, &HA, &HFF})
                ' The whole reply is compared: a close whose second byte differs from FinPrg, then
                ' the comment string, and nothing else.
                Assert.Equal(New Byte() {&H12, 3}.Concat(LanvoZo.ObtaTo.MdlFriend.GetByteArray("Erreur de transmission, transmission error")), lPeer.ReceiveToEnd)
            End Using
            Assert.True(WaitFor(Function() Ended(lHost.Journal)))
            ' The server logs each byte it received in hex, each followed by a comma.
            Assert.Contains("(Communication) Données corrompues : 33,0A,FF,", Journals(lHost.Journal)(0))
        End Using
    End Sub

    <Fact>
    Public Sub D7_BadSettingsAreReportedInTheEventLog()
        ' The local event log files store EntryType as a number, so the expected text is built
        ' from the enum value.
        Dim lError As String = "EntryType: " & CInt(EventLogEntryType.Error)
        Using lHost As New ServiceHost(pServerIP:="127.0.0.300")
            Assert.False(lHost.Started)
            Assert.Contains(lError & vbLf & "Source: ObtaTo", lHost.EventLogText)
            Assert.Contains("L'adresse IP : ""127.0.0.300"" n'est pas valide.", lHost.EventLogText)
        End Using
        Using lHost As New ServiceHost(pServerPort:="huit mille")
            Assert.False(lHost.Started)
            Assert.Contains("Le numéro de port ""huit mille"" n'est pas valide", lHost.EventLogText)
        End Using
        ' A plain file stands where a folder is needed, so no folder below it can be created.
        Dim lFile As String = Path.Combine(NewFolder(), "fichier")
        File.WriteAllText(lFile, "")
        Using lHost As New ServiceHost(pLogPath:=Path.Combine(lFile, "journal"))
            Assert.True(lHost.Started)
            ' Opening a session makes the service try to create its journal, which fails here
            ' while the service keeps running.
            OpenJournal(lHost, "D7").Dispose()
            Assert.Contains(lError, lHost.EventLogText)
            Assert.Contains("Impossible de créer le dossier des logs """ & Path.Combine(lFile, "journal") & """", lHost.EventLogText)
            ' Root/tmp is the TMPDIR set in the constructor; exactly one journal must be found
            ' there.
            Assert.Single(Journals(Path.Combine(lHost.Root, "tmp")))
        End Using
    End Sub

    ''' <summary>
    ''' pOption is either empty or "/u " with its trailing space, because the executable name is
    ''' appended right after it; a non-zero exit code fails the test.
    ''' </summary>
    Private Shared Sub InstallUtil(ByVal pStore As String, ByVal pOption As String)
        Dim lStart As New ProcessStartInfo("mono", "/usr/lib/mono/4.5/installutil.exe " & pOption & "DordeZo.exe")
        lStart.UseShellExecute = False
        lStart.WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory
        lStart.EnvironmentVariables("MONO_REGISTRY_PATH") = pStore
        Using lProcess As Process = Process.Start(lStart)
            lProcess.WaitForExit()
            Assert.Equal(0, lProcess.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub D8_InstallWritesTheRunValueAndUninstallRemovesIt()
        Dim lStore As String = NewStore(NewFolder())
        ' The Mono file store keeps each key as a lowercase folder and puts that key's values in
        ' values.xml.
        Dim lRun As String = Path.Combine(lStore, "LocalMachine", "software", "microsoft", "windows", "currentversion", "run", "values.xml")
        InstallUtil(lStore, "")
        Assert.Equal(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DordeZo.exe"),
                     Xml.Linq.XDocument.Load(lRun).Root.Elements.Single(Function(v) v.Attribute("name").Value = "DordeZo").Value)
        InstallUtil(lStore, "/u ")
        ' Uninstall leaves the Run key in place but with no values in it.
        Assert.Empty(Xml.Linq.XDocument.Load(lRun).Root.Elements)
    End Sub
End Class
