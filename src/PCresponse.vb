''' <summary>
''' Holds a status text, a message and a new-response flag, alongside seven integer status codes
''' numbered 0 to 6.
''' </summary>
Public Class PCresponse
    Public Const STATUS_SETTING As Integer = 0
    Public Const STATUS_SYS_READY As Integer = 1
    Public Const STATUS_ACTIVITY_READY As Integer = 2
    Public Const STATUS_ACTIVITY_GOING As Integer = 3
    Public Const STATUS_ACTIVITY_PAUSE As Integer = 4
    Public Const STATUS_ACTIVITY_PAUSE_RESULT As Integer = 5
    Public Const STATUS_SMS As Integer = 6

    Public status As String
    Public msg As String
    ''' <summary>
    ''' Starts as False for each new instance.
    ''' </summary>
    Public newresponse As Boolean = False
End Class
