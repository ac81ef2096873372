Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports Newtonsoft.Json.Linq

Public Class PackMarketTests
    ''' <summary>Serves Body at http://127.0.0.1:port/pack.zip until the listener is closed.</summary>
    Private Shared Function Serve(Body As Byte()) As HttpListener
        ' Binding to port 0 makes the system choose a free port. The probe is stopped again so
        ' HttpListener can bind that same port.
        Dim Probe As New TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        Dim Port = CType(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()
        Dim Listener As New HttpListener()
        Listener.Prefixes.Add($"http://127.0.0.1:{Port}/")
        Listener.Start()
        ' The background loop answers every request with the same body, whatever path is asked
        ' for.
        Task.Run(Sub()
                     Try
                         While Listener.IsListening
                             ' GetContext blocks until a request arrives. Closing the listener
                             ' makes it throw, and the Catch below ends the loop.
                             Dim Context = Listener.GetContext()
                             Context.Response.ContentLength64 = Body.Length
                             Context.Response.OutputStream.Write(Body, 0, Body.Length)
                             Context.Response.Close()
                         End While
                     Catch ex As Exception
                         ' The listener was closed.
                     End Try
                 End Sub)
        ' The caller's Using disposes the listener, which stops the server loop.
        Return Listener
    End Function

    <Fact>
    Public Sub MarketInstallChecksHashThenInstalls()
        Dim Name = TestEnv.NewProfile()
        Dim Body = File.ReadAllBytes(PackImportTests.MakeZip("pack.zip", {ModDistribution.DistributionDescriptorName, PackImportTests.Descriptor(Name)}, {"env/a.txt", "hello"}))
        Dim Target = Path.Combine(ModDistribution.DistributionLibraryRoot(), Name)
        Using Listener = Serve(Body)
            Dim Url = Listener.Prefixes.First() & "pack.zip"
            Dim MakePack = Function(Sha As String) New ModPackMarket.MarketPack(New JObject From {
                {"name", Name}, {"version", "1.0.0"}, {"downloadUrl", Url}, {"sha256", Sha}})

            ' A download whose hash differs from the index fails and installs nothing.
            Dim Wrong = ModPackMarket.CreateMarketInstallLoader(MakePack(New String("0"c, 64)))
            ' Sixty-four zeros cannot match the downloaded body's hash, so the failure is raised
            ' when the test waits on the loader.
            Dim Ex = Assert.ThrowsAny(Of Exception)(Sub() Wrong.WaitForExit(Timeout:=TimeSpan.FromSeconds(30)))
            Assert.Contains("SHA-256", Ex.Message)
            Assert.Equal(LoadState.Failed, Wrong.State)
            Assert.False(Directory.Exists(Target))

            ' With the right hash the pack is fetched and handed to the installer.
            Dim Right = ModPackMarket.CreateMarketInstallLoader(MakePack(Convert.ToHexString(SHA256.HashData(Body)).ToLowerInvariant()))
            ' This loader only downloads and checks the hash; the install itself runs as a
            ' separate loader.
            Right.WaitForExit(Timeout:=TimeSpan.FromSeconds(30))
            Dim Install As LoaderBase
            ' LoaderTaskbar is shared with running loaders, so it is locked while the test
            ' searches it for the install whose name holds the pack name.
            SyncLock LoaderTaskbar
                Install = LoaderTaskbar.FirstOrDefault(Function(l) l.Name.Contains(Name))
            End SyncLock
            ' A finished install has already left the task list.
            Install?.WaitForExit(Timeout:=TimeSpan.FromSeconds(30))
            ' Reading the extracted file proves that the downloaded bytes went through the
            ' installer into the library.
            Assert.Equal("hello", File.ReadAllText(Path.Combine(Target, "env", "a.txt")))
        End Using
    End Sub
End Class
