Imports System.IO
Imports System.Net.Sockets
Imports System.Xml.Linq

''' <summary>
''' What the tests share: temporary folders, free loopback ports, a Mono registry store of their own,
''' waiting, and the protocol as the client library speaks it.
''' </summary>
Friend Module Helpers
    Public Function NewFolder() As String
        Dim lPath As String = Path.Combine(Path.GetTempPath, "lanvozo-tests", Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(lPath)
        Return lPath
    End Function

    Public Function FreePort() As Integer
        Dim lListener As New TcpListener(Net.IPAddress.Loopback, 0)
        lListener.Start()
        FreePort = CType(lListener.LocalEndpoint, Net.IPEndPoint).Port
        lListener.Stop()
    End Function

    ''' <summary>
    ''' Writes a machine store for MONO_REGISTRY_PATH: the settings key with the given name/value
    ''' pairs, and the CurrentVersion key that the installer opens.
    ''' </summary>
    Public Function NewStore(ByVal pRoot As String, ByVal ParamArray pValues() As String) As String
        Dim lStore As String = Path.Combine(pRoot, "registry")
        Dim lKey As String = Path.Combine(lStore, "LocalMachine", "software", "lanvozo", "journalisation")
        Dim lValues As New XElement("values")
        For i As Integer = 0 To pValues.Length - 1 Step 2
            lValues.Add(New XElement("value", New XAttribute("name", pValues(i)), New XAttribute("type", "string"), pValues(i + 1)))
        Next
        Directory.CreateDirectory(lKey)
        lValues.Save(Path.Combine(lKey, "values.xml"))
        Dim lRunParent As String = Path.Combine(lStore, "LocalMachine", "software", "microsoft", "windows", "currentversion")
        Directory.CreateDirectory(lRunParent)
        File.WriteAllText(Path.Combine(lRunParent, "values.xml"), "<values/>")
        Return lStore
    End Function

    Public Function WaitFor(ByVal pCondition As Func(Of Boolean), Optional ByVal pSeconds As Integer = 15) As Boolean
        Dim lEnd As Date = Date.Now.AddSeconds(pSeconds)
        Do Until pCondition()
            If Date.Now > lEnd Then Return False
            Threading.Thread.Sleep(100)
        Loop
        Return True
    End Function

    Public Function Accepts(ByVal pPort As Integer) As Boolean
        Try
            Using lClient As New TcpClient("127.0.0.1", pPort)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Every journal in the folder, read whole.
    ''' </summary>
    Public Function Journals(ByVal pFolder As String) As String()
        Return Directory.GetFiles(pFolder, "*.log").OrderBy(Function(f) f, StringComparer.Ordinal).Select(Function(f) File.ReadAllText(f)).ToArray
    End Function

    ''' <summary>
    ''' True once the folder holds journals and each ends with "Arrêt du journal". A journal that the
    ''' server of this process still holds open cannot be read yet.
    ''' </summary>
    Public Function Ended(ByVal pFolder As String) As Boolean
        If Not Directory.Exists(pFolder) Then Return False
        Try
            Dim lJournals As String() = Journals(pFolder)
            Return lJournals.Length > 0 AndAlso lJournals.All(Function(j) j.TrimEnd.EndsWith("Arrêt du journal"))
        Catch ex As IOException
            Return False
        End Try
    End Function

    Public Function Startup(ByVal pProgram As String, ByVal pVersion As String, ByVal pComment As String) As Byte()
        Dim lData As New List(Of Byte) From {&H10}
        For Each lText As String In {pProgram, pVersion, pComment}
            lData.AddRange(LanvoZo.ObtaTo.MdlFriend.GetByteArray(lText))
        Next
        Return lData.ToArray
    End Function

    Public Function Entry(ByVal pSource As String, ByVal pMessage As String, ByVal pPrio As LanvoZo.ObtaTo.ObtaTo.EPrio) As Byte()
        Return New LanvoZo.ObtaTo.ClsLogItem(pSource, pMessage, pPrio).GetArray
    End Function
End Module

''' <summary>
''' One connection to the server, speaking the protocol byte by byte.
''' </summary>
Friend NotInheritable Class Peer
    Implements IDisposable
    Private ReadOnly mClient As TcpClient

    Public Shared ReadOnly StartupAnswer As Byte() = Startup("DordeZo", "V1.00", "Logging Service / Service de Journalisation").Select(Function(b, i) If(i = 0, CByte(&H11), b)).ToArray

    Public Sub New(ByVal pPort As Integer)
        mClient = New TcpClient("127.0.0.1", pPort)
        mClient.ReceiveTimeout = 10000
        Assert.Equal(New Byte() {0, 1}, Receive(2))
    End Sub

    Public Sub Send(ByVal pData As Byte())
        mClient.GetStream.Write(pData, 0, pData.Length)
    End Sub

    Public Function Receive(ByVal pCount As Integer) As Byte()
        Dim lData(pCount - 1) As Byte
        Dim lRead As Integer = 0
        Do While lRead < pCount
            Dim lNew As Integer = mClient.GetStream.Read(lData, lRead, pCount - lRead)
            If lNew = 0 Then Throw New EndOfStreamException
            lRead += lNew
        Loop
        Return lData
    End Function

    ''' <summary>
    ''' Everything until the server closes the connection.
    ''' </summary>
    Public Function ReceiveToEnd() As Byte()
        Using lAll As New MemoryStream
            mClient.GetStream.CopyTo(lAll)
            Return lAll.ToArray
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        mClient.Close()
    End Sub
End Class
