' Encodes and decodes binary message fields. The writers turn integers into big-endian bytes and
' strings into zero-terminated UTF-8. The readers take the same values off the front of a List(Of
' Byte) and remove what they consume, so successive calls walk through a message in field order.
' Small helpers add a typed conditional, close-reason text and a registry read.
Option Strict On
Imports System.Text

Module MdlFriend
    'BinaryDataWriter
    '^^^^^^^^^^^^^^^^
    Public Function GetByteArray(ByVal pData As Integer) As Byte()
        ' Negatives map to their two's-complement pattern: -1 gives MaxValue - 0 = FFFFFFFF, and
        ' -2 gives FFFFFFFE. Taking Abs of pData + 1 avoids overflow for Int32.MinValue, which
        ' becomes 80000000.
        If pData < 0 Then
            Dim vVal As UInt32 = UInt32.MaxValue - CUInt(Math.Abs(pData + 1))
            Return GetByteArray(vVal)
        Else
            Return GetByteArray(CUInt(pData))
        End If
    End Function
    Public Function GetByteArray(ByVal pData As UInt32) As Byte()
        Dim vRes(3) As Byte

        ' The most significant byte comes first: 0x01020304 gives 01 02 03 04.
        vRes(3) = CByte(pData And &HFF)
        vRes(2) = CByte((pData And &HFF00) >> 8)
        vRes(1) = CByte((pData And &HFF0000) >> 16)
        vRes(0) = CByte((pData And &HFF000000UI) >> 24)
        Return vRes
    End Function
    Public Function GetByteArray(ByVal pData As String) As Byte()
        Dim vList As New List(Of Byte)

        ' An empty string becomes a single 0. A string whose bytes already end in zero (a trailing
        ' NUL character) gets no second terminator.
        vList.AddRange(UTF8Encoding.UTF8.GetBytes(pData))
        'on "insert" un 0 a la fin pour signaler la fin de la string (pour BinaryDataReader)
        If vList.Count = 0 OrElse vList(vList.Count - 1) <> 0 Then vList.Add(0)
        Return vList.ToArray
    End Function
    Public Function GetByteArray(ByVal pData As Int16) As Byte()
        If pData < 0 Then
            ' This is the same mapping on 16 bits: -1 becomes FFFF.
            Dim vVal As UInt16 = UInt16.MaxValue - CUShort(Math.Abs(pData + 1))
            Return GetByteArray(vVal)
        Else
            Return GetByteArray(CUShort(pData))
        End If
    End Function
    Public Function GetByteArray(ByVal pData As UInt16) As Byte()
        Dim vRes(1) As Byte

        vRes(1) = CByte(pData And &HFF)
        vRes(0) = CByte((pData And &HFF00) >> 8)
        Return vRes
    End Function

    'BinaryDataReader
    '^^^^^^^^^^^^^^^^
    Public Function GetInt32(ByVal pData As List(Of Byte)) As Int32
        Dim vUint As UInt32 = GetUInt32(pData)

        GetInt32 = 0
        ' Values above Int32.MaxValue come back negative, undoing the writer's mapping: FFFFFFFE
        ' gives -1 - 1 = -2.
        If vUint > Int32.MaxValue Then
            GetInt32 = -1 - CInt(UInt32.MaxValue - vUint)
        Else
            GetInt32 = CInt(vUint)
        End If
    End Function
    Public Function GetUInt32(ByVal pData As List(Of Byte)) As UInteger
        ' The list needs at least four bytes. With fewer, the indexer throws
        ' ArgumentOutOfRangeException before anything is removed.
        GetUInt32 = pData(0)
        GetUInt32 <<= 8
        GetUInt32 += pData(1)
        GetUInt32 <<= 8
        GetUInt32 += pData(2)
        GetUInt32 <<= 8
        GetUInt32 += pData(3)
        pData.RemoveRange(0, 4)
    End Function
    Public Function GetString(ByVal pData As List(Of Byte)) As String
        Dim vStr As String = Nothing

        'recherche du 0 de fin de chaine
        For Ind As Integer = 0 To pData.Count - 1
            ' Decodes the bytes before the first zero and removes them together with that zero,
            ' leaving the list at the next field.
            If pData(Ind) = 0 Then
                vStr = UTF8Encoding.UTF8.GetString(pData.GetRange(0, Ind).ToArray)
                pData.RemoveRange(0, Ind + 1)
                Exit For
            End If
        Next
        ' The whole remaining list becomes the string, and the list is emptied.
        If vStr Is Nothing Then 'la fin n'a pas ete trouve
            vStr = UTF8Encoding.UTF8.GetString(pData.ToArray)
            pData.Clear()
        End If
        Return vStr
    End Function
    ''' <summary>
    ''' Takes up to pNbByte bytes off the front and returns them with pAddData appended, in a new
    ''' array.
    ''' </summary>
    Public Function GetByteArray(ByVal pData As List(Of Byte), ByVal pNbByte As Integer, ByVal pAddData As Byte()) As Byte()
        Dim vList As New List(Of Byte)

        vList.AddRange(GetByteArray(pData, pNbByte))
        vList.AddRange(pAddData)
        Return vList.ToArray
    End Function
    Public Function GetByteArray(ByVal pData As List(Of Byte), ByVal pNbByte As Integer) As Byte()
        ' Asking for more bytes than remain returns only what is left and clears the list, instead
        ' of failing.
        If pData.Count >= pNbByte Then
            GetByteArray = pData.GetRange(0, pNbByte).ToArray
            pData.RemoveRange(0, pNbByte)
        Else
            GetByteArray = pData.GetRange(0, pData.Count).ToArray
            pData.Clear()
        End If
    End Function
    Public Function GetShort(ByVal pData As List(Of Byte)) As Int16
        Dim vUint As UInt16 = GetUshort(pData)

        GetShort = 0
        ' This is the same reading as GetInt32 on 16 bits: FFFE gives -2.
        If vUint > Short.MaxValue Then
            GetShort = CShort(-1 - CShort(UShort.MaxValue - vUint))
        Else
            GetShort = CShort(vUint)
        End If
    End Function
    Public Function GetUshort(ByVal pData As List(Of Byte)) As UInt16
        ' The high byte comes first, and the list must hold at least two bytes.
        GetUshort = pData(0)
        GetUshort <<= 8
        GetUshort += pData(1)
        pData.RemoveRange(0, 2)
    End Function
    Public Function GetByte(ByVal pTab As List(Of Byte)) As Byte
        GetByte = pTab(0)
        pTab.RemoveAt(0)
    End Function

    'Divers
    '^^^^^^
    Public Function IIF(Of T)(ByVal pCond As Boolean, ByVal pValT As T, ByVal pValF As T) As T
        ' The result is typed, unlike the built-in IIf, but both values are still evaluated before
        ' the call.
        If pCond Then
            Return pValT
        Else
            Return pValF
        End If
    End Function
    Public Function GetDescription(ByVal pValue As ObtaTo.ECloseRaison) As String
        Dim vDes As String = ""

        ' Any value not listed gets the generic not-implemented text.
        Select Case pValue
            Case ObtaTo.ECloseRaison.CorruptData : vDes = "Erreur de transmission, transmission error"
            Case ObtaTo.ECloseRaison.FinPrg : vDes = "Fin du programme, application end"
            Case ObtaTo.ECloseRaison.Inconnu : vDes = "Raison inconnue, unknow reason"
            Case ObtaTo.ECloseRaison.VersionIncompatible : vDes = "Version de communication incompatible, incaptible communication version"
            Case ObtaTo.ECloseRaison.ProgErr : vDes = "Erreur dans le programme client/serveur"
            Case Else : vDes = "Message non implémenté, not implemented message"
        End Select
        Return vDes
    End Function
    Public Function GetRegKey(ByVal pValueName As String, Optional ByVal pDefValue As String = "") As String
        ' A missing key returns Nothing, which falls back to pDefValue. A missing value name under
        ' an existing key returns pDefValue directly.
        Dim vVal As Object = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\LanvoZo\Journalisation", pValueName, pDefValue)
        If vVal Is Nothing Then
            Return pDefValue
        Else
            Return vVal.ToString
        End If
    End Function
End Module
