''' <summary>
''' Holds one log entry for ClsClient.WriteLog, which reads it back through the read-only
''' properties. The first constructor makes a server entry stamped with the current time, and the
''' second parses a client entry from the receive buffer and marks it as coming from the client. Its
''' fields are read in this order: the source and message strings, a priority byte, then the date as
''' year (short), month, day, hour, minute and second (bytes) and milliseconds (short).
''' </summary>
Friend NotInheritable Class ClsLogItem
    Private mProgramSource As ESource = ESource.Serveur
    Private mMessage As String
    Private mDate As Date
    Private mPrio As EPrio
    Private mSource As String

    Sub New(ByVal pSrc As String, ByVal pMessage As String, ByVal pPrio As EPrio)
        mSource = pSrc
        mMessage = pMessage
        mDate = Date.Now
        mPrio = pPrio
    End Sub

    ''' <summary>
    ''' Reads one client entry (COMMENT_LOG) from the front of pData and removes its bytes. The
    ''' entry keeps the client's time.
    ''' </summary>
    Sub New(ByVal pData As List(Of Byte))
        pData.RemoveAt(0)
        mProgramSource = ESource.Client
        mSource = GetString(pData)
        mMessage = GetString(pData)
        mPrio = GetByte(pData)
        mDate = New Date(GetShort(pData), GetByte(pData), GetByte(pData), GetByte(pData), GetByte(pData), GetByte(pData), GetShort(pData))
    End Sub

    Public ReadOnly Property Message() As String
        Get
            Return mMessage
        End Get
    End Property
    Public ReadOnly Property Heure() As Date
        Get
            Return mDate
        End Get
    End Property
    Public ReadOnly Property Prio() As EPrio
        Get
            Return mPrio
        End Get
    End Property
    Public ReadOnly Property ProgramSource() As ESource
        Get
            Return mProgramSource
        End Get
    End Property
    Public ReadOnly Property Source() As String
        Get
            Return mSource
        End Get
    End Property
End Class
