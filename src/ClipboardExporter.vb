Imports System.Runtime.InteropServices

''' <summary>
''' Declares the Win32 clipboard and GDI calls needed to place an enhanced metafile handle on the
''' clipboard.
''' </summary>
Public Module ClipboardExporter

    ''' <summary>
    ''' SetLastError lets a failed call be read back through Marshal.GetLastWin32Error.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True)>
    Private Function OpenClipboard(ByVal hWndNewOpen As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Function EmptyClipboard() As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Function SetClipboardData(ByVal wFormat As UInteger, ByVal hMem As IntPtr) As IntPtr
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Function CloseClipboard() As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    <DllImport("gdi32.dll", SetLastError:=True)>
    Private Function DeleteEnhMetaFile(ByVal hemf As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    ''' <summary>
    ''' Standard Win32 clipboard format id for enhanced metafile handles.
    ''' </summary>
    Private Const CF_ENHMETAFILE As UInteger = 14

End Module
