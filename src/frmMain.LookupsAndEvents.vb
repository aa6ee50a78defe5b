Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.IO

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reads each distinct legal-description row from the ae_dt1.txt source table and writes one
    ''' Legals row per source row into the destination, linked to the document found by its number.
    ''' Each field is cut or zero-padded to a fixed width first, and the value "0" counts as no
    ''' value. Both connections must already be open, and they stay open when this returns.
    ''' </summary>
    Public Sub ConvertLegals(ByVal conSrc As OdbcConnection, ByVal condest As OleDbConnection)
        Dim cmdSrc As New OdbcCommand
        Dim cmdDest As New OleDbCommand
        Dim rdr As OdbcDataReader
        Dim sSQL As String
        Dim DocID As Integer
        Dim i As Integer
        Dim SubID As Integer
        Dim sBlock As String
        Dim sSubNum As String
        Dim sSub As String
        Dim sLot As String
        Dim sTwp As String
        Dim sRge As String
        Dim sSec As String
        Dim sCurDoc As String = ""

        cmdSrc.Connection = conSrc
        cmdDest.Connection = condest

        sSQL = "SELECT DISTINCT DocNumber, Twp, Rge, Sec, Lot, Block, Subdivision FROM ae_dt1.txt"
        cmdSrc.CommandText = sSQL
        rdr = cmdSrc.ExecuteReader

        Do While rdr.Read

            ' Single quotes are stripped, not doubled, so GetDocID looks up the bare number.
            ' GetDocID returns 0 when no Documents row has that number.
            sSubNum = rdr("DocNumber") & ""
            sSubNum = sSubNum.Replace("'", "")

            DocID = GetDocID(condest, sSubNum)

            ' A township of "0" is stored as empty. Longer values keep their first 5 characters,
            ' e.g. "123456" becomes "12345", and each cut is logged against the document number.
            If rdr("Twp") & "" <> "0" Then
                sTwp = rdr("Twp") & ""

                If sTwp.Length > 5 Then
                    sTwp = sTwp.Substring(0, 5)
                    WriteLogEntry(sSubNum & "> Truncating Twp.")
                End If
            Else
                sTwp = ""
            End If

            ' Range follows the township rule with a 4-character limit.
            If rdr("Rge") & "" <> "0" Then
                sRge = rdr("Rge") & ""

                If sRge.Length > 4 Then
                    sRge = sRge.Substring(0, 4)
                    WriteLogEntry(sSubNum & "> Truncating Rge.")
                End If
            Else
                sRge = ""
            End If

            ' Section is cut to 2 characters or left-padded with zeros, so "7" becomes "07".
            If rdr("Sec") & "" <> "0" Then
                sSec = rdr("Sec") & ""

                If sSec.Length > 2 Then
                    sSec = sSec.Substring(0, 2)
                    WriteLogEntry(sSubNum & "> Truncating Sec.")
                Else
                    sSec = sSec.PadLeft(2, "0")
                End If
            Else
                sSec = ""
            End If

            ' Lot is held to exactly 5 characters: "12" becomes "00012", and "1234567" becomes
            ' "12345" with a log entry.
            If rdr("Lot") & "" <> "0" Then
                sLot = rdr("Lot") & ""

                If sLot.Length > 5 Then
                    sLot = sLot.Substring(0, 5)
                    WriteLogEntry(sSubNum & "> Truncating lot.")
                Else
                    sLot = sLot.PadLeft(5, "0")
                End If
            Else
                sLot = ""
            End If

            ' Block is held to exactly 3 characters: "7" becomes "007".
            If rdr("Block") & "" <> "0" Then
                sBlock = rdr("Block") & ""

                If sBlock.Length > 3 Then
                    sBlock = sBlock.Substring(0, 3)
                    WriteLogEntry(sSubNum & "> Truncating block.")
                Else
                    sBlock = sBlock.PadLeft(3, "0")
                End If
            Else
                sBlock = ""
            End If

            sSub = rdr("Subdivision") & ""

            ' Only one leading quote and one trailing quote are removed, so "'Oak Hills'" becomes
            ' "Oak Hills".
            If (sSub & "") <> "" Then

                If sSub.StartsWith("'") Then
                    sSub = sSub.Substring(1, sSub.Length - 1)
                End If

                If sSub.EndsWith("'") Then
                    sSub = sSub.Substring(0, sSub.Length - 1)
                End If

                ' City ID 0 is passed, so every subdivision from this routine is looked up or
                ' created under city 0. A name not yet in Subdivisions is inserted by GetSubID.
                SubID = GetSubID(condest, 0, SqlSafe(sSub))
            Else
                SubID = 0
            End If

            ' Sort restarts at 1 whenever the document number differs from the previous row's.
            ' Rows of one document must arrive next to each other to get 1, 2, 3. The counter also
            ' advances for rows that the check below skips.
            If sSubNum <> sCurDoc Then
                i = 1
            Else
                i = i + 1
            End If

            sCurDoc = sSubNum

            ' UpdateStatus drops calls made less than a second after the last shown one, so only
            ' some document numbers appear.
            UpdateStatus("Converting legals for doc " & sSubNum, False)

            ' A row is written only when at least one legal field or a subdivision is present, so
            ' a row with every field "0" or empty adds nothing.
            If SubID <> 0 Or sBlock <> "" Or sLot <> "" Or sTwp <> "" Or sRge <> "" Or sSec <> "" Then
                sSQL = "INSERT INTO Legals ([DocID], [SubdivisionID], [Block], [Lot], [Twp], [Rge], [Sec], [Sort]) VALUES (" _
                       & DocID & ", " _
                       & SubID & ", '" _
                       & SqlSafe(sBlock) & "', '" _
                       & SqlSafe(sLot) & "', '" _
                       & SqlSafe(sTwp) & "', '" _
                       & SqlSafe(sRge) & "', '" _
                       & SqlSafe(sSec) & "', " _
                       & i & ")"

                cmdDest.CommandText = sSQL
                cmdDest.ExecuteNonQuery()
                ' DoEvents runs once per insert to keep the form repainting during long runs.
                Application.DoEvents()
            End If

        Loop

        ' The reader is closed before its command is disposed. The connections belong to the
        ' caller.
        rdr.Close()
        cmdSrc.Dispose()
        cmdDest.Dispose()

    End Sub

    ''' <summary>
    ''' Copies three text-file tables (ae_dt1, ae_dl1, ae_paths) into same-named varchar tables on
    ''' the destination connection, creating the tables first. Every value is moved as a string.
    ''' </summary>
    Public Sub DoImageTables(ByVal conSrc As OdbcConnection, ByVal condest As OleDbConnection)
        Dim cmdSrc As New OdbcCommand
        Dim cmdDest As New OleDbCommand
        Dim da As New OdbcDataAdapter
        Dim dt As DataTable
        Dim row As DataRow
        Dim sSQL As String

        Dim sData1 As String
        Dim sData2 As String
        Dim sData3 As String
        Dim ftoffset As String
        Dim ftcount As String
        Dim instrumentype As String
        Dim docnumber As String
        Dim recorddate As String
        Dim pagenum As String
        Dim subpagenum As String
        Dim pathid As String
        Dim path As String
        Dim objid As String
        Dim pagever As String
        Dim formatid As String
        Dim annoteid As String
        Dim annote As String
        Dim docid As String
        Dim numobjects As String

        cmdSrc.Connection = conSrc
        cmdDest.Connection = condest

        UpdateStatus("Making tables...", False)


        sSQL = "CREATE TABLE ae_dt1 ([DocNumber] varchar(20), [RecordDate] varchar(20), [DocID] varchar(20), [InstrumentType] varchar(50), [numobjects] varchar(10))"
        cmdDest.CommandText = sSQL

        ' Any error from CREATE TABLE is swallowed, not only "already exists". When the table
        ' already exists, the rows below are added to its contents rather than replacing them.
        Try
            cmdDest.ExecuteNonQuery()
        Catch ex As Exception
            ' ignored - existing table 
        End Try

        sSQL = "CREATE TABLE ae_dl1 ([docid] varchar(10), [pagenum] varchar(10), [subpagenum] varchar(10), [pagever] varchar(10), [objectid] varchar(10), [pathid] varchar(10), [annote] varchar(50), [formatid] varchar(10), [annoteid] varchar(10), [data1] varchar(50), [data2] varchar(50), [data3] varchar(50), [ftoffset] varchar(50), [ftcount] varchar(50))"
        cmdDest.CommandText = sSQL

        Try
            cmdDest.ExecuteNonQuery()
        Catch ex As Exception
            ' ignored - existing table 
        End Try

        sSQL = "CREATE TABLE ae_paths ([pathid] varchar(10), [path] varchar(50))"
        cmdDest.CommandText = sSQL

        Try
            cmdDest.ExecuteNonQuery()
        Catch ex As Exception
            ' ignored - existing table 
        End Try

        'copy from txt table 
        dt = New DataTable
        sSQL = "SELECT DISTINCT DocNumber, RecordDate, DocID, InstrumentType, numobjects FROM ae_dt1.txt"
        cmdSrc.CommandText = sSQL
        da.SelectCommand = cmdSrc
        ' Fill reads the whole text table into memory before any insert starts, unlike the
        ' forward-only reader in ConvertLegals.
        da.Fill(dt)

        For Each row In dt.Rows
            docnumber = (row("DocNumber") & "")
            ' Quotes are stripped from these five values. InstrumentType and numobjects then go
            ' into the INSERT without SqlSafe.
            docnumber = docnumber.Replace("'", "")

            recorddate = (row("RecordDate") & "")
            recorddate = recorddate.Replace("'", "")

            instrumentype = (row("InstrumentType") & "")
            instrumentype = instrumentype.Replace("'", "")

            docid = (row("DocID") & "")
            docid = docid.Replace("'", "")

            numobjects = (row("numobjects") & "")
            numobjects = numobjects.Replace("'", "")

            UpdateStatus("Inserting record for doc " & docnumber, False)

            sSQL = "INSERT INTO ae_dt1 ([DocNumber], [RecordDate], [DocID], [InstrumentType], [numobjects]) VALUES ('" _
                        & SqlSafe(docnumber) & "', '" _
                        & SqlSafe(recorddate) & "', '" _
                        & SqlSafe(docid) & "', '" _
                        & instrumentype & "', '" _
                        & numobjects & "')"


            cmdDest.CommandText = sSQL
            cmdDest.ExecuteNonQuery()
        Next

        dt = New DataTable
        sSQL = "SELECT * FROM ae_dl1.txt"
        cmdSrc.CommandText = sSQL
        da.SelectCommand = cmdSrc
        da.Fill(dt)

        ' Image-page values keep their quotes, which SqlSafe doubles in the INSERT below.
        For Each row In dt.Rows
            docid = (row("DocID") & "")
            pagenum = (row("PageNum") & "")
            subpagenum = (row("subpagenum") & "")
            pagever = (row("pagever") & "")
            objid = (row("objectid") & "")
            pathid = (row("pathid") & "")
            annote = (row("annote") & "")
            formatid = (row("formatid") & "")
            annoteid = (row("annoteid") & "")
            sData1 = (row("data1") & "")
            sData2 = (row("data2") & "")
            sData3 = (row("data3") & "")
            ftoffset = (row("ftoffset") & "")
            ftcount = (row("ftcount") & "")


            UpdateStatus("Inserting image data for docid " & docid, False)
            sSQL = "INSERT INTO ae_dl1 ([docid], [pagenum], [subpagenum], [pagever], [objectid], [pathid], [annote], [formatid], [annoteid], [data1], [data2], [data3], [ftoffset], [ftcount]) VALUES ('" _
                        & SqlSafe(docid) & "', '" _
                        & SqlSafe(pagenum) & "', '" _
                        & SqlSafe(subpagenum) & "', '" _
                        & SqlSafe(pagever) & "', '" _
                        & SqlSafe(objid) & "', '" _
                        & SqlSafe(pathid) & "', '" _
                        & SqlSafe(annote) & "', '" _
                        & SqlSafe(formatid) & "', '" _
                        & SqlSafe(annoteid) & "', '" _
                        & SqlSafe(sData1) & "', '" _
                        & SqlSafe(sData2) & "', '" _
                        & SqlSafe(sData3) & "', '" _
                        & SqlSafe(ftoffset) & "', '" _
                        & SqlSafe(ftcount) & "')"

            cmdDest.CommandText = sSQL
            cmdDest.ExecuteNonQuery()

        Next

        dt = New DataTable
        sSQL = "SELECT * FROM ae_paths.txt"
        cmdSrc.CommandText = sSQL
        da.SelectCommand = cmdSrc
        da.Fill(dt)

        For Each row In dt.Rows
            pathid = (row("pathid") & "")
            path = (row("path") & "")
            ' Quotes are removed from the path, so it is concatenated without SqlSafe.
            path = path.Replace("'", "")


            sSQL = "INSERT INTO ae_paths ([pathid], [path]) VALUES ('" _
                        & SqlSafe(pathid) & "', '" _
                        & path & "')"

            cmdDest.CommandText = sSQL
            cmdDest.ExecuteNonQuery()

        Next

        cmdSrc.Dispose()
        cmdDest.Dispose()

    End Sub

    ''' <summary>
    ''' Resolves a document's department name in two queries: DocID to DepartmentID, then
    ''' DepartmentID to DeptName. A missing document gives department 0, and the function returns ""
    ''' when no department has that ID.
    ''' </summary>
    Public Function GetDeptName(ByVal con As OleDbConnection, ByVal Doc As Integer) As String
        Dim cmdDest As New OleDbCommand
        Dim sSQL As String
        Dim deptid As Integer
        Dim s As String

        cmdDest.Connection = con

        sSQL = "SELECT DepartmentID FROM Documents WHERE DocID = " & Doc
        cmdDest.CommandText = sSQL

        deptid = Val(cmdDest.ExecuteScalar() & "")

        sSQL = "SELECT DeptName FROM Departments WHERE DeptID = " & deptid
        cmdDest.CommandText = sSQL

        s = cmdDest.ExecuteScalar() & ""

        cmdDest.Dispose()

        Return s

    End Function

    ''' <summary>
    ''' The schema is fixed as xtender here instead of coming from txtSchema. Returns 0 when the
    ''' application name is not found.
    ''' </summary>
    Public Function GetAppID(ByVal con As OleDbConnection, ByVal AppName As String) As Integer
        Dim cmdDest As New OleDbCommand
        Dim sSQL As String
        Dim AppID As Integer

        cmdDest.Connection = con

        sSQL = "SELECT appid FROM xtender.ae_apps WHERE appname = ?"
        cmdDest.CommandText = sSQL
        cmdDest.Parameters.AddWithValue("?", AppName)

        AppID = Val(cmdDest.ExecuteScalar() & "")
        cmdDest.Dispose()

        Return AppID

    End Function

    ''' <summary>
    ''' The time part is dropped by DateValue. If the document is missing or its date is NULL,
    ''' DateValue receives an empty string and throws to the caller.
    ''' </summary>
    Public Function GetRecordDate(ByVal con As OleDbConnection, ByVal docid As Integer) As String
        Dim cmdDest As New OleDbCommand
        Dim sSQL As String
        Dim sVal As String

        cmdDest.Connection = con

        sSQL = "SELECT RecordDateTime FROM Documents WHERE DocID = " & docid
        cmdDest.CommandText = sSQL

        sVal = DateValue(cmdDest.ExecuteScalar() & "").ToShortDateString()
        cmdDest.Dispose()

        Return sVal

    End Function

    ''' <summary>
    ''' Returns 0 when no department has this exact name.
    ''' </summary>
    Public Function GetDeptID(ByVal con As OleDbConnection, ByVal DeptName As String) As Integer
        Dim cmdDest As New OleDbCommand
        Dim sSQL As String
        Dim DeptID As Integer

        cmdDest.Connection = con

        sSQL = "SELECT Deptid FROM Departments WHERE DeptName = ?"
        cmdDest.CommandText = sSQL
        cmdDest.Parameters.AddWithValue("?", DeptName)

        DeptID = Val(cmdDest.ExecuteScalar() & "")
        cmdDest.Dispose()

        Return DeptID

    End Function

    ''' <summary>
    ''' The application ID is concatenated into the SQL and the description is bound as a parameter.
    ''' Returns "" when no column matches.
    ''' </summary>
    Public Function GetColName(ByVal con As OleDbConnection, ByVal Appid As Integer, ByVal Desc As String) As String

        Dim cmdDest As New OleDbCommand
        Dim sSQL As String
        Dim s As String

        cmdDest.Connection = con

        sSQL = "SELECT ColName FROM xtender.ae_adefs WHERE appid = " & Appid & " AND coldesc = ?"
        cmdDest.CommandText = sSQL
        cmdDest.Parameters.AddWithValue("?", Desc)

        s = cmdDest.ExecuteScalar() & ""
        cmdDest.Dispose()

        Return s

    End Function

    ''' <summary>
    ''' Loads the whole Instruments table once, so the DataTable overload of GetInstrumentID can be
    ''' called repeatedly without a query each time.
    ''' </summary>
    Public Function GetInstruments(ByVal conDest As OleDbConnection) As DataTable
        Dim da As New OleDbDataAdapter
        Dim dt As New DataTable
        Dim cmdDest As New OleDbCommand
        Dim sSQL As String

        cmdDest.Connection = conDest

        sSQL = "SELECT InstrumentID, [Name], [Code] FROM Instruments"
        cmdDest.CommandText = sSQL

        da.SelectCommand = cmdDest
        da.Fill(dt)

        da.Dispose()
        cmdDest.Dispose()

        Return dt
    End Function

    ''' <summary>
    ''' The comparison is case-insensitive through UCase. The first matching row wins, and 0 means
    ''' no match.
    ''' </summary>
    Public Function GetInstrumentID(ByVal dt As DataTable, ByVal sName As String) As Integer
        Dim row As DataRow

        GetInstrumentID = 0

        For Each row In dt.Rows
            If UCase(row("Name")) = UCase(sName) Then
                GetInstrumentID = Val(row("InstrumentID") & "")
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Unlike the DataTable overload, this runs one query per call, and whether case matters
    ''' depends on the database's comparison rules.
    ''' </summary>
    Public Function GetInstrumentID(ByVal con As OleDbConnection, ByVal sName As String) As Integer

        Dim cmdDest As New OleDbCommand
        Dim sSQL As String

        cmdDest.Connection = con

        sSQL = "SELECT InstrumentID FROM Instruments WHERE Name = ?"
        cmdDest.CommandText = sSQL
        cmdDest.Parameters.AddWithValue("?", sName)

        GetInstrumentID = Val(cmdDest.ExecuteScalar() & "")
        cmdDest.Dispose()

    End Function

    ''' <summary>
    ''' Prefers the CLIENTNAME variable set in Remote Desktop sessions and falls back to the local
    ''' machine name. An unset variable returns Nothing, which compares equal to "" here, and
    ''' "Console" is treated the same way.
    ''' </summary>
    Public Function GetMachineName() As String
        Dim sName As String

        Try
            sName = Environment.GetEnvironmentVariable("CLIENTNAME")

            If sName = "Console" Then
                sName = ""
            End If

        Catch ex As Exception
            sName = ""
        End Try

        If sName = "" Then
            sName = Environment.MachineName
        End If

        Return sName
    End Function

    Private Sub btnConvert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConvert.Click
        Convert()
    End Sub

    ''' <summary>
    ''' Each change of selection runs two queries against the source database to refill both
    ''' table-name boxes. The blank first entry matches no application, so both functions return
    ''' Nothing and the boxes show empty.
    ''' </summary>
    Private Sub cboApplication_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboApplication.SelectedIndexChanged
        txtImageFolderName.Text = String.Empty

        txtAXImage.Text = GetImageTableName()
        txtAXData.Text = GetDataTableName()
    End Sub

    Private Sub btnAnnotations_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAnnotations.Click
        If dlgFolder.ShowDialog() = Windows.Forms.DialogResult.OK Then
            txtAnnPath.Text = dlgFolder.SelectedPath
        End If
    End Sub

    Private Sub txtDestDatabase_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDestDatabase.Leave
        If txtDestDatabase.Text <> "" Then
            LoadDepartments()
            LoadInstruments()
        End If
    End Sub

    Private Sub btnSrcPath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSrcPath.Click
        If dlgFolder.ShowDialog() = Windows.Forms.DialogResult.OK Then
            txtSrcDataFolder.Text = dlgFolder.SelectedPath
        End If
    End Sub

    Private Sub chkImages_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkImages.CheckedChanged

    End Sub

    Private Sub txtDate_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDate.Leave
        ' Shorthand such as "T", "MON" or "0315" is expanded to MM/dd/yyyy. Text that cannot be
        ' read as a date leaves the box empty.
        Me.txtDate.Text = AutoFormatDate(Me.txtDate.Text)
    End Sub

    Private Sub btnTestDataSource_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTestDataSource.Click
        Dim bError As Boolean
        Dim con As New OleDbConnection

        ' The button is disabled while the connection attempt blocks, so it cannot be clicked
        ' again until the result box closes. Only the destination connection string is tested.
        btnTestDataSource.Enabled = False

        con.ConnectionString = GetConStr()

        Try
            con.Open()
            con.Close()
        Catch ex As Exception
            bError = True
        End Try

        If bError = True Then
            MessageBox.Show("Could not connect to database", "Database or server not found", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            MessageBox.Show("Successfully connected to database", "Connection successful", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        btnTestDataSource.Enabled = True

    End Sub

    Private Sub btnSrcFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSrcFile.Click
        If dlgFile.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' SafeFileName holds only the file name, without its folder. The folder comes from
            ' txtSrcDataFolder when GetJetConStr fills the connection template.
            txtSrcDatabase.Text = dlgFile.SafeFileName
        End If
    End Sub

    Private Sub dlgFile_FileOk(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles dlgFile.FileOk

    End Sub

    Private Sub txtSchema_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSchema.Leave
        ' Uses the same both-fields-filled rule as frmMain_Load and txtSrcDatabase_Leave.
        If txtSrcDatabase.Text <> "" AndAlso txtSchema.Text <> "" Then
            LoadApplications()
        End If
    End Sub

    Private Sub chkConvertAnnotations_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkConvertAnnotations.CheckedChanged
        If chkConvertAnnotations.Checked = True Then
            chkAnnIDs.Enabled = True
            chkRotateAnnotation.Enabled = True
        Else
            ' Unchecking also clears both sub-options, so a disabled box is never left checked.
            ' frmMain_Load only disables them.
            chkAnnIDs.Enabled = False
            chkAnnIDs.Checked = False
            chkRotateAnnotation.Enabled = False
            chkRotateAnnotation.Checked = False
        End If
    End Sub

End Class
