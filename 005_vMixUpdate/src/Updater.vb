Imports Microsoft.Win32
Imports System.Net
Imports System.IO

Imports System.Security.Principal
Imports System.Xml
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Class Updater
    ''' <summary>
    ''' Latest version reported by the downloaded version XML; set by Update and used by Download to
    ''' name the file.
    ''' </summary>
    Private m_CurrentVersion As Version
    ''' <summary>
    ''' File version of the installed executable, read from its version resource.
    ''' </summary>
    Private m_InstalledVersion As Version

    ''' <summary>
    ''' Download address taken from the version XML in Update; Download needs it set.
    ''' </summary>
    Private m_Url As String
    ''' <summary>
    ''' Path of the downloaded installer, set by Download and required by Install.
    ''' </summary>
    Private m_File As String
    ''' <summary>
    ''' Path of the installed executable, set by Update and started by Launch.
    ''' </summary>
    Private m_App As String

    Private WithEvents m_Client As New WebClient
    Private WithEvents m_Process As Process

    Public Event DownloadComplete(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    Public Event DownloadProgressChanged(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs)

    Public Event InstallComplete(ByVal sender As Object, ByVal e As EventArgs)
    Public Event InstallError(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Downloading spans from Download to the completion event, Installing spans from Install until
    ''' the installer exits, and Installed becomes True only after an exit code of 0.
    ''' </summary>
    Private m_Downloading As Boolean = False
    Private m_Installing As Boolean = False
    Private m_Installed As Boolean = False

    ReadOnly Property Installed
        Get
            Return m_Installed
        End Get
    End Property

    ReadOnly Property Downloading
        Get
            Return m_Downloading
        End Get
    End Property

    ReadOnly Property Installing
        Get
            Return m_Installing
        End Get
    End Property

    ReadOnly Property CurrentVersion() As Version
        Get
            Return m_CurrentVersion
        End Get
    End Property

    ReadOnly Property InstalledVersion() As Version
        Get
            Return m_InstalledVersion
        End Get
    End Property

    Public Sub New()
        Try
            ' Any exception while enabling these TLS versions is swallowed, so construction
            ' continues with the existing protocol settings.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
        Catch ex As Exception

        End Try
        ' Update throws UpdaterException, so constructing an Updater fails when no installation is
        ' found or the version check fails.
        Update()
    End Sub

    Public Sub Update()
        ' Reads the application's uninstall registry entry under HKEY_LOCAL_MACHINE; a missing key
        ' or executable throws before any network call.
        Using x As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall\{93D664E9-E81E-4277-9E90-6CDABAC7208F}_is1")

        If Not (x Is Nothing) Then

            ' InstallLocation is concatenated directly, so it must end with a path separator; the
            ' 64-bit executable is preferred, and the other name is tried only when it is missing.
            Dim s As String = x.GetValue("InstallLocation") & "vmix64.exe"
            If Not File.Exists(s) Then s = x.GetValue("InstallLocation") & "vmix.exe"

            If File.Exists(s) Then

                Dim c As FileVersionInfo = FileVersionInfo.GetVersionInfo(s)

                m_InstalledVersion = New Version(c.FileMajorPart, c.FileMinorPart, c.FileBuildPart, c.FilePrivatePart)
                m_App = s

            Else

                Throw New UpdaterException("Could not find vMix executable")
            End If

        Else

            Throw New UpdaterException("Could not find vMix installation")
        End If
        End Using


        ' Every failure inside this block, including reading the local XML file, is reported with
        ' the same connection message plus the original exception message.
        Try

            Dim url As String = "https://updates.example/download/version.xml?v=" & m_InstalledVersion.ToString

            Dim f As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\vMix\es.xml"

            ' When the local XML file exists and has a productKey element, its text is appended to
            ' the query as the k parameter.
            If File.Exists(f) Then

                f = File.ReadAllText(f)
                Dim xml As New XmlDocument
                ' Clearing XmlResolver stops external resources such as DTDs from being fetched
                ' while loading.
                xml.XmlResolver = Nothing
                xml.LoadXml(f)

                Dim node As XmlNode = xml.SelectSingleNode("//productKey")

                If Not node Is Nothing Then
                    url += "&k=" & node.InnerText
                End If

            End If

            Dim s As String
            Using g As WebClient = New WebClient
                s = g.DownloadString(url)
            End Using

            Dim xml2 As New XmlDocument
            xml2.XmlResolver = Nothing
            xml2.LoadXml(s)

            ' Both nodes must be present; a missing one raises a NullReferenceException, which the
            ' Catch turns into UpdaterException.
            m_CurrentVersion = New Version(xml2.SelectSingleNode("//systemVersion").InnerText)
            m_Url = xml2.SelectSingleNode("//systemUrl").InnerText

        Catch ex As Exception
            Throw New UpdaterException("Could not check version on vMix web site, check your internet connection and try again" & vbNewLine & ex.Message)
        End Try

    End Sub

    Public Sub Download()

        m_File = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) + "\vmix" + m_CurrentVersion.ToString + ".exe"
        m_Downloading = True
        m_Client.DownloadFileAsync(New Uri(m_Url), m_File)

    End Sub

    Private Sub m_Client_DownloadFileCompleted(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs) Handles m_Client.DownloadFileCompleted
        ' Runs on success, failure and cancellation alike, so callers check e.Error and
        ' e.Cancelled.
        m_Downloading = False
        RaiseEvent DownloadComplete(Me, e)
    End Sub

    Private Sub m_Client_DownloadProgressChanged(sender As Object, e As DownloadProgressChangedEventArgs) Handles m_Client.DownloadProgressChanged
        RaiseEvent DownloadProgressChanged(Me, e)
    End Sub

    Public Sub Install()

        If File.Exists(m_File) Then
            m_Installing = True
            m_Process = Process.Start(m_File, "/VERYSILENT")
            ' Needed for the Exited handler to run; m_Process_Exited then clears Installing and
            ' reports the result.
            m_Process.EnableRaisingEvents = True
        Else
            Throw New UpdaterException("Could not find file download")
        End If

    End Sub

    Private Function IsWindows11() As Boolean

        With Environment.OSVersion.Version
            ' True for major version 10 with build 22000 or higher; anything else returns False.
            If .Major = 10 AndAlso .Build >= 22000 Then
                Return True
            End If
        End With

        Return False

    End Function

    Public Sub Launch()
        ' m_App is set by Update, which the constructor calls, so the executable found there is
        ' started with its own folder as the working directory.
        If File.Exists(m_App) Then
            ExplorerLauncher.ShellExecuteFromExplorer(m_App, Nothing, Path.GetDirectoryName(m_App), Nothing, 1)
        Else
            Throw New UpdaterException("Could not find vMix application")
        End If
    End Sub

    Private Sub m_Process_Exited(sender As Object, e As EventArgs) Handles m_Process.Exited
        m_Installing = False

        ' Exit code 0 marks success and sets Installed; any other code raises InstallError and
        ' leaves Installed unchanged.
        If m_Process.ExitCode = 0 Then
            m_Installed = True
            RaiseEvent InstallComplete(Me, New EventArgs)
        Else
            RaiseEvent InstallError(Me, New EventArgs)
        End If

    End Sub

End Class
