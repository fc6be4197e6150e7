''' <summary>
''' Provides comprehensive debugging utilities for the LineBendDrawer application.
''' This module contains static methods for logging mouse and keyboard input events,
''' drawing errors, and physics simulation debugging output. All methods are conditionally
''' compiled using the DEBUG directive to ensure they have no performance impact in release builds.
''' </summary>
Public Module AppDebug

    ''' <summary>
    ''' Logs mouse button down events with coordinate information in both world and screen space.
    ''' Provides detailed tracking of mouse interactions including exact coordinates and button state.
    ''' This method is only active in DEBUG builds to avoid performance overhead in production.
    ''' </summary>
    <Conditional("DEBUG")>
    Public Sub LogMouseDown(sender As String, e As MouseEventArgs, worldPos As PointF, screenPos As Point)
        ' The Conditional("DEBUG") attribute makes the compiler drop every call to this method in
        ' builds without DEBUG, including the evaluation of its arguments. The millisecond
        ' timestamp keeps rapid mouse events in a readable order.
        Console.WriteLine($"[{DateTime.Now:HH:mm:ss.fff}] MouseDown on {sender}: Button={e.Button}, ScreenPos=({screenPos.X},{screenPos.Y}), WorldPos=({worldPos.X:F2},{worldPos.Y:F2})")
    End Sub


    ''' <summary>
    ''' Logs mouse button up events with coordinate information in both world and screen space.
    ''' Provides detailed tracking of mouse release events including final coordinates and button state.
    ''' This method is only active in DEBUG builds to avoid performance overhead in production.
    ''' </summary>
    <Conditional("DEBUG")>
    Public Sub LogMouseUp(sender As String, e As MouseEventArgs, worldPos As PointF, screenPos As Point)
        ' Same format as LogMouseDown, so down and up lines pair up by screen and world position.
        Console.WriteLine($"[{DateTime.Now:HH:mm:ss.fff}] MouseUp on {sender}: Button={e.Button}, ScreenPos=({screenPos.X},{screenPos.Y}), WorldPos=({worldPos.X:F2},{worldPos.Y:F2})")
    End Sub


    ''' <summary>
    ''' Logs keyboard events with key and modifier information for debugging input handling.
    ''' Tracks both key press events and current modifier key state (Ctrl, Alt, Shift).
    ''' This method is only active in DEBUG builds to avoid performance overhead in production.
    ''' </summary>
    <Conditional("DEBUG")>
    Public Sub LogKeyEvent(sender As String, eventType As String, e As KeyEventArgs)
        ' Modifiers comes from the event arguments, so it reflects the keys at the moment of the
        ' event rather than at the moment of logging.
        Console.WriteLine($"[{DateTime.Now:HH:mm:ss.fff}] {eventType} on {sender}: Key={e.KeyCode}, Modifiers={e.Modifiers}")
    End Sub


    ''' <summary>
    ''' Logs detailed information about drawing errors including exception details, shape type, and coordinates.
    ''' Critical for debugging rendering issues and identifying problematic shapes or drawing operations.
    ''' This method is only active in DEBUG builds to avoid performance overhead in production.
    ''' </summary>
    <Conditional("DEBUG")>
    Public Sub LogDrawError(ex As Exception, shapeType As String)
        ' Only the message is written, not the stack trace, so tell failing shapes apart by
        ' shapeType.
        Console.WriteLine($"[{DateTime.Now:HH:mm:ss.fff}] Error drawing {shapeType}: {ex.Message}")
    End Sub


End Module
