''' <summary>
''' Pairs a DateTime with a String message in one mutable record.
''' </summary>
Public Class LogEntry
    Public Property Timestamp As DateTime
    Public Property Message As String
End Class
