Imports System.Web
Imports System.Web.SessionState
Imports Veltarix.Client.Main
Imports iData

Public Class [Global]
    Inherits System.Web.HttpApplication

#Region " Parameters "

    Private components As System.ComponentModel.IContainer

#End Region

#Region " Public_Methods "

    Public Sub New()
        InitializeComponent()
    End Sub

#Region " Component_Designer "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
    End Sub

#End Region

#End Region

#Region " Private_Methods "

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application is started
        ' Registering Components
        RegisterComponents(iProvider.runTimeType.modDeliver)

    End Sub

    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the session is started
    End Sub

    Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires at the beginning of each request
    End Sub

    Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires upon attempting to authenticate the use
    End Sub

    Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when an error occurs
    End Sub

    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the session ends
    End Sub

    Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application ends
    End Sub

#End Region

End Class
