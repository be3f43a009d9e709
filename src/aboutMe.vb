''' <summary>
''' About window: what the add-in is, its version and where to get support.
''' </summary>
Public Class aboutMe
End Class
