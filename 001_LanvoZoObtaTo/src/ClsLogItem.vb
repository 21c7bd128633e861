''' <summary>
''' Holds one log entry: source, message, priority and the local time at construction, all read-only
''' afterwards. GetArray flattens it with the module's GetByteArray writers, so a reader must
''' consume the fields with the matching Get* readers in the same order.
''' </summary>
Friend NotInheritable Class ClsLogItem
    Private mMessage As String
    Private mDate As Date
    Private mPrio As ObtaTo.EPrio
    Private mSource As String

    Public Sub New(ByVal pSrc As String, ByVal pMessage As String, ByVal pPrio As ObtaTo.EPrio)
        mSource = pSrc
        mMessage = pMessage
        mDate = Now
        mPrio = pPrio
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
    Public ReadOnly Property Prio() As ObtaTo.EPrio
        Get
            Return mPrio
        End Get
    End Property
    Public ReadOnly Property Source() As String
        Get
            Return mSource
        End Get
    End Property
    Public Function GetArray() As Byte()
        Dim vRet As New List(Of Byte)

        ' Layout: a leading code byte, source and message as zero-terminated UTF-8, priority as
        ' one byte (CByte throws outside 0 to 255), year and milliseconds as two big-endian bytes
        ' each (500 ms gives 01 F4), the rest one byte each.
        vRet.Add(&H20) 'code
        vRet.AddRange(GetByteArray(mSource))
        vRet.AddRange(GetByteArray(mMessage))
        vRet.Add(CByte(mPrio))
        vRet.AddRange(GetByteArray(CShort(mDate.Year)))
        vRet.Add(CByte(mDate.Month))
        vRet.Add(CByte(mDate.Day))
        vRet.Add(CByte(mDate.Hour))
        vRet.Add(CByte(mDate.Minute))
        vRet.Add(CByte(mDate.Second))
        vRet.AddRange(GetByteArray(CShort(mDate.Millisecond)))

        Return vRet.ToArray
    End Function
End Class
