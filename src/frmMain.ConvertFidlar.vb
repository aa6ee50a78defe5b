' Copies document records and page images from the xtender index and page tables of a source
' database into a destination database, one document per index row. For each row it finds or
' creates the Documents record by DocNumber. For new documents it also adds the instrument, event
' log, doc-instrument and department/instrument rows. It then reads that document's page rows,
' finds each page's .bin file, copies or moves it into a department/date folder under the
' destination resource path, optionally converts annotations, and adds an Images row. cmdDest
' serves every destination statement, so its parameters are cleared after each parameterized
' command.
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Both connections must already be open, because the readers and scalar queries below run
    ''' without opening them; form controls supply every option, and sDTname and sDLname name the
    ''' source index and page tables.
    ''' </summary>
    Public Sub ConvertFidlar(ByVal conSrc As OleDb.OleDbConnection, ByVal condest As OleDb.OleDbConnection)
        Dim cmdIndex As New OleDb.OleDbCommand
        Dim cmdImages As New OleDb.OleDbCommand
        Dim cmdPath As New OleDb.OleDbCommand
        Dim cmdDest As New OleDb.OleDbCommand
        Dim dtr As OleDb.OleDbDataReader
        Dim drPages As OleDb.OleDbDataReader
        Dim dsIndex As New OleDb.OleDbDataAdapter
        Dim SQL As String
        Dim dt As New DataTable
        Dim dtInst As DataTable
        Dim annConverter As New AXAnnotations
        Dim bCopyFailed As Boolean = False
        Dim sSourcePath As String
        Dim sDestPath As String
        Dim sTargetPath As String
        Dim sCurPath As String
        Dim sAnnPath As String
        Dim dtRecord As DateTime
        Dim sInst As String
        Dim sRecDate As String
        Dim sFileNo As String
        Dim iInstID As Integer
        Dim iDeptInstID As Integer
        Dim iDepartmentID As Integer
        Dim iDocID As Integer
        Dim iFoundDocID As Integer
        Dim iSrcDocID As Integer
        Dim iImageID As Integer
        Dim iPageNum As Integer
        Dim iSrcPath As Integer
        Dim iAnnPath As Integer
        Dim iObjID As Integer
        Dim iPages As Integer
        Dim sFileName As String
        Dim sBook As String = String.Empty
        Dim sPage As String = String.Empty
        Dim sFileNumber As String = String.Empty
        Dim imPath As String
        Dim sDeptName As String
        Dim sBaseFolder As String
        '----------------------------
        '     Set variables
        '---------------------------
        'set the default images path
        If txtSrcImages.Text <> "" Then
            ' Val yields 0 for text with no leading digits, so a non-numeric entry gives path ID 0
            ' rather than the default; the default of 1 applies only when the box is empty.
            iSrcPath = Val(txtSrcImages.Text & "")
        Else
            iSrcPath = 1
        End If
        'set the default annotations path
        If txtAnnPath.Text <> "" Then
            iAnnPath = Val(txtAnnPath.Text & "")
        Else
            iAnnPath = 2
        End If
        'assign the doc number from the text box -- add blank to avoid an empty string
        sFileNumber = txtDocNumber.Text & ""
        'set the connection objects
        cmdIndex.Connection = conSrc
        cmdImages.Connection = conSrc
        cmdPath.Connection = conSrc
        ' One destination command is reused for lookups and inserts, so any parameters it carries
        ' must be removed before the next statement is assigned.
        cmdDest.Connection = condest
        'get the instrument name
        sInst = cboInstruments.Text
        'get all instrument for DB
        dtInst = GetInstruments(condest)
        'get the image folder and set to real as default
        sBaseFolder = txtImageFolderName.Text & ""
        If String.IsNullOrEmpty(sBaseFolder) Then
            sBaseFolder = "REAL"
        Else
            sBaseFolder = txtImageFolderName.Text
        End If
        'pull everything from the index table
        SQL = "SELECT * FROM xtender." & sDTname
        cmdIndex.CommandText = SQL
        dsIndex.SelectCommand = cmdIndex
        dsIndex.Fill(dt)
        ' The loop runs once per index row, and each row is one source document.
        dtr = cmdIndex.ExecuteReader
        Do While dtr.Read = True
            'get the doc id
            iSrcDocID = Val(dtr("docid") & "")
            sFileNumber = Trim(dtr("field1") & "") 'This field holds the DocNumber
            '------------------------------------------------------------------------
            'set other values.  DocNumber can also serve for the DocDisplayName
            '------------------------------------------------------------------------
            '----------------------------------------------------------------------------
            '   Set the record date
            '----------------------------------------------------------------------------
            sRecDate = Me.txtDate.Text
            ' The record date comes from the form, so every document in the run gets the same
            ' date. For example, "2/30/2001" is not a date and "1/1/1750" fails the year check;
            ' both are logged and replaced by 1/1/1908.
            If Not String.IsNullOrEmpty(sRecDate) Then
                If IsDate(sRecDate) AndAlso Year(DateValue(sRecDate)) > 1800 Then
                    dtRecord = DateValue(sRecDate)
                    sRecDate = dtRecord.ToShortDateString
                Else
                    Call WriteLogEntry(sFileNumber & "> invalid record date " & sRecDate & ". Defaulting to 1/1/1908.")
                    ' sRecDate is a String, so the Date returned here is stored as text in the
                    ' current culture's short date form.
                    sRecDate = DateValue("1/1/1908") 'default record date
                End If
            Else
                sRecDate = DateValue("1/1/1908") 'default record date
            End If
            ' FileNumber is always inserted as an empty string.
            sFileNo = ""
            '---------------------------------------------------------------------------------
            '            Get the book and page
            '---------------------------------------------------------------------------------
            sBook = dtr("field3") & ""
            sPage = dtr("field4") & ""
            '   get the department ID if available
            'Get the department id from the table
            If cboDepartments.Text <> "" Then
                ' The department name in the combo box is resolved to an ID for every document,
                ' and 0 is used when no department is chosen.
                iDepartmentID = GetDeptID(condest, cboDepartments.Text) 'Find the dept. ID for the current item
            Else
                iDepartmentID = 0
            End If

            ' numobjects gives the page count written to the Pages column of a new document.
            iPages = Val(dtr("numobjects") & "")
            '---------------------------------------------------------------------------------
            '   Check for data truncation
            '---------------------------------------------------------------------------------
            If sFileNumber.Length > 20 Then
                Call WriteLogEntry("Truncating DocNumber for doc " & sFileNumber)
                sFileNumber = sFileNumber.Substring(0, 20)
            End If
            '----------------------------------------------------------------------------
            '             Check for the existence of the document record
            '----------------------------------------------------------------------------
            Call UpdateStatus("Converting data for doc " & sFileNumber, False)
            ' A result of 0 is treated as no existing document, which sends the row down the
            ' create branch.
            iFoundDocID = GetDocID(condest, sFileNumber)
            iDocID = iFoundDocID
            '----------------------------------------------------------------------------
            '   If the record doesn't exist then create it
            '----------------------------------------------------------------------------
            If iFoundDocID = 0 Then
                'create the doc record
                SQL = "INSERT INTO Documents (DocNumber, DepartmentID, Pages, RecordDateTime, " _
                                & "FileNumber, CreateDateTime) VALUES (?, " _
                                & iDepartmentID & ", " & iPages & ", '" & sRecDate & "', '" _
                                & sFileNo & "', '" & Now.ToShortDateString & " " _
                                & Now.ToShortTimeString & "')"
                cmdDest.CommandText = SQL
                ' OleDb parameters are positional, so this single value fills the only ?
                ' placeholder; clearing them afterwards keeps it off the next command.
                cmdDest.Parameters.AddWithValue("?", sFileNumber)
                cmdDest.ExecuteNonQuery()
                cmdDest.Parameters.Clear()
                '-------------------------------------------------------------------------------
                '   Get the doc id
                '-------------------------------------------------------------------------------
                iDocID = GetDocID(condest, sFileNumber)
                '-------------------------------------------------------------------------------
                '   Check for the instrument.  Create if it doesn't exist. Get value afterwards.
                '-------------------------------------------------------------------------------
                iInstID = GetInstrumentID(dtInst, sInst)
                ' The instrument is looked up in the cached dtInst table. On a miss, the
                ' instrument is inserted and the cache reloaded, so later documents find it
                ' without a second insert.
                If iInstID = 0 Then 'create the new record type
                    SQL = "INSERT INTO Instruments ([Name], [IsDocumentType], [Active], [CanRelease]) Values (" _
                        & "'" & SqlSafe(sInst) & "', " & 1 & ", " & 1 & ", " & 0 & ")"
                    cmdDest.CommandText = SQL
                    cmdDest.ExecuteNonQuery()
                    dtInst.Clear()
                    dtInst = GetInstruments(condest) 'get all instruments
                    iInstID = GetInstrumentID(dtInst, sInst)
                End If
                '-------------------------------------------------------------------------------
                '   Create the event log entry
                '-------------------------------------------------------------------------------
                SQL = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], " _
                        & "[ItemID], [Workstation]) VALUES (" _
                        & "'Document Created', " & 1 & ", '" & Now.ToLongTimeString & " " & Now.ToShortDateString _
                        & "', " _
                        & "'Document was converted into Document Pro.', " _
                        & 2 & ", " & iDocID & ", '" & GetMachineName() & "')"
                cmdDest.CommandText = SQL
                cmdDest.ExecuteNonQuery()
                '-------------------------------------------------------------------------------
                '   Create the doc instrument record
                '-------------------------------------------------------------------------------
                SQL = "INSERT INTO DocInstruments ([DocID], [InstrumentID], [Book], [Page], [IsPrimary]) VALUES (" _
                & iDocID & ", " & iInstID & ", '" & SqlSafe(sBook) & "', '" & SqlSafe(sPage) & "', 1)"
                cmdDest.CommandText = SQL
                cmdDest.ExecuteNonQuery()
                '-----------------------------------------------------------------------------
                '   Check to see if the dept/inst xref exists  - create of not
                '-----------------------------------------------------------------------------
                SQL = "SELECT DeptInstrumentID FROM DeptInstruments WHERE " _
                    & "DeptID = " & iDepartmentID & " AND  " _
                    & "InstrumentID = " & iInstID
                cmdDest.CommandText = SQL
                ' ExecuteScalar returns Nothing when no row matches, and assigning Nothing to an
                ' Integer gives 0, so a missing department/instrument link leads to the insert
                ' below.
                iDeptInstID = cmdDest.ExecuteScalar
                If iDeptInstID = 0 Then 'record doesn't exist - create it
                    SQL = "INSERT INTO DeptInstruments (DeptID, InstrumentID) VALUES (" _
                    & iDepartmentID & ", " & iInstID & ")"
                    cmdDest.CommandText = SQL
                    cmdDest.ExecuteNonQuery()
                End If
                '-------------------------------------------------------------------------------
                '   Document record check
                '-------------------------------------------------------------------------------
            Else
                ' An existing document gets no new rows here, but its pages are still processed
                ' below against the found DocID, with duplicate Images rows filtered by
                ' GetImageID.
                Call WriteLogEntry("Document record exists for doc " & sFileNumber)
            End If
            '----------------------------------------------------------------------------
            '   Pages
            '----------------------------------------------------------------------------
            SQL = "SELECT * FROM xtender." & sDLname & " WHERE DocID = " _
                & iSrcDocID & " ORDER BY ObjectID"
            cmdImages.CommandText = SQL
            drPages = cmdImages.ExecuteReader
            SQL = "SELECT OptionValue FROM Options WHERE OptionKey = " _
                & "'resource_path'"
            cmdDest.CommandText = SQL
            ' Appending to ExecuteScalar's result means a missing resource_path option yields just
            ' "\Images\".
            sDestPath = cmdDest.ExecuteScalar & "\Images\"
            '----------------------------------------------------------------------------
            '   Source and destination paths
            '----------------------------------------------------------------------------
            sDeptName = GetDeptName(condest, iDocID) 'Get the department
            SQL = "SELECT path FROM xtender.ae_paths WHERE pathid = " _
                & iSrcPath
            cmdPath.CommandText = SQL
            sCurPath = cmdPath.ExecuteScalar & "\" & sBaseFolder & "\0"
            SQL = "SELECT path FROM xtender.ae_paths WHERE pathid = " _
                & iAnnPath
            cmdPath.CommandText = SQL
            sAnnPath = cmdPath.ExecuteScalar & "\0"
            '----------------------------------------------------------------------------
            '   Date path
            '----------------------------------------------------------------------------
            dtRecord = DateValue(sRecDate)
            ' In the format string each "\\" gives a literal backslash, so department Recorder and
            ' 3/5/2001 give Recorder\2001\Mar\05, with the month name taken from the current
            ' culture.
            imPath = sDeptName & "\" & Format(dtRecord, "yyyy\\MMM\\dd")
            Do While drPages.Read = True
                iPageNum = Val(drPages("pagenum") & "")
                sPage = iPageNum.ToString.PadLeft(4, "0")
                iObjID = Val(drPages("objectid") & "")
                bCopyFailed = False
                ' Objects are grouped into folders of 1024. Object 3500 gives Int(3.418) = 3, so
                ' its file is searched in ...\0\3, and object 1023 goes in ...\0\0.
                sSourcePath = sCurPath & "\" & Int(iObjID / 1024)
                ' This default name is also the one stored in the Images row when no matching file
                ' is found.
                sFileName = sFileNumber & "-" & iPageNum.ToString.PadLeft(4, "0") _
                    & ".tif"
                Call UpdateStatus("Converting images for doc " & sFileNumber, False)
                If IO.Directory.Exists(sSourcePath) Then
                    Dim di As New IO.DirectoryInfo(sSourcePath)
                    Dim fileFound As IO.FileInfo
                    Dim diar1 As IO.FileInfo() = di.GetFiles("*.bin", IO.SearchOption.TopDirectoryOnly)
                    For Each fileFound In diar1
                        sFileName = fileFound.Name
                        ' Val reads the leading digits of the file name, so 3500.bin gives 3500,
                        ' which is compared with the page's object ID.
                        If Val(sFileName) = drPages("objectid") Then 'Found the image file
                            '-- take the file extension off of the file name
                            sFileName = sFileName.Substring(0, sFileName.LastIndexOf("."))
                            ' The target is named by DocNumber and a four-digit page number, so
                            ' doc A123 page 7 becomes A123-0007.tif; the file's contents are not
                            ' changed, only its name.
                            sFileName = sFileNumber & "-" & iPageNum.ToString.PadLeft(4, "0") _
                                    & ".tif" 'rebuild the file extension
                            sTargetPath = sDestPath & imPath
                            ' CreateDirectory also creates any missing parent folders of the
                            ' department/date path.
                            If IO.Directory.Exists(sTargetPath) = False Then IO.Directory.CreateDirectory(sTargetPath)
                            If IO.File.Exists(fileFound.FullName) Then
                                '-----------------------------------------------------------------------
                                '   Move/Copy the file into the new path after annotation conversions
                                '-----------------------------------------------------------------------
                                If radCopy.Checked = True Then
                                    ' Both branches copy with overwrite; they differ only in the
                                    ' message logged when the copy fails.
                                    If IO.File.Exists(sTargetPath & "\" & sFileName) Then
                                        Try
                                            IO.File.Copy(fileFound.FullName, sTargetPath & "\" & sFileName, True)
                                        Catch ex As Exception
                                            Call WriteLogEntry("Overwriting file " & sFileName)
                                            bCopyFailed = True
                                        End Try
                                    Else
                                        Try
                                            IO.File.Copy(fileFound.FullName, sTargetPath & "\" & sFileName, True)
                                        Catch ex As Exception
                                            Call WriteLogEntry(sFileName & " image file could not be copied")
                                            bCopyFailed = True
                                        End Try
                                    End If
                                Else
                                    If radCopySkip.Checked = True Then
                                        Try
                                            ' Without the overwrite flag, File.Copy raises an
                                            ' exception when the target exists, so an existing
                                            ' image is kept and logged.
                                            IO.File.Copy(fileFound.FullName, sTargetPath & "\" & sFileName)
                                        Catch ex As Exception
                                            Call WriteLogEntry(sFileName & " image file already exists")
                                            bCopyFailed = True
                                        End Try
                                    Else
                                        Try
                                            ' File.Move raises an exception when the target exists
                                            ' and leaves the source in place. On success the
                                            ' source file no longer exists in the xtender folder.
                                            IO.File.Move(fileFound.FullName, sTargetPath & "\" & sFileName)
                                        Catch ex As Exception
                                            Call WriteLogEntry(sFileName & " image file already exists")
                                            bCopyFailed = True
                                        End Try
                                    End If
                                End If
                                '-------------------------------------------------------------------------------
                                '   Annotation conversion
                                '-------------------------------------------------------------------------------
                                If chkConvertAnnotations.Checked = True AndAlso Not bCopyFailed Then
                                    ' Annotations are skipped when the copy or move above failed.
                                    Try
                                        ' Annotations for the object ID are written against the
                                        ' file at its new location. A failure is only logged, so
                                        ' the page still gets its Images row.
                                        annConverter.AddAnnotations(iObjID, sTargetPath & "\" & sFileName, True) 'convert annotations
                                    Catch ex As Exception
                                        Call WriteLogEntry(sFileNumber & "> Error converting annotations: " & fileFound.FullName)
                                    End Try
                                End If
                            Else
                                Call WriteLogEntry(sFileNumber & "> File not found: " & (fileFound.FullName))
                            End If
                            ' Only the first .bin file whose number matches the object ID is used.
                            Exit For
                        Else
                            sFileName = sFileNumber & "-" & iPageNum.ToString.PadLeft(4, "0") _
                            & ".tif"
                        End If
                    Next
                Else
                    ' When the bucket folder is missing, the page is still recorded below under
                    ' its default file name.
                    Call WriteLogEntry("File not found for doc " & sFileNumber)
                End If
                '----------------------------------------------------------------------------
                '   Check the Images table for the record before inserting it
                '----------------------------------------------------------------------------
                iImageID = GetImageID(condest, iDocID, sFileName)
                If iImageID = 0 Then
                    SQL = "INSERT INTO Images ([DocID], [RelativePath], [FileName], [PageNumber]) " _
                        & "VALUES (" & iDocID & ", ?, ?, " _
                        & iPageNum & ")"
                    cmdDest.CommandText = SQL
                    ' These values fill the two ? placeholders in order, RelativePath first and
                    ' then FileName, so the order of the AddWithValue calls must match the column
                    ' list.
                    cmdDest.Parameters.AddWithValue("?", imPath)
                    cmdDest.Parameters.AddWithValue("?", sFileName)
                    cmdDest.ExecuteNonQuery()
                    cmdDest.Parameters.Clear()
                Else
                    Call WriteLogEntry("Image table record exists for FileName " & sFileName)
                End If
            Loop
            ' The page reader is closed before cmdImages runs again for the next document.
            drPages.Close()
        Loop
        ' Only the commands are disposed here; both connections stay open for the caller to close.
        dtr.Close()
        'cleanup
        cmdIndex.Dispose()
        cmdImages.Dispose()
        cmdPath.Dispose()
        cmdDest.Dispose()
    End Sub

End Class
