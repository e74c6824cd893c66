' Stand-in for SQL Server used only to run/test the project.
' Command line: SqlServerStandIn <port> <databaseFile> [script.sql ...]
Imports System.Runtime.InteropServices
Imports System.Threading

Module Program
    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: SqlServerStandIn <port> <databaseFile> [script.sql ...]")
            Return 2
        End If
        Dim server As New StandInServer(Integer.Parse(args(0)), args(1), args.Skip(2).ToList())
        server.Start()
        Console.WriteLine("listening on 127.0.0.1:" & server.Port)
        Console.Out.Flush()
        Dim stopped As New ManualResetEvent(False)
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               e.Cancel = True
                                               stopped.Set()
                                           End Sub
        Using PosixSignalRegistration.Create(PosixSignal.SIGTERM, Sub(context)
                                                                      context.Cancel = True
                                                                      stopped.Set()
                                                                  End Sub)
            stopped.WaitOne()
        End Using
        server.Stop()
        Return 0
    End Function
End Module
