''' <summary>
''' Holds one word's text together with its start and end times.
''' </summary>
Public Class WordItem
    Public Property StartTime As Double
    Public Property EndTime As Double
    Public Property Word As String
End Class
