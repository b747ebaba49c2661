' Runs a Windows service that polls for kitchen orders on a timer. OnStart calls code.init, then
' sets the timer period from the loaded settings. Each tick calls code.Find_Orders unless code
' reports it is busy, and every hundredth tick reloads the branch's kitchen printer data.
Imports System.ServiceProcess

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public Class Service1
    Inherits System.ServiceProcess.ServiceBase

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Public Property counter As Integer = 0

    Protected Overrides Sub OnStart(ByVal args() As String)
        code.init()
        ' Synch_Rate is in seconds and the timer interval is in milliseconds, so a rate of 5 gives
        ' 5000 ms.
        Timer2.Interval = code.Kitchen_Printing_Settings.Synch_Rate * 1000
        Timer2.Start()
    End Sub

    Protected Overrides Sub OnStop()
        code.Msgbox("Succesfully Stoped Grapes Printing Service", EventLogEntryType.SuccessAudit)
    End Sub

    Private Sub Timer2_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles Timer2.Elapsed
        Try
            ' System.Timers.Timer raises Elapsed on pool threads, so ticks can overlap while a
            ' slow search is still running.
            If Not code.IsBussy Then code.Find_Orders()

            ' The check runs before the increment, so the first reload happens on tick 101 and
            ' later reloads every 100 ticks.
            If Counter >= 100 Then
                Counter = 0
                code.load_pos_kitchen_printer_master(code.Kitchen_Printing_Settings.Branch_master_id)
                code.load_pos_kitchen_printer_items(code.Kitchen_Printing_Settings.Branch_master_id)
            End If
            Counter = Counter + 1
        Catch ex As Exception
            ' The exception is logged and the timer keeps ticking.
            code.Msgbox(ex.Message, EventLogEntryType.Error)
        End Try

    End Sub

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <MTAThread()>
    <System.Diagnostics.DebuggerNonUserCode()>
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1()}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.Timer2 = New System.Timers.Timer()
        CType(Me.Timer2, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'Timer2
        '
        Me.Timer2.Enabled = True
        Me.Timer2.Interval = 10000.0R
        '
        'Service1
        '
        Me.ServiceName = "Service1"
        CType(Me.Timer2, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    Friend WithEvents Timer2 As Timers.Timer
End Class
