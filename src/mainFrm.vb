Imports System.Data.SQLite
Imports System.IO
Imports System.Net.Sockets
Imports System.Web.Script.Serialization
Imports System.Net
Imports System.Text
Imports System.Drawing.Text

''' <summary>
''' ComVisible is required for the WebBrowser to accept this form as ObjectForScripting, so the
''' page's script can call the public members below through window.external.
''' </summary>
<System.Runtime.InteropServices.ComVisibleAttribute(True)> _
<System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")>
Public Class mainFrm
    ''' <summary>
    ''' Address of the up Wi-Fi interface from GetWirelessIp; listenController binds to it, so it
    ''' must be set before the listener starts and is re-read on every network address change.
    ''' </summary>
    Public IP As String
    ''' <summary>
    ''' Last text received from the TCP client; sendRemotecontrol passes it to the page's mControl
    ''' script on the UI thread.
    ''' </summary>
    Public Msg_read As String = ""
    Public Msg_write As String = ""
    ''' <summary>
    ''' Synchronized because the UI thread enqueues (refreshStatus) and the listener thread both
    ''' enqueues and dequeues; messages wait here until a client is connected to receive them.
    ''' </summary>
    Public msgQW As Collections.Queue = Collections.Queue.Synchronized(New Collections.Queue)
    Public Delegate Sub VoidDelegate()
    Public Delegate Sub remoteControl()
    ''' <summary>
    ''' Listener thread; replaced whenever the address changes or when a page load finds it not
    ''' running.
    ''' </summary>
    Public thrdListener As Threading.Thread
    Private sqlCon As New SQLiteConnection
    ''' <summary>
    ''' The global_ fields hand the chosen activity, path and running counter from
    ''' scanFolder/scanTxt to bwScan's worker; global_current_file goes the other way, to the
    ''' progress handler.
    ''' </summary>
    Private global_actid As Integer
    Private global_fldrPath As String
    Private global_index As Integer
    Private global_current_file As String
    Public json_acts As String = "[]"
    ''' <summary>
    ''' Serialized form of the activity whose id equals actKey; refreshActivities only overwrites it
    ''' when such a row exists, so a stale value survives if the activity is gone.
    ''' </summary>
    Public JsonCurrentActivity As String
    ''' <summary>
    ''' Currently selected activity id; used by the candidate loader, by getConfig when asked for
    ''' key "0", and to gate remote control.
    ''' </summary>
    Public actKey As Integer
    ''' <summary>
    ''' False while bwCandidates is loading; getCandidateList reports "False" until the worker
    ''' completes.
    ''' </summary>
    Public candidate_list_ready As Boolean = False
    Public json_candidate_list As String
    ''' <summary>
    ''' Upper bound on candidates loaded at once; above it the loader takes a random sample of this
    ''' size.
    ''' </summary>
    Public batch_count As Integer = 400
    Public partcandidates As Boolean = True
    Private mac_code As String
    ''' <summary>
    ''' Set only by activateHi; app_enabled always comes together with pc_only.
    ''' </summary>
    Private app_enabled As Boolean
    Private pc_only As Boolean
    Private activationcode As String

    ''' <summary>
    ''' Order matters: the script object is set before navigation, IP is read before
    ''' DocumentCompleted starts the listener, and the database is opened before the license and
    ''' activities are read.
    ''' </summary>
    Private Sub mainFrm_Load(sender As Object, e As EventArgs) Handles Me.Load
        mScreen.ObjectForScripting = Me


        ' On each network address change the listener is rebound to the new wireless address.
        AddHandler Net.NetworkInformation.NetworkChange.NetworkAddressChanged, New Net.NetworkInformation.NetworkAddressChangedEventHandler(AddressOf AddressChangedCallback)

        ' The listener thread is a foreground thread blocked in AcceptTcpClient, so it is aborted
        ' on exit to let the process end.
        AddHandler Application.ApplicationExit, AddressOf OnApplicationExit

        IP = GetWirelessIp()
        ' The navigated template only acts as a shell; DocumentCompleted swaps its body for
        ' resource HTML.
        mScreen.Navigate(Application.StartupPath & "\template.html")

        sqlCon = openCon()
        activationcode = getVK("license")
        refreshActivities()
        ' mac_code must be computed before activateHi, because both expected codes are hashed from
        ' it.
        mac_code = extractHas(LicMgt.Fingerprint.Value.Replace("-", ""))
        ' reg is False here so the stored license is only checked, not written again.
        activateHi(activationcode, False)

    End Sub
    ''' <summary>
    ''' Because activateHi sets pc_only whenever it sets app_enabled, this is true after a match of
    ''' either code.
    ''' </summary>
    Public Function getActivationStatus() As Boolean
        Return pc_only Or app_enabled
    End Function

    ''' <summary>
    ''' UPDATE only: if the sys table has no row for the key, nothing is stored.
    ''' </summary>
    Private Sub saveKV(key As String, value As String)
        Dim mySqlCmd As New SQLiteCommand
        mySqlCmd.Connection = sqlCon
        mySqlCmd.CommandText = "update sys set value=:value where key=:key"
        mySqlCmd.Parameters.AddWithValue(":key", key)
        mySqlCmd.Parameters.AddWithValue(":value", value)
        mySqlCmd.ExecuteNonQuery()
    End Sub
    ''' <summary>
    ''' ExecuteScalar returns Nothing when no row matches, so callers get Nothing for a missing key.
    ''' </summary>
    Private Function getVK(key As String) As String
        Dim mySqlCmd As New SQLiteCommand
        mySqlCmd.Connection = sqlCon
        mySqlCmd.CommandText = "select value from sys where key=:key"
        mySqlCmd.Parameters.AddWithValue(":key", key)
        Return mySqlCmd.ExecuteScalar
    End Function
    Public Function getMaccode() As String
        Return mac_code
    End Function
    ''' <summary>
    ''' Produces the MD5 of the UTF-8 bytes as 32 uppercase hex characters, which extractHas needs
    ''' as input.
    ''' </summary>
    Private Function GetHash(ByVal theInput As String) As String

        ' Create a new instance of the MD5 object.
        Using md5Hasher As System.Security.Cryptography.MD5 =
                                      System.Security.Cryptography.MD5.Create()

            ' Convert the input string to a byte array and compute the hash.
            Dim data As Byte() =
            md5Hasher.ComputeHash(System.Text.Encoding.UTF8.GetBytes(theInput))

            ' Create a new Stringbuilder to collect the bytes
            ' and create a string.
            Dim sBuilder As New System.Text.StringBuilder()

            ' Loop through each byte of the hashed data 
            ' and format each one as a hexadecimal string.
            For i As Integer = 0 To data.Length - 1
                ' "X2" gives exactly two uppercase hex digits per byte, so 16 hash bytes make 32
                ' characters.
                sBuilder.Append(data(i).ToString("X2"))

            Next i
            Return sBuilder.ToString()
        End Using

    End Function

    ''' <summary>
    ''' Takes five 4-character groups at offsets 0, 8, 12, 20 and 28 and joins them with dashes;
    ''' e.g. "0123456789ABCDEF0123456789ABCDEF" gives "0123-89AB-CDEF-4567-CDEF". Input shorter than
    ''' 32 characters throws ArgumentOutOfRangeException.
    ''' </summary>
    Private Function extractHas(s As String) As String
        Return s.Substring(0, 4) & "-" & s.Substring(8, 4) & "-" & s.Substring(12, 4) & "-" & s.Substring(20, 4) & "-" & s.Substring(28, 4)
    End Function
    ''' <summary>
    ''' Compares the given code case-sensitively with two codes derived from mac_code plus the
    ''' suffixes "APP" and "PCV". An APP match enables both flags, a PCV match only pc_only. A
    ''' failed match returns False but leaves earlier flags as they were; the code is written to the
    ''' sys table only when reg is True.
    ''' </summary>
    Public Function activateHi(activationcode As String, Optional reg As Boolean = False) As Boolean

        Dim has_pcv As String = extractHas(GetHash(mac_code & "PCV"))

        If extractHas(GetHash(mac_code & "APP")) = activationcode Then
            app_enabled = True
            pc_only = True
            If reg Then Me.saveKV("license", activationcode)
            Return True
        ElseIf has_pcv = activationcode Then
            pc_only = True
            If reg Then Me.saveKV("license", activationcode)
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub OnApplicationExit()
        thrdListener.Abort()
    End Sub

    ''' <summary>
    ''' Closes the shared connection before Environment.Exit ends the process, listener thread
    ''' included.
    ''' </summary>
    Public Sub exitApp()
        sqlCon.Close()
        Environment.Exit(0)
    End Sub

    ''' <summary>
    ''' Only "setting" (any case) is handled; any other page name leaves the screen unchanged.
    ''' </summary>
    Public Sub go(page As String)
        If page.ToLower.Equals("setting") Then
            mScreen.Document.Body.InnerHtml = My.Resources.setting
        End If
    End Sub
    ''' <summary>
    ''' Sets actKey first so both the background candidate load and the rebuilt JsonCurrentActivity
    ''' use the new activity; returns no value to the script.
    ''' </summary>
    Public Function selectAct(key)
        actKey = key
        refreshCandidateList()
        refreshActivities()
    End Function

    Public Function getIP() As String
        Return IP
    End Function

    ''' <summary>
    ''' The default -1 loops the track; any other value plays it once, and the count itself is not
    ''' used.
    ''' </summary>
    Public Sub playMusic(src As String, Optional times As Integer = -1)
        musicPlayer.URL = src
        If times = -1 Then
            musicPlayer.settings.setMode("Loop", True)
        Else
            musicPlayer.settings.setMode("Loop", False)
        End If

        musicPlayer.Ctlcontrols.play()
    End Sub
    Public Sub stopMusic()
        musicPlayer.Ctlcontrols.stop()
    End Sub

    ''' <summary>
    ''' Order: show the progress dialog, delete the activity's old candidates, set the shared
    ''' globals, then start the worker. Numbering restarts at 1. A cancelled dialog changes nothing,
    ''' and no value is returned.
    ''' </summary>
    Public Function scanFolder(actid As Integer) As Integer

        If dlgChooseFolder.ShowDialog = DialogResult.OK Then

            mScreen.Document.InvokeScript("openProgress")

            deleteAllCandidates(actid)

            global_actid = actid
            global_fldrPath = dlgChooseFolder.SelectedPath
            global_index = 1
            bwScan.RunWorkerAsync()
        End If

    End Function

    ''' <summary>
    ''' Same flow as scanFolder, but global_fldrPath holds a file, which bwScan_DoWork tells apart
    ''' with File.Exists.
    ''' </summary>
    Public Sub scanTxt(actid As Integer)

        dlgChooseFile.Filter = "文本文件 | *.txt"

        If dlgChooseFile.ShowDialog = DialogResult.OK Then

            mScreen.Document.InvokeScript("openProgress")

            deleteAllCandidates(actid)

            global_actid = actid
            global_fldrPath = dlgChooseFile.FileName
            global_index = 1

            bwScan.RunWorkerAsync()
        End If
    End Sub
    ''' <summary>
    ''' Called before every rescan, so scanning replaces an activity's candidates rather than adding
    ''' to them.
    ''' </summary>
    Private Sub deleteAllCandidates(actid As Integer)
        Dim mySqlCmd As New SQLiteCommand
        mySqlCmd.Connection = sqlCon
        mySqlCmd.CommandText = "DELETE FROM candidate WHERE activity_id =" & actid
        mySqlCmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Scans this folder's files before descending into subfolders, depth-first; global_index keeps
    ''' counting across the whole recursion.
    ''' </summary>
    Private Sub recursiveScan(actid As Integer, fdr As String)
        If Directory.Exists(fdr) Then
            Dim allFiles() As String = Directory.GetFiles(fdr)
            Dim allsubs() As String = Directory.GetDirectories(fdr)
            Dim temp_Name As String = ""

            For Each file As String In allFiles
                ' Extension check is case-insensitive and accepts only .jpg, .jpeg and .png.
                If file.ToLower.EndsWith(".jpg") Or file.ToLower.EndsWith(".jpeg") Or file.ToLower.EndsWith(".png") Then

                    ' File name without its last extension: "C:\pics\Li.Wei.jpg" has its last "\"
                    ' at 7 and last "." at 14, so Substring(8, 6) gives "Li.Wei".
                    temp_Name = file.Substring(file.LastIndexOf("\") + 1, file.LastIndexOf(".") - file.LastIndexOf("\") - 1)
                    ' Arguments map to (photo = full path, name = running number, note = base
                    ' name), so image candidates are named by sequence number.
                    insertCandidate(actid, file, global_index, temp_Name, False)

                    global_current_file = file.Substring(file.LastIndexOf("\") + 1)

                    ' The progress handler runs later on the UI thread and reads
                    ' global_current_file then, so it may show a newer file name.
                    bwScan.ReportProgress(1)
                    global_index += 1
                End If
            Next

            For Each subdir As String In allsubs
                recursiveScan(actid, subdir)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each non-empty trimmed line becomes a candidate whose name and note are the line itself. At
    ''' end of file ReadLine returns Nothing and .Trim throws, and the Catch is what leaves the
    ''' loop.
    ''' </summary>
    Private Sub fileScan(actid As Integer, fdr As String)

        Dim objReader As New System.IO.StreamReader(fdr)
        Dim line As String

        Dim temp_index As Integer
        temp_index = 0

        Do
            Try
                line = objReader.ReadLine.Trim
                If line <> "" Then
                    insertCandidate(actid, "", line, line, True, temp_index)
                    ' temp_index counts only non-empty lines and picks the placeholder icon for
                    ' each.
                    temp_index = temp_index + 1
                    global_current_file = line
                    bwScan.ReportProgress(1)
                End If

            Catch ex As Exception
                Exit Do
            End Try

        Loop
        objReader.Close()


    End Sub
    ''' <summary>
    ''' New candidates always start with black = 0, i.e. eligible.
    ''' </summary>
    Private Sub insertCandidate(actid As Integer, photo As String, name As String, note As String, txt As Boolean, Optional icon As Integer = 0)

        Dim mySqlCmd As New SQLiteCommand

        mySqlCmd.Connection = sqlCon
        mySqlCmd.CommandText = "select id, type, name, description, createat, repeat,evaluation from activity"

        mySqlCmd.CommandText = "insert into candidate(activity_id,name,photo,note,black) values(:activity_id,:name,:photo,:note,0)"

        mySqlCmd.Parameters.AddWithValue(":activity_id", actid)
        mySqlCmd.Parameters.AddWithValue(":name", name)

        If txt Then
            mySqlCmd.Parameters.AddWithValue(":photo", "template\img\user" & icon Mod (5) & ".png")
        Else
            mySqlCmd.Parameters.AddWithValue(":photo", photo)
        End If

        mySqlCmd.Parameters.AddWithValue(":note", note)
        mySqlCmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Returns the chosen path, or Nothing when the dialog is cancelled.
    ''' </summary>
    Public Function chooseFile(ext As String)
        dlgChooseFile.Filter = ext

        If dlgChooseFile.ShowDialog = DialogResult.OK Then
            Return dlgChooseFile.FileName
        End If
    End Function


    ''' <summary>
    ''' Returns a JSON array of the names of all installed font families.
    ''' </summary>
    Public Function chooseFont() As String
        Dim aryFonts() As FontFamily
        Dim sysFonts As InstalledFontCollection = New InstalledFontCollection( _
                                                )
        Dim objJSS As JavaScriptSerializer = New JavaScriptSerializer()
        aryFonts = sysFonts.Families 'get a list of installed fonts  

        Dim aryFontName(aryFonts.Count - 1) As String 'string array used to store names of fonts  
        For i = 0 To aryFontName.Length - 1 'loop thorugh our FontFamily object and extract names
            aryFontName(i) = aryFonts(i).Name
        Next

        Return objJSS.Serialize(aryFontName)
    End Function

    Public Sub switchBlack(id As Integer, black As Integer)
        Dim mySqlCmd As New SQLiteCommand
        mySqlCmd.Connection = sqlCon
        ' black = 0 keeps a candidate drawable; checkCandidate treats any other value as excluded.
        mySqlCmd.CommandText = "update candidate set black=" & black & " where id=" & id
        mySqlCmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' pgNbr is 1-based, and rows start at offset (pgNbr-1)*pgSz. With 45 candidates and pgSz 20:
    ''' pgCount is Ceiling(2.25) = 3, and page 3 reads offset 40 and holds 5 people.
    ''' </summary>
    Public Function getPeoplepage(actid As Integer, pgNbr As Integer, pgSz As Integer) As String
        Dim mySqlCmd As New SQLiteCommand
        Dim myReader As SQLiteDataReader
        Dim mypage As New peoplePage
        Dim objJSS As JavaScriptSerializer = New JavaScriptSerializer()

        mypage.pgNbr = pgNbr

        mySqlCmd.Connection = sqlCon
        mySqlCmd.CommandText = "select count(*) from candidate where activity_id=" & actid
        mypage.total = mySqlCmd.ExecuteScalar
        mypage.pgCount = Math.Ceiling(mypage.total / pgSz)

        ' Counts the rows on this page first so the array is sized exactly; an empty page gives
        ' ReDim(-1), an empty array.
        mySqlCmd.CommandText = "select count(*) from (select id from candidate where activity_id=" & actid & " limit " & (pgNbr - 1) * pgSz & ", " & pgSz & ")"
        Dim item_count = mySqlCmd.ExecuteScalar
        ReDim mypage.peoples(item_count - 1)

        mySqlCmd.CommandText = "select id, activity_id, name, photo, note, black from candidate where activity_id=" & actid & " limit " & (pgNbr - 1) * pgSz & ", " & pgSz

        myReader = mySqlCmd.ExecuteReader()
        If myReader.HasRows Then
            Dim i As Integer
            i = 0
            Dim temp_note As String = ""

            Do While myReader.Read()
                Dim aPeople As New people

                aPeople.id = myReader!id
                aPeople.activity_id = myReader!activity_id
                aPeople.name = myReader!name
                aPeople.photo = myReader!photo

                temp_note = myReader!note
                aPeople.complete_note = temp_note
                ' Notes longer than 8 characters are cut to 6 plus "..." ("ABCDEFGHI" becomes
                ' "ABCDEF..."), while complete_note keeps the full text.
                If temp_note.Length > 8 Then
                    temp_note = temp_note.Substring(0, 6) & "..."
                End If

                aPeople.note = temp_note
                aPeople.black = myReader!black

                mypage.peoples(i) = aPeople
                i = i + 1
            Loop
        End If
        myReader.Close()
        Return (objJSS.Serialize(mypage))
    End Function

    Public Function getActivities(Optional refresh = False) As String
        If refresh Then
            refreshActivities()
        End If
        Return json_acts
    End Function

    Public Function getCurrentactivity() As String
        Return JsonCurrentActivity
    End Function

    ''' <summary>
    ''' Rebuilds the cached json_acts and, when actKey matches a row, JsonCurrentActivity. The local
    ''' json_acts hides the field until the final assignment.
    ''' </summary>
    Public Sub refreshActivities()
        Dim mySqlCmd As New SQLiteCommand
        Dim myReader As SQLiteDataReader
        Dim objJSS As JavaScriptSerializer = New JavaScriptSerializer()
        Dim json_acts As String = "["

        mySqlCmd.Connection = sqlCon
        mySqlCmd.CommandText = "select id, type, name, description, createat, repeat,evaluation from activity"

        myReader = mySqlCmd.ExecuteReader()

        If myReader.HasRows Then
            ' A single object is reused for every row; this works because each row is serialized
            ' before the next read overwrites it.
            Dim anActivity As New activity 'create object
            Do While myReader.Read()
                anActivity.key = myReader!id
                anActivity.type = myReader!type
                anActivity.name = myReader!name
                anActivity.description = myReader!description
                anActivity.createat = myReader!createat
                anActivity.repeat = myReader!repeat
                anActivity.trial = myReader!evaluation

                If actKey = anActivity.key Then
                    JsonCurrentActivity = objJSS.Serialize(anActivity)
                End If

                json_acts &= objJSS.Serialize(anActivity) & ","

            Loop
            ' Drops the trailing comma left by the loop before closing the array.
            json_acts = json_acts.Substring(0, json_acts.Length - 1) & "]"
        Else
            json_acts = "[]"
            Console.WriteLine("No rows found.")
        End If

        myReader.Close()

        Me.json_acts = json_acts

    End Sub

    Public Sub saveSetting(key As String, config As String)
        Dim mySqlCmd As New SQLiteCommand
        mySqlCmd.Connection = sqlCon
        mySqlCmd.CommandText = "update activity set config=:config where id=:key"
        mySqlCmd.Parameters.AddWithValue(":config", config)
        mySqlCmd.Parameters.AddWithValue(":key", key)
        mySqlCmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Key "0" means the selected activity (actKey). A missing row yields "{}".
    ''' </summary>
    Public Function getConfig(key As String)
        Dim mySqlCmd As New SQLiteCommand
        Dim myReader As SQLiteDataReader
        Dim result As String = "{}"

        If key = "0" Then
            key = actKey
        End If

        mySqlCmd.Connection = sqlCon
        mySqlCmd.CommandText = "select config from activity where id=:key"
        mySqlCmd.Parameters.AddWithValue(":key", key)
        myReader = mySqlCmd.ExecuteReader()

        If myReader.HasRows Then

            Do While myReader.Read()
                result = myReader!config
            Loop
        Else
            result = "{}"
            Console.WriteLine("No rows found.")
        End If
        myReader.Close()

        Return result
    End Function

    ''' <summary>
    ''' Returns the serialized candidate when a non-excluded one has exactly this name, "0" when the
    ''' name exists only among excluded candidates, and "-1" when the activity has no such name.
    ''' </summary>
    Public Function checkCandidate(actid As Integer, name As String) As String
        Dim mySqlCmd As New SQLiteCommand
        Dim myReader As SQLiteDataReader

        Dim mySqlCmd_c As New SQLiteCommand
        Dim myReader_c As SQLiteDataReader

        Dim pp As New simplePeople
        Dim objJSS As JavaScriptSerializer = New JavaScriptSerializer()
        Dim result As String

        mySqlCmd.Connection = sqlCon
        mySqlCmd.CommandText = "select id, name, photo from candidate where black=0 and activity_id=" & actid & " and name=:name "
        mySqlCmd.Parameters.AddWithValue(":name", name)

        myReader = mySqlCmd.ExecuteReader()
        If myReader.HasRows Then
            myReader.Read()
            pp.id = myReader!id
            pp.name = myReader!name
            pp.photo = myReader!photo

            myReader.Close()
            result = objJSS.Serialize(pp)
        Else
            mySqlCmd_c.Connection = sqlCon
            mySqlCmd_c.CommandText = "select id, name, photo from candidate where activity_id=" & actid & " and name=:name "
            mySqlCmd_c.Parameters.AddWithValue(":name", name)

            myReader_c = mySqlCmd_c.ExecuteReader()
            If myReader_c.HasRows Then
                myReader_c.Close()
                result = "0"
            Else
                myReader_c.Close()
                result = "-1"
            End If
        End If
        Return result
    End Function

    Private Function getCandidates(key As String, pgNbr As Integer, pgSz As Integer) As String
        Dim mySqlCmd As New SQLiteCommand
        Dim myReader As SQLiteDataReader
        Dim objJSS As JavaScriptSerializer = New JavaScriptSerializer()
        Dim canlist As String = "["

        mySqlCmd.Connection = sqlCon
        ' CAST makes the string parameter compare as an integer against activity_id.
        mySqlCmd.CommandText = "select id, name, photo, note from candidate where activity_id=CAST(:key AS INTEGER) limit " & (pgNbr - 1) * pgSz & ", " & pgSz
        mySqlCmd.Parameters.AddWithValue(":key", key)

        myReader = mySqlCmd.ExecuteReader()
        If myReader.HasRows Then
            Dim aCandidate As New candidate
            Do While myReader.Read()
                aCandidate.id = myReader!id
                aCandidate.name = myReader!name
                aCandidate.photo = myReader!photo
                aCandidate.note = myReader!note

                canlist &= objJSS.Serialize(aCandidate) & ","

            Loop
            canlist = canlist.Substring(0, canlist.Length - 1) & "]"
        Else
            canlist = "[]"
            Console.WriteLine("No rows found.")
        End If
        myReader.Close()

        Return canlist

    End Function

    ''' <summary>
    ''' A new activity gets the initConfig resource as its config, a UTC creation time and
    ''' repeat/evaluation 0. last_insert_rowid is read on the same connection, so it returns this
    ''' row's id.
    ''' </summary>
    Public Function createActivity(JsonAct As String)
        Dim objJSS As JavaScriptSerializer = New JavaScriptSerializer()
        Dim anAct As activity
        Dim mySqlCmd As New SQLiteCommand

        anAct = objJSS.Deserialize(Of activity)(JsonAct)

        mySqlCmd.Connection = sqlCon
        mySqlCmd.CommandText = "insert into activity(type,name,description,config,createat,repeat,evaluation) values(:type,:name,:description,:config,:createat,0,0)"
        mySqlCmd.Parameters.AddWithValue(":type", anAct.type)
        mySqlCmd.Parameters.AddWithValue(":name", anAct.name)
        mySqlCmd.Parameters.AddWithValue(":description", anAct.description)
        mySqlCmd.Parameters.AddWithValue(":config", My.Resources.initConfig)
        mySqlCmd.Parameters.AddWithValue(":createat", Now.ToUniversalTime)
        mySqlCmd.ExecuteNonQuery()

        mySqlCmd.CommandText = "SELECT last_insert_rowid()"
        Return mySqlCmd.ExecuteScalar

    End Function

    ''' <summary>
    ''' Changes only type, name and description; config and the other columns keep their values.
    ''' </summary>
    Public Function updateActivity(JsonAct As String)
        Dim objJSS As JavaScriptSerializer = New JavaScriptSerializer()
        Dim anAct As activity
        Dim mySqlCmd As New SQLiteCommand

        anAct = objJSS.Deserialize(Of activity)(JsonAct)

        mySqlCmd.Connection = sqlCon
        mySqlCmd.CommandText = "update activity set type=:type, name=:name, description=:description where id=:key"
        mySqlCmd.Parameters.AddWithValue(":type", anAct.type)
        mySqlCmd.Parameters.AddWithValue(":name", anAct.name)
        mySqlCmd.Parameters.AddWithValue(":description", anAct.description)
        mySqlCmd.Parameters.AddWithValue(":key", anAct.key)
        mySqlCmd.ExecuteNonQuery()

        Return anAct.key

    End Function

    ''' <summary>
    ''' Deletes the activity row, its candidates (the same :key parameter, cast to integer) and its
    ''' activities\&lt;key&gt; folder recursively.
    ''' </summary>
    Public Sub delActivity(key As String)
        Dim mySqlCmd As New SQLiteCommand

        mySqlCmd.Connection = sqlCon
        mySqlCmd.CommandText = "DELETE FROM activity WHERE id = :key"
        mySqlCmd.Parameters.AddWithValue(":key", key)

        mySqlCmd.ExecuteNonQuery()

        mySqlCmd.CommandText = "DELETE FROM candidate WHERE activity_id = CAST(:key AS INTEGER)"
        mySqlCmd.ExecuteNonQuery()

        If Directory.Exists(Application.StartupPath & "\activities\" & key) Then
            Directory.Delete(Application.StartupPath & "\activities\" & key, True)
        End If

    End Sub

    ''' <summary>
    ''' Each call opens a new connection; "hiselect.db" is relative, so it resolves against the
    ''' current working directory.
    ''' </summary>
    Private Function openCon() As SQLiteConnection
        Dim sqlCon As New SQLiteConnection("Data Source=hiselect.db;Version=3;Password=YOUR_DB_PASSWORD")
        sqlCon.Open()
        Return sqlCon
    End Function

    ''' <summary>
    ''' Makes relative src, href and url(' references absolute under the startup folder with forward
    ''' slashes, e.g. src="img/a.png" becomes src="C:/App/img/a.png".
    ''' </summary>
    Private Function addPath(src As String) As String
        Dim prefix As String = """" + Application.StartupPath.Replace("\", "/") & "/"
        Dim prefix_url As String = Application.StartupPath.Replace("\", "/") & "/"
        Return src.Replace("src=""", "src=" & prefix).Replace("href=""", "href=" & prefix).Replace("url('", "url('" & prefix_url)
    End Function

    ''' <summary>
    ''' The old listener is aborted so the port is released before a new one binds to the new
    ''' address.
    ''' </summary>
    Private Sub AddressChangedCallback(ByVal sender As Object, ByVal e As EventArgs)
        IP = GetWirelessIp()
        If Not IsNothing(thrdListener) Then thrdListener.Abort()
        thrdListener = New Threading.Thread(AddressOf listenController)
        thrdListener.Start()
    End Sub

    Public Function localIP() As String
        Dim compy As System.Net.IPHostEntry
        compy = System.Net.Dns.GetHostByName(System.Net.Dns.GetHostName)
        ' get ip 
        Dim ip As New System.Net.IPAddress(compy.AddressList(0).Address)
        Return ip.ToString
    End Function

    ''' <summary>
    ''' The last up Wi-Fi interface wins; it takes the second unicast address when there are at
    ''' least two, else the first. No such interface returns "", and IPAddress.Parse then fails in
    ''' listenController, which returns without listening.
    ''' </summary>
    Private Function GetWirelessIp() As String

        Dim result As String = ""

        Dim interfaces() As Net.NetworkInformation.NetworkInterface = Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces
        For Each iface As Net.NetworkInformation.NetworkInterface In interfaces
            If iface.OperationalStatus = Net.NetworkInformation.OperationalStatus.Up And iface.NetworkInterfaceType = Net.NetworkInformation.NetworkInterfaceType.Wireless80211 Then
                Dim ips As Net.NetworkInformation.IPInterfaceProperties = iface.GetIPProperties
                If ips.UnicastAddresses.Count > 0 Then
                    result = ips.UnicastAddresses(Math.Min(1, ips.UnicastAddresses.Count - 1)).Address.ToString
                End If
            End If
        Next

        Return result

    End Function
    Public Sub getStatus()
        mScreen.Document.InvokeScript("refreshStatus")
    End Sub
    ''' <summary>
    ''' Remote commands reach the page only when app_enabled is set or the selected activity id is 2
    ''' or less.
    ''' </summary>
    Public Sub sendRemotecontrol()
        If app_enabled Or actKey <= 2 Then
            mScreen.Document.InvokeScript("mControl", {Msg_read})
        End If

    End Sub

    ''' <summary>
    ''' Queued for the listener loop to send to the connected client; with no client it stays
    ''' queued.
    ''' </summary>
    Public Sub refreshStatus(msg As String)
        msgQW.Enqueue(msg)
    End Sub

    ''' <summary>
    ''' Serves one client at a time on IP:8888. On connect it runs getStatus on the UI thread and
    ''' queues the registration status. It then polls: incoming data is forwarded to the page, and
    ''' one queued message is sent per pass. It returns at once if binding fails.
    ''' </summary>
    Private Sub listenController()
        Dim server As TcpListener
        Dim objJSS As JavaScriptSerializer = New JavaScriptSerializer()

        Try
            ' Set the TcpListener on port 8888.
            Dim port As Int32 = 8888
            Dim localAddr As IPAddress = IPAddress.Parse(IP)

            server = New TcpListener(localAddr, port)

            ' Start listening for client requests.
            server.Start()


        Catch ex As Exception
            Return
        End Try

        ' Buffer for reading data
        Dim bytes As Byte() = New [Byte](1024) {}

        ' Enter the listening loop.
        While True
            Console.Write("Waiting for a connection... ")

            ' Perform a blocking call to accept requests.
            ' You could also use server.AcceptSocket() here.
            Dim client As TcpClient = server.AcceptTcpClient()
            ' Invoke runs page script on the UI thread and blocks this thread until it finishes.
            Me.Invoke(New VoidDelegate(AddressOf Me.getStatus))

            Dim rStat As regStatus = New regStatus()
            rStat.value = app_enabled
            msgQW.Enqueue(objJSS.Serialize(rStat))

            Console.WriteLine("Connected!")

            Dim stream As NetworkStream = client.GetStream()
            Dim i As Integer

            ' Loop to receive all the data sent by the client.
            While client.Connected

                ' Checking DataAvailable keeps Read from blocking, so queued outgoing messages
                ' still go out while the client is silent.
                If stream.DataAvailable Then
                    i = stream.Read(bytes, 0, bytes.Length)
                    Msg_read = Encoding.UTF8.GetString(bytes, 0, i)
                    Me.Invoke(New remoteControl(AddressOf Me.sendRemotecontrol))
                    Console.WriteLine("Received: {0}", Msg_read)
                End If

                If msgQW.Count > 0 Then
                    Msg_write = msgQW.Dequeue
                    Dim msg As Byte() = System.Text.Encoding.UTF8.GetBytes(Msg_write)
                    Try
                        stream.Write(msg, 0, msg.Length)
                        Console.WriteLine("Sent: {0}", Msg_write)
                        Msg_write = ""
                    Catch ex As Exception
                        ' A failed write closes the client, which ends the inner loop and returns
                        ' to waiting for the next connection.
                        client.Close()
                    End Try

                End If

            End While
            client.Close()
        End While


    End Sub
    Private Sub bwScan_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bwScan.RunWorkerCompleted
        mScreen.Document.InvokeScript("closeProgress")
    End Sub

    ''' <summary>
    ''' Runs on the worker thread; global_fldrPath is either a folder (image scan) or a text file
    ''' (line scan).
    ''' </summary>
    Private Sub bwScan_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bwScan.DoWork

        If Directory.Exists(global_fldrPath) Then
            recursiveScan(global_actid, global_fldrPath)
        End If

        If IO.File.Exists(global_fldrPath) Then
            fileScan(global_actid, global_fldrPath)
        End If

    End Sub

    Private Sub bwScan_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles bwScan.ProgressChanged
        mScreen.Document.InvokeScript("updateProgress", {global_current_file})
    End Sub

    Private Sub bwCandidates_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bwCandidates.RunWorkerCompleted
        candidate_list_ready = True
    End Sub

    ''' <summary>
    ''' Uses its own connection from openCon, closed at the end, instead of the form's sqlCon.
    ''' </summary>
    Private Sub bwCandidates_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bwCandidates.DoWork
        candidate_list_ready = False

        Dim mySqlCmd As New SQLiteCommand
        Dim myReader, myReader2 As SQLiteDataReader
        Dim objJSS As JavaScriptSerializer = New JavaScriptSerializer()

        mySqlCmd.Connection = openCon()
        mySqlCmd.CommandText = "select min(id) as min_id,max(id) as max_id,count(id) as candidate_count from candidate where activity_id=" & actKey


        myReader = mySqlCmd.ExecuteReader()
        Dim min_id, max_id, candidate_count As Integer

        If myReader.HasRows Then
            Do While myReader.Read()
                If Not IsDBNull(myReader!min_id) Then min_id = myReader!min_id
                If Not IsDBNull(myReader!max_id) Then max_id = myReader!max_id
                candidate_count = myReader!candidate_count
            Loop
        End If

        myReader.Close()

        ' Array length is min(batch_count, candidate_count). With 1000 candidates, 400 random rows
        ' and partcandidates = True; with 150, all 150 and False; with exactly 400, a random 400
        ' of 400 and True. With 0 the array is empty and serializes as "[]".
        Dim arr_candidates(CInt(IIf(batch_count <= candidate_count, batch_count, candidate_count)) - 1) As simplePeople

        If batch_count > candidate_count Then
            mySqlCmd.CommandText = "select id,name,photo,black from candidate where activity_id=" & actKey
            partcandidates = False
        Else
            mySqlCmd.CommandText = "Select id,name,photo,black FROM candidate where activity_id=" & actKey & " ORDER BY RANDOM() LIMIT " & batch_count
            partcandidates = True
        End If

        myReader2 = mySqlCmd.ExecuteReader()

        If myReader2.HasRows Then
            Dim i As Integer
            i = 0
            Do While myReader2.Read()
                arr_candidates(i) = New simplePeople
                arr_candidates(i).id = myReader2!id
                arr_candidates(i).name = myReader2!name
                arr_candidates(i).photo = myReader2!photo
                arr_candidates(i).black = myReader2!black
                i = i + 1
            Loop
        End If

        myReader2.Close()
        mySqlCmd.Connection.Close()

        Me.json_candidate_list = objJSS.Serialize(arr_candidates)

    End Sub

    Public Sub saveActname(key As String, name As String, description As String)

        Dim mySqlCmd As New SQLiteCommand
        mySqlCmd.Connection = sqlCon
        mySqlCmd.CommandText = "update activity set name=:name, description=:description where id=:key"
        mySqlCmd.Parameters.AddWithValue(":name", name)
        mySqlCmd.Parameters.AddWithValue(":description", description)
        mySqlCmd.Parameters.AddWithValue(":key", key)
        mySqlCmd.ExecuteNonQuery()

        refreshActivities()
    End Sub

    ''' <summary>
    ''' While loading, the Boolean False is returned as the string "False", which the page must tell
    ''' apart from a JSON array.
    ''' </summary>
    Public Function getCandidateList() As String
        If Not candidate_list_ready Then
            Return False
        Else
            Return Me.json_candidate_list
        End If
    End Function

    ''' <summary>
    ''' RunWorkerAsync throws if the previous load is still running, so this must not be called
    ''' again before it completes.
    ''' </summary>
    Public Sub refreshCandidateList()
        candidate_list_ready = False
        bwCandidates.RunWorkerAsync()
    End Sub

    Public Function getPartcandidates() As Boolean
        Return partcandidates
    End Function

    ''' <summary>
    ''' Each placeholder page gets its body replaced by the matching resource HTML, and music stops
    ''' except on the welcome page.
    ''' </summary>
    Private Sub mScreen_DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs) Handles mScreen.DocumentCompleted
        If Not mScreen.Document Is Nothing Then

            If mScreen.Document.Url.LocalPath.EndsWith("template.html") Then
                stopMusic()
                mScreen.Document.Body.InnerHtml = My.Resources.entry
            End If

            If mScreen.Document.Url.LocalPath.EndsWith("register.html") Then
                stopMusic()
                mScreen.Document.Body.InnerHtml = My.Resources.setting
            End If

            If mScreen.Document.Url.LocalPath.EndsWith("acts.html") Then
                stopMusic()
                mScreen.Document.Body.InnerHtml = My.Resources.actlist
            End If

            If mScreen.Document.Url.LocalPath.EndsWith("welcomepg.html") Then
                mScreen.Document.Body.InnerHtml = My.Resources.actwelcome
            End If

        End If

        ' The listener is started after the first page load, by which point IP has been set, and
        ' restarted if its thread has ended.
        If IsNothing(thrdListener) OrElse Not thrdListener.IsAlive Then
            thrdListener = New Threading.Thread(AddressOf listenController)
            thrdListener.Start()
        End If
    End Sub
End Class
