' Helpers for the main form: writing to the log, throttled status-label updates, enabling or
' disabling the inputs as a group, doubling quotes for SQL literals, and building connection
' strings by filling placeholders in templates from the form's text boxes. The source connection
' reads the source server and database boxes, and the destination connection reads the destination
' boxes. The load routines query a database and fill a combo box with a blank first entry. The two
' table-name lookups read the row in ae_apps for the application chosen in cboApplication, so that
' list is normally filled by LoadApplications first.
Imports System.Data.OleDb

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Helper Functions"
    Public Sub WriteLogEntry(ByVal msg As String)
        ' The message is written only when the log stream reports it is writable; otherwise it is
        ' dropped without an error.
        If mLogFile.CanWrite Then
            mLogWriter.WriteLine(msg)
        End If
    End Sub

    Public Sub UpdateStatus(ByVal Message As String, Optional ByVal Force As Boolean = False)

        ' Limits refreshes to one per second unless Force is set. For example, if the last update
        ' was at 10:00:00, a call at 10:00:00.5 is skipped and a call at 10:00:01 is shown.
        If dLastStatusUpdate.AddSeconds(1) <= Now() Or Force Then

            lblStatus.Text = Message
            ' DoEvents lets the label repaint while long work holds the UI thread.
            Application.DoEvents()
            dLastStatusUpdate = Now()

        End If

    End Sub

    Public Sub SetFormState(ByVal Enabled As Boolean)

        ' Pass False while a job runs so no settings change mid-run. Cancel and Convert are
        ' switched along with the rest.
        grpSrc.Enabled = Enabled
        grpDest.Enabled = Enabled
        radCopy.Enabled = Enabled
        radCopySkip.Enabled = Enabled
        radMove.Enabled = Enabled
        chkConvertAnnotations.Enabled = Enabled
        chkAnnIDs.Enabled = Enabled
        chkRotateAnnotation.Enabled = Enabled
        btnCancel.Enabled = Enabled
        linkSettings.Enabled = Enabled
        btnConvert.Enabled = Enabled

    End Sub

    Public Function SqlSafe(ByVal o) As String

        ' Concatenating with an empty string turns Nothing into "". The replace then turns O'Brien
        ' into O''Brien for use inside a quoted literal.
        Dim t As String = o & ""
        Return (t.Replace("'", "''"))
    End Function

    Public Function GetJetConStr()

        Dim t As String = IMGDB_CONSTR
        t = t.Replace("[FilePath]", txtSrcDataFolder.Text)
        t = t.Replace("[Database]", txtSrcDatabase.Text)

        Return (t)

    End Function

    Public Function GetConStr() As String

        ' GetConStr and GetSrcConStr fill the same template and differ only in which server and
        ' database boxes they read.
        Dim t As String = CONSTR
        t = t.Replace("[server]", txtDestSql.Text)
        t = t.Replace("[database]", txtDestDatabase.Text)

        Return (t)

    End Function

    Public Function GetSrcConStr() As String

        Dim t As String = CONSTR
        t = t.Replace("[server]", txtSrcSql.Text)
        t = t.Replace("[database]", txtSrcDatabase.Text)

        Return (t)

    End Function

    Public Sub LoadApplications()

        Dim oCon As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim oRS As OleDbDataReader
        Dim sSQL As String

        Dim sSchema As String = txtSchema.Text

        ' The appended dot makes the reference schema.ae_apps. An empty schema leaves the bare
        ' table name.
        If Not String.IsNullOrEmpty(sSchema) Then sSchema = sSchema & "."

        oCon.ConnectionString = GetSrcConStr()
        Try
            oCon.Open()
        Catch ex As Exception
            ' On a failed connection the user sees a message and the list keeps its old contents.
            MessageBox.Show("Unable to connect to source database. Make sure server and database are entered correctly.")
            Application.DoEvents()
            Exit Sub
        End Try
        oCmd.Connection = oCon

        sSQL = "SELECT * FROM " & sSchema & "ae_apps ORDER BY appname"
        oCmd.CommandText = sSQL
        Try
            oRS = oCmd.ExecuteReader
        Catch ex As Exception
            MessageBox.Show("Unable to load application list. Make sure the schema name is correct.")
            oCon.Close()
            Exit Sub
        End Try

        cboApplication.Items.Clear()
        ' The blank first entry lets the box show no selection.
        cboApplication.Items.Add("")
        While oRS.Read
            cboApplication.Items.Add(oRS.Item("appname") & "")
        End While

        oRS.Close()
        oCon.Close()

    End Sub

    Public Sub LoadInstruments()

        Dim oCon As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim oRS As OleDbDataReader
        Dim sSQL As String

        Dim sDestSql As String = txtDestSql.Text
        Dim sDestDB As String = txtDestDatabase.Text

        ' This uses its own SQLOLEDB string with Windows authentication rather than GetConStr, and
        ' without a Try block, so connection errors reach the caller.
        oCon.ConnectionString = "Provider=SQLOLEDB.1;Persist Security Info=False;Integrated Security=SSPI;Initial Catalog=" & sDestDB & ";Data Source=" & sDestSql & ";"
        oCon.Open()
        oCmd.Connection = oCon

        sSQL = "SELECT [Name] FROM Instruments ORDER BY [Name]"
        oCmd.CommandText = sSQL
        oRS = oCmd.ExecuteReader

        cboInstruments.Items.Clear()
        cboInstruments.Items.Add("")
        While oRS.Read
            cboInstruments.Items.Add(oRS.Item("Name") & "")
        End While

        oRS.Close()
        oCon.Close()

    End Sub

    Public Sub LoadDepartments()

        Dim oCon As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim oRS As OleDbDataReader

        oCon.ConnectionString = GetConStr()
        oCon.Open()
        oCmd.Connection = oCon

        Dim sSQL As String = "SELECT DeptName FROM Departments ORDER BY DeptName"
        oCmd.CommandText = sSQL
        oRS = oCmd.ExecuteReader

        cboDepartments.Items.Clear()
        cboDepartments.Items.Add("")
        While oRS.Read
            cboDepartments.Items.Add(oRS.Item("DeptName") & "")
        End While

        oRS.Close()
        oCon.Close()

    End Sub

    Public Function GetDataTableName() As String

        Dim oCon As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim oRS As OleDbDataReader
        Dim sSQL As String

        Dim sSchema As String = txtSchema.Text
        If Not String.IsNullOrEmpty(sSchema) Then sSchema = sSchema & "."

        oCon.ConnectionString = GetSrcConStr()
        oCon.Open()
        oCmd.Connection = oCon

        Dim sDT As String

        ' OLE DB binds ? placeholders by position, so the parameter name added below does not
        ' affect binding.
        sSQL = "SELECT * FROM " & sSchema & "ae_apps WHERE appname = ?"
        oCmd.CommandText = sSQL
        oCmd.Parameters.AddWithValue("@appname", cboApplication.Text)
        oRS = oCmd.ExecuteReader

        ' When no row matches, the function returns Nothing and the form-level field keeps its
        ' previous value.
        If oRS.Read Then
            sDT = oRS.Item("dtname") & ""
            sDTname = sDT & ""
        End If
        oRS.Close()
        oCon.Close()

        Return sDT

    End Function

    Public Function GetImageTableName() As String

        Dim oCon As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim oRS As OleDbDataReader
        Dim sSQL As String

        Dim sSchema As String = txtSchema.Text
        If Not String.IsNullOrEmpty(sSchema) Then sSchema = sSchema & "."

        oCon.ConnectionString = GetSrcConStr()
        oCon.Open()
        oCmd.Connection = oCon

        Dim sDL As String

        sSQL = "SELECT * FROM " & sSchema & "ae_apps WHERE appname = ?"
        oCmd.CommandText = sSQL
        oCmd.Parameters.AddWithValue("@appname", cboApplication.Text)
        oRS = oCmd.ExecuteReader

        If oRS.Read Then
            ' This is the same lookup as GetDataTableName, but it reads the dlname column.
            sDL = oRS.Item("dlname") & ""
            sDLname = sDL & ""
        End If
        oRS.Close()
        oCon.Close()

        Return sDL

    End Function

#End Region

End Class
