Imports System.ServiceProcess

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class rennoZa
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Kept in a field so the timer stays referenced while the service runs.
    ''' </summary>
    Dim Timer1 As System.Threading.Timer

    Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub Timer1_Tick()
        Log("checking mails...")
        Try


            SendAllMails()

        Catch ex As Exception
            Log("error in SendAllMails()" & vbCrLf & ex.Message)
            ' Clears fInProgress so a failed run does not leave it set for later ticks.
            fInProgress = False
        End Try

    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Add code here to start your service. This method should set things
        ' in motion so your service can do its work.
        MyBase.OnStart(args)
        Log("start")

        Log("Load Config")
        If Not LoadConfig() Then
            ' Throws, so the start fails and nothing is ever sent.
            Log("config not found")
            Me.Dispose()
            Throw New InvalidOperationException("config not found")
        End If

        If glbInterval > 0 Then


            Try
                Log("Start timer")
                ' Due time 0 runs the first check at once, then repeats every glbInterval seconds
                ' (300 gives 300000 ms). Callbacks run on pool threads, so a slow send can overlap
                ' the next tick.
                Timer1 = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf Timer1_Tick), 0, 0, 1000 * glbInterval)
            Catch ex As Exception

            End Try

        Else
            Log("Send mails once")
            ' No Try here, so any exception escapes OnStart.
            SendAllMails()
        End If


    End Sub

    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.
        Log("stop")
        If Timer1 IsNot Nothing Then
            ' Disables further callbacks before the timer is disposed.
            Timer1.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
            Timer1.Dispose()
        End If

        MyBase.OnStop()
    End Sub

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New rennoZa}
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    ' Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ' NOTA: o procedimento a seguir é exigido pelo Windows Form Designer
    ' Pode ser modificado usando o Windows Form Designer.  
    ' Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ServiceName = "SolvaTorMailer"
    End Sub

End Class
