' Stand-in for ClickOnce's System.Deployment.Application.ApplicationDeployment, which Mono's
' System.Deployment lacks; compiled in only when not building on Windows.
Namespace Global.System.Deployment.Application

    Public Class ApplicationDeployment
        ' The program is not network deployed here.
        Public Shared ReadOnly Property IsNetworkDeployed As Boolean = False
    End Class

End Namespace
