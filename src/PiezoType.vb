''' <summary>
''' The communicationMethod that clsPiezo's constructor takes.
''' </summary>
Public Enum PiezoType
    USB = 1
End Enum
