Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Android.Content
Imports Android.Runtime
Imports Microsoft.AspNetCore.Builder
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A test class's start: the app brought up as the host does (MainApplication, then MainActivity)
''' with its own preferences folder, beside an in-process server stand-in on a free port of
''' 127.0.0.1 whose address is the app's server address.
''' </summary>
Public MustInherit Class AppHost
    Implements IAsyncLifetime

    Protected ReadOnly Property DataDir As String = Directory.CreateTempSubdirectory("eqchecklib-").FullName
    Private server As WebApplication

    Public Async Function InitializeAsync() As Task Implements IAsyncLifetime.InitializeAsync
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim address = $"127.0.0.1:{CType(probe.LocalEndpoint, IPEndPoint).Port}"
        probe.Stop()
        server = EqCheckServer.InspectionServer.Build({"--urls", $"http://{address}", "--Logging:LogLevel:Default=Warning"})
        Await server.StartAsync()

        Environment.SetEnvironmentVariable("ANDROID_HOST_DATA_DIR", DataDir)
        Dim application As New JalneVia.MainApplication(IntPtr.Zero, JniHandleOwnership.DoNotTransfer)
        application.OnCreate()
        application.StartActivity(New Intent(Intent.ActionMain).SetClass(application, GetType(JalneVia.MainActivity)))
        UserLoginInfo.ServerIP = address
    End Function

    Public Async Function DisposeAsync() As Task Implements IAsyncLifetime.DisposeAsync
        Await server.DisposeAsync()
    End Function

    Protected Shared Async Function WaitFor(condition As Func(Of Boolean), what As String) As Task
        Dim until = DateTime.UtcNow.AddSeconds(10)
        While Not condition()
            If DateTime.UtcNow > until Then Throw New TimeoutException($"Waited 10 s for {what}.")
            Await Task.Delay(20)
        End While
    End Function

End Class
