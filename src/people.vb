''' <summary>
''' Defines a full person record, a shorter form without activity or notes, and a page of full
''' records.
''' </summary>
Public Class people
    Public id As Integer
    Public activity_id As Integer
    Public name As String
    Public photo As String
    Public note As String
    Public complete_note As String
    Public black As Integer
End Class

Public Class simplePeople
    Public id As Integer
    Public name As String
    Public photo As String
    Public black As Integer
End Class

Public Class peoplePage
    ''' <summary>
    ''' Stays Nothing until an array is assigned.
    ''' </summary>
    Public peoples() As people
    Public pgNbr As Integer
    Public pgCount As Integer
    Public total As Integer
End Class
