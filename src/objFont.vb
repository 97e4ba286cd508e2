''' <summary>
''' Holds a font family, a Double size and four Boolean style flags.
''' </summary>
Public Class objFont
    Public font_family As String
    Public font_size As Double
    Public strikeout As Boolean
    Public underline As Boolean
    Public bold As Boolean
    Public italic As Boolean
End Class
