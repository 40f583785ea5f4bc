' The user's option groups (classes whose properties carry a Settings key) read from and written to the settings table.
Imports System.Reflection
Imports OM.Common
Imports OM.OMDB

''' <summary>
''' Every Get member returns a fresh object built by Load, and every Set member writes all stored
''' properties of its object through Save. ToggleHidePhoto is the only member here that names a key
''' itself.
''' </summary>
Friend Module UserSettings

    ''' <summary>Drops the settings copy held in memory, so the next read comes from the database.</summary>
    Public Sub InitMemorySettings()
        OMRepository.ClearSettingsFromMemory()
    End Sub

    ''' <summary>(key, big value) of each stored property: its Settings attribute, else (for classes without any) its name.</summary>
    Private Function SettingProperties(t As Type) As List(Of KeyValuePair(Of PropertyInfo, SettingsAttribute))
        Dim result As New List(Of KeyValuePair(Of PropertyInfo, SettingsAttribute))
        ' Only public instance properties that can be both read and written, and that take no
        ' index, are stored.
        Dim props = t.GetProperties(BindingFlags.Public Or BindingFlags.Instance).Where(Function(p) p.CanRead AndAlso p.CanWrite AndAlso p.GetIndexParameters().Length = 0).ToList()
        Dim withAttr = props.Where(Function(p) p.GetCustomAttributes(GetType(SettingsAttribute), True).Length > 0).ToList()
        ' When any property carries a Settings attribute, only those properties are stored.
        ' Otherwise each property is stored under its own name, with the attribute's other fields
        ' at their defaults. A class with an attributed A and a plain B stores only A.
        If withAttr.Count > 0 Then
            For Each p In withAttr
                ' Where a property has several Settings attributes, inherited ones included, the
                ' first one returned is used.
                result.Add(New KeyValuePair(Of PropertyInfo, SettingsAttribute)(p, CType(p.GetCustomAttributes(GetType(SettingsAttribute), True)(0), SettingsAttribute)))
            Next
        Else
            For Each p In props
                result.Add(New KeyValuePair(Of PropertyInfo, SettingsAttribute)(p, New SettingsAttribute With {.Type = p.Name}))
            Next
        End If
        Return result
    End Function

    Private Function ConvertValue(value As String, target As Type) As Object
        If target Is GetType(String) Then Return value
        If target Is GetType(Boolean) Then Return Func.CBoolean(value)
        If target.IsEnum Then
            Dim n As Long
            ' Enum text is tried as a number first, so "2" gives the value 2. Otherwise it must be
            ' a member name, matched in any case.
            If Long.TryParse(value, n) Then Return [Enum].ToObject(target, n)
            Return [Enum].Parse(target, value, True)
        End If
        ' Other types are converted with the invariant culture, so "1.5" reads as 1.5 whatever the
        ' regional settings. Text that does not convert throws, and Load catches that.
        Return Convert.ChangeType(value, target, Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Function ToText(value As Object) As String
        If value Is Nothing Then Return String.Empty
        ' Enums are written as their number, matching the numeric read tried first in
        ' ConvertValue. Other values use the invariant culture.
        If TypeOf value Is [Enum] Then Return CLng(value).ToString()
        Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A new T whose stored properties hold the saved values; a property without a saved value keeps its default.</summary>
    Private Function Load(Of T As New)() As T
        ' Defaults come from T's own initialisers, since a new T is created on each call.
        Dim options As New T
        For Each kv In SettingProperties(GetType(T))
            Dim p As PropertyInfo = kv.Key
            ' The default, in stored text form, is passed as the fallback. A stored value equal to
            ' it is skipped, so a property already holding that value is not converted again.
            Dim fallback As String = ToText(p.GetValue(options, Nothing))
            Dim value As String = Modcommon.OMDB.GetSettingsValue(kv.Value.Type, fallback, False)
            If value Is Nothing OrElse value = fallback Then Continue For
            Try
                ' A value that fails to convert is logged, and only that property keeps its
                ' default. The remaining properties still load.
                p.SetValue(options, ConvertValue(value, p.PropertyType), Nothing)
            Catch ex As Exception
                Func.LogData(ex)
            End Try
        Next
        Return options
    End Function

    Private Sub Save(options As Object)
        If options Is Nothing Then Exit Sub
        Dim list As New List(Of OM.OMDB.DTO.Settings)
        ' Every stored property is written, defaults included, and all of them go to the database
        ' in one SaveSettings call.
        For Each kv In SettingProperties(options.GetType())
            Dim text As String = ToText(kv.Key.GetValue(options, Nothing))
            ' A big value goes in BigValue with an empty Value. Any other value goes in Value.
            If kv.Value.IsBigValue Then
                list.Add(New OM.OMDB.DTO.Settings With {.Type = kv.Value.Type, .Value = String.Empty, .BigValue = text})
            Else
                list.Add(New OM.OMDB.DTO.Settings With {.Type = kv.Value.Type, .Value = text})
            End If
        Next
        Modcommon.OMDB.SaveSettings(list)
    End Sub

    ''' <summary>
    ''' The default main options are only read in this module.
    ''' </summary>
    Public Function GetDefaultMainOptions() As DefaultMainOptions
        Return Load(Of DefaultMainOptions)()
    End Function

    Public Function GetDefaultAttributes() As DefaultAttributes
        Return Load(Of DefaultAttributes)()
    End Function

    Public Sub SetDefaultAttributes(options As DefaultAttributes)
        Save(options)
    End Sub

    Public Function GetDisplayOptions() As DisplayOptions
        Return Load(Of DisplayOptions)()
    End Function

    Public Sub SetDisplayOptions(options As DisplayOptions)
        Save(options)
    End Sub

    Public Sub ToggleHidePhoto(hidePhoto As Boolean)
        ' Writes the single chkHidePhoto key as "True" or "False" instead of saving a whole
        ' options object.
        Modcommon.OMDB.SaveSettingstoDB("chkHidePhoto", hidePhoto.ToString())
    End Sub

    Public Function GetGeneralOptions() As GeneralOptions
        Return Load(Of GeneralOptions)()
    End Function

    Public Sub SetGeneralOptions(options As GeneralOptions)
        Save(options)
    End Sub

    Public Function GetChatOptions() As ChatOptions
        Return Load(Of ChatOptions)()
    End Function

    Public Sub SetChatOptions(options As ChatOptions)
        Save(options)
    End Sub

    Public Function GetChatToolRecentOption() As ChatToolOptions
        Return Load(Of ChatToolOptions)()
    End Function

    Public Sub SetChatToolRecentOption(options As ChatToolOptions)
        Save(options)
    End Sub

    Public Function GetChatTheme() As ChatThemeOptions
        Return Load(Of ChatThemeOptions)()
    End Function

    Public Function GetSoundOptions() As SoundOptions
        Return Load(Of SoundOptions)()
    End Function

    Public Sub SetSoundOptions(options As SoundOptions)
        Save(options)
    End Sub

    Public Function GetRemoteDesktopOptions() As RemoteDesktopOptions
        Return Load(Of RemoteDesktopOptions)()
    End Function

    Public Sub SetRemoteDesktopOptions(options As RemoteDesktopOptions)
        Save(options)
    End Sub

    Public Function GetVoiceChatOptions() As VoiceChatOptions
        Return Load(Of VoiceChatOptions)()
    End Function

    Public Sub SetVoiceChatOptions(options As VoiceChatOptions)
        Save(options)
    End Sub

    Public Function GetVoiceChatSuccessDeviceOptions() As VoiceChatSuccessDeviceOptions
        Return Load(Of VoiceChatSuccessDeviceOptions)()
    End Function

    Public Sub SetVoiceChatSuccessDeviceOptions(options As VoiceChatSuccessDeviceOptions)
        Save(options)
    End Sub

    Public Function GetVideoChatOptions() As VideochatOptions
        Return Load(Of VideochatOptions)()
    End Function

    Public Sub SetvideochatOptions(options As VideochatOptions)
        Save(options)
    End Sub

    Public Function GetUpdateClientOptions() As OM.Common.DTO.UpdateClientOptions
        Return Load(Of OM.Common.DTO.UpdateClientOptions)()
    End Function

    Public Sub SetUpdateClientOptions(options As OM.Common.DTO.UpdateClientOptions)
        Save(options)
    End Sub

    Public Function GetSortOptions() As SortOptions
        Return Load(Of SortOptions)()
    End Function

    Public Sub SetSortOptions(options As SortOptions)
        Save(options)
    End Sub

    Public Function GetFavouriteGroups() As FavouriteGroups
        Return Load(Of FavouriteGroups)()
    End Function

    Public Sub SetFavouriteGroups(options As FavouriteGroups)
        Save(options)
    End Sub

    Public Function GetScreenClipperOptions() As ScreenClipperOptions
        Return Load(Of ScreenClipperOptions)()
    End Function

    Public Sub SetScreenClipperOptions(options As ScreenClipperOptions)
        Save(options)
    End Sub

    Public Function GetOutputPluginOptions() As OutputPluginAttributes
        Return Load(Of OutputPluginAttributes)()
    End Function

    ''' <summary>
    ''' Loads the same OutputPluginAttributes type as GetOutputPluginOptions, so both return the
    ''' same saved values.
    ''' </summary>
    Public Function GetStandAloneOutputPlugins() As OutputPluginAttributes
        Return Load(Of OutputPluginAttributes)()
    End Function

    Public Function GetUpdatedDatesAttributes() As UpdatedDatesAttributes
        Return Load(Of UpdatedDatesAttributes)()
    End Function

    ''' <summary>
    ''' Called on a pool thread by frmMain.UpdateServerSettings with the connection's dates and the
    ''' server version.
    ''' </summary>
    Public Sub SetServerOptions(options As ServerAttributes)
        Save(options)
    End Sub

    ''' <summary>Stores the options of an imported settings file.</summary>
    Public Sub SetSettingsOptions(options As SettingsOption)
        Save(options)
    End Sub
End Module
