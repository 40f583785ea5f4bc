' Flashes a window's taskbar button (FlashWindowEx) to draw attention; StopWin ends it.
Imports System.Runtime.InteropServices

Public Module FlashWin
    ''' <summary>
    ''' Number of flashes FlashMe uses when not flashing continuously.
    ''' </summary>
    Public Const FLASH_COUNT As UInteger = 5
    Private Const FLASHW_STOP As UInteger = 0
    ''' <summary>
    ''' FLASHW_ALL flashes both the caption and the taskbar button; adding FLASHW_TIMERNOFG keeps it
    ''' flashing until the window comes to the foreground.
    ''' </summary>
    Private Const FLASHW_ALL As UInteger = 3
    Private Const FLASHW_TIMERNOFG As UInteger = 12

    <StructLayout(LayoutKind.Sequential)>
    Private Structure FLASHWINFO
        Public cbSize As UInteger
        Public hwnd As IntPtr
        Public dwFlags As UInteger
        Public uCount As UInteger
        Public dwTimeout As UInteger
    End Structure

    <DllImport("user32.dll")>
    Private Function FlashWindowEx(ByRef pwfi As FLASHWINFO) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    Private Function CallFlash(hwnd As IntPtr, flags As UInteger, count As UInteger) As Boolean
        Dim fi As New FLASHWINFO With {.hwnd = hwnd, .dwFlags = flags, .uCount = count, .dwTimeout = 0}
        ' FlashWindowEx needs cbSize set to the structure's own size; dwTimeout 0 makes it use the
        ' system cursor blink rate.
        fi.cbSize = CUInt(Marshal.SizeOf(fi))
        Try
            ' The Win32 call returns the window's state before the call (whether it was active),
            ' not whether the flash worked.
            Return FlashWindowEx(fi)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            Return False
        End Try
    End Function

    ''' <summary>Flashes count times.</summary>
    Public Function Flash(hwnd As IntPtr, count As UInteger) As Boolean
        Return CallFlash(hwnd, FLASHW_ALL, count)
    End Function

    ''' <summary>Flashes until the window comes to the foreground (continuous) or FLASH_COUNT times.</summary>
    Public Function FlashMe(hwnd As IntPtr, continuous As Boolean) As Boolean
        If continuous Then Return CallFlash(hwnd, FLASHW_ALL Or FLASHW_TIMERNOFG, UInteger.MaxValue)
        Return CallFlash(hwnd, FLASHW_ALL, FLASH_COUNT)
    End Function

    Public Function StopWin(hwnd As IntPtr) As Boolean
        ' FLASHW_STOP ends any flashing and returns the window to its normal look.
        Return CallFlash(hwnd, FLASHW_STOP, 0)
    End Function
End Module
