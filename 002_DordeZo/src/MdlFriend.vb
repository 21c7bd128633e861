''' <summary>
''' Provides the shared helpers of a Windows service: message codes and enums, a global reference to
''' the running service, registry settings, log-file creation, and big-endian encoding of integers
''' and null-terminated UTF-8 strings. Each Get... reader takes bytes off the front of the List(Of
''' Byte) it is given and removes them, so values must be read in the same order the GetByteArray
''' overloads wrote them. AddLog writes only while mService holds the running Service1.
''' </summary>
Module MdlFriend

#Region "Constantes, constants"

    Public Const COMMENCE_LOG As Byte = &H0
    Public Const COM_OK As Byte = &H1
    Public Const COM_OK_ANS As Byte = &H1
    Public Const STARTUP_LOG As Byte = &H10
    Public Const STARTUP_LOG_ANS As Byte = &H11
    Public Const csCLOSE_LOG As Byte = &H12
    Public Const COMMENT_LOG As Byte = &H20

    Public Enum ECloseRaison
        Inconnu
        FinPrg
        VersionIncompatible
        CorruptData
        ProgErr
    End Enum

    Public Enum ESource
        Serveur
        Client
    End Enum

    Public Enum EPrio
        Normal
        Haute
        Basse
        Information
        Avertissement
        Erreur
    End Enum

#End Region

#Region "Instances, instance"

    ''' <summary>
    ''' The Service1 constructor sets this and its Disposed handler clears it, so while it is
    ''' Nothing AddLog drops messages.
    ''' </summary>
    Public mService As Service1 = Nothing

#End Region

#Region "Méthodes diverses, Not classed methods"

    Public Function GetDescription(ByVal pValue As MdlFriend.ECloseRaison) As String
        ' Any value outside the listed members falls to Case Else instead of raising an error.
        Dim lResult As String = ""
        Select Case pValue
            Case ECloseRaison.CorruptData
                lResult = "Erreur de transmission, transmission error"
            Case ECloseRaison.FinPrg
                lResult = "Fin du programme, application end"
            Case ECloseRaison.Inconnu
                lResult = "Raison inconnue, unknow reason"
            Case ECloseRaison.VersionIncompatible
                lResult = "Version de communication incompatible, incaptible communication version"
            Case ECloseRaison.ProgErr
                lResult = "Erreur dans le programme client/serveur"
            Case Else
                lResult = "Message non implémenté, not implemented message"
        End Select


        Return lResult
    End Function

    Public Function GetRegKey(ByVal pValueName As String, Optional ByVal pDefValue As String = "") As String
        ' Registry.GetValue returns Nothing when the key itself is missing and returns pDefValue
        ' when only the named value is missing, so both cases yield the default.
        Dim lValue As Object = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\LanvoZo\Journalisation", pValueName, pDefValue)
        If lValue Is Nothing Then Return pDefValue
        Return lValue.ToString
    End Function

    Public Sub AddLog(ByVal pMessage As String, ByVal pPrio As EventLogEntryType)
        ' Entries go through the service's EventLog, whose source Service1 sets in its
        ' constructor.
        If mService IsNot Nothing Then mService.EventLog.WriteEntry(pMessage, pPrio)
    End Sub

    ''' <summary>
    ''' Both branch values are evaluated before the call, unlike the If operator, so neither
    ''' argument may depend on the condition to be safe to compute.
    ''' </summary>
    Public Function IIF(Of T)(ByVal pCond As Boolean, ByVal pValT As T, ByVal pValF As T) As T
        If pCond Then
            Return pValT
        Else
            Return pValF
        End If
    End Function

    Public Function GetLogPath() As String 'Chemin où écrire les données transmies par les clients
        Dim lPath As String = GetRegKey("ServeurLogPath", "c:\windows\temp\ObtaTo")
        Try
            ' If the folder cannot be created, the error is logged and the system temp folder is
            ' used instead, so callers always get a path back.
            If Not System.IO.Directory.Exists(lPath) Then System.IO.Directory.CreateDirectory(lPath)
            Return lPath
        Catch ex As Exception
            AddLog("Impossible de créer le dossier des logs """ & lPath & """ vérifiez le chemin et les droits d'accès", EventLogEntryType.Error)
            Return System.IO.Path.GetTempPath
        End Try
    End Function

    Public Function GetLogFilename(ByVal pProgName As String) As System.IO.StreamWriter ' Fichier où écrire log client/serveur
        Dim lVal As String
        lVal = System.IO.Path.Combine(GetLogPath, pProgName & Format(Now, "yyyy-MM-dd"))
        ' A value of -1 means no suffix: the loop tries name.log, then name--0.log, name--1.log
        ' and so on, stopping at the first name not yet on disk.
        Dim lI As Integer = -1
        While System.IO.File.Exists(lVal & IIF(Of String)(lI >= 0, "--" & CStr(lI), "") & ".log")
            lI += 1
        End While

        lVal &= IIF(Of String)(lI >= 0, "--" & CStr(lI), "") & ".log"
        ' The chosen name did not exist when checked, so OpenWrite normally creates a new, empty
        ' file.
        Return New System.IO.StreamWriter(System.IO.File.OpenWrite(lVal))
    End Function

#Region "Ecriture vl"

    Public Function GetByteArray(ByVal pData As Integer) As Byte()
        If pData < 0 Then
            ' Two's complement without overflow: -1 gives Abs(0) = 0, so UInt32.MaxValue (FF FF FF
            ' FF); -2 gives FF FF FF FE. Adding 1 before Abs keeps Int32.MinValue in range.
            Dim lVal As UInt32 = UInt32.MaxValue - CUInt(System.Math.Abs(pData + 1))
            Return GetByteArray(lVal)
        Else
            Return GetByteArray(CUInt(pData))
        End If
    End Function

    Public Function GetByteArray(ByVal pData As UInt32) As Byte()
        ' Most significant byte first: 258 becomes 00 00 01 02.
        Dim lRes(3) As Byte
        lRes(3) = CByte(pData And &HFF)
        lRes(2) = CByte((pData And &HFF00) >> 8)
        lRes(1) = CByte((pData And &HFF0000) >> 16)
        lRes(0) = CByte((pData And &HFF000000) >> 24)
        Return lRes
    End Function

    Public Function GetByteArray(ByVal pData As String) As Byte()
        Dim lRes As New List(Of Byte)
        lRes.AddRange(System.Text.Encoding.UTF8.GetBytes(pData))
        ' The zero terminator is what GetString looks for; an empty string encodes as a single 0
        ' byte.
        If lRes.Count = 0 OrElse lRes(lRes.Count - 1) <> 0 Then lRes.Add(0)

        Return lRes.ToArray
    End Function

    Public Function GetByteArray(ByVal pData As Int16) As Byte()
        If pData < 0 Then
            ' Same mapping as the Int32 overload: -1 gives FF FF.
            Dim lVal As UInt16 = (UInt16.MaxValue - CUShort(System.Math.Abs(pData + 1))) : Return GetByteArray(lVal)
        Else : Return GetByteArray(CUShort(pData))
        End If
    End Function

    Public Function GetByteArray(ByVal pData As UInt16) As Byte()
        Dim lRes(1) As Byte
        lRes(1) = CByte(pData And &HFF)
        lRes(0) = CByte((pData And &HFF00) >> 8)
        Return lRes
    End Function

#End Region

#Region "Ecriture vl pour gestion versions dynamiques"

    Public Function GetByteArray(ByVal pData As List(Of Byte), ByVal pNbByte As Integer, ByVal pAddData() As Byte) As Byte()
        Dim lRes As New List(Of Byte)
        lRes.AddRange(GetByteArray(pData, pNbByte))
        lRes.AddRange(pAddData)
        Return lRes.ToArray
    End Function

    ''' <summary>
    ''' Takes up to pNbByte bytes off the front of pData; when fewer remain, it takes them all and
    ''' empties the list instead of throwing.
    ''' </summary>
    Public Function GetByteArray(ByVal pData As List(Of Byte), ByVal pNbByte As Integer) As Byte()
        Dim lRes As Byte()
        If pData.Count >= pNbByte Then
            lRes = pData.GetRange(0, pNbByte).ToArray
            pData.RemoveRange(0, pNbByte)
        Else
            lRes = pData.GetRange(0, pData.Count).ToArray
            pData.Clear()
        End If
        Return lRes
    End Function

#End Region

#Region "Lecture vl"


    Public Function GetInt32(ByVal pData As List(Of Byte)) As Int32
        Dim lVar As UInt32 = GetUInt32(pData)
        Dim lRet As Int32 = 0
        ' Reverses the encoder's mapping: FF FF FF FE gives UInt32.MaxValue - lVar = 1, so -1 - 1
        ' = -2.
        If lVar > Int32.MaxValue Then lRet = -1 - CInt(UInt32.MaxValue - lVar) Else lRet = CInt(lVar)

        Return lRet
    End Function

    Public Function GetUInt32(ByVal pData As List(Of Byte)) As UInt32
        Dim lRes As UInt32

        ' Needs at least four bytes; with fewer, indexing pData throws before anything is removed.
        lRes = pData(0) : lRes = lRes << 8
        lRes += pData(1) : lRes = lRes << 8
        lRes += pData(2) : lRes = lRes << 8
        lRes += pData(3)
        pData.RemoveRange(0, 4)

        Return lRes
    End Function

    Public Function GetString(ByVal pData As List(Of Byte)) As String
        Dim lRes As String = Nothing

        ' Decodes up to the first zero byte, then removes those bytes together with the
        ' terminator.
        For lI As Integer = 0 To pData.Count - 1
            If pData(lI) = 0 Then
                lRes = System.Text.Encoding.UTF8.GetString(pData.GetRange(0, lI).ToArray)

                pData.RemoveRange(0, lI + 1)
                Exit For
            End If
        Next

        ' Without a terminator, the whole rest of the buffer is taken as the string and the list
        ' is emptied.
        If lRes Is Nothing Then
            lRes = System.Text.Encoding.UTF8.GetString(pData.ToArray)
            pData.Clear()
        End If

        Return lRes
    End Function

    Public Function GetShort(ByVal pData As List(Of Byte)) As Int16
        Dim lVar As UInt16 = GetUshort(pData)
        Dim lRet As Int16 = 0
        If lVar > Int16.MaxValue Then lRet = -1 - CShort(UInt16.MaxValue - lVar) Else lRet = CShort(lVar)

        Return lRet
    End Function

    Public Function GetUshort(ByVal pData As List(Of Byte)) As UInt16
        Dim lRes As UInt16

        ' Needs at least two bytes, most significant first, as written by the UInt16 overload.
        lRes = pData(0) : lRes = lRes << 8
        lRes += pData(1)
        pData.RemoveRange(0, 2)

        Return lRes
    End Function

    Public Function GetByte(ByVal pTab As List(Of Byte)) As Byte
        ' Throws on an empty list.
        Dim lres As Byte = pTab(0)
        pTab.RemoveAt(0)
        Return lres
    End Function

#End Region

#End Region

End Module
