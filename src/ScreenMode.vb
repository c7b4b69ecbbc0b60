''' <summary>
''' What mouse moves do on a CadControl: report and snap, or pan while the middle button is down.
''' </summary>
Friend Enum ScreenMode
    Normal
    Pan
End Enum
