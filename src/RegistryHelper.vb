' Per-user registry store of the program: HKCU\Software\<product>\<section>, plus the Windows start-up (Run) key.
Imports Microsoft.Win32
Imports OM.Common

''' <summary>
''' Sections that map to fixed registry keys outside the program's own root. CurrentVersion maps to
''' the Windows Run key, so a value set there sits in the current user's start-up list.
''' </summary>
Public Enum RegistryEnum
    CurrentVersion = 0
End Enum

''' <summary>
''' Value names that callers pass to GetValue and SetValue. In the shown code, DarkTheme and
''' ShowForgotPassword are read and written under the "Settings" section.
''' </summary>
Public NotInheritable Class RegistryKeyword
    Public Const LinkserverIP As String = "LinkserverIP"
    Public Const LinkserverUsername As String = "LinkserverUsername"
    Public Const LinkserverPassword As String = "LinkserverPassword"
    Public Const SavePassword As String = "SavePassword"
    Public Const WinAuth As String = "WinAuth"
    Public Const IsSSLWebApi As String = "IsSSLWebApi"
    Public Const WebApiPort As String = "WebApiPort"
    Public Const UserID As String = "UserID"
    Public Const Previous_TortaTro As String = "Previous_TortaTro"
    Public Const TORTATRO As String = "TortaTro"
    Public Const DefaultViewWidth As String = "DefaultViewWidth"
    Public Const CenterSplitterWidth As String = "CenterSplitterWidth"
    Public Const MainWidth As String = "MainWidth"
    Public Const MainHeight As String = "MainHeight"
    Public Const MainRightWidth As String = "MainRightWidth"
    Public Const MainLocationX As String = "MainLocationX"
    Public Const MainLocationY As String = "MainLocationY"
    Public Const DarkTheme As String = "DarkTheme"
    Public Const ShowForgotPassword As String = "ShowForgotPassword"
End Class

