Imports Client = LanvoZo.ObtaTo.MdlFriend
Imports Server = DordeZo.MdlFriend

Public Class WireFormatTests
    ''' <summary>
    ''' Checks one side's integer codec: big-endian two's complement for 32-bit and 16-bit values,
    ''' and a round trip through a byte list at the extremes.
    ''' </summary>
    Private Shared Sub CheckNumbers(ByVal pWrite32 As Func(Of Integer, Byte()), ByVal pRead32 As Func(Of List(Of Byte), Integer),
                                    ByVal pWrite16 As Func(Of Short, Byte()), ByVal pRead16 As Func(Of List(Of Byte), Short))
        Assert.Equal(New Byte() {&HFF, &HFF, &HFF, &HFE}, pWrite32(-2))
        Assert.Equal(New Byte() {&H80, 0, 0, 0}, pWrite32(Integer.MinValue))
        ' 258 is 0x0102, so the two low bytes are 1 and 2.
        Assert.Equal(New Byte() {0, 0, 1, 2}, pWrite32(258))
        Assert.Equal(New Byte() {&HFF, &HFF}, pWrite16(-1))
        Assert.Equal(New Byte() {&H80, 0}, pWrite16(Short.MinValue))
        For Each lValue As Integer In {-2, Integer.MinValue, Integer.MaxValue, 258}
            Assert.Equal(lValue, pRead32(New List(Of Byte)(pWrite32(lValue))))
        Next
        For Each lValue As Short In {-1, Short.MinValue, Short.MaxValue, 2026}
            Assert.Equal(lValue, pRead16(New List(Of Byte)(pWrite16(lValue))))
        Next
    End Sub

    <Fact>
    Public Sub NegativeNumbersUseTwosComplementBigEndian()
        ' The same checks run against both the client library's and DordeZo's MdlFriend, so the
        ' two sides agree on the format.
        CheckNumbers(AddressOf Client.GetByteArray, AddressOf Client.GetInt32, AddressOf Client.GetByteArray, AddressOf Client.GetShort)
        CheckNumbers(AddressOf Server.GetByteArray, AddressOf Server.GetInt32, AddressOf Server.GetByteArray, AddressOf Server.GetShort)
    End Sub

    ''' <summary>
    ''' Strings travel as UTF-8 followed by one 0; é becomes C3 A9.
    ''' </summary>
    Private Shared Sub CheckStrings(ByVal pWrite As Func(Of String, Byte()), ByVal pRead As Func(Of List(Of Byte), String))
        Assert.Equal(New Byte() {&HC3, &HA9, 0}, pWrite("é"))
        Assert.Equal(New Byte() {0}, pWrite(""))
        ' The writer drops the embedded NUL and everything after it.
        Assert.Equal(New Byte() {&H61, 0}, pWrite("a" & ChrW(0)))
        Dim lData As New List(Of Byte)({&H61, 0, &H62, &H63})
        Assert.Equal("a", pRead(lData))
        ' Reading removes the string and its 0 from the front of the list and leaves the rest.
        Assert.Equal(New Byte() {&H62, &H63}, lData.ToArray)
        ' Without its 0, the rest of the buffer is the string.
        Assert.Equal("bc", pRead(lData))
        Assert.Empty(lData)
        ' An empty list reads as an empty string instead of throwing.
        Assert.Equal("", pRead(lData))
    End Sub

    <Fact>
    Public Sub StringsEndWithOneZero()
        CheckStrings(AddressOf Client.GetByteArray, AddressOf Client.GetString)
        CheckStrings(AddressOf Server.GetByteArray, AddressOf Server.GetString)
    End Sub

    ''' <summary>
    ''' A 32-bit read from three bytes throws and leaves the list as it was; asking for more bytes
    ''' than remain returns what is left and empties the list.
    ''' </summary>
    Private Shared Sub CheckShortBuffer(ByVal pRead32 As Func(Of List(Of Byte), UInteger), ByVal pRead16 As Func(Of List(Of Byte), UShort),
                                        ByVal pTake As Func(Of List(Of Byte), Integer, Byte()))
        Dim lData As New List(Of Byte)({1, 2, 3})
        Assert.ThrowsAny(Of ArgumentException)(Sub() pRead32(lData))
        Assert.Equal(3, lData.Count)
        Assert.Equal(New Byte() {1, 2, 3}, pTake(lData, 5))
        Assert.Empty(lData)
        Assert.ThrowsAny(Of ArgumentException)(Sub() pRead16(New List(Of Byte)({1})))
    End Sub

    <Fact>
    Public Sub ShortBuffersThrowOrGiveWhatIsLeft()
        CheckShortBuffer(AddressOf Client.GetUInt32, AddressOf Client.GetUshort, AddressOf Client.GetByteArray)
        CheckShortBuffer(AddressOf Server.GetUInt32, AddressOf Server.GetUshort, AddressOf Server.GetByteArray)
    End Sub

    <Fact>
    Public Sub ServerReadsTheClientsEntry()
        ' A CRLF in the message and a non-ASCII source must both come through intact.
        Dim lSent As New LanvoZo.ObtaTo.ClsLogItem("Src é", "Message" & vbCrLf & "ligne 2", LanvoZo.ObtaTo.ObtaTo.EPrio.Avertissement)
        Dim lData As New List(Of Byte)(lSent.GetArray)
        ' Extra bytes after the entry stand for the rest of the stream; the server's reader must
        ' stop where the entry ends.
        lData.AddRange({&H0, &H1})

        Dim lRead As New DordeZo.ClsLogItem(lData)

        Assert.Equal(lSent.Source, lRead.Source)
        Assert.Equal(lSent.Message, lRead.Message)
        Assert.Equal(CInt(lSent.Prio), CInt(lRead.Prio))
        ' The wire carries the time to the millisecond.
        Assert.Equal(lSent.Heure.AddTicks(-(lSent.Heure.Ticks Mod TimeSpan.TicksPerMillisecond)), lRead.Heure)
        ' An item built from received bytes is marked as coming from the client.
        Assert.Equal(DordeZo.MdlFriend.ESource.Client, lRead.ProgramSource)
        Assert.Equal(New Byte() {&H0, &H1}, lData.ToArray)
    End Sub
End Class
