''' <summary>
''' Lists message channels, where Both (3) equals SMS Or Email as bit values.
''' </summary>
Public Enum MessageTtype As Integer
    SMS = 1
    Email = 2
    Both = 3
End Enum