Public NotInheritable Class RegistryHelper
    Private Const RUN_KEY As String = "Software\Microsoft\Windows\CurrentVersion\Run"
    Private Const EMULATION_KEY As String = "Software\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION"

    ''' <summary>
    ''' PRODUCT_NAME gives the root, so the section "Settings" resolves to
    ''' Software\&lt;PRODUCT_NAME&gt;\Settings under HKEY_CURRENT_USER.
    ''' </summary>
    Private Shared Function RootPath() As String
        Return "Software\" & PRODUCT_NAME
    End Function

    Private Shared Function SectionPath(section As String) As String
        Return RootPath() & "\" & section
    End Function

    ''' <summary>
    ''' Any RegistryEnum value without a Case here throws ArgumentOutOfRangeException, so a new enum
    ''' member needs its own path added here.
    ''' </summary>
    Private Shared Function SectionPath(section As RegistryEnum) As String
        Select Case section
            Case RegistryEnum.CurrentVersion
                Return RUN_KEY
        End Select
        Throw New ArgumentOutOfRangeException(NameOf(section))
    End Function

    ''' <summary>Makes sure the program's own key exists.</summary>
    Public Shared Sub Init()
        Try
            ' CreateSubKey opens the key or creates it. The handle is disposed at once because
            ' only the key's existence matters. Any failure is logged and not rethrown.
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(RootPath())
            End Using
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    Private Shared Function ReadValue(path As String, name As String, defaultValue As Object) As Object
        ' The key is opened read-only. A missing key gives defaultValue without an exception, and
        ' RegistryKey.GetValue does the same for a missing value.
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(path)
            If key Is Nothing Then Return defaultValue
            Return key.GetValue(name, defaultValue)
        End Using
    End Function

    Private Shared Sub WriteValue(path As String, name As String, value As Object)
        ' CreateSubKey creates any missing key on the path. The value is always stored as text, so
        ' True is stored as "True" and Nothing as an empty string. Readers must convert the text
        ' back, as GetDarkTheme does with Func.CBoolean. Exceptions reach the caller.
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(path)
            key.SetValue(name, If(value Is Nothing, String.Empty, value.ToString()))
        End Using
    End Sub

    Private Shared Sub RemoveValue(path As String, name As String, throwOnMissingValue As Boolean)
        ' The key is opened writable because DeleteValue needs write access. A missing key throws
        ' ArgumentException only when throwOnMissingValue is set; otherwise nothing happens. A
        ' missing value is treated the same way by DeleteValue.
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(path, True)
            If key Is Nothing Then
                If throwOnMissingValue Then Throw New ArgumentException("Registry key not found: " & path)
                Return
            End If
            key.DeleteValue(name, throwOnMissingValue)
        End Using
    End Sub

    ''' <summary>
    ''' String sections live under the program's root. The RegistryEnum overloads below use the
    ''' fixed paths from SectionPath instead.
    ''' </summary>
    Public Shared Function GetValue(section As String, name As String, Optional defaultValue As Object = "") As Object
        Return ReadValue(SectionPath(section), name, defaultValue)
    End Function

    Public Shared Function GetValue(section As RegistryEnum, name As String, Optional defaultValue As Object = "") As Object
        Return ReadValue(SectionPath(section), name, defaultValue)
    End Function

    Public Shared Sub SetValue(section As String, name As String, value As Object)
        WriteValue(SectionPath(section), name, value)
    End Sub

    Public Shared Sub SetValue(section As RegistryEnum, name As String, value As Object)
        WriteValue(SectionPath(section), name, value)
    End Sub

    Public Shared Sub DeleteValue(section As String, name As String, Optional throwOnMissingValue As Boolean = False)
        RemoveValue(SectionPath(section), name, throwOnMissingValue)
    End Sub

    Public Shared Sub DeleteValue(section As RegistryEnum, name As String, Optional throwOnMissingValue As Boolean = False)
        RemoveValue(SectionPath(section), name, throwOnMissingValue)
    End Sub

    Public Shared Function GetDarkTheme() As Boolean
        Try
            ' A missing value gives the default False. The stored text "True" or "False" is
            ' converted back by Func.CBoolean. Any read or conversion error is logged and also
            ' gives False.
            Return Func.CBoolean(GetValue("Settings", RegistryKeyword.DarkTheme, False))
        Catch ex As Exception
            Func.LogData(ex)
            Return False
        End Try
    End Function

    Public Shared Sub SetDarkTheme(value As Boolean)
        ' There is no Try here, so a write failure reaches the caller, unlike
        ' SaveShowForgotPassword.
        SetValue("Settings", RegistryKeyword.DarkTheme, value)
    End Sub

    Public Shared Function GetShowForgotPassword() As Boolean
        Try
            Return Func.CBoolean(GetValue("Settings", RegistryKeyword.ShowForgotPassword, False))
        Catch ex As Exception
            Func.LogData(ex)
            Return False
        End Try
    End Function

    Public Shared Sub SaveShowForgotPassword(value As Boolean)
        Try
            SetValue("Settings", RegistryKeyword.ShowForgotPassword, value)
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub

    ''' <summary>Lets the embedded browser control of this exe render in the newest (IE11 edge) mode.</summary>
    Public Shared Sub WebBrowserVersionEmulation()
        Try
            ' Only the exe's file name is used as the value name, without its folder.
            Dim exeName As String = IO.Path.GetFileName(Application.ExecutablePath)
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(EMULATION_KEY)
                ' The setting is stored as a DWORD, not as text like WriteValue's values. Because
                ' it is under HKEY_CURRENT_USER, it applies only to the current user.
                key.SetValue(exeName, CInt(BrowserEmulationVersion.Version11Edge), RegistryValueKind.DWord)
            End Using
        Catch ex As Exception
            Func.LogData(ex)
        End Try
    End Sub
End Class
