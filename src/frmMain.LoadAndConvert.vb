' Converts records and images from a source database into a destination database through OleDb,
' and keeps the form's connection and folder settings between runs. On load the form fills its
' text boxes from My.Settings, and those values decide whether the application and lookup lists
' are loaded. Convert opens a log file and both connections, then passes them to the conversion
' routine chosen by the application dropdown. The Get*ID helpers look up keys on a connection they
' are given: cities and subdivisions are inserted when missing, while document and image lookups
' only read. AutoFormatDate turns typed shorthand into an MM/dd/yyyy date string.
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.IO

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'Variable Declaration

    'SaveSettings - save settings (db, log location, etc)
    'LoadSettings - load settings (db, log, etc.)

    Public Function AutoFormatDate(ByVal sIn As String) As String
        ' dTemp only holds intermediate dates for the keyword cases; sRes collects the candidate
        ' text that is validated at the end.
        Dim dTemp As DateTime
        Dim sRes As String = ""

        ' An empty input returns an empty string, while any other input that cannot be parsed
        ' returns Nothing.
        If sIn = "" Then
            Return sRes
        End If

        ' Keywords are matched without regard to case and give a date in the current culture's
        ' short format, which the final IsDate check turns into MM/dd/yyyy.
        Select Case sIn.ToUpper
            Case "T", "TODAY"
                dTemp = Now
                sRes = dTemp.ToShortDateString
            Case "Y", "YESTERDAY"
                dTemp = Now
                dTemp = dTemp.AddDays(-1)
                sRes = dTemp.ToShortDateString
            Case "SUN"
                dTemp = Now
                ' Weekday names resolve within the current Sunday-to-Saturday week: on a Friday
                ' (DayOfWeek 5), "WED" adds 3 - 5 = -2 days, and "SAT" on a Sunday adds 6 days,
                ' which gives a future date.
                dTemp = dTemp.AddDays(0 - Now.DayOfWeek)
                sRes = dTemp.ToShortDateString
            Case "MON"
                dTemp = Now
                dTemp = dTemp.AddDays(1 - Now.DayOfWeek)
                sRes = dTemp.ToShortDateString
            Case "TUE"
                dTemp = Now
                dTemp = dTemp.AddDays(2 - Now.DayOfWeek)
                sRes = dTemp.ToShortDateString
            Case "WED"
                dTemp = Now
                dTemp = dTemp.AddDays(3 - Now.DayOfWeek)
                sRes = dTemp.ToShortDateString
            Case "THU"
                dTemp = Now
                dTemp = dTemp.AddDays(4 - Now.DayOfWeek)
                sRes = dTemp.ToShortDateString
            Case "FRI"
                dTemp = Now
                dTemp = dTemp.AddDays(5 - Now.DayOfWeek)
                sRes = dTemp.ToShortDateString
            Case "SAT"
                dTemp = Now
                dTemp = dTemp.AddDays(6 - Now.DayOfWeek)
                sRes = dTemp.ToShortDateString
        End Select

        ' Input containing a slash is handed to CDate. A parse failure is swallowed, so sRes keeps
        ' any earlier value and the IsDate test below returns Nothing.
        If InStr(1, sIn, "/") > 0 Then
            Try
                sRes = CStr(CDate(sIn))
            Catch ex As Exception
            End Try
        Else
            ' Digit-only shorthand is read as MMdd, MMddyy or MMddyyyy. For example "0315" becomes
            ' 03/15 followed by the current year (Str adds a leading space), and "03152024"
            ' becomes 03/15/2024. Other lengths leave sRes unchanged.
            If Len(sIn) = 4 Then
                sRes = Mid(sIn, 1, 2) & "/" & Mid(sIn, 3, 2) & "/" & Str(Year(Today))
            ElseIf Len(sIn) = 6 Then
                sRes = Mid(sIn, 1, 2) & "/" & Mid(sIn, 3, 2) & "/" & Mid(sIn, 5, 2)
            ElseIf Len(sIn) = 8 Then
                sRes = Mid(sIn, 1, 2) & "/" & Mid(sIn, 3, 2) & "/" & Mid(sIn, 5, 4)
            End If
        End If

        ' Normalises every accepted form to MM/dd/yyyy, so "3/5/24" is returned as 03/05/2024.
        If IsDate(sRes) Then
            Return Format(DateValue(sRes), "MM/dd/yyyy")
        Else
            Return Nothing
        End If

    End Function


    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Settings must be loaded first because the checks below test the text boxes that
        ' LoadSettings fills.
        LoadSettings()
        If txtSrcDatabase.Text <> "" AndAlso txtSchema.Text <> "" Then
            LoadApplications()
        End If
        ' A network-deployed install reports its deployment version, and any other install reports
        ' the assembly's product version.
        If System.Deployment.Application.ApplicationDeployment.IsNetworkDeployed Then
            lblVersion.Text = "Version " & System.Deployment.Application.ApplicationDeployment.CurrentDeployment.CurrentVersion.ToString
        Else
            lblVersion.Text = "Version " & Application.ProductVersion
        End If

        If txtDestDatabase.Text <> "" Then
            LoadDepartments()
            LoadInstruments()
        End If
        ' The two annotation sub-options are only usable while annotation conversion is checked.
        If chkConvertAnnotations.Checked = True Then
            chkAnnIDs.Enabled = True
            chkRotateAnnotation.Enabled = True
        Else
            chkAnnIDs.Enabled = False
            chkRotateAnnotation.Enabled = False
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub grpDest_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles grpDest.Enter

    End Sub

    ''' <summary>
    ''' Leaving the source database box reloads the application list, but only once both the
    ''' database and the schema are filled in.
    ''' </summary>
    Private Sub txtSrcDatabase_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSrcDatabase.Leave
        If txtSrcDatabase.Text <> "" AndAlso txtSchema.Text <> "" Then
            LoadApplications()
        End If
    End Sub

    Private Sub cboApplication_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboApplication.Click
    End Sub

    Private Sub cboApplication_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboApplication.Leave
    End Sub

    ''' <summary>
    ''' Copies the connection, log and data-folder boxes into My.Settings. LoadSettings reads the
    ''' same seven values back.
    ''' </summary>
    Public Sub SaveSettings()
        My.Settings.SourceData = txtSrcDatabase.Text
        My.Settings.DestServer = txtDestSql.Text
        My.Settings.DestDatabase = txtDestDatabase.Text
        My.Settings.SrcServer = txtSrcSql.Text
        My.Settings.LogPath = txtLog.Text
        My.Settings.DataLocation = txtSrcDataFolder.Text
        My.Settings.DBSchema = txtSchema.Text
        ' Save persists the values so that LoadSettings can restore them on the next start.
        My.Settings.Save()
        MessageBox.Show("Server settings were successfully saved", "Settings Saved", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Fills the text boxes from My.Settings without checking them. Empty values simply leave the
    ''' boxes blank, and frmMain_Load then skips the list loading.
    ''' </summary>
    Public Sub LoadSettings()
        txtSrcDatabase.Text = My.Settings.SourceData
        txtDestSql.Text = My.Settings.DestServer
        txtDestDatabase.Text = My.Settings.DestDatabase
        txtSrcSql.Text = My.Settings.SrcServer
        txtLog.Text = My.Settings.LogPath
        txtSrcDataFolder.Text = My.Settings.DataLocation
        txtSchema.Text = My.Settings.DBSchema
    End Sub

    Private Sub linkSettings_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles linkSettings.LinkClicked
        SaveSettings()
    End Sub

    Private Sub btnLog_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnLog.Click
        If dlgFolder.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtLog.Text = dlgFolder.SelectedPath()
        End If
    End Sub

    Private Sub btnSrcImages_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSrcImages.Click
        If dlgFolder.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtSrcImages.Text = dlgFolder.SelectedPath()
        End If
    End Sub

    Public Function GetDocID(ByVal con As OleDbConnection, ByVal DocNum As String) As Integer
        Dim res As Integer
        Dim oCmd As New OleDbCommand
        Dim sSql As String
        oCmd.Connection = con

        sSql = "SELECT DocID FROM Documents WHERE DocNumber = ?"

        oCmd.CommandText = sSql
        ' OleDb binds "?" placeholders by position, so the parameter name is ignored. A Nothing
        ' document number is sent as an empty string.
        oCmd.Parameters.AddWithValue("@DocNum", If(DocNum, ""))
        ' Appending "" turns a missing row or DBNull into an empty string, which Val reads as 0. A
        ' result of 0 therefore means no matching document.
        res = Val(oCmd.ExecuteScalar & "")
        oCmd.Dispose()
        Return res
    End Function

    ''' <summary>
    ''' Returns the matching image key, or 0 when no row matches, in the same way as GetDocID.
    ''' </summary>
    Public Function GetImageID(ByVal con As OleDbConnection, ByVal DocID As Integer, ByVal ImageName As String)
        Dim res As Integer
        Dim oCmd As New OleDbCommand
        Dim sSql As String
        oCmd.Connection = con
        ' DocID is an Integer and is concatenated into the SQL, while the file name goes through a
        ' positional parameter.
        sSql = "SELECT ImageID FROM Images WHERE DocId = " & DocID & " AND FileName = ?"
        oCmd.CommandText = sSql
        oCmd.Parameters.AddWithValue("@ImageName", If(ImageName, ""))
        res = Val(oCmd.ExecuteScalar & "")
        oCmd.Dispose()
        Return res
    End Function

    ''' <summary>
    ''' Returns the key for a city name and adds the city first when the lookup gives 0, so the
    ''' caller gets a key for any name it passes.
    ''' </summary>
    Public Function GetCityID(ByVal con As OleDbConnection, ByVal City As String) As Integer
        Dim res As Integer
        Dim oCmd As New OleDbCommand
        Dim sSql As String
        oCmd.Connection = con
        sSql = "SELECT CityID FROM Cities WHERE CityName = '" & SqlSafe(City) & "'"
        oCmd.CommandText = sSql
        res = Val(oCmd.ExecuteScalar & "")
        ' After the insert the same SELECT is run again to read back the key that the database
        ' assigned to the new row.
        If res = 0 Then
            'city doesn't exist so add it
            sSql = "INSERT INTO Cities ([CityName]) VALUES ('" & SqlSafe(City) & "')"
            oCmd.CommandText = sSql
            oCmd.ExecuteNonQuery()
            sSql = "SELECT CityID FROM Cities WHERE CityName = '" & SqlSafe(City) & "'"
            oCmd.CommandText = sSql
            res = Val(oCmd.ExecuteScalar & "")
        End If
        oCmd.Dispose()
        Return res
    End Function

    ''' <summary>
    ''' Works like GetCityID, but subdivisions are keyed by both the city ID and the name, so the
    ''' same subdivision name under two cities gives two rows.
    ''' </summary>
    Public Function GetSubID(ByVal con As OleDbConnection, ByVal CityID As Integer, ByVal SubName As String) As Integer
        Dim res As Integer
        Dim oCmd As New OleDbCommand
        Dim sSql As String
        oCmd.Connection = con
        ' When several rows match, ExecuteScalar returns the first column of the first row.
        sSql = "SELECT SubdivisionID FROM Subdivisions WHERE CityID = " & CityID & " AND SubdivisionName = '" & SqlSafe(SubName) & "'"
        oCmd.CommandText = sSql
        res = Val(oCmd.ExecuteScalar & "")
        If res = 0 Then
            'sub doesn't exist so add it
            sSql = "INSERT INTO Subdivisions (CityID, SubdivisionName) VALUES (" & CityID & ", '" & SqlSafe(SubName) & "')"
            oCmd.CommandText = sSql
            oCmd.ExecuteNonQuery()
            sSql = "SELECT SubdivisionID FROM Subdivisions WHERE CityID = " & CityID & " AND SubdivisionName = '" & SqlSafe(SubName) & "'"
            oCmd.CommandText = sSql
            res = Val(oCmd.ExecuteScalar & "")
        End If
        oCmd.Dispose()
        Return res
    End Function

    ''' <summary>
    ''' Runs the selected conversion and logs it. The form is disabled and the wait cursor is shown
    ''' for the whole run, and the Finally block restores them.
    ''' </summary>
    Public Sub Convert()
        Dim ConSrc As New OleDbConnection
        Dim ConDest As New OleDbConnection
        Dim srcLog As String

        'Load the log folder
        srcLog = txtLog.Text

        ' The log path gets a trailing backslash so that the file name can be appended directly.
        If Not srcLog.EndsWith("\") Then srcLog = srcLog & "\"

        Me.Cursor = Cursors.WaitCursor
        SetFormState(False)
        ' mWarning is cleared before each run so that a warning from an earlier conversion does
        ' not suppress this run's completion message.
        mWarning = False

        Try
            ' The log is opened in append mode, so each run adds to log.txt in the chosen folder
            ' instead of replacing it.
            mLogFile = New FileStream(srcLog & "log.txt", FileMode.Append)
            mLogWriter = New StreamWriter(mLogFile)

            WriteLogEntry("Begin conversion [" & Now.ToShortDateString & " " & Now.ToLongTimeString & "]")

            'Open the connections
            ConSrc.ConnectionString = GetSrcConStr()
            ' The source connection uses GetSrcConStr and the destination uses GetConStr.
            ConSrc.Open()

            ConDest.ConnectionString = GetConStr()
            ConDest.Open()

            'check the application dropdown to see what we're converting
            If cboApplication.Text = "PLATS" Then
                WriteLogEntry("Converting images and data for Plats...")
                ConvertPlats(ConSrc, ConDest)
            End If
            ' Each application check is a separate If with an exact, case-sensitive match, so only
            ' text equal to one of these values starts a conversion.
            If cboApplication.Text = "CRN_REC" Then
                WriteLogEntry("Converting images and data for Corner Records...")
                ConvertCornerRec(ConSrc, ConDest)
            End If
            If cboApplication.Text = "TRACT" Then
                WriteLogEntry("Converting images and data for Tracts...")
                ConvertTract(ConSrc, ConDest)
            End If
            If cboApplication.Text = "REAL" Then
                WriteLogEntry("Converting images and data for Real Estate...")
                ConvertReal(ConSrc, ConDest)
            End If
            If cboApplication.Text = "REAL_ARCHIVE" Then
                WriteLogEntry("Converting images and data for Real Estate Archives...")
                ConvertRealArchive(ConSrc, ConDest)
            End If
            If cboApplication.Text = "REAL_ARCHIVE2" Then
                ' REAL_ARCHIVE2 runs the same routine as REAL_ARCHIVE and differs only in its log
                ' text.
                WriteLogEntry("Converting images and data for additional Real Estate Archives...")
                ConvertRealArchive(ConSrc, ConDest)
            End If
            If cboApplication.Text = "MISC" Then
                WriteLogEntry("Converting images and data for Misc...")
                ConvertMisc(ConSrc, ConDest)
            End If
            If cboApplication.Text = "UCC" Then
                WriteLogEntry("Converting images and data for UCC...")
                ConvertUCC(ConSrc, ConDest)
            End If
            If cboApplication.Text = "WARD_COUNTY" Then
                WriteLogEntry("Converting images and data for Ward County...")
                ConvertWard(ConSrc, ConDest)
            End If
            If cboApplication.Text = "GRANTOR-GRANTEE" Then
                WriteLogEntry("Converting images and data for Grantor-Grantee...")
                ConvertGrantorGrantee(ConSrc, ConDest)
            End If

            If cboApplication.Text = "REC01_RE2" Or cboApplication.Text = "REC01_RE3" Then
                WriteLogEntry("Converting images and data...")
                ' Both REC01 variants share one conversion routine.
                ConvertLOW(ConSrc, ConDest)
            End If

            ' ConvertFidlar is the conversion of the FIDLAR application.
            If cboApplication.Text = "FIDLAR" Then
                WriteLogEntry("Converting FIDLAR images and data...")
                ConvertFidlar(ConSrc, ConDest)
            End If

            'check the checkbox for converting generic images IE no data records
            If chkImages.Checked = True Then
                ' The images-only option runs in addition to any dropdown conversion and passes
                ' the destination connection as both arguments.
                WriteLogEntry("Converting Images...")
                ConvertFidlar(ConDest, ConDest)
            End If

            ' When mWarning is set, the end entry is skipped and no completion message is shown.
            If mWarning = False Then
                ' The end entry is flushed before the completion message box, so the log is
                ' written even while the dialog stays open.
                WriteLogEntry("End conversion [" & Now.ToShortDateString & " " & Now.ToLongTimeString & "]" & Environment.NewLine & Environment.NewLine)
                mLogWriter.Flush()
                UpdateStatus("Conversion complete!", True)
                MessageBox.Show("Done!")
            End If
        Finally
            ' Closing the writer also closes the underlying log FileStream. The Nothing check
            ' covers a failure to open the file.
            If mLogWriter IsNot Nothing Then mLogWriter.Close()

            ' The cursor and form controls are restored after every selected conversion has
            ' finished or one of them has failed.
            Me.Cursor = Cursors.Default
            SetFormState(True)

            ' Close also runs when opening a connection failed, in which case it has nothing to
            ' close.
            ConSrc.Close()
            ConDest.Close()
            ConDest.Dispose()
        End Try
    End Sub

End Class
