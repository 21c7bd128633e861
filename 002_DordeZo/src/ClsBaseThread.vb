''' <summary>
''' Each instance runs on its own thread, started in the constructor and listed in msLstThread while
''' it runs. mCanRun stops one thread and msCanRun stops all.
''' </summary>
Friend MustInherit Class ClsBaseThread
    Private Shared msLstThread As New List(Of ClsBaseThread)
    Protected Shared msCanRun As Boolean = True
    Private Shared Sub Add(ByVal pObj As ClsBaseThread)
        SyncLock msLstThread
            msLstThread.Add(pObj)
        End SyncLock
    End Sub
    Private Shared Sub Remove(ByVal pObj As ClsBaseThread)
        SyncLock msLstThread
            msLstThread.Remove(pObj)
        End SyncLock
    End Sub
    ''' <summary>
    ''' With pWait, threads are stopped and awaited one at a time; the loop ends as each one removes
    ''' itself. Without it, only the stop flags are set.
    ''' </summary>
    Friend Shared Sub StopAllThreads(Optional ByVal pWait As Boolean = False, Optional ByVal pHurry As Boolean = False)
        If pWait Then
            'Si le nombre de thread demandant une attende supérieur a 0 et qu'il ne reste plus de thread à stopper alors déblocage
            Do While msLstThread.Count > 0
                Try
                    msLstThread(0).StopThread(True, pHurry)
                Catch ex As Exception

                End Try
            Loop
        Else
            'On créer une collection de thread pour ne pas avoir à maintenir lla lecture de la liste des threads actif
            Dim lLstData As New List(Of ClsBaseThread)
            SyncLock msLstThread
                lLstData.AddRange(msLstThread)
            End SyncLock
            'Juste pour mettre un flag au thread de s'arreter
            For Each Thread As ClsBaseThread In lLstData
                Thread.StopThread(False, False)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Snapshot taken under the lock, safe to enumerate while threads come and go.
    ''' </summary>
    Friend Shared Function GetObjects(Of T As ClsBaseThread)() As List(Of T)
        GetObjects = New List(Of T)
        SyncLock msLstThread
            For Each lThread In msLstThread
                If TypeOf lThread Is T Then
                    GetObjects.Add(lThread)
                End If
            Next
        End SyncLock
    End Function
    Protected Shared Sub Sleep(ByVal pTime As Integer)
        System.Threading.Thread.Sleep(pTime)
    End Sub

    Private mThread As System.Threading.Thread
    Protected mCanRun As Boolean = True
    Protected mHurry As Boolean = False

    ''' <summary>
    ''' The thread starts before the derived constructor body runs. The 500 ms sleep in SubThread
    ''' gives derived fields time to be set.
    ''' </summary>
    Friend Sub New(ByVal pThreadName As String)
        mThread = New System.Threading.Thread(AddressOf SubThread)
        mThread.Name = pThreadName
        mThread.Start()
    End Sub

    Protected MustOverride Sub ProSubThread()
    Protected MustOverride Function ProErrThread(ByVal pEx As System.Exception) As Boolean

    ''' <summary>
    ''' ProSubThread is rerun only when ProErrThread returns True and both flags still allow it. A
    ''' normal return, or an exception from ProErrThread, ends the thread.
    ''' </summary>
    Private Sub SubThread()
        Dim lReboot As Boolean = False

        Add(Me)
        Do
            lReboot = False
            Try
                'Refait un passage dans le thread après 500 ms
                System.Threading.Thread.Sleep(500)
                'Si l'application à toujours le droit de tourner et le thread également alors on rapelle le sub thread utilisateur
                If mCanRun And msCanRun Then
                    ProSubThread()
                End If
            Catch ex As System.Exception
                ' An aborted thread would raise the abort again at the end of this block and skip
                ' Remove, so the abort is cancelled and the thread ends below.
                If TypeOf ex Is System.Threading.ThreadAbortException Then System.Threading.Thread.ResetAbort()
                Try
                    'Si ENCORE une fois l'application à toujours le droit de tourner et le thread également alors il faut reboot ce thread
                    'Cela laisse la possibilité à un utilisateur de renvoyer false ou une erreur pour stoper le thread
                    If ProErrThread(ex) And msCanRun And mCanRun Then
                        lReboot = True
                    End If
                Catch ex2 As Exception

                End Try
            End Try
        Loop While lReboot
        ' Removal is what lets the StopAllThreads wait loop finish.
        Remove(Me)
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Only sets flags, so the thread body must poll mCanRun. With pWait it must not be called from
    ''' its own thread, since it waits for that thread to end. Without pHurry it waits indefinitely.
    ''' </summary>
    Friend Sub StopThread(Optional ByVal pWait As Boolean = False, Optional ByVal pHurry As Boolean = False)
        mHurry = pHurry
        mCanRun = False

        If pWait Then
            Dim lStart As Integer = System.Environment.TickCount
            While Not mThread Is Nothing AndAlso mThread.IsAlive
                ' After 5 s the thread is aborted, and again every further 5 s while it stays
                ' alive.
                If pHurry AndAlso System.Environment.TickCount - 5000 > lStart Then
                    lStart = System.Environment.TickCount
                    mThread.Abort()
                Else
                    System.Threading.Thread.Sleep(100)
                End If
            End While
        End If
        GC.Collect()
    End Sub

    Friend ReadOnly Property IsRun() As Boolean
        Get
            If mThread Is Nothing OrElse Not mThread.IsAlive Then Return False
            Return True
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return mThread.Name
        End Get
    End Property
End Class

''' <summary>
''' Runs a delegate with a parameter. The delegate should poll CanRun and return when it turns
''' False.
''' </summary>
Friend NotInheritable Class ClsDelegateThread(Of TParam)
    Inherits ClsBaseThread

    Public Delegate Function ErrThread(ByVal pThread As ClsDelegateThread(Of TParam), ByVal pParams As TParam, ByVal pEx As System.Exception) As Boolean
    Public Delegate Sub SubThreadProc(ByVal pThread As ClsDelegateThread(Of TParam), ByVal pParams As TParam)

    Private mParam As TParam
    Private mSubThread As SubThreadProc
    Private mErrThread As ErrThread

    Public Sub New(ByVal pThreadName As String, _
                   ByVal pSubThread As SubThreadProc, _
                   ByVal pErrThread As ErrThread, _
                   ByVal pParam As TParam)
        MyBase.New(pThreadName)

        mParam = pParam
        mSubThread = pSubThread
        mErrThread = pErrThread
        ' The thread is already started, so it is told to stop before the throw. The initial 500
        ' ms sleep normally lets it see mCanRun False before calling a missing delegate.
        If mSubThread Is Nothing Or mErrThread Is Nothing Then
            StopThread()
            Throw New ArgumentException("Un paramètres a une valeur null (Nothing en Visual Basic)")
        End If
    End Sub

    Protected Overrides Sub ProSubThread()
        mSubThread(Me, mParam)
    End Sub

    Protected Overrides Function ProErrThread(ByVal pEx As System.Exception) As Boolean
        Return mErrThread(Me, mParam, pEx)
    End Function

    Public ReadOnly Property CanRun() As Boolean
        Get
            Return mCanRun And msCanRun
        End Get
    End Property
    Public ReadOnly Property Hurry() As Boolean
        Get
            Return mHurry
        End Get
    End Property
End Class

''' <summary>
''' Same as the generic form, without a parameter.
''' </summary>
Friend NotInheritable Class ClsDelegateThread
    Inherits ClsBaseThread

    Public Delegate Function ErrThread(ByVal pThread As ClsDelegateThread, ByVal pEx As System.Exception) As Boolean
    Public Delegate Sub SubThreadProc(ByVal pThread As ClsDelegateThread)

    Private mSubThread As SubThreadProc
    Private mErrThread As ErrThread

    Public Sub New(ByVal pThreadName As String, _
                   ByVal pSubThread As SubThreadProc, _
                   ByVal pErrThread As ErrThread)
        MyBase.New(pThreadName)

        mSubThread = pSubThread
        mErrThread = pErrThread
        If mSubThread Is Nothing Or mErrThread Is Nothing Then
            StopThread()
            Throw New ArgumentException("Un paramètres a une valeur null (Nothing en Visual Basic)")
        End If
    End Sub

    Protected Overrides Sub ProSubThread()
        mSubThread(Me)
    End Sub

    Protected Overrides Function ProErrThread(ByVal pEx As System.Exception) As Boolean
        Return mErrThread(Me, pEx)
    End Function
    Public ReadOnly Property CanRun() As Boolean
        Get
            Return mCanRun And msCanRun
        End Get
    End Property
    Public ReadOnly Property Hurry() As Boolean
        Get
            Return mHurry
        End Get
    End Property
End Class
