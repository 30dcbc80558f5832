Imports System.Threading.Thread
Imports System.ServiceProcess

''' <summary>
''' Service host. Stopping ends the listener thread and sets ServerStop.
''' </summary>
Public Class Service1

    Inherits System.ServiceProcess.ServiceBase

    Private CommProcess As mainclass
    Private ListenThread As Threading.Thread


    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call
    End Sub

    'Service overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase
        ' More than one user Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        ' Blocks until every service in the array has stopped, so the process lives as long as the
        ' service does.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        ' 
        ' Service1
        ' 
        Me.CanHandlePowerEvent = True
        Me.CanHandleSessionChangeEvent = True
        Me.CanPauseAndContinue = True
        Me.CanShutdown = True
        Me.ServiceName = "torsaVo"
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        Settext(False, "Service start." + ControlChars.CrLf)
        ServerStop = False
        CommProcess = New mainclass
        ListenThread = New Threading.Thread(AddressOf CommProcess.MainProcess)
        ListenThread.Start()
    End Sub

    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.

        Settext(False, "Start to stop worker..." + ControlChars.CrLf)
        Try
            ' Abort raises ThreadAbortException in the worker thread and does not wait for it to
            ' finish.
            If ListenThread.IsAlive Then
                ListenThread.Abort()
            End If

            ' Set after the abort, inside the same Try. An exception from the thread check
            ' therefore skips this line.
            ServerStop = True


        Catch ex As Exception
            Settext(False, ex.Message)
        End Try

        Settext(False, "stop signal send." + ControlChars.CrLf)


    End Sub


End Class
