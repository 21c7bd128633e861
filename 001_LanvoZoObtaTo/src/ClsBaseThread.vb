Imports System.Threading

''' <summary>
''' Base for a worker that starts its own thread when constructed and runs ProSubThread once, or
''' again only when ProErrThread asks for a retry. The worker must poll the stop flags inside
''' ProSubThread, since returning from it ends the thread.
''' </summary>
Public MustInherit Class ClsBaseThread
    Private mThread As Thread 'thread
    Protected mCanRun As Boolean = True
    Protected mHurry As Boolean = False

    'Sub et fonction à implémenter
    Protected MustOverride Sub ProSubThread()
    ''' <summary>
    ''' Runs on the worker thread with the exception from ProSubThread. Returning True reruns
    ''' ProSubThread after another 500 ms pause, but only while neither stop flag is cleared.
    ''' </summary>
    Protected MustOverride Function ProErrThread(ByVal pEx As Exception) As Boolean

    'Shared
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
    ''' With pWait, threads are stopped one at a time and each is waited for. Each ending thread
    ''' removes itself, which is what lets the loop finish. Without pWait, flags are cleared and
    ''' it returns at once.
    ''' </summary>
    Friend Shared Sub StopAllThreads(Optional ByVal pWait As Boolean = False, Optional ByVal pHurry As Boolean = False)
        If pWait Then
            Do While msLstThread.Count > 0
                Try
                    msLstThread(0).StopThread(True, pHurry)
                Catch ex As Exception
                End Try
            Loop
        Else
            Dim vList As New List(Of ClsBaseThread)

            ' The loop works on a copy because ending threads call Remove on the shared list
            ' while it runs. The copy is taken under the same lock as Add and Remove.
            SyncLock msLstThread
                vList.AddRange(msLstThread)
            End SyncLock
            For Each vObj In vList
                vObj.StopThread(False, False)
            Next
        End If
    End Sub

    Friend Shared Function GetObjects(Of T As ClsBaseThread)() As List(Of T)
        GetObjects = New List(Of T)

        SyncLock msLstThread
            For Each vObj In msLstThread
                If TypeOf vObj Is T Then
                    GetObjects.Add(DirectCast(vObj, T))
                End If
            Next
        End SyncLock
    End Function

    Protected Shared Sub Sleep(ByVal pTime As Integer)
        Thread.Sleep(pTime)
    End Sub
    ''' <summary>
    ''' The thread starts before a derived constructor has run, so derived fields are still
    ''' unset when SubThread begins.
    ''' </summary>
    Friend Sub New(ByVal pThreadName As String)
        mThread = New Thread(AddressOf Me.SubThread)
        mThread.Name = pThreadName

        'démarre le Thread.
        mThread.Start()
    End Sub

    Private Sub SubThread()
        Dim vErr As Boolean = False
        Add(Me)

        Do
            vErr = False

            Try
                ' This pause also comes before the first call, which gives derived
                ' constructors time to assign what ProSubThread uses.
                Thread.Sleep(500)
                If mCanRun And msCanRun Then ProSubThread()
            Catch ex As Exception
                ' An aborted thread would raise the abort again at the end of this block and skip
                ' Remove, so the abort is cancelled and the thread ends below.
                If TypeOf ex Is ThreadAbortException Then Thread.ResetAbort()
                Try
                    'si on rencontre une erreur, on appel la routine "utilisateur" et si elle retourne TRUE on boucle
                    If ProErrThread(ex) And msCanRun And mCanRun Then vErr = True
                Catch ex2 As Exception
                    'si l'erreur est dans la procedure de traitement de l'erreur on ne fait rien pour ne pas boucler
                End Try
            End Try
        Loop While vErr

        ' Reached when ProSubThread returns normally or when an error is not retried.
        Remove(Me)
        GC.Collect() 'pour nettoyer
    End Sub
    ''' <summary>
    ''' Only clears this thread's flag, so the worker must notice it. With pWait and no pHurry,
    ''' this waits as long as the worker keeps running.
    ''' </summary>
    Friend Sub StopThread(Optional ByVal pWait As Boolean = False, Optional ByVal pHurry As Boolean = False)
        mHurry = pHurry
        mCanRun = False
        If pWait Then
            Dim vTick As Integer = Environment.TickCount
            Do While Not mThread Is Nothing AndAlso mThread.IsAlive
                ' The tick is reset so a thread still alive after Abort gets another 5 s
                ' before the next Abort.
                If pHurry AndAlso Environment.TickCount - 5000 > vTick Then 'le thread ne s'arrete pas après 5sec -> on le détruit de force
                    vTick = Environment.TickCount
                    mThread.Abort()
                Else
                    Thread.Sleep(100)
                End If
            Loop
        End If
        GC.Collect() 'pour nettoyer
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
Friend NotInheritable Class ClsDelegateThread(Of TParam)
    Inherits ClsBaseThread

    Private mParam As TParam
    Private mSubThread As SubThread
    Private mErrThread As ErrThread

    'delegate
    Delegate Function ErrThread(ByVal pThread As ClsDelegateThread(Of TParam), ByVal pParams As TParam, ByVal pEx As Exception) As Boolean
    Delegate Sub SubThread(ByVal pThread As ClsDelegateThread(Of TParam), ByVal pParams As TParam)

    Public Sub New(ByVal pThreadName As String, ByVal pSubThread As SubThread, ByVal pErrThread As ErrThread, ByVal pParam As TParam)
        MyBase.New(pThreadName)
        mParam = pParam
        mSubThread = pSubThread
        mErrThread = pErrThread
        ' The thread is already running here. Clearing its flag makes it exit after the first
        ' pause without calling either delegate.
        If mSubThread Is Nothing Or mErrThread Is Nothing Then 'false donc stop
            Me.StopThread()
            Throw New ArgumentException("Un paramètres a une valeur null (Nothing en Visual Basic)")
        End If
    End Sub

    Protected Overrides Sub ProSubThread()
        mSubThread(Me, mParam)
    End Sub
    Protected Overrides Function ProErrThread(ByVal pEx As System.Exception) As Boolean
        Return mErrThread(Me, mParam, pEx)
    End Function
    ''' <summary>
    ''' For the worker delegate to poll. It is False once this thread, or all threads through
    ''' the shared flag, are told to stop.
    ''' </summary>
    Public ReadOnly Property CanRun() As Boolean
        Get
            Return MyBase.mCanRun And msCanRun
        End Get
    End Property
    ''' <summary>
    ''' True when StopThread asked for a quick stop, so the worker can skip remaining work.
    ''' </summary>
    Public ReadOnly Property Hurry() As Boolean
        Get
            Return mHurry
        End Get
    End Property
End Class
Friend NotInheritable Class ClsDelegateThread
    Inherits ClsBaseThread

    Private mSubThread As SubThread
    Private mErrThread As ErrThread

    'delegate
    Delegate Function ErrThread(ByVal pThread As ClsDelegateThread, ByVal pEx As Exception) As Boolean
    Delegate Sub SubThread(ByVal pThread As ClsDelegateThread)

    Public Sub New(ByVal pThreadName As String, ByVal pSubThread As SubThread, ByVal pErrThread As ErrThread)
        MyBase.New(pThreadName)
        mSubThread = pSubThread
        mErrThread = pErrThread
        If mSubThread Is Nothing Or mErrThread Is Nothing Then 'false donc stop
            Me.StopThread()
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
            Return MyBase.mCanRun And msCanRun
        End Get
    End Property
    Public ReadOnly Property Hurry() As Boolean
        Get
            Return mHurry
        End Get
    End Property
End Class
