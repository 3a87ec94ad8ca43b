''' <summary>
''' Chooses platform implementations from the running OS: Win32NT counts as Windows and every other
''' platform as OSX. Only the capture provider choice further splits Windows into current and
''' legacy, by the kernel32.dll product version. Callers get the base types and never name a
''' platform class.
''' </summary>
Public Class HAL

    ''' <summary>
    ''' Read once per process and shared by every check below.
    ''' </summary>
    Private Shared m_Version As OperatingSystem = System.Environment.OSVersion

    Private Shared Function GetOSType() As OperatingSystemType
        Select Case m_Version.Platform
            Case PlatformID.Win32NT
                Dim i As FileVersionInfo = FileVersionInfo.GetVersionInfo(System.Environment.GetFolderPath(Environment.SpecialFolder.System) + "\kernel32.dll")
                Dim v As New Version(i.ProductMajorPart, i.ProductMinorPart)
                ' Version 6.3 or above counts as Windows, where DXGI capture may be used; anything
                ' lower, such as 6.1, is WindowsLegacy and gets GDI only.
                If v >= New Version(6, 3) Then
                    Return OperatingSystemType.Windows
                Else
                    Return OperatingSystemType.WindowsLegacy
                End If
            Case Else
                Return OperatingSystemType.OSX
        End Select
    End Function

    Private Shared Function IsWindows() As Boolean
        Return m_Version.Platform = PlatformID.Win32NT
    End Function


    Public Shared Sub SetDPIAware()
        If IsWindows() Then
            User32.SetProcessDPIAware()
        End If
    End Sub

    Public Shared Sub PreventSleep()
        If Not IsWindows() Then CG.PreventSleep()
    End Sub

    Public Shared Sub LoadLibraries()
        If IsWindows() Then
            ' Only 64-bit processes are supported on Windows; the NDI folder under the application
            ' base directory is added to the DLL search path before loading the native library.
            If IntPtr.Size = 8 Then
                Kernel32.SetDllDirectory(DirectoryPath() & "\ndi\x64")
                Kernel32.LoadLibrary(DirectoryPath() & "\x64\libvmx.dll")
            Else
                Throw New Exception("32Bit is not supported")
            End If
        End If
    End Sub

    Public Shared Function CreateNDI(ByVal name As String, ByVal frameRate As Single) As NDISendBase
        If IsWindows() Then
            Return New NDISendWin32(name, frameRate)
        Else
            Return New NDISendOSX(name, frameRate)
        End If
    End Function

    Shared Function CreateProvider(ByVal gpu As Boolean, ByVal accelerated As Boolean) As DesktopProviderBase
        Dim t As OperatingSystemType = GetOSType()
        If t = OperatingSystemType.Windows Then
            Try
                ' Throwing here routes into the Catch, so turning acceleration off and a failing
                ' DXGI constructor both fall back to GDI.
                If Not accelerated Then Throw New Exception("GDI Force")
                Return New DXGICaptureProvider(gpu)
            Catch ex As Exception
                Return New GDICaptureProvider()
            End Try
        ElseIf t = OperatingSystemType.WindowsLegacy Then
            Return New GDICaptureProvider()
        ElseIf t = OperatingSystemType.OSX Then
            Return New OSXCaptureProvider()
        Else
            Return Nothing
        End If
    End Function

    Shared Function CreateAudioProvider() As AudioProviderBase
        If IsWindows() Then
            Return New WASAPIAudioProvider
        Else
            Return New OSXAudioProvider
        End If
    End Function

    Shared Function CreateUtils() As DesktopUtils
        If IsWindows() Then
            Return New Win32Utils
        Else
            Return New OSXUtils
        End If
    End Function

    Shared Function CreateSettings() As DesktopSettingsBase
        If IsWindows() Then
            Return New Win32Settings
        Else
            Return New DesktopSettingsBase
        End If
    End Function

    Shared Function DirectoryPath() As String
        Return AppDomain.CurrentDomain.BaseDirectory
    End Function

End Class
