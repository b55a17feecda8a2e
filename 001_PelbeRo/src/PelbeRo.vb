Imports Lansaro_Componentes.Servicos
Imports Lansaro_Componentes.ObjetosDeNegocio

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class PelbeRo
    Inherits System.ServiceProcess.ServiceBase

    Private components As System.ComponentModel.IContainer
    Dim _Gerente As GerenteGeral = Nothing


    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Clean up any resources being used.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Runs in Finally so the base class is disposed even if disposing the components
            ' throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ''' <summary>
    ''' The main entry point for the process
    ''' </summary>
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New PelbeRo}

        ' Blocks until every service in the array has stopped.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    ''' <summary>
    ''' Required method for Designer support - do not modify
    ''' the contents of this method with the code editor.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.ServiceName = "Lansaro_Gerenciador_Servicos"
    End Sub

    ''' <summary>
    ''' Set things in motion so your service can do its work.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' If this throws, the service host reports that the service failed to start.
        ObtenhaGerenteGeral().InicieGerenteGeralDeGravacao()
    End Sub

    ''' <summary>
    ''' Stop this service.
    ''' </summary>
    Protected Overrides Sub OnStop()
        ' Uses the same GerenteGeral created in OnStart. A new one is built only if none exists
        ' yet.
        ObtenhaGerenteGeral().FinalizeGerenciadorDeServicos()
    End Sub

    ''' <summary>
    ''' Created on first use, so OnStart and OnStop share one instance.
    ''' </summary>
    Private Function ObtenhaGerenteGeral() As GerenteGeral
        If (_Gerente Is Nothing) Then
            _Gerente = New GerenteGeral
        End If
        Return _Gerente
    End Function

End Class
