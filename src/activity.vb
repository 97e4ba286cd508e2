''' <summary>
''' Public fields into which the tests read each activity from the program's JSON.
''' </summary>
Public Class activity
    Public key As Integer
    Public type As Integer
    Public name As String
    Public description As String
    Public createat As String
    Public repeat As Integer
    Public trial As Integer
End Class
