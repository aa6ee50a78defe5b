Imports System.Globalization
Imports System.Reflection
Imports System.Threading
Imports Mono.Data.Sqlite

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A stand-in server folder in a temporary folder: archive.db from stubs/AppXtender.sql, docpro.db
''' from stubs/DocumentPro.sql, an image store (ae_paths 1), the resource_path folder and a log
''' folder. Department "Recorder" and instrument "Deed" are there.
''' </summary>
Friend Class StandIn
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "zaltalix-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Server As String = Path.Combine(Root, "server")
    Public ReadOnly Store As String = Path.Combine(Root, "store")
    Public ReadOnly Resources As String = Path.Combine(Root, "resources")
    Public ReadOnly Logs As String = Path.Combine(Root, "logs")

    Public Sub New()
        For Each sDir In {Server, Store, Resources, Logs}
            Directory.CreateDirectory(sDir)
        Next
        Exec("archive", File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AppXtender.sql")))
        Exec("docpro", File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DocumentPro.sql")))
        Exec("archive", "INSERT INTO ae_paths (pathid, path) VALUES (1, ?), (2, ?)", Store, Path.Combine(Root, "annotations"))
        Exec("docpro", "INSERT INTO Options (OptionKey, OptionValue) VALUES ('resource_path', ?)", Resources)
        Exec("docpro", "INSERT INTO Departments (DeptName) VALUES ('Recorder')")
        Exec("docpro", "INSERT INTO Instruments (Name) VALUES ('Deed')")
    End Sub

    Private Function Command(ByVal db As String, ByVal sql As String, ByVal values() As Object) As SqliteCommand
        Dim con As New SqliteConnection("Data Source=" & Path.Combine(Server, db & ".db"))
        con.Open()
        Dim cmd As New SqliteCommand(sql, con)
        For Each v In values
            cmd.Parameters.Add(New SqliteParameter With {.Value = v})
        Next
        Return cmd
    End Function

    Public Sub Exec(ByVal db As String, ByVal sql As String, ParamArray values() As Object)
        Using cmd = Command(db, sql, values), con = cmd.Connection
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>The rows of a query, each as its values joined by "|".</summary>
    Public Function Rows(ByVal db As String, ByVal sql As String, ParamArray values() As Object) As List(Of String)
        Dim res As New List(Of String)
        Using cmd = Command(db, sql, values), con = cmd.Connection, rdr = cmd.ExecuteReader()
            While rdr.Read()
                res.Add(String.Join("|", Enumerable.Range(0, rdr.FieldCount).Select(Function(i) rdr.GetValue(i).ToString())))
            End While
        End Using
        Return res
    End Function

    ''' <summary>
    ''' Adds an application as ae_apps row appid, index table ae_dtN with fieldCount fields and page
    ''' table ae_dlN. Each doc is its field values then its object ids; a .bin file for every object
    ''' goes into store\folder\0\(objectid \ 1024).
    ''' </summary>
    Public Sub AddApp(ByVal appid As Integer, ByVal appName As String, ByVal folder As String, ByVal fieldCount As Integer, ParamArray docs()() As Object)
        Dim fields = Enumerable.Range(1, fieldCount).Select(Function(i) "field" & i).ToArray()
        Exec("archive", "INSERT INTO ae_apps (appid, appname, dtname, dlname) VALUES (?, ?, ?, ?)", appid, appName, "ae_dt" & appid, "ae_dl" & appid)
        Exec("archive", "CREATE TABLE ae_dt" & appid & " (docid INTEGER, " & String.Join(", ", fields.Select(Function(f) f & " TEXT")) & ", numobjects INTEGER)")
        Exec("archive", "CREATE TABLE ae_dl" & appid & " (docid INTEGER, pagenum INTEGER, objectid INTEGER)")
        For docid = 1 To docs.Length
            Dim doc = docs(docid - 1)
            Dim objects = doc.Skip(fieldCount).ToArray()
            Exec("archive", "INSERT INTO ae_dt" & appid & " VALUES (?, " & String.Join(", ", fields.Select(Function(f) "?")) & ", ?)",
                 {CObj(docid)}.Concat(doc.Take(fieldCount)).Concat({CObj(objects.Length)}).ToArray())
            For pagenum = 1 To objects.Length
                Dim objectid As Integer = objects(pagenum - 1)
                Exec("archive", "INSERT INTO ae_dl" & appid & " VALUES (?, ?, ?)", docid, pagenum, objectid)
                Dim sBin = Bin(folder, objectid)
                Directory.CreateDirectory(Path.GetDirectoryName(sBin))
                File.WriteAllText(sBin, "object " & objectid)
            Next
        Next
    End Sub

    Public Function Bin(ByVal folder As String, ByVal objectid As Integer) As String
        Return Path.Combine(Store, folder, "0", (objectid \ 1024).ToString(), objectid & ".bin")
    End Function

    ''' <summary>A page placed under resource_path\Images\Recorder\yyyy\MMM\dd.</summary>
    Public Function PlacedPage(ByVal datePath As String, ByVal fileName As String) As String
        Return Path.Combine(Resources, "Images", "Recorder", datePath, fileName)
    End Function

    Public Function Log() As String
        Return File.ReadAllText(Path.Combine(Logs, "log.txt"))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Root, True)
    End Sub

End Class

''' <summary>
''' frmMain shown as the program shows it. A timer answers every message box or dialog it opens
''' with its default button, and keeps the text in Messages.
''' </summary>
Friend Class Window
    Implements IDisposable

    Public ReadOnly Form As ZaltaLix.frmMain
    Public ReadOnly Messages As New List(Of String)
    Private ReadOnly mTimer As New Windows.Forms.Timer With {.Interval = 50}

    Public Sub New()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        AddHandler mTimer.Tick, AddressOf AnswerMessage
        mTimer.Start()
        Form = New ZaltaLix.frmMain
        Form.Show()
        Application.DoEvents()
    End Sub

    Private Sub AnswerMessage(ByVal sender As Object, ByVal e As EventArgs)
        For Each other As Form In Application.OpenForms
            If other IsNot Form Then
                Dim text = other.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                Messages.Add(If(text Is Nothing, other.Text, CStr(text.GetValue(other))))
                If other.AcceptButton IsNot Nothing Then other.AcceptButton.PerformClick() Else other.Close()
                Exit For
            End If
        Next
    End Sub

    ''' <summary>Types text into a box and moves on to the next box, as a user does.</summary>
    Public Sub Type(ByVal box As TextBox, ByVal text As String)
        Assert.True(box.Visible)
        Form.ActiveControl = box
        box.Text = text
        Form.ActiveControl = Form.cboInstruments
    End Sub

    ''' <summary>Fills the source boxes with the stand-in server's archive, which lists its applications.</summary>
    Public Sub OpenSource(ByVal srv As StandIn, Optional ByVal schema As String = "xtender")
        Type(Form.txtSrcSql, srv.Server)
        Type(Form.txtSrcDatabase, "archive")
        Type(Form.txtSchema, schema)
    End Sub

    ''' <summary>Fills both server boxes with the stand-in server and chooses an application.</summary>
    Public Sub Open(ByVal srv As StandIn, ByVal appName As String, Optional ByVal schema As String = "xtender")
        OpenSource(srv, schema)
        Form.cboApplication.SelectedItem = appName
        Type(Form.txtDestSql, srv.Server)
        Type(Form.txtDestDatabase, "docpro")
        Form.cboDepartments.SelectedItem = "Recorder"
        Form.cboInstruments.SelectedItem = "Deed"
        Type(Form.txtLog, srv.Logs)
        Form.radCopy.Checked = True
    End Sub

    ''' <summary>Puts the seven saved settings back to empty.</summary>
    Public Shared Sub ClearSettings()
        With ZaltaLix.My.Settings
            .SourceData = "" : .DestServer = "" : .DestDatabase = "" : .SrcServer = ""
            .LogPath = "" : .DataLocation = "" : .DBSchema = ""
            .Save()
        End With
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mTimer.Dispose()
        Form.Dispose()
    End Sub

End Class
