<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class NavService
    Inherits System.ServiceProcess.ServiceBase

    'UserService reemplaza a Dispose para limpiar la lista de componentes.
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

    ' Punto de entrada principal del proceso
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' Dentro de un mismo proceso puede haber varios servicios de Windows NT. 
        ' Para agregar un servicio al proceso, cambie la línea siguiente para
        ' crear un segundo objeto de servicio.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New NavService}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Requerido por el Diseñador de componentes
    Private components As System.ComponentModel.IContainer

    ' NOTA: el Diseñador de componentes necesita el siguiente método
    ' Se puede modificar usando el Diseñador de componentes.  
    ' No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(NavService))
        Me.BackgroundDebug = New System.ComponentModel.BackgroundWorker()
        Me.Monitor = New System.ComponentModel.BackgroundWorker()
        Me.ComDipatch = New System.ComponentModel.BackgroundWorker()
        Me.BackgroundLoader = New System.ComponentModel.BackgroundWorker()
        Me.UpdateComm = New System.ComponentModel.BackgroundWorker()
        Me.ListCabs = New System.Windows.Forms.ListView()
        Me.TimerRLoad = New System.Timers.Timer()
        Me.TimerConnect = New System.Timers.Timer()
        Me.TimerPatch = New System.Timers.Timer()
        Me.TimerReg = New System.Timers.Timer()
        CType(Me.TimerRLoad, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TimerConnect, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TimerPatch, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TimerReg, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'BackgroundDebug
        '
        '
        'Monitor
        '
        '
        'ComDipatch
        '
        '
        'BackgroundLoader
        '
        '
        'UpdateComm
        '
        '
        'ListCabs
        '
        resources.ApplyResources(Me.ListCabs, "ListCabs")
        Me.ListCabs.Name = "ListCabs"
        Me.ListCabs.UseCompatibleStateImageBehavior = False
        '
        'TimerRLoad
        '
        '
        'TimerConnect
        '
        Me.TimerConnect.Interval = 10000.0R
        '
        'TimerPatch
        '
        Me.TimerPatch.Interval = 10000.0R
        '
        'TimerReg
        '
        Me.TimerReg.Interval = 10000.0R
        '
        'NavService
        '
        Me.CanShutdown = True
        Me.ServiceName = "PELDEVIO Security Antivirus 4"
        CType(Me.TimerRLoad, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TimerConnect, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TimerPatch, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TimerReg, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Friend WithEvents BackgroundDebug As System.ComponentModel.BackgroundWorker
    Friend WithEvents Monitor As System.ComponentModel.BackgroundWorker
    Friend WithEvents ComDipatch As System.ComponentModel.BackgroundWorker
    Friend WithEvents BackgroundLoader As System.ComponentModel.BackgroundWorker
    Public WithEvents UpdateComm As System.ComponentModel.BackgroundWorker
    Friend WithEvents ListCabs As System.Windows.Forms.ListView
    Friend WithEvents TimerRLoad As System.Timers.Timer
    Friend WithEvents TimerConnect As System.Timers.Timer
    Friend WithEvents TimerPatch As System.Timers.Timer
    Friend WithEvents TimerReg As System.Timers.Timer
End Class
