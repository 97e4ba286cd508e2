Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

' The pages reach the program only through window.external, and the program reaches them only through
' InvokeScript: both sides must name what the other has.
Public Class PageTests
    ''' <summary>
    ''' Pages, the script and the images are read from the build output folder beside the test
    ''' assembly.
    ''' </summary>
    Private ReadOnly folder As String = AppDomain.CurrentDomain.BaseDirectory

    <Fact>
    Public Sub PagesCallWhatTheProgramHasAndDefineWhatItInvokes()
        ' hiselect.js and the four views held as resources are scanned as one text, since handlers
        ' and external calls can sit in either.
        Dim resources As New Resources.ResourceManager("HiSelect.Resources", GetType(mainFrm).Assembly)
        Dim script As String = File.ReadAllText(Path.Combine(folder, "template", "hiselect.js"))
        Dim text As String = script
        For Each view As String In {"entry", "setting", "actlist", "actwelcome"}
            text &= resources.GetString(view)
        Next
        For Each page As String In {"template", "register", "acts", "welcomepg"}
            Assert.Contains("<script src=""template/hiselect.js"">", File.ReadAllText(Path.Combine(folder, page & ".html")))
        Next
        For i As Integer = 0 To 4
            Assert.True(File.Exists(Path.Combine(folder, "template", "img", "user" & i & ".png")))
        Next

        ' The program calls these through InvokeScript, so hiselect.js itself must define each of
        ' them.
        For Each name As String In {"openProgress", "updateProgress", "closeProgress", "refreshStatus", "mControl"}
            Assert.Contains("function " & name & "(", script)
        Next
        For Each handler As Match In Regex.Matches(text, "onclick=""(\w+)\(")
            Assert.Contains("function " & handler.Groups(1).Value & "(", script)
        Next

        ' For each window.external call, mainFrm needs a public method of that name. The call's
        ' argument count must lie between that method's required and total parameter counts.
        For Each used As Match In Regex.Matches(text, "window\.external\.(\w+)\(")
            Dim member As Reflection.MethodInfo = GetType(mainFrm).GetMethod(used.Groups(1).Value)
            Assert.True(member IsNot Nothing, used.Value & " names no public member of mainFrm")
            Dim params = member.GetParameters
            Assert.InRange(CountArguments(text, used.Index + used.Length), params.Count(Function(p) Not p.IsOptional), params.Length)
        Next
    End Sub

    ' The arguments of the call whose "(" ends just before start.
    Private Function CountArguments(text As String, start As Integer) As Integer
        ' Counts top-level commas after the opening "(". Brackets and braces raise the depth, so
        ' commas inside nested calls, objects or arrays are skipped. The first non-space character
        ' sets the count to 1, so an empty call gives 0. For example, a, {b:1, c:2}) gives 2.
        Dim depth As Integer = 0, count As Integer = 0
        For i As Integer = start To text.Length - 1
            Dim c As Char = text(i)
            If c = "("c OrElse c = "{"c OrElse c = "["c Then depth += 1
            If c = ")"c OrElse c = "}"c OrElse c = "]"c Then depth -= 1
            ' The ")" that closes the call drops the depth below zero and ends the count.
            If depth < 0 Then Return count
            If count = 0 AndAlso Not Char.IsWhiteSpace(c) Then count = 1
            If depth = 0 AndAlso c = ","c Then count += 1
        Next
        ' This is reached only when the text ends before the call is closed.
        Return count
    End Function
End Class
