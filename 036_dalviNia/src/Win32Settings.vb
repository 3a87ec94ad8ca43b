''' <summary>
''' Keeps the settings under HKEY_CURRENT_USER\Software\dalviNia. A missing value keeps its default.
''' </summary>
Public Class Win32Settings
    Inherits DesktopSettingsBase

    ''' <summary>
    ''' Path relative to HKEY_CURRENT_USER; Load only opens it, and Save creates it when it is
    ''' absent.
    ''' </summary>
    Private Const KEY As String = "Software\dalviNia"

    Public Overrides Sub Load()
        Using k As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(KEY)
            If k Is Nothing Then Return
            ' Save writes Booleans as the strings "True" or "False", and CBool turns those strings
            ' back into Booleans; a missing value yields the current field, so the default passes
            ' through unchanged.
            m_ShowCursor = CBool(k.GetValue("ShowCursor", m_ShowCursor))
            m_AudioDevice = CStr(k.GetValue("AudioDevice", m_AudioDevice))
            ' The rate is stored as an invariant-culture string so that a value such as 29.97
            ' reads back the same under any user locale, and not as "29,97". The default is
            ' formatted the same way so that Single.Parse sees one format in both cases.
            m_MaximumFrameRate = Single.Parse(CStr(k.GetValue("MaximumFrameRate", m_MaximumFrameRate.ToString(Globalization.CultureInfo.InvariantCulture))), Globalization.CultureInfo.InvariantCulture)
            m_Minimise = CBool(k.GetValue("Minimise", m_Minimise))
            m_GPU = CBool(k.GetValue("GPU", m_GPU))
            m_AudioOnly = CBool(k.GetValue("AudioOnly", m_AudioOnly))
        End Using
    End Sub

    Public Overrides Sub Save()
        ' CreateSubKey opens the key if it exists and creates it otherwise, so the first Save also
        ' makes the key that Load looks for.
        Using k As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(KEY)
            k.SetValue("ShowCursor", m_ShowCursor.ToString())
            k.SetValue("AudioDevice", m_AudioDevice)
            k.SetValue("MaximumFrameRate", m_MaximumFrameRate.ToString(Globalization.CultureInfo.InvariantCulture))
            k.SetValue("Minimise", m_Minimise.ToString())
            k.SetValue("GPU", m_GPU.ToString())
            k.SetValue("AudioOnly", m_AudioOnly.ToString())
        End Using
    End Sub

End Class
