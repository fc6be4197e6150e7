Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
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

    ''' <summary>
    ''' Draws the shapes' outlines into an enhanced metafile and puts it on the system clipboard,
    ''' so other programs can paste them as vector art. Mono has neither user32 nor EMF recording,
    ''' so there the system clipboard is left as it was.
    ''' </summary>
    Public Sub CopyShapesToClipboard(shapes As List(Of PolylineShape), model As DrawingModel)
        If Type.GetType("Mono.Runtime") IsNot Nothing Then Return

        Dim bounds = GeometryUtils_Core.CalculateShapeListBounds(shapes)
        ' Room for the pen on the outer edges.
        bounds.Inflate(1.0F, 1.0F)
        Dim hEmf As IntPtr
        Using screenGraphics = Graphics.FromHwnd(IntPtr.Zero)
            Dim hdc = screenGraphics.GetHdc()
            ' The screen is only the reference device; it is released once the recording exists.
            Using emf As New Metafile(hdc, New RectangleF(0, 0, bounds.Width, bounds.Height), MetafileFrameUnit.Pixel, EmfType.EmfPlusDual)
                screenGraphics.ReleaseHdc(hdc)
                Using g = Graphics.FromImage(emf), pen As New Pen(COMPLETED_COLOR, 1.0F)
                    g.SmoothingMode = SmoothingMode.AntiAlias
                    g.TranslateTransform(-bounds.X, -bounds.Y)
                    For Each shape In shapes
                        Using path = PathBuilder.BuildPathFromShape(shape, model)
                            g.DrawPath(pen, path)
                        End Using
                    Next
                End Using
                ' The Metafile gives up the handle here; from now on the clipboard or
                ' DeleteEnhMetaFile frees it.
                hEmf = emf.GetHenhmetafile()
            End Using
        End Using

        ' The clipboard needs an owner window: opened without one, EmptyClipboard leaves no owner
        ' and SetClipboardData fails.
        If OpenClipboard(If(Form.ActiveForm?.Handle, IntPtr.Zero)) Then
            EmptyClipboard()
            ' On success the clipboard owns the handle.
            If SetClipboardData(CF_ENHMETAFILE, hEmf) = IntPtr.Zero Then DeleteEnhMetaFile(hEmf)
            CloseClipboard()
        Else
            DeleteEnhMetaFile(hEmf)
        End If
    End Sub

End Module
