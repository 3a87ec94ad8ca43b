' Wraps Video for Windows compression-manager codecs (msvfw32) so that installed compressors can
' be listed, configured and used to compress frames. Shared helpers convert FourCCs between
' strings, Int32 values and DirectShow media subtype GUIDs. An instance opens one codec in
' compress mode and applies the saved per-user settings. It then negotiates an input BITMAPINFO,
' retrying UYVY as YUY2 with a converter, and caches the codec's output format. Compress begins
' compression lazily on its first call, and each frame is sent as a keyframe. The shared
' ShowDialog and SetQuality overloads open a temporary handle, load settings, act, save the state
' back to HKEY_CURRENT_USER and close.
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports DirectShowLib

Public Class VCM
    Implements IDisposable

    ''' <summary>
    ''' Driver names are lowercased before matching, so a driver whose name contains any of these
    ''' substrings, in any case, is left out of GetCodecs.
    ''' </summary>
    Private Shared m_Blacklist() As String = {"ajavfw", "bmdcodec"}

    ''' <summary>
    ''' The ASCII bytes go little-endian, so the first character becomes the lowest byte. A string
    ''' that is not exactly 4 bytes long returns 0.
    ''' </summary>
    Public Shared Function StringToFourCC(ByVal value As String) As Int32
        Dim bytes() As Byte = System.Text.Encoding.ASCII.GetBytes(value)
        If bytes.Length = 4 Then
            Return BitConverter.ToInt32(bytes, 0)
        End If
        Return 0
    End Function

    Public Shared Function FourCCToGUID(ByVal value As Int32) As Guid
        ' The uppercased FourCC becomes the first GUID group as 8 hex digits, followed by the
        ' fixed media-subtype suffix. For example, YUY2 (844715353 = 0x32595559) gives
        ' 32595559-0000-0010-8000-00AA00389B71.
        Return New Guid(Hex(FourCCToUpper(value)).PadLeft(8, "0"c) & "-0000-0010-8000-00AA00389B71")
    End Function

    ''' <summary>
    ''' Each of the four bytes is uppercased as an ASCII character, so a lowercase FourCC maps to
    ''' the same GUID as its uppercase form. Non-letters pass through unchanged.
    ''' </summary>
    Public Shared Function FourCCToUpper(ByVal value As Int32) As Int32
        Dim bytes() As Byte = BitConverter.GetBytes(value)
        Dim str As String = System.Text.Encoding.ASCII.GetString(bytes).ToUpper
        bytes = System.Text.Encoding.ASCII.GetBytes(str)
        Return BitConverter.ToInt32(bytes, 0)
    End Function

    Public Shared Function GUIDToFourCC(ByVal value As Guid) As Int32
        ' RGB subtypes do not follow the FourCC GUID pattern, so they map to the bit-count
        ' constants that the constructor treats as uncompressed RGB. Any other GUID yields its
        ' first four bytes.
        Select Case value
            Case MediaSubType.RGB32, MediaSubType.ARGB32
                Return RGB32
            Case MediaSubType.RGB24
                Return RGB24
        End Select
        Dim bytes() As Byte = value.ToByteArray
        Return BitConverter.ToInt32(bytes, 0)
    End Function

    Public Shared Function GetCodecs() As msvfw32.ICINFOR()
        Dim result As New List(Of msvfw32.ICINFOR)
        ' Starts at 1 so the loop is entered. The loop ends at the first index for which ICInfo
        ' returns anything other than 1.
        Dim ret As Int32 = 1
        Dim ind As Int32 = 0
        While ret = 1

            Dim icinfo As New msvfw32.ICINFOR
            ' The size must be set before each query because the struct is re-created on every
            ' pass.
            icinfo.dwSize = Marshal.SizeOf(icinfo)
            ret = msvfw32.ICInfo(StringToFourCC("VIDC"), ind, icinfo)
            ' A blacklisted driver is never opened, but its index is still consumed below.
            If ret = 1 AndAlso Not IsCodecBlacklisted(icinfo.szDriver) Then
                Dim hvcm As IntPtr = msvfw32.ICOpen(icinfo.fccType, icinfo.fccHandler, 4) 'ICMODE_QUERY
                If hvcm <> IntPtr.Zero Then
                    ' The size is reset because the same struct is passed again, this time to the
                    ' codec itself.
                    icinfo.dwSize = Marshal.SizeOf(icinfo)
                    ' The result of ICM_GETINFO is ignored. If the codec fills nothing, the values
                    ' from ICInfo are added as they are.
                    msvfw32.ICSendMessage1(hvcm, &H5002, icinfo, Marshal.SizeOf(icinfo)) 'ICM_GETINFO
                    result.Add(icinfo)
                    msvfw32.ICClose(hvcm)
                End If
            End If
            ' The index always advances, so a codec that fails to open does not stall the
            ' enumeration.
            ind += 1
        End While
        Return result.ToArray
    End Function

    Private Shared Function IsCodecBlacklisted(ByVal szDriver As String) As Boolean
        If Not String.IsNullOrEmpty(szDriver) Then
            For Each item In m_Blacklist
                If szDriver.ToLower.Contains(item) Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Unmanaged copy of m_InputFormat. It is handed to the codec in every query, begin and
    ''' compress call, so it lives until Dispose.
    ''' </summary>
    Private m_Input As IntPtr
    ''' <summary>
    ''' The codec-filled output format block, m_OutputSize bytes long. Compress never writes to it
    ''' directly.
    ''' </summary>
    Private m_Output As IntPtr
    Private m_OutputSize As Int32
    Private m_InputFormat As msvfw32.BITMAPINFO
    Private m_OutputFormat As msvfw32.BITMAPINFO
    Private m_Handle As IntPtr
    ''' <summary>
    ''' Set once ICM_COMPRESS_BEGIN has succeeded, so that begin is sent only once per instance.
    ''' </summary>
    Private m_Begin As Boolean = False

    ''' <summary>
    ''' Bit counts used as pseudo-FourCCs for uncompressed RGB. GUIDToFourCC returns them and the
    ''' constructor recognises them.
    ''' </summary>
    Public Const RGB32 As Int32 = 32
    Public Const RGB24 As Int32 = 24

    ''' <summary>
    ''' Scratch copy of the output format. Compress refreshes its header from m_Output before every
    ''' frame, because the codec writes into it.
    ''' </summary>
    Private m_OutputC As IntPtr

    Public Const YUY2 As Int32 = 844715353
    Public Const UYVY As Int32 = 1498831189

    Private m_UYVY2YUY2Converter As UYVY2YUY2Converter

    Public Sub New(ByVal fccIn As Int32, ByVal fccOut As Int32, ByVal inputSize As Size)

        Dim fourcc As Int32 = VCM.StringToFourCC("VIDC")
        m_Handle = msvfw32.ICOpen(fourcc, fccOut, 1) 'ICMODE_COMPRESS
        If m_Handle <> IntPtr.Zero Then
            ' Saved settings are applied before the format queries so that they can affect the
            ' negotiated output format.
            LoadSettings(m_Handle, fccOut)

            ' A FourCC of 0 is treated like RGB32. Any other non-RGB FourCC is assumed to be a
            ' packed format at 16 bits per pixel.
            Select Case fccIn
                Case RGB24
                    m_InputFormat.bmiHeader.biCompression = 0
                    m_InputFormat.bmiHeader.biBitCount = RGB24
                Case RGB32, 0
                    m_InputFormat.bmiHeader.biCompression = 0
                    m_InputFormat.bmiHeader.biBitCount = RGB32
                Case Else
                    m_InputFormat.bmiHeader.biBitCount = 16
                    m_InputFormat.bmiHeader.biCompression = fccIn
            End Select
            m_InputFormat.bmiHeader.biPlanes = 1
            m_InputFormat.bmiHeader.biWidth = inputSize.Width
            m_InputFormat.bmiHeader.biHeight = inputSize.Height
            m_InputFormat.bmiHeader.biSize = Marshal.SizeOf(GetType(msvfw32.BITMAPINFOHEADER))
            ' Width times height times bytes per pixel. For example, 640x480 RGB24 gives 640*480*3
            ' = 921600.
            m_InputFormat.bmiHeader.biSizeImage = m_InputFormat.bmiHeader.biWidth * m_InputFormat.bmiHeader.biHeight * (m_InputFormat.bmiHeader.biBitCount / 8)

            m_Input = Marshal.AllocCoTaskMem(Marshal.SizeOf(m_InputFormat))
            Marshal.StructureToPtr(m_InputFormat, m_Input, False)

            ' A return of zero means the codec accepts this input format.
            Dim ret As Int32 = msvfw32.ICSendMessage(m_Handle, &H4006, m_Input, IntPtr.Zero) 'ICM_COMPRESS_QUERY

            ' When the codec rejects UYVY, the header is rewritten as YUY2 and queried again. The
            ' converter then reorders every incoming frame to match.
            If fccIn = UYVY And ret <> 0 Then
                m_InputFormat.bmiHeader.biCompression = YUY2
                Marshal.StructureToPtr(m_InputFormat, m_Input, False)
                ret = msvfw32.ICSendMessage(m_Handle, &H4006, m_Input, IntPtr.Zero) 'ICM_COMPRESS_QUERY
                m_UYVY2YUY2Converter = New UYVY2YUY2Converter(m_InputFormat.bmiHeader.biWidth, m_InputFormat.bmiHeader.biHeight)
            End If

            If ret = 0 Then

                ' Called first with a null output, this returns the byte size of the codec's
                ' format block. The second call fills the allocated buffer.
                m_OutputSize = msvfw32.ICSendMessage(m_Handle, &H4004, m_Input, IntPtr.Zero) 'ICM_COMPRESS_GET_FORMAT
                m_Output = Marshal.AllocCoTaskMem(m_OutputSize)

                m_OutputC = Marshal.AllocCoTaskMem(m_OutputSize)

                ret = msvfw32.ICSendMessage(m_Handle, &H4004, m_Input, m_Output) 'ICM_COMPRESS_GET_FORMAT
                If ret = 0 Then
                    m_OutputFormat = Marshal.PtrToStructure(m_Output, GetType(msvfw32.BITMAPINFO))
                    ' When the codec reports no image size, the uncompressed input size is used
                    ' instead as the estimate.
                    If m_OutputFormat.bmiHeader.biSizeImage = 0 Then
                        m_OutputFormat.bmiHeader.biSizeImage = m_InputFormat.bmiHeader.biSizeImage
                    End If
                Else
                    ' Dispose runs before throwing so that the handle and buffers are released,
                    ' since the caller never receives the instance.
                    Dispose()
                    Throw New VCMException("Could Not Get Codec Format: " & ret & "," & fccIn)
                End If
            Else
                Dispose()
                Throw New VCMException("Input Format Not Supported: " & ret & "," & fccIn)
            End If
        Else
            Throw New VCMException("Codec Could Not Be Found")
        End If
    End Sub

    ''' <summary>
    ''' Returns memory owned by this instance. It is valid until Dispose, and the caller must not
    ''' free it.
    ''' </summary>
    Public Function GetBitmapInfoData(ByRef sz As Int32) As IntPtr
        sz = m_OutputSize
        Return m_Output
    End Function

    Public Function GetOutputFormat() As msvfw32.BITMAPINFO
        Return m_OutputFormat
    End Function

    Private Sub _Begin()
        If Not m_Begin Then
            Dim ret As Int32 = msvfw32.ICSendMessage(m_Handle, &H4007, m_Input, m_Output) 'ICM_COMPRESS_BEGIN
            If ret = 0 Then
                m_Begin = True
            Else
                Throw New VCMException("Could Not Begin Compression: " & ret)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the compressed byte count written to outBuffer. outBuffer must hold at least the
    ''' codec's output size, for example the biSizeImage from GetOutputFormat.
    ''' </summary>
    Public Function Compress(ByVal inBuffer As IntPtr, ByVal outBuffer As IntPtr) As Int32

        _Begin()
        Dim ret As Int32
        Dim flags As UInt32 = 0
        Dim outputHeader As msvfw32.BITMAPINFOHEADER
        If Not m_UYVY2YUY2Converter Is Nothing Then
            ' The converted buffer replaces the caller's pointer. m_Input already describes YUY2
            ' in this case.
            inBuffer = m_UYVY2YUY2Converter.Convert(inBuffer)
        End If

        ' Copies only biSize bytes of the pristine header. This undoes the size the codec wrote
        ' into m_OutputC on the previous frame.
        Kernel32.CopyMemory(m_OutputC, m_Output, m_OutputFormat.bmiHeader.biSize)

        ' Every frame is sent with the keyframe flag, frame number 0, default quality (-1) and no
        ' previous frame.
        ret = msvfw32.ICCompress(m_Handle, 1, m_OutputC, outBuffer, m_Input, inBuffer, IntPtr.Zero, flags, 1, 0, -1, outputHeader, IntPtr.Zero) 'ICCOMPRESS_KEYFRAME, ICQUALITY_DEFAULT
        If ret = 0 Then
            ' The codec stores the actual compressed size in the header it was given.
            outputHeader = Marshal.PtrToStructure(m_OutputC, GetType(msvfw32.BITMAPINFOHEADER))
            Return outputHeader.biSizeImage
        End If
        Throw New VCMException("Compression Error: " & ret)
    End Function

    ''' <summary>
    ''' The query cases pass -1 as the window to ask whether the codec offers the dialog, without
    ''' showing it. Settings changed here are not saved to the registry.
    ''' </summary>
    Public Function ShowDialog(ByVal iDialog As DirectShowLib.VfwCompressDialogs, ByVal hwnd As IntPtr) As Int32
        Select Case iDialog
            Case DirectShowLib.VfwCompressDialogs.About
                Return msvfw32.ICSendMessage(m_Handle, &H500B, hwnd, IntPtr.Zero) 'ICM_ABOUT
            Case DirectShowLib.VfwCompressDialogs.QueryConfig
                Return msvfw32.ICSendMessage(m_Handle, &H500A, New IntPtr(-1), New IntPtr(1)) 'ICM_CONFIGURE, ICMF_CONFIGURE_QUERY
            Case DirectShowLib.VfwCompressDialogs.QueryAbout
                Return msvfw32.ICSendMessage(m_Handle, &H500B, New IntPtr(-1), New IntPtr(1)) 'ICM_ABOUT, ICMF_ABOUT_QUERY
        End Select
        Return msvfw32.ICSendMessage(m_Handle, &H500A, hwnd, IntPtr.Zero) 'ICM_CONFIGURE
    End Function

    ''' <summary>
    ''' Returns 1 when the codec cannot be opened. Otherwise it returns the configure result, and
    ''' the state is saved whatever that result is.
    ''' </summary>
    Public Shared Function ShowDialog(ByVal fccOut As Int32, ByVal hwnd As IntPtr) As Int32
        Dim fourcc As Int32 = VCM.StringToFourCC("VIDC")
        Dim h As IntPtr = msvfw32.ICOpen(fourcc, fccOut, 1) 'ICMODE_COMPRESS
        If h <> IntPtr.Zero Then
            LoadSettings(h, fccOut)
            Dim ret As Int32 = msvfw32.ICSendMessage(h, &H500A, hwnd, IntPtr.Zero) 'ICM_CONFIGURE
            SaveSettings(h, fccOut)
            msvfw32.ICClose(h)
            Return ret
        End If
        Return 1
    End Function

    Public Shared Function SetQuality(ByVal h As IntPtr, ByVal q As UInt32) As Int32
        Return msvfw32.ICSendMessage2(h, &H5020, q, IntPtr.Zero) 'ICM_SETQUALITY
    End Function

    Public Shared Function SetQuality(ByVal fccOut As Int32, ByVal q As UInt32) As Int32
        Dim fourcc As Int32 = VCM.StringToFourCC("VIDC")
        Dim h As IntPtr = msvfw32.ICOpen(fourcc, fccOut, 1) 'ICMODE_COMPRESS
        If h <> IntPtr.Zero Then
            LoadSettings(h, fccOut)
            Dim ret As Int32 = SetQuality(h, q)
            SaveSettings(h, fccOut)
            msvfw32.ICClose(h)
            Return ret
        End If
        Return 1
    End Function

    ''' <summary>
    ''' Returns the message result as unsigned. Callers treat 0 as success and only then read q.
    ''' </summary>
    Public Shared Function GetQuality(ByVal h As IntPtr, ByRef q As UInt32) As UInt32
        Dim ret As Int32 = msvfw32.ICSendMessage2(h, &H501F, q, IntPtr.Zero) 'ICM_GETQUALITY
        Return CUInt(ret And &HFFFFFFFFL)
    End Function

    ''' <summary>
    ''' Returns 0 both when the codec cannot be opened or queried and when it reports a quality of
    ''' 0.
    ''' </summary>
    Public Shared Function GetQuality(ByVal fccOut As Int32) As UInt32
        Dim fourcc As Int32 = VCM.StringToFourCC("VIDC")
        Dim h As IntPtr = msvfw32.ICOpen(fourcc, fccOut, 1) 'ICMODE_COMPRESS
        If h <> IntPtr.Zero Then
            LoadSettings(h, fccOut)
            Dim ret As UInt32
            Dim q As UInt32 = 0
            ret = GetQuality(h, q)
            msvfw32.ICClose(h)
            If ret = 0 Then
                Return q
            End If
        End If
        Return 0
    End Function

    ''' <summary>
    ''' The first ICM_GETSTATE call with no buffer returns the state size, and the second fills the
    ''' buffer. The result is an empty array when the codec has no state or the fill fails.
    ''' </summary>
    Private Shared Function GetState(ByVal h As IntPtr) As Byte()
        Dim result() As Byte = {}
        Dim sz As Int32 = msvfw32.ICSendMessage(h, &H5000, IntPtr.Zero, IntPtr.Zero) 'ICM_GETSTATE
        If sz > 0 Then
            Dim p As IntPtr = Marshal.AllocCoTaskMem(sz)
            Try
                Dim ret As Int32 = msvfw32.ICSendMessage(h, &H5000, p, sz) 'ICM_GETSTATE
                If ret = 0 Then
                    ReDim result(sz - 1)
                    Marshal.Copy(p, result, 0, result.Length)
                End If
            Finally
                Marshal.FreeCoTaskMem(p)
            End Try
        End If
        Return result
    End Function

    Private Shared Sub SetState(ByVal h As IntPtr, ByVal state() As Byte)
        If Not state Is Nothing AndAlso state.Length > 0 Then
            Dim p As IntPtr = Marshal.AllocCoTaskMem(state.Length)
            Try
                Marshal.Copy(state, 0, p, state.Length)
                ' The result is ignored. A codec that rejects the state keeps its previous
                ' settings.
                Dim ret As Int32 = msvfw32.ICSendMessage(h, &H5001, p, state.Length) 'ICM_SETSTATE
            Finally
                Marshal.FreeCoTaskMem(p)
            End Try
        End If
    End Sub

    Private Shared Sub LoadSettings(ByVal h As IntPtr, ByVal fourCC As Int32)
        ' The FourCC is turned back into its four ASCII characters to name the registry value.
        Dim sfourCC As String = System.Text.Encoding.ASCII.GetString(BitConverter.GetBytes(fourCC))
        Dim state() As Byte = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\calneRel", sfourCC, Nothing)
        ' Binary codec state takes priority. The stored quality is used only when no state was
        ' saved, and only if it is in the range 1 to 10000.
        If Not state Is Nothing AndAlso state.Length > 0 Then
            SetState(h, state)
        Else
            Dim q As UInt32 = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\calneRel", sfourCC & ".Quality", 0)
            If q > 0 And q <= 10000 Then
                SetQuality(h, q)
            End If
        End If
    End Sub

    Private Shared Sub SaveSettings(ByVal h As IntPtr, ByVal fourCC As Int32)
        Dim state() As Byte = GetState(h)
        Dim sfourCC As String = System.Text.Encoding.ASCII.GetString(BitConverter.GetBytes(fourCC))

        ' Mirrors LoadSettings. The full state is saved when the codec provides one, and otherwise
        ' the current quality is saved if it can be read.
        If Not state Is Nothing AndAlso state.Length > 0 Then

            Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Software\calneRel", sfourCC, state, Microsoft.Win32.RegistryValueKind.Binary)
        Else
            Dim q As UInt32 = 0
            If GetQuality(h, q) = 0 Then
                Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Software\calneRel", sfourCC & ".Quality", q, Microsoft.Win32.RegistryValueKind.DWord)
            End If
        End If
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Each handle and pointer is zeroed after release, and the flag is set afterwards, so
        ' later Dispose calls do nothing. This covers the constructor's failure path.
        If Not Me.disposedValue Then
            If Not m_Handle = IntPtr.Zero Then
                Dim ret As Int32 = msvfw32.ICClose(m_Handle)
                m_Handle = IntPtr.Zero
            End If
            If Not m_Input = IntPtr.Zero Then
                Marshal.FreeCoTaskMem(m_Input)
                m_Input = IntPtr.Zero
            End If
            If Not m_Output = IntPtr.Zero Then
                Marshal.FreeCoTaskMem(m_Output)
                m_Output = IntPtr.Zero
            End If
            If Not m_OutputC = IntPtr.Zero Then
                Marshal.FreeCoTaskMem(m_OutputC)
                m_OutputC = IntPtr.Zero
            End If
            If Not m_UYVY2YUY2Converter Is Nothing Then
                m_UYVY2YUY2Converter.Dispose()
                m_UYVY2YUY2Converter = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
