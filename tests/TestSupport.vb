Imports System.IO
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading

' Every test runs in this one collection: one at a time, as Mono's Windows Forms needs, beside one
' stand-in service.
<CollectionDefinition("GalviTo")>
Public Class GalviToCollection
    Implements ICollectionFixture(Of ServiceFixture)
End Class

''' <summary>
''' Starts the stand-in service from stubs/ on a copy of its data and points the program at it,
''' and keeps the remembered login in that folder (Mono reads XDG_DATA_HOME for local app data).
''' </summary>
Public Class ServiceFixture
    Public ReadOnly DataFolder As String = Path.Combine(Path.GetTempPath(), "GalviTo.Tests." & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(DataFolder)
        For Each file In Directory.GetFiles(Path.Combine(Path.GetDirectoryName(GetType(ServiceFixture).Assembly.Location), "data"))
            IO.File.Copy(file, Path.Combine(DataFolder, Path.GetFileName(file)))
        Next
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(DataFolder, "user"))

        Dim port = FreePort()
        Environment.SetEnvironmentVariable("GALVITO_SERVICE_URL", $"http://127.0.0.1:{port}/")
        Dim server As New Thread(Sub() ServiceStub.Serve(port, DataFolder)) With {.IsBackground = True}
        server.Start()
        WaitFor(Function()
                    Try
                        Using New TcpClient("127.0.0.1", port)
                        End Using
                        Return True
                    Catch ex As SocketException
                        Return False
                    End Try
                End Function)
    End Sub

    Public Shared Function FreePort() As Integer
        Dim listener As New TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
    End Function

    ''' <summary>Rewrites one "name": value pair of the stand-in's config.json.</summary>
    Public Sub SetConfig(name As String, value As String)
        Dim file = Path.Combine(DataFolder, "config.json")
        IO.File.WriteAllText(file, Text.RegularExpressions.Regex.Replace(IO.File.ReadAllText(file), $"""{name}"": [^,\n]*", $"""{name}"": {value}"))
    End Sub
End Class

Friend Module TestSupport
    ''' <summary>Pumps the message loop, as Application.Run would, until done holds.</summary>
    Public Sub WaitFor(done As Func(Of Boolean))
        Dim watch = Stopwatch.StartNew()
        Do Until done()
            Assert.True(watch.Elapsed < TimeSpan.FromSeconds(30), "timed out")
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>Shows a window on this thread, with the context that Application.Run installs.</summary>
    Public Function Show(Of T As {Form, New})() As T
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Dim form As New T()
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    Public Function Field(Of T)(form As Object, name As String) As T
        Return CType(form.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), T)
    End Function
End Module
