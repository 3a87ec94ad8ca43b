' Drives a USB HID tally device by writing fixed-size output reports to it. Create lists raw input
' devices through GetDevicePaths, keeps the first HID whose name carries the matching vendor and
' product identifiers, and stores that name as the device path. Each Send opens the device fresh
' with CreateFile, copies the input states into a shared 12-byte report and writes it through an
' asynchronous FileStream, closing the handle afterward. The report buffer persists between calls,
' so bytes a later state does not overwrite keep their earlier value.
Imports System.IO
Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal


Friend Class Metasetz
    Inherits TallyLightsBase
    ''' <summary>
    ''' Command for GetRawInputDeviceInfo that asks for the device name string, which is the path
    ''' Send later opens.
    ''' </summary>
    Private Const RIDI_DEVICENAME As Integer = &H20000007

    Friend Enum EFileAccess As Integer
        DELETE = &H10000
        READ_CONTROL = &H20000
        WRITE_DAC = &H40000
        WRITE_OWNER = &H80000
        SYNCHRONIZE = &H100000
        STANDARD_RIGHTS_REQUIRED = &HF0000
        STANDARD_RIGHTS_READ = &H20000
        STANDARD_RIGHTS_WRITE = &H20000
        STANDARD_RIGHTS_EXECUTE = &H20000
        STANDARD_RIGHTS_ALL = &H1F0000
        SPECIFIC_RIGHTS_ALL = &HFFFF
        ACCESS_SYSTEM_SECURITY = &H1000000
        MAXIMUM_ALLOWED = &H2000000
        GENERIC_READ = &H80000000
        GENERIC_WRITE = &H40000000
        GENERIC_EXECUTE = &H20000000
        GENERIC_ALL = &H10000000
    End Enum

    Friend Enum ECreationDisposition As Integer
        CREATE_NEW = 1
        CREATE_ALWAYS = 2
        OPEN_EXISTING = 3
        OPEN_ALWAYS = 4
        TRUNCATE_EXISTING = 5
    End Enum

    Friend Enum EFileAttributes As Integer
        FILE_ATTRIBUTE_READONLY = &H1
        FILE_ATTRIBUTE_HIDDEN = &H2
        FILE_ATTRIBUTE_SYSTEM = &H4
        FILE_ATTRIBUTE_DIRECTORY = &H10
        FILE_ATTRIBUTE_ARCHIVE = &H20
        FILE_ATTRIBUTE_DEVICE = &H40
        FILE_ATTRIBUTE_NORMAL = &H80
        FILE_ATTRIBUTE_TEMPORARY = &H100
        FILE_ATTRIBUTE_SPARSE_FILE = &H200
        FILE_ATTRIBUTE_REPARSE_POINT = &H400
        FILE_ATTRIBUTE_COMPRESSED = &H800
        FILE_ATTRIBUTE_OFFLINE = &H1000
        FILE_ATTRIBUTE_NOT_CONTENT_INDEXED = &H2000
        FILE_ATTRIBUTE_ENCRYPTED = &H4000
        FILE_ATTRIBUTE_VIRTUAL = &H10000
        FILE_FLAG_BACKUP_SEMANTICS = &H2000000
        FILE_FLAG_DELETE_ON_CLOSE = &H4000000
        FILE_FLAG_NO_BUFFERING = &H20000000
        FILE_FLAG_OPEN_NO_RECALL = &H100000
        FILE_FLAG_OPEN_REPARSE_POINT = &H200000
        ''' <summary>
        ''' Send opens with this flag, which is why its FileStream is created with isAsync set to
        ''' True; the two settings must agree.
        ''' </summary>
        FILE_FLAG_OVERLAPPED = &H40000000
        FILE_FLAG_POSIX_SEMANTICS = &H1000000
        FILE_FLAG_RANDOM_ACCESS = &H10000000
        FILE_FLAG_SEQUENTIAL_SCAN = &H8000000
        FILE_FLAG_WRITE_THROUGH = &H80000000
    End Enum

    Friend Enum EFileShare As Integer
        FILE_SHARE_NONE = &H0
        FILE_SHARE_READ = &H1
        FILE_SHARE_WRITE = &H2
        FILE_SHARE_DELETE = &H4
    End Enum

    Friend Structure STORAGE_DEVICE_NUMBER
        Friend DeviceType As Integer
        Friend DeviceNumber As Integer
        Friend PartitionNumber As Integer
    End Structure

    'INPUTDEVICELIST 
    Structure RAWINPUTDEVICELIST
        ''' <summary>
        ''' Field layout must match the native record; hDevice is pointer-sized, so the size from
        ''' Marshal.SizeOf differs between 32-bit and 64-bit processes.
        ''' </summary>
        Dim hDevice As IntPtr
        Dim dwType As UInt32
    End Structure

    Private Declare Auto Function CreateFile Lib "kernel32.dll" Alias "CreateFile" (lpFileName As String,
                                                                       dwDesiredAccess As EFileAccess,
                                                                       dwShareMode As EFileShare,
                                                                       lpSecurityAttributes As IntPtr,
                                                                       dwCreationDisposition As ECreationDisposition,
                                                                       dwFlagsAndAttributes As EFileAttributes,
                                                                       hTemplateFile As IntPtr) As SafeFileHandle

    ''' <summary>
    ''' Called with a null array it only reports the device count through puiNumDevices; with an
    ''' array it fills it and returns the number filled, or -1 on error.
    ''' </summary>
    Private Declare Auto Function GetRawInputDeviceList Lib "user32.dll" Alias "GetRawInputDeviceList" _
    (<Out()> ByVal pRawInputDeviceList() As RAWINPUTDEVICELIST,
    ByRef puiNumDevices As Integer, ByVal cbSize As Integer) As Integer

    <DllImport("user32.dll", EntryPoint:="GetRawInputDeviceInfo")>
    Private Shared Function GetRawInputDeviceInfo(ByVal deviceHandle As IntPtr, _
             ByVal command As UInt32, _
             ByVal data As System.Text.StringBuilder, _
             ByRef dataSize As UInt32) As Integer
    End Function

    ''' <summary>
    ''' Returns the names of HID raw input devices, which CreateFile accepts as paths. The buffer
    ''' is sized from a first count query, and only the returned count is walked.
    ''' </summary>
    Private Shared Function GetDevicePaths() As String()
        Dim numDevices As Integer
        Dim lstDevices As New List(Of String)
        GetRawInputDeviceList(Nothing, numDevices, Marshal.SizeOf(GetType(RAWINPUTDEVICELIST)))
        ' With zero devices this declares devices(-1), an empty array, so the second call and the
        ' loop do nothing.
        Dim devices(numDevices - 1) As RAWINPUTDEVICELIST
        ' The return value replaces the count, so only filled entries are read; an error result of
        ' -1 makes the loop run zero times.
        numDevices = GetRawInputDeviceList(devices, devices.Length, Marshal.SizeOf(GetType(RAWINPUTDEVICELIST)))
        For i As Integer = 0 To numDevices - 1
            If devices(i).dwType = 2 Then
                Dim deviceName As New System.Text.StringBuilder(1024)
                ' The size is in characters and matches the StringBuilder capacity; zero or a
                ' negative result means no name was read, and the device is skipped.
                If GetRawInputDeviceInfo(devices(i).hDevice, RIDI_DEVICENAME, _
                        deviceName, 1024) > 0 Then
                    lstDevices.Add(deviceName.ToString())
                End If
            End If
        Next
        Return lstDevices.ToArray()
    End Function

    ''' <summary>
    ''' Sets t and returns True for the first device whose upper-cased name contains the pattern;
    ''' with no match t is left as it was and False is returned.
    ''' </summary>
    Public Shared Function Create(ByRef t As Metasetz) As Boolean
        Dim m As String
        Dim list As String()
        Dim i As Integer
        list = GetDevicePaths()
        For i = 0 To list.Length - 1
            m = list(i)
            If (m IsNot Nothing AndAlso m.ToUpper.Contains("VID_16D0&PID_080E")) Then
                t = New Metasetz(m)
                Return True
            End If
        Next
        Return False
    End Function

    Private m_Path As String
    ''' <summary>
    ''' Twelve-byte report: byte 0 stays zero as the report ID, and bytes 1 onward take one byte per
    ''' input state.
    ''' </summary>
    Private m_Buffer(11) As Byte
    Public Sub New(szPath As String)
        m_Path = szPath
        ' Byte 9 is set once here; Send overwrites it only when given more than eight states, and
        ' more than eleven states run past the buffer and throw.
        m_Buffer(9) = 1
    End Sub

    Public Overrides Sub Send(state() As Integer)
        ' The device is opened on every Send and closed when the Using block ends, so no handle is
        ' held between updates.
        Using dev As SafeFileHandle = CreateFile(m_Path,
                                   EFileAccess.GENERIC_READ Or EFileAccess.GENERIC_WRITE,
                                   EFileShare.FILE_SHARE_READ Or EFileShare.FILE_SHARE_WRITE,
                                   IntPtr.Zero,
                                   ECreationDisposition.OPEN_EXISTING,
                                   EFileAttributes.FILE_FLAG_OVERLAPPED,
                                   IntPtr.Zero)
            ' If the open fails the update is dropped without an error.
            If (Not dev.IsInvalid) Then
                Using USB_OUT As New FileStream(dev, FileAccess.ReadWrite, 128, True)
                    Dim i As Integer
                    For i = 0 To state.Length - 1
                        ' Each state goes to offset i + 1; a value outside 0 to 255 makes CByte
                        ' throw OverflowException.
                        m_Buffer(i + 1) = CByte(state(i))
                    Next
                    USB_OUT.Write(m_Buffer, 0, m_Buffer.Length)
                End Using
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Mirrors the native device info record: size and type come first, then the mouse, keyboard
    ''' and HID variants share offset 8, and only the one matching Type holds meaningful data.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)>
    Private Structure DeviceInfo
        <FieldOffsetAttribute(0)>
        Dim Size As Integer

        <FieldOffsetAttribute(4)>
        Dim Type As Integer

        <FieldOffsetAttribute(8)>
        Dim DeviceInfoMouse As DeviceInfoMouse

        <FieldOffsetAttribute(8)>
        Dim DeviceInfoKeyboard As DeviceInfoKeyboard

        <FieldOffsetAttribute(8)>
        Dim DeviceInfoHID As DeviceInfoHID
    End Structure

    Private Structure DeviceInfoMouse
        Dim ID As UInteger
        Dim NumberOfButtons As UInteger
        Dim SampleRate As UInteger
    End Structure

    Private Structure DeviceInfoKeyboard
        Dim Type As UInteger
        Dim SubType As UInteger
        Dim KeyboardMode As UInteger
        Dim NumberOfFunctionKeys As UInteger
        Dim NumberOfIndicators As UInteger
        Dim NumberOfKeysTotal As UInteger
    End Structure
    Private Structure DeviceInfoHID
        Dim VendorID As UInteger
        Dim ProductId As UInteger
        Dim VersionNumber As UInteger
        Dim UsagePage As UShort
        Dim Usage As UShort
    End Structure

End Class
