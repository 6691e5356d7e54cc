' Stand-in for System.Deployment (ClickOnce), whose Mono build contains no types: a program run
' under Mono is never a ClickOnce install, so IsNetworkDeployed is always False.
Namespace System.Deployment.Application

    Public Class ApplicationDeployment

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property IsNetworkDeployed As Boolean
            Get
                Return False
            End Get
        End Property

        Public Shared ReadOnly Property CurrentDeployment As ApplicationDeployment
            Get
                Throw New InvalidOperationException("Application identity is not set: the application is not network deployed.")
            End Get
        End Property

        ' Unreachable in practice, since no instance is ever handed out.
        Public ReadOnly Property CurrentVersion As Version
            Get
                Return Reflection.Assembly.GetEntryAssembly().GetName().Version
            End Get
        End Property

    End Class

End Namespace
