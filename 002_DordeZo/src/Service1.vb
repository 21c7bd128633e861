<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service1
    Inherits System.ServiceProcess.ServiceBase

#Region "Instances, instance"

    Private components As System.ComponentModel.IContainer

    Private mListener As ClsListener = Nothing

#End Region

#Region "Constructeur & destructeur, Constructor & destructor"

    Public Sub New()
        MyBase.New()

        ' cet appel est requis par le Concepteur de composants.
        InitializeComponent()

        ' Ajoutez du code d'initialisation après l'appel InitializeComponent
        mService = Me

        ' An empty log name registers the source under the Application log. If the account cannot
        ' read every event log, SourceExists throws a SecurityException.
        If Not System.Diagnostics.EventLog.SourceExists("ObtaTo") Then
            System.Diagnostics.EventLog.CreateEventSource("ObtaTo", "")
        End If
        Me.EventLog.Source = "ObtaTo"
        ' AutoLog writes start, stop, pause and continue entries through the "ObtaTo" source.
        Me.AutoLog = True
        Me.CanPauseAndContinue = True
        Me.CanStop = True
        ' This overrides the "Service1" set in InitializeComponent and must match the ServiceName
        ' given in ProjectInstaller, or the service control manager will not match this service.
        Me.ServiceName = "ObtaTo"

    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Sub Service1_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        ' Clearing mService afterwards turns every later AddLog call into a no-op.
        ClsBaseThread.StopAllThreads(False, False)
        mService = Nothing

    End Sub
#End Region

#Region "Méthodes, methods"

    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' A NOTER: la ligne de code ci-après est requise par le Concepteur de composants
        ' Elle peut être modifiée à l'aide du Concepteur de composants.  
        ' Ne pas la modifier à l'aide de l'éditeur de code.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1()}

        ' Run blocks until every service in the array has stopped.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    ''' <required>
    ''' Méthode requise pour la prise en charge du concepteur - ne modifiez pas
    ''' le contenu de cette méthode avec l'éditeur de code.
    ''' </required>
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
        Me.ServiceName = "Service1"
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Ajoutez ici le code de démarrage du service. La méthode OnStart doit retourner une valeur
        ' lorsque la méthode de démarrage se termine.
        mListener = New ClsListener
    End Sub

    Protected Overrides Sub OnStop()
        ' Ajoutez ici le code de procédure d'arrêt du service
        ' A paused service has no listener left to close.
        If mListener IsNot Nothing Then mListener.CloseListener()
        mListener = Nothing

        Dim lList As List(Of ClsClient) = ClsBaseThread.GetObjects(Of ClsClient)()

        Dim lObjClient As ClsClient
        ' Every client receives StopThread(False, False) before any receives StopThread(True,
        ' True); merging the two loops would change that order.
        For Each lObjClient In lList
            lObjClient.StopThread(False, False)
        Next
        For Each lObjClient In lList
            lObjClient.StopThread(True, True)
        Next

    End Sub

    Protected Overrides Sub OnContinue()
        mListener = New ClsListener
    End Sub

    ''' <summary>
    ''' Pausing only closes the listener. Clients that are already connected keep running, because
    ''' client threads are stopped only in OnStop.
    ''' </summary>
    Protected Overrides Sub OnPause()
        mListener.CloseListener()
        mListener = Nothing
    End Sub

#End Region

End Class
