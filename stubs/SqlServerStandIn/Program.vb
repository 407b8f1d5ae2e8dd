' Stand-in for Microsoft SQL Server: the command line. Starts the server on 127.0.0.1 with the port,
' data folder and default date format from App.config and runs until standard input closes or Ctrl+C.
Imports System.Configuration
Imports System.Threading

Namespace SqlServerStandIn

    Module Program

        Sub Main()
            Dim settings = ConfigurationManager.AppSettings
            Dim port = If(String.IsNullOrEmpty(settings("Port")), 14330, Integer.Parse(settings("Port")))
            Dim dataFolder = If(String.IsNullOrEmpty(settings("DataFolder")), "./data", settings("DataFolder"))
            Dim dateFormat = If(String.IsNullOrEmpty(settings("DateFormat")), "mdy", settings("DateFormat"))
            Dim server As New StandInServer(port, dataFolder, dateFormat)
            server.Start()
            Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:{0}, data in {1}", server.Port, dataFolder)
            Dim finished As New ManualResetEvent(False)
            AddHandler Console.CancelKeyPress, Sub(sender, e)
                                                   e.Cancel = True
                                                   finished.Set()
                                               End Sub
            Dim reader As New Thread(Sub()
                                         Do While Console.In.ReadLine() IsNot Nothing
                                         Loop
                                         finished.Set()
                                     End Sub) With {.IsBackground = True}
            reader.Start()
            finished.WaitOne()
            server.Stop()
        End Sub

    End Module

End Namespace
