''' <summary>
''' Describes the active worksheet; aboutSheet_fun sets the texts for the sheets it knows.
''' </summary>
Public Class aboutSheet
End Class
