''' <summary>
''' Win32 WinEvent codes: system events at the low end, object events from &amp;H8000.
''' </summary>
Public Enum SystemEvents As UInteger

    EVENT_SYSTEM_FOREGROUND = &H3
    EVENT_SYSTEM_CAPTURESTART = &H8

    EVENT_OBJECT_CREATE = &H8000
    EVENT_OBJECT_DESTROY = &H8001
    EVENT_OBJECT_FOCUS = &H8005

End Enum
