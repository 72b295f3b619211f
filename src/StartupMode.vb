''' <summary>
''' Startup display choice: never, always, or only at Windows startup.
''' </summary>
Public Enum StartupMode
    DoNotShow = 0
    Show = 1
    ShowOnlyWhenStartWithWindows = 2
End Enum
