Imports System.Data.SQLite
Imports System.IO
Imports System.Web.Script.Serialization
Imports System.Windows.Forms
Imports Xunit

' The program's jobs, called on a shown mainFrm as the page script calls them, each on its own copy of hiselect.db.
Public Class JobTests
    ''' <summary>
    ''' One serializer builds the JSON arguments the jobs take and reads the JSON strings they
    ''' return.
    ''' </summary>
    Private ReadOnly json As New JavaScriptSerializer

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own copy of hiselect.db in
    ''' a fresh temp folder, and rows one test inserts never reach another.
    ''' </summary>
    Public Sub New()
        Dim folder As String = Path.Combine(Path.GetTempPath, Path.GetRandomFileName)
        Directory.CreateDirectory(folder)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "hiselect.db"), Path.Combine(folder, "hiselect.db"))
        ' Making the copy's folder current lets the relative Data Source in Sql open this copy.
        Environment.CurrentDirectory = folder
    End Sub

    ''' <summary>
    ''' The jobs are called on a shown form, so each test starts one this way; a test may start more
    ''' than one.
    ''' </summary>
    Private Function Start() As mainFrm
        Dim frm As New mainFrm
        frm.Show()
        Return frm
    End Function

    Private Function Sql(text As String, ParamArray values() As Object) As Object
        Using con As New SQLiteConnection("Data Source=hiselect.db;Version=3;Password=YOUR_DB_PASSWORD")
            con.Open()
            Dim cmd As New SQLiteCommand(text, con)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd.ExecuteScalar
        End Using
    End Function

    Private Function NewActivity(frm As mainFrm, name As String) As Integer
        ' Creates a type 0 activity with an empty description, and returns the key that
        ' createActivity gives back.
        Return frm.createActivity(json.Serialize(New With {.type = 0, .name = name, .description = ""}))
    End Function

    ' As the imports do: one row a candidate.
    Private Sub AddCandidate(actid As Integer, name As String, Optional note As String = "")
        ' The photo is fixed to user0.png and black is 0, so new candidates start off the
        ' blacklist.
        Sql("insert into candidate(activity_id,name,photo,note,black) values(@p0,@p1,'template\img\user0.png',@p2,0)", actid, name, note)
    End Sub

    ' The list that the worker started by selectAct or refreshCandidateList loads.
    Private Function LoadedCandidateList(frm As mainFrm) As String
        ' getCandidateList returns the text False until the worker has loaded the list. This polls
        ' for up to 20 seconds, pumping messages so the worker can finish. After the deadline it
        ' returns whatever is there, which may still be False.
        Dim until As Date = Now.AddSeconds(20)
        While frm.getCandidateList() = "False" AndAlso Now < until
            Application.DoEvents()
        End While
        Return frm.getCandidateList()
    End Function

    Private Function Activities(frm As mainFrm) As activity()
        Return json.Deserialize(Of activity())(frm.getActivities(True))
    End Function

    <Fact>
    Public Sub StartOpensTheDatabaseAndKeepsTheLicenceCheck()
        ' The row is written before the form starts, so the first listing must come from the
        ' database file.
        Sql("insert into activity(type,name,description,config,createat,repeat,evaluation) values(0,'年会','','{}','2026-01-01',0,0)")
        Dim frm As mainFrm = Start()
        Assert.Equal("年会", json.Deserialize(Of activity())(frm.getActivities())(0).name)
        ' The machine code must be five groups of four uppercase hex digits, joined by '-'.
        Assert.Matches("^[0-9A-F]{4}(-[0-9A-F]{4}){4}$", frm.getMaccode())
        Assert.False(frm.activateHi("0000-0000-0000-0000-0000", True))
        Assert.False(frm.getActivationStatus())
        Assert.Equal("", Sql("select value from sys where key='license'"))
        frm.Close()
        ' A fresh form must report the same code as the first one.
        Assert.Equal(frm.getMaccode(), Start().getMaccode())
    End Sub

    <Fact>
    Public Sub ActivitiesAreCreatedEditedAndDeletedWithTheirCandidates()
        Dim frm As mainFrm = Start()
        Dim key As Integer = NewActivity(frm, "年会")
        Dim created As activity = Activities(frm).Single
        Assert.Equal({key.ToString, "年会"}, {created.key.ToString, created.name})
        ' Date.Parse throws if createat is not a date, which fails the test. The value itself is
        ' not checked.
        Date.Parse(created.createat)

        ' saveActname stores the name and the description separately, so joining them checks both
        ' at once.
        frm.saveActname(key, "新年", "晚会")
        Assert.Equal("新年晚会", Activities(frm).Single.name & Activities(frm).Single.description)

        Assert.Equal(key, CInt(frm.updateActivity(json.Serialize(New With {.key = key, .type = 1, .name = "春节", .description = "抽奖"}))))
        Dim updated As activity = Activities(frm).Single
        Assert.Equal({key.ToString, "1", "春节", "抽奖"}, {updated.key.ToString, updated.type.ToString, updated.name, updated.description})

        ' The candidate is added first, so the count check proves that delActivity also removes
        ' the activity's candidates.
        AddCandidate(key, "张三")
        frm.delActivity(key)
        Assert.Empty(Activities(frm))
        Assert.Equal(0L, Sql("select count(*) from candidate"))
    End Sub

    <Fact>
    Public Sub OpeningAnActivityLoadsItsCandidates()
        Dim frm As mainFrm = Start()
        ' 王五 belongs to another activity and must not appear in 乙's list.
        AddCandidate(NewActivity(frm, "甲"), "王五")
        Dim key As Integer = NewActivity(frm, "乙")
        AddCandidate(key, "张三")
        AddCandidate(key, "李四")

        frm.selectAct(key)
        Assert.Equal("乙", json.Deserialize(Of activity)(frm.getCurrentactivity()).name)
        ' Both sides are sorted because the load order is not part of the contract.
        Dim names = json.Deserialize(Of simplePeople())(LoadedCandidateList(frm)).Select(Function(p) p.name).OrderBy(Function(n) n)
        Assert.Equal({"李四", "张三"}.OrderBy(Function(n) n), names)
        Assert.False(frm.getPartcandidates())

        ' An activity with no candidates loads as the literal [], which is distinct from False
        ' (not yet loaded).
        frm.selectAct(NewActivity(frm, "丙"))
        Assert.Equal("[]", LoadedCandidateList(frm))
        ' As after an import or a draw: the old list is not ready while the new one loads.
        frm.refreshCandidateList()
        Assert.Equal("False", frm.getCandidateList())
    End Sub

    <Fact>
    Public Sub CandidatesComeByPageAndTheBlacklistCounts()
        Dim frm As mainFrm = Start()
        Dim key As Integer = NewActivity(frm, "甲")
        For i As Integer = 1 To 4
            AddCandidate(key, "p" & i)
        Next
        AddCandidate(key, "p5", "一二三四五六七八九")

        ' Page 3 with size 2 over 5 candidates: ceil(5/2) = 3 pages, and the last page holds only
        ' p5.
        Dim page As peoplePage = json.Deserialize(Of peoplePage)(frm.getPeoplepage(key, 3, 2))
        Assert.Equal({5, 3}, {page.total, page.pgCount})
        Dim last As people = page.peoples.Single
        ' The nine-character note is shown as its first six characters plus "...", while
        ' complete_note keeps all nine.
        Assert.Equal({"p5", "一二三四五六...", "一二三四五六七八九"}, {last.name, last.note, last.complete_note})

        ' Blacklisting p5 makes checkCandidate answer "0" for it. A listed candidate comes back as
        ' JSON. A name that is not in the activity gives "-1".
        frm.switchBlack(last.id, 1)
        Assert.Equal("0", frm.checkCandidate(key, "p5"))
        Assert.Equal("p1", json.Deserialize(Of simplePeople)(frm.checkCandidate(key, "p1")).name)
        Assert.Equal("-1", frm.checkCandidate(NewActivity(frm, "乙"), "p1"))
    End Sub

    <Fact>
    Public Sub SettingsStartFromInitConfigAndAreSaved()
        Dim frm As mainFrm = Start()
        Dim key As Integer = NewActivity(frm, "甲")
        ' A new activity's config must equal the initConfig string held in the program's
        ' resources.
        Dim initConfig As String = New Resources.ResourceManager("HiSelect.Resources", GetType(mainFrm).Assembly).GetString("initConfig")
        Assert.Equal(initConfig, frm.getConfig(key))

        frm.selectAct(key)
        frm.saveSetting(key, "{""music"":""a.mp3""}")
        ' After selectAct, passing "0" reads back the config just saved for the selected activity.
        Assert.Equal("{""music"":""a.mp3""}", frm.getConfig("0"))
        Assert.NotEmpty(json.Deserialize(Of String())(frm.chooseFont()))
    End Sub
End Class
