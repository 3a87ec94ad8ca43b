Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Reflection.Emit
Imports System.Threading
Imports Microsoft.Win32
Imports Xunit

Public Class UpdaterTests

    ' Sends the update server's requests to the test's server on this machine.
    Private Class Loopback
        Implements IWebRequestCreate
        Public Shared URL As String

        Public Function Create(u As Uri) As WebRequest Implements IWebRequestCreate.Create
            Return WebRequest.CreateDefault(New Uri(URL & u.PathAndQuery.TrimStart("/"c)))
        End Function
    End Class

    ' A managed program that only returns the exit code, as the installer.
    Private Shared Function Installer(szDir As String) As Byte()
        ' Builds an assembly in szDir whose Main returns 0, then returns the bytes of setup.exe so
        ' the server can offer them as the download.
        Dim a = AppDomain.CurrentDomain.DefineDynamicAssembly(New AssemblyName("setup"), AssemblyBuilderAccess.Save, szDir)
        Dim t = a.DefineDynamicModule("setup", "setup.exe").DefineType("Setup")
        Dim m = t.DefineMethod("Main", MethodAttributes.Public Or MethodAttributes.Static, GetType(Integer), Type.EmptyTypes)
        m.GetILGenerator().Emit(OpCodes.Ldc_I4_0)
        m.GetILGenerator().Emit(OpCodes.Ret)
        t.CreateType()
        a.SetEntryPoint(m)
        a.Save("setup.exe")
        Return File.ReadAllBytes(Path.Combine(szDir, "setup.exe"))
    End Function

    ''' <summary>
    ''' Returns once f is False or 20 s have passed; it never fails by itself, so the assertion that
    ''' follows decides.
    ''' </summary>
    Private Shared Sub WaitWhile(f As Func(Of Boolean))
        Dim w As Stopwatch = Stopwatch.StartNew()
        While f() AndAlso w.ElapsedMilliseconds < 20000
            Thread.Sleep(50)
        End While
    End Sub

    <Fact>
    Public Sub ChecksVersionDownloadsAndInstalls()
        Const KEY As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall\{93D664E9-E81E-4277-9E90-6CDABAC7208F}_is1"
        Dim szDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        ' A copy of the xUnit assembly stands in as vmix64.exe in the install folder, so its known
        ' file version is what the query assertion below expects.
        File.Copy(GetType(Assert).Assembly.Location, Path.Combine(szDir, "vmix64.exe"))
        ' The test expects the updater to find its install folder through this uninstall entry,
        ' with a trailing separator.
        Registry.LocalMachine.CreateSubKey(KEY).SetValue("InstallLocation", szDir & Path.DirectorySeparatorChar)
        ' Port 0 makes the system choose a free port; the listener is stopped at once so
        ' HttpListener can take that port.
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Loopback.URL = "http://127.0.0.1:" & CType(l.LocalEndpoint, IPEndPoint).Port & "/"
        l.Stop()
        ' Requests under this prefix are created by Loopback and go to the local server.
        WebRequest.RegisterPrefix("https://updates.example/", New Loopback)
        Dim setup() As Byte = Installer(szDir)
        Dim szQuery As String = Nothing
        Dim u As Object = Nothing
        Using h As New HttpListener
            h.Prefixes.Add(Loopback.URL)
            h.Start()
            Dim serve As New Thread(Sub()
                                        Try
                                            While True
                                                Dim c As HttpListenerContext = h.GetContext()
                                                Dim b() As Byte = setup
                                                If (c.Request.Url.AbsolutePath = "/download/version.xml") Then
                                                    szQuery = c.Request.Url.Query
                                                    b = Text.Encoding.UTF8.GetBytes("<version><systemVersion>9.8.7.6</systemVersion><systemUrl>" & Loopback.URL & "setup.exe</systemUrl></version>")
                                                End If
                                                c.Response.OutputStream.Write(b, 0, b.Length)
                                                c.Response.Close()
                                            End While
                                        Catch ex As Exception
                                        End Try
                                    End Sub)
            serve.IsBackground = True
            serve.Start()
            Try
                ' The type is created by name through reflection and held as Object, so the
                ' members below are called late-bound; the query is checked at once, so the
                ' version request is expected during construction.
                u = Activator.CreateInstance(GetType(vMixUpdate.frmUpdate).Assembly.GetType("vMixUpdate.Updater"))
                Dim v = FileVersionInfo.GetVersionInfo(GetType(Assert).Assembly.Location)
                Assert.Equal("?v=" & New Version(v.FileMajorPart, v.FileMinorPart, v.FileBuildPart, v.FilePrivatePart).ToString(), szQuery)
                Assert.Equal(New Version(9, 8, 7, 6), u.CurrentVersion)

                ' Download and Install return before they finish; WaitWhile polls the busy flags
                ' until they clear.
                u.Download()
                WaitWhile(Function() u.Downloading)
                u.Install()
                WaitWhile(Function() u.Installing)
                Assert.True(u.Installed)
            Finally
                Registry.LocalMachine.DeleteSubKeyTree(KEY)
                Directory.Delete(szDir, True)
                ' Removes the key, the temp folder and the installer that the test expects in
                ' Documents, named after the served version.
                File.Delete(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\vmix9.8.7.6.exe")
            End Try
        End Using
    End Sub
End Class
