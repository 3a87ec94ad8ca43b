' Hands tally states to an external program whose path is read from the registry. Send joins the
' states into a digit string and starts the program with it as one quoted argument, only when the
' string differs from the last one sent, reusing a single Process object for every run.
Imports Microsoft.Win32
Imports System.IO
Imports System.Text
Imports System.Diagnostics
Imports System.Threading.Thread
Imports System.Runtime.CompilerServices


Friend Class TallyLightsLLC
    Inherits TallyLightsBase
    Dim m_Process As Process
    Dim m_Last As String = ""
    Dim m_Started As Boolean = False


    Public Overrides Sub Send(state() As Integer)
        If (state Is Nothing) Then
            Return
        End If
        Dim _state As New StringBuilder
        Dim i As Integer
        For i = 0 To state.Length - 1
            _state.Append(state(i))
        Next
        ' States {1, 0, 2, 0, 0, 0, 0, 0} become "10200000".
        Dim szstate As String = _state.ToString
        If (m_Last <> szstate) Then
            ' m_Started guards HasExited, which throws on a never-started Process; a still-running
            ' previous run gets up to 200 ms before Start is called again.
            If (m_Started) Then
                If Not (m_Process.HasExited) Then
                    m_Process.WaitForExit(200)
                End If
            End If
            m_Process.StartInfo.Arguments = """" & szstate & """"
            If (m_Process.Start) Then m_Started = True
            m_Last = szstate
        End If
    End Sub

    Private Shared Function GetPath() As String
        ' A missing key yields Nothing and a missing value the empty default; both fail the check
        ' below, as does a path to no file.
        Dim m As String = CStr(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\Software\vMix\Tally", "TallyLights_LLC", ""))
        If (Not String.IsNullOrEmpty(m) AndAlso File.Exists(m)) Then
            Return m
        End If
        Return Nothing
    End Function

    Public Shared Function Create(ByRef t As TallyLightsLLC) As Boolean
        Dim m As String
        m = TallyLightsLLC.GetPath()
        If m IsNot Nothing Then
            t = New TallyLightsLLC(m)
            Return True
        End If
        Return False
    End Function

    Public Sub New(szPath As String)
        If (szPath Is Nothing) Then Return
        Me.m_Process = New Process
        With Me.m_Process.StartInfo
            .FileName = szPath
            .UseShellExecute = False
            .CreateNoWindow = True
            .WindowStyle = ProcessWindowStyle.Hidden
        End With
    End Sub
End Class
