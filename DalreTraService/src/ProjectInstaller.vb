Option Strict On
Option Explicit On 

Imports System.ComponentModel
Imports System.Configuration.Install

''' <summary>
''' RunInstaller(True) lets the installer tool find this class and run its installers when the
''' assembly is installed.
''' </summary>
<RunInstaller(True)> Public Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'Installer overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' The process installer runs the service as LocalSystem, so no user name or password is
    ''' needed.
    ''' </summary>
    Friend WithEvents DalreTraServiceProcessInstaller As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents DalreTraServiceInstaller As System.ServiceProcess.ServiceInstaller

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.DalreTraServiceProcessInstaller = New System.ServiceProcess.ServiceProcessInstaller
        Me.DalreTraServiceInstaller = New System.ServiceProcess.ServiceInstaller
        '
        'ProjectInstaller
        '
        Me.DalreTraServiceProcessInstaller.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.DalreTraServiceProcessInstaller.Password = Nothing
        Me.DalreTraServiceProcessInstaller.Username = Nothing
        Me.DalreTraServiceInstaller.ServiceName = "DalreTraService"
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.DalreTraServiceProcessInstaller, Me.DalreTraServiceInstaller})
    End Sub
#End Region

End Class
