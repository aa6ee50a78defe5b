Imports System.Reflection

''' <summary>Start, Save Server Settings, Default Record Date, Convert Annotations, Log Path and Cancel.</summary>
Public Class StartTests

    <Fact>
    Public Sub StartFillsTheBoxesFromTheSavedSettingsAndShowsTheVersion()
        ' These are set before the window exists, because the form fills its boxes from them when
        ' it starts.
        With ZaltaLix.My.Settings
            .SrcServer = "source-server" : .SourceData = "archive" : .DestServer = "dest-server"
            .LogPath = "/var/log/zaltalix" : .DataLocation = "data"
        End With
        ' The Finally block puts the settings back to empty and saves them even if an assertion
        ' fails, so later windows start blank.
        Try
            Using w As New Window
                Assert.Equal("source-server", w.Form.txtSrcSql.Text)
                Assert.Equal("archive", w.Form.txtSrcDatabase.Text)
                Assert.Equal("dest-server", w.Form.txtDestSql.Text)
                Assert.Equal("/var/log/zaltalix", w.Form.txtLog.Text)
                Assert.Equal("Version 1.0.0", w.Form.lblVersion.Text)
                ' Convert Annotations starts unchecked, so its dependent option starts disabled.
                Assert.False(w.Form.chkAnnIDs.Enabled)
                Assert.Empty(w.Messages)
            End Using
        Finally
            Window.ClearSettings()
        End Try
    End Sub

    <Fact>
    Public Sub SaveServerSettingsKeepsTheSevenBoxesForTheNextStartWhichListsFromThem()
        Using srv As New StandIn
            srv.AddApp(1, "PLATS", "PLATS", 1)
            Try
                Using w As New Window
                    ' The text is set directly without moving focus, so no box is left and no list
                    ' is loaded in this first window.
                    w.Form.txtSrcSql.Text = srv.Server
                    w.Form.txtSrcDatabase.Text = "archive"
                    w.Form.txtSchema.Text = "xtender"
                    w.Form.txtDestSql.Text = srv.Server
                    w.Form.txtDestDatabase.Text = "docpro"
                    w.Form.txtLog.Text = srv.Logs
                    w.Form.txtSrcDataFolder.Text = "data"
                    ' LinkLabel has no PerformClick, so OnLinkClicked is invoked by reflection
                    ' with the first link to raise LinkClicked as a real click would.
                    GetType(LinkLabel).GetMethod("OnLinkClicked", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(w.Form.linkSettings, {New LinkLabelLinkClickedEventArgs(w.Form.linkSettings.Links(0))})
                    Assert.Equal({"Server settings were successfully saved"}, w.Messages)
                End Using
                ' Reload rereads the stored values, so the second window sees what the link saved
                ' rather than the values still in memory.
                ZaltaLix.My.Settings.Reload()
                Using w As New Window
                    Assert.Equal({srv.Server, "archive", "xtender", srv.Server, "docpro", srv.Logs, "data"},
                                 {w.Form.txtSrcSql.Text, w.Form.txtSrcDatabase.Text, w.Form.txtSchema.Text, w.Form.txtDestSql.Text,
                                  w.Form.txtDestDatabase.Text, w.Form.txtLog.Text, w.Form.txtSrcDataFolder.Text})
                    ' Nothing is typed in the second window, yet all three lists are expected to
                    ' be filled from the restored boxes at start.
                    Assert.Equal({"", "PLATS"}, w.Form.cboApplication.Items.Cast(Of String)())
                    Assert.Equal({"", "Recorder"}, w.Form.cboDepartments.Items.Cast(Of String)())
                    Assert.Equal({"", "Deed"}, w.Form.cboInstruments.Items.Cast(Of String)())
                End Using
            Finally
                Window.ClearSettings()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub DefaultRecordDateShorthandIsExpandedOnLeavingTheBox()
        Dim today = Date.Today
        ' The culture is en-US, so dates format with "/". The WED case uses DayOfWeek, where
        ' Wednesday is 3. On a Friday (5) it gives today minus 2 days, and on a Monday (1) today
        ' plus 2. Four-digit input takes the current year, six-digit input reads the year as two
        ' digits, and impossible dates become empty.
        Dim cases As New Dictionary(Of String, String) From {
            {"t", today.ToString("MM/dd/yyyy")},
            {"Y", today.AddDays(-1).ToString("MM/dd/yyyy")},
            {"WED", today.AddDays(3 - today.DayOfWeek).ToString("MM/dd/yyyy")},
            {"0315", "03/15/" & today.Year},
            {"031524", "03/15/2024"},
            {"03152024", "03/15/2024"},
            {"3/5/2021", "03/05/2021"},
            {"13/45/2021", ""},
            {"12345", ""}}
        Using w As New Window
            For Each c In cases
                ' Type leaves the box, which is when the shorthand is expected to be expanded;
                ' each case overwrites the one before.
                w.Type(w.Form.txtDate, c.Key)
                Assert.Equal(c.Value, w.Form.txtDate.Text)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ConvertAnnotationsTurnsItsTwoOptionsOnAndOff()
        Using w As New Window
            w.Form.chkConvertAnnotations.Checked = True
            Assert.True(w.Form.chkAnnIDs.Enabled And w.Form.chkRotateAnnotation.Enabled)
            w.Form.chkAnnIDs.Checked = True
            w.Form.chkRotateAnnotation.Checked = True
            ' Unchecking is expected both to disable the two options and to clear their checks.
            w.Form.chkConvertAnnotations.Checked = False
            Assert.False(w.Form.chkAnnIDs.Enabled Or w.Form.chkRotateAnnotation.Enabled)
            Assert.False(w.Form.chkAnnIDs.Checked Or w.Form.chkRotateAnnotation.Checked)
        End Using
    End Sub

    <Fact>
    Public Sub LogPathButtonPicksAFolder()
        Using w As New Window
            w.Form.dlgFolder.SelectedPath = Path.GetTempPath()
            w.Form.btnLog.PerformClick()
            ' GetTempPath ends with a separator, so the trailing "/" is trimmed on both sides
            ' before comparing.
            Assert.Equal(Path.GetTempPath().TrimEnd("/"c), w.Form.txtLog.Text.TrimEnd("/"c))
        End Using
    End Sub

    <Fact>
    Public Sub CancelClosesTheWindow()
        Using w As New Window
            w.Form.btnCancel.PerformClick()
            ' Cancel is expected to close the form, which disposes it.
            Assert.True(w.Form.IsDisposed)
        End Using
    End Sub

End Class
