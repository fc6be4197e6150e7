''' <summary>
''' Four kinds of notification outcome, from Success and Failure to Warning and Info.
''' </summary>
Public Enum NotificationType
    Success
    Failure
    Warning
    Info
End Enum
