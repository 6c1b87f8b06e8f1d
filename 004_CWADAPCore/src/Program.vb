Imports System.Threading

''' <summary>Starts the service: the core's timer does the work until the process is stopped.</summary>
Module Program
    Sub Main()
        CWADAPCore.Instance()
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
