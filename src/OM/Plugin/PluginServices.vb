' The framework's entry points for plugin instances, stand-alone plugin windows and plugin messages
' (OM.Plugin.PluginServices, OM.Plugin.MessageGrabber); they hand on to the program's PluginServices
' and MessageGrabber. PluginServices is a module, so files importing OM.Plugin call its members unqualified.
Namespace Global.OM.Plugin
    Public Module PluginServices
        Public Function CreateInstance(assemblePath As String, className As String) As Object
            Return Global.TortaTro.PluginServices.CreateInstance(assemblePath, className)
        End Function

        Public Function CreateInstance(assemblePath As String, className As String, arg1 As String) As Object
            Return Global.TortaTro.PluginServices.CreateInstance(assemblePath, className, arg1)
        End Function

        Public Function GetPlugin(name As String) As Global.TortaTro.OutputPlugin
            Return Global.TortaTro.PluginServices.GetPlugin(name)
        End Function

        Public Sub AddPlugin(name As String, fPlugin As Global.TortaTro.OutputPlugin)
            Global.TortaTro.PluginServices.AddPlugin(name, fPlugin)
        End Sub

        Public Sub RemovePlugin(name As String)
            Global.TortaTro.PluginServices.RemovePlugin(name)
        End Sub

        Public Sub AddStandAlonePlugin(plugin As String)
            Global.TortaTro.PluginServices.AddStandAlonePlugin(plugin)
        End Sub

        Public Sub RemoveStandAlonePlugin(plugin As String)
            Global.TortaTro.PluginServices.RemoveStandAlonePlugin(plugin)
        End Sub

        Public Function CheckExistsStandAlonePlugin(plugin As String) As Boolean
            Return Global.TortaTro.PluginServices.CheckExistsStandAlonePlugin(plugin)
        End Function

        Public Sub OpenWallStandAlonePlugin(plugin As String, Optional needHidden As Boolean = True)
            Global.TortaTro.PluginServices.OpenWallStandAlonePlugin(plugin, needHidden)
        End Sub

        Public Sub SendMessageToPlugin(pluginName As String, msg As OM.Packet.protocol.client.Message)
            Global.TortaTro.PluginServices.SendMessageToPlugin(pluginName, msg)
        End Sub
    End Module

    ''' <summary>The framework's helpers (named OM.Plugin.Func by callers; that name would clash with OM.Common.Func).</summary>
    Public Module PluginFunc
        <Runtime.InteropServices.DllImport("kernel32.dll")>
        Private Function SetProcessWorkingSetSize(process As IntPtr, minSize As IntPtr, maxSize As IntPtr) As Boolean
        End Function

        ''' <summary>Frees memory after a plugin screen was replaced: full collection, then the working set is trimmed where the system allows it.</summary>
        Public Sub FlushMemory()
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.Collect()
            Try
                SetProcessWorkingSetSize(Process.GetCurrentProcess().Handle, New IntPtr(-1), New IntPtr(-1))
            Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            End Try
        End Sub
    End Module

    Public NotInheritable Class MessageGrabber
        ''' <summary>Hands the element to the plugin whose id it carries ("pluginid").</summary>
        Public Shared Sub OnElement(msg As OM.Packet.protocol.Element)
            Global.TortaTro.MessageGrabber.OnElement(msg)
        End Sub
    End Class
End Namespace
