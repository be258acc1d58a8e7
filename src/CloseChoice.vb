''' <summary>
''' Options for what closing does: ask each time, keep running, or quit.
''' </summary>
Public Enum CloseChoice
Ask
KeepRunning
Quit
End Enum
