' Stand-in for System.ServiceProcess.ServiceController: this machine has no service manager, and
' Mono's own ServiceController throws NotImplementedException. Stop and Start only report on the
' console what a service manager would be asked to do.
Namespace System.ServiceProcess

    Public Class ServiceController
        Private ReadOnly m_Name As String

        Public Sub New(ByVal Name As String)
            m_Name = Name
        End Sub

        Public Sub [Stop]()
            Console.WriteLine("(no service manager) stop the service '" & m_Name & "'")
        End Sub

        Public Sub Start()
            Console.WriteLine("(no service manager) start the service '" & m_Name & "'")
        End Sub
    End Class

End Namespace
