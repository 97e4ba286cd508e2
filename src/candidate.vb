''' <summary>
''' Plain record of one candidate, as public fields with no behaviour.
''' </summary>
Public Class candidate
    Public id As Integer
    Public name As String
    Public photo As String
    Public note As String
End Class
