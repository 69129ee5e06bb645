''' <summary>
''' The modeSelect of clsPiezo.MovePiezoAbsolute: Open moves in closed loop with "Pt".
''' </summary>
Public Enum SyncPosition
    Open = 0
End Enum
