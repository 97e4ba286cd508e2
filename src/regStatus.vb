''' <summary>
''' Pairs a status name, which defaults to APP_ENABLED, with a Boolean value.
''' </summary>
Public Class regStatus
    Public status As String = "APP_ENABLED"
    Public value As Boolean
End Class
