''' <summary>The application, department and instrument lists, on the stand-in server.</summary>
Public Class ListTests

    <Fact>
    Public Sub LeavingSourceDatabaseOrSchemaListsTheApplications()
        ' Each test gets its own temporary server folder and window. Both are disposed at the end,
        ' and disposing the server folder deletes it.
        Using srv As New StandIn, w As New Window
            srv.AddApp(1, "PLATS", "PLATS", 1)
            srv.AddApp(2, "MISC", "MISC", 1)
            w.Type(w.Form.txtSrcSql, srv.Server)
            w.Type(w.Form.txtSrcDatabase, "archive")
            ' Only the server and database boxes have been left so far, and the schema is still
            ' blank, so no application list is expected yet.
            Assert.Empty(w.Form.cboApplication.Items)
            w.Type(w.Form.txtSchema, "xtender")
            ' The list is expected to start with an empty entry and to be sorted by name. MISC
            ' comes before PLATS even though PLATS has appid 1.
            Assert.Equal({"", "MISC", "PLATS"}, w.Form.cboApplication.Items.Cast(Of String)())
            srv.AddApp(3, "UCC", "UCC", 1)
            ' UCC was added after the first listing. Leaving the database box again with unchanged
            ' text must reread ae_apps, so the list is expected to grow to four.
            w.Type(w.Form.txtSrcDatabase, "archive")
            Assert.Equal({"", "MISC", "PLATS", "UCC"}, w.Form.cboApplication.Items.Cast(Of String)())
            Assert.Empty(w.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub AMissingDatabaseOrAWrongSchemaShowsItsMessage()
        Using srv As New StandIn, w As New Window
            w.Type(w.Form.txtSrcSql, srv.Server)
            w.Type(w.Form.txtSchema, "xtender")
            ' The server and schema are typed first, so leaving the database box is the step that
            ' tries to connect.
            w.Type(w.Form.txtSrcDatabase, "missing")
            Assert.Equal({"Unable to connect to source database. Make sure server and database are entered correctly."}, w.Messages)
            ' The failed connect must not leave an empty missing.db behind in the server folder.
            Assert.False(File.Exists(Path.Combine(srv.Server, "missing.db")))
            ' Cleared so that the next assertion sees only the schema message.
            w.Messages.Clear()
            w.Type(w.Form.txtSrcDatabase, "archive")
            w.Type(w.Form.txtSchema, "wrong")
            Assert.Equal({"Unable to load application list. Make sure the schema name is correct."}, w.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub ChoosingAnApplicationShowsItsImageAndDataTables()
        Using srv As New StandIn, w As New Window
            srv.AddApp(1, "PLATS", "PLATS", 1)
            srv.AddApp(7, "MISC", "MISC", 1)
            w.OpenSource(srv)
            w.Form.cboApplication.SelectedItem = "MISC"
            ' AddApp stores dtname ae_dt7 and dlname ae_dl7 for appid 7. MISC is second in the
            ' list but has appid 7, so the boxes are shown to follow the ae_apps row, not the list
            ' position.
            Assert.Equal("ae_dl7", w.Form.txtAXImage.Text)
            Assert.Equal("ae_dt7", w.Form.txtAXData.Text)
        End Using
    End Sub

    <Fact>
    Public Sub LeavingDestinationDatabaseListsDepartmentsAndInstruments()
        Using srv As New StandIn, w As New Window
            srv.Exec("docpro", "INSERT INTO Departments (DeptName) VALUES ('Assessor')")
            srv.Exec("docpro", "INSERT INTO Instruments (Name) VALUES ('Bill of Sale')")
            w.Type(w.Form.txtDestSql, srv.Server)
            w.Type(w.Form.txtDestDatabase, "docpro")
            ' Each list holds the harness's Recorder or Deed plus the added row, sorted with a
            ' leading empty entry.
            Assert.Equal({"", "Assessor", "Recorder"}, w.Form.cboDepartments.Items.Cast(Of String)())
            Assert.Equal({"", "Bill of Sale", "Deed"}, w.Form.cboInstruments.Items.Cast(Of String)())
        End Using
    End Sub

End Class
