' Migrates document records from a source database into a destination database and files their
' page images into a department and date folder tree. Each source document row becomes a Documents
' row with its event log, instrument and department links, unless its document number already
' exists. Then the document's file rows are walked in object order, each matched to a .bin file
' found from its object ID, copied or moved to the destination, and recorded in Images. Both
' connections must already be open; they are left open on return.
Option Explicit On

Imports System.IO
Imports System.Data.OleDb

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Public Sub ConvertReal(ByVal conSrc As OleDbConnection, ByVal condest As OleDbConnection)
        Dim Cmd As New OleDbCommand 'connect to doc table
        Dim Cmd1 As New OleDbCommand 'Connect to images table
        Dim Cmd2 As New OleDbCommand 'Connect to paths table
        Dim CmdAE As New OleDbCommand  'Connect to destination db
        Dim ax As New AXAnnotations 'annotation object
        Dim bCopyFailed As Boolean
        Dim rs, rs1 As OleDbDataReader
        Dim dtRecDate As Date
        Dim AnnPathID, DeptID, DeptInstrumentID, SrcDocID, DocID, DestDocID, ImageID, ObjID, ImagePathID, InstrumentID, intPageNum, nPAges As Integer
        Dim sAnnotationPath, Page, book, sPin, sDep, sImgPath, sDocNum As String
        Dim sPrevID As String = String.Empty
        Page = String.Empty
        sPin = String.Empty

        If txtSrcImages.Text <> "" Then
            ' Val turns non-numeric text into 0, so a typed value that is not a number gives path
            ' ID 0, not the default.
            ImagePathID = Val(txtSrcImages.Text & "")
        Else
            ImagePathID = 1
        End If

        If txtAnnPath.Text <> "" Then
            AnnPathID = Val(txtAnnPath.Text & "")
        Else
            AnnPathID = 2
        End If

        sPrevID = txtDocNumber.Text & ""

        Cmd.Connection = conSrc     'Connect to document tables in old db to insert into doc table in new db
        Cmd1.Connection = conSrc    'Connect to File tables in old db to insert into images table in new db as well as create folders and copy image/tiff files
        Cmd2.Connection = conSrc    'Connect to paths table in old db to find the image and annotation folders
        CmdAE.Connection = condest

        Dim sFileNumber, sImageFolderName As String
        Dim thisInstrType As String = cboInstruments.Text
        ' Instrument rows are loaded once and kept for lookups, and reloaded only when a new
        ' instrument is inserted below.
        Dim dtInstruments As DataTable = GetInstruments(condest)

        'set doc path info
        sImageFolderName = txtImageFolderName.Text & ""
        If String.IsNullOrEmpty(sImageFolderName) Then
            sImageFolderName = "REAL"
        Else
            sImageFolderName = txtImageFolderName.Text
        End If

        Dim sImageName, dstPath, sPageNum As String
        ' Reads every row of the source document table, with no filter.
        Dim sSqlraw As String = "SELECT * FROM xtender." & sDTname
        Cmd.CommandText = sSqlraw
        rs = Cmd.ExecuteReader

        Do While rs.Read   'Move through all docs in doc table to insert into documents table in new db

            SrcDocID = Val(rs.Item("docid") & "")
            sDocNum = Trim(CStr(rs.Item("field1") & ""))
            Dim sIndexDate As String = CStr(rs.Item("field2") & "")
            Dim sRelativeImagePath, sPath, srcPath As String

            ' A missing date, an unparseable one, or one in year 1800 or earlier all fall back to
            ' the same default date, so every document gets a usable record date and image folder.
            If Not String.IsNullOrEmpty(sIndexDate) Then
                If IsDate(sIndexDate) AndAlso Year(DateValue(sIndexDate)) > 1800 Then
                    sIndexDate = DateValue(sIndexDate).ToShortDateString
                Else
                    WriteLogEntry(sDocNum & "> invalid record date " & sIndexDate & ". Defaulting to 1/1/1908.")
                    sIndexDate = CStr(DateValue("1/1/1908"))
                End If
            Else
                sIndexDate = CStr(DateValue("1/1/1908"))
            End If

            sFileNumber = ""
            book = rs.Item("field3") & ""
            Page = rs.Item("field4") & ""

            ' The department comes from the combo box, so every converted document goes to the
            ' same department, looked up again on each row.
            If cboDepartments.Text <> "" Then
                DeptID = GetDeptID(condest, cboDepartments.Text)
            Else
                DeptID = 0
            End If

            nPAges = Val(rs.Item("numobjects") & "")

            'DocNumber cannot be more than 20 characters long.
            'If that is the case, it will be trimmed down to 20.
            If sDocNum.Length > 20 Then
                WriteLogEntry("Truncating DocNumber for doc " & sDocNum)
                sDocNum = sDocNum.Substring(0, 20)
            End If

            UpdateStatus("Converting data for doc " & sDocNum, False)

            'check for duplicate docnumber
            DocID = GetDocID(condest, sDocNum)
            DestDocID = DocID
            ' A result of 0 is treated as "not yet converted". Only new documents get their
            ' instrument, event log and department links; existing ones only get missing image
            ' rows.
            If DocID = 0 Then
                sSqlraw = "INSERT INTO Documents (DocNumber, DepartmentID, Pages, RecordDateTime, FileNumber, CreateDateTime) VALUES ('" &
                    SqlSafe(sDocNum) & "', " &
                    DeptID & ", " &
                    nPAges & ", '" &
                    sIndexDate & "', '" &
                    sFileNumber & "', '" &
                    Now.ToShortDateString & " " & Now.ToShortTimeString & "')"
                CmdAE.CommandText = sSqlraw
                CmdAE.ExecuteNonQuery()

                ' The insert does not return the new key, so the ID is read back by document
                ' number.
                DestDocID = GetDocID(condest, sDocNum)

                InstrumentID = GetInstrumentID(dtInstruments, thisInstrType)
                ' An unknown instrument type is created and the cached table reloaded, so the
                ' second lookup can find the new ID.
                If InstrumentID = 0 Then
                    sSqlraw = "INSERT INTO Instruments ([Name], [IsDocumentType], [Active], [CanRelease]) Values ('" &
                        SqlSafe(thisInstrType) & "', " &
                        1 & ", " &
                        1 & ", " &
                        0 & ")"
                    CmdAE.CommandText = sSqlraw
                    CmdAE.ExecuteNonQuery()
                    dtInstruments.Clear()
                    dtInstruments = GetInstruments(condest)
                    InstrumentID = GetInstrumentID(dtInstruments, thisInstrType)
                End If

                'Add event log entry for new document record
                sSqlraw = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [Workstation]) VALUES ('Document Created', " &
                    1 & ", '" &
                    Now.ToLongTimeString & " " & Now.ToShortDateString & "', 'Document was converted into Document Pro.', " &
                    2 & ", " &
                    DestDocID & ", '" &
                    GetMachineName() & "')"
                CmdAE.CommandText = sSqlraw
                CmdAE.ExecuteNonQuery()

                sSqlraw = "INSERT INTO DocInstruments ([DocID], [InstrumentID], [Book], [Page], [IsPrimary]) VALUES (" &
                    DestDocID & ", " &
                    InstrumentID & ", '" &
                    SqlSafe(book) & "', '" &
                    SqlSafe(Page) & "', " &
                    1 & ")"
                CmdAE.CommandText = sSqlraw
                CmdAE.ExecuteNonQuery()

                sSqlraw = "SELECT DeptInstrumentID FROM DeptInstruments WHERE DeptID = " & DeptID & " AND  InstrumentID = " & InstrumentID
                CmdAE.CommandText = sSqlraw
                ' ExecuteScalar returns Nothing when no row matches, and CInt(Nothing) is 0, which
                ' triggers the insert of the missing department and instrument link.
                DeptInstrumentID = CInt(CmdAE.ExecuteScalar)
                If DeptInstrumentID = 0 Then
                    sSqlraw = "INSERT INTO DeptInstruments (DeptID, InstrumentID) VALUES (" & DeptID & ", " & InstrumentID & ")"
                    CmdAE.CommandText = sSqlraw
                    CmdAE.ExecuteNonQuery()
                End If
            Else
                WriteLogEntry("Document record exists for doc " & sDocNum)
            End If

            'Get all files in cURRENT dOC FROM FILE DESCRIPTORS TABLE
            sSqlraw = "SELECT * FROM xtender." & sDLname & " WHERE DocID = " & SrcDocID & " ORDER BY ObjectID"
            Cmd1.CommandText = sSqlraw
            rs1 = Cmd1.ExecuteReader

            sSqlraw = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
            CmdAE.CommandText = sSqlraw
            ' The destination root always ends in a backslash, so the relative image path can be
            ' appended directly.
            sImgPath = CmdAE.ExecuteScalar & "\Images\"
            ' The department name is taken from the destination document, so a document that
            ' already existed keeps its own department folder.
            sDep = GetDeptName(condest, DestDocID)

            sSqlraw = "SELECT path FROM xtender.ae_paths WHERE pathid = " & ImagePathID
            Cmd2.CommandText = sSqlraw
            ' The image root is the ae_paths entry, then the image folder name, then "\0". The
            ' per-object folder number is appended below.
            srcPath = Cmd2.ExecuteScalar & "\" & sImageFolderName & "\0"
            sSqlraw = "SELECT path FROM xtender.ae_paths WHERE pathid = " & AnnPathID
            Cmd2.CommandText = sSqlraw
            sAnnotationPath = Cmd2.ExecuteScalar & "\0"

            dtRecDate = DateValue(sIndexDate)
            ' The relative path is the department, then year, abbreviated month and two-digit day
            ' folders, for example Sales\<year>\Mar\05. The escaped backslashes in the format
            ' string become folder separators.
            sRelativeImagePath = sDep & "\" & Format(dtRecDate, "yyyy\\MMM\\dd")

            Do While rs1.Read  'Move through all the file entries that match the docid to insert the folder path and image name into the Images table in the new db
                intPageNum = Val(rs1.Item("pagenum") & "")
                ' Page numbers are padded to four digits, so page 7 becomes 0007 and the image
                ' name becomes <docnum>-0007.tif.
                sPageNum = intPageNum.ToString.PadLeft(4, "0"c)

                ObjID = Val(rs1.Item("objectid") & "")

                bCopyFailed = False
                ' Source files are grouped 1024 objects to a folder. Object 3000 gives
                ' Int(3000/1024) = 2, so it is looked for in ...\0\2.
                sPath = srcPath & "\" & Int(ObjID / 1024)
                sImageName = sDocNum & "-" & intPageNum.ToString.PadLeft(4, "0"c) & ".tif"

                'set copy status
                UpdateStatus("Converting images for doc " & sDocNum, False)

                If Directory.Exists(sPath) Then 'Check whether the folder path you built from the object ID exists
                    Dim di As New IO.DirectoryInfo(sPath)

                    For Each fi As FileInfo In di.GetFiles("*.bin", SearchOption.TopDirectoryOnly)
                        sImageName = fi.Name
                        ' Val reads the leading digits of the file name, so 3000.bin matches
                        ' object ID 3000. Only the first matching file is used because of Exit For
                        ' below.
                        If Val(sImageName) = rs1.Item("objectid") Then
                            sImageName = sImageName.Substring(0, sImageName.LastIndexOf("."))
                            sImageName = sDocNum & "-" & intPageNum.ToString.PadLeft(4, "0"c) & ".tif"

                            dstPath = sImgPath & sRelativeImagePath
                            If Not Directory.Exists(dstPath) Then Directory.CreateDirectory(dstPath)

                            If File.Exists(fi.FullName) Then
                                'If the copy radio is checked, then begin the copying process
                                If radCopy.Checked Then
                                    ' Copy mode overwrites an existing destination file. Copy-skip
                                    ' mode copies without overwrite, so an existing file raises
                                    ' and is logged. Any other choice moves the source file away.
                                    If File.Exists(dstPath & "\" & sImageName) Then
                                        Try
                                            File.Copy(fi.FullName, dstPath & "\" & sImageName, True)
                                        Catch ex As Exception
                                            WriteLogEntry("Overwriting file " & sImageName)
                                            bCopyFailed = True
                                        End Try
                                    Else
                                        Try
                                            File.Copy(fi.FullName, dstPath & "\" & sImageName, True)
                                        Catch ex As Exception
                                            WriteLogEntry(sImageName & " image file could not be copied")
                                            bCopyFailed = True
                                        End Try
                                    End If
                                ElseIf radCopySkip.Checked Then
                                    Try
                                        File.Copy(fi.FullName, dstPath & "\" & sImageName)
                                    Catch ex As Exception
                                        WriteLogEntry(sImageName & " image file already exists")
                                        bCopyFailed = True
                                    End Try
                                Else
                                    Try
                                        File.Move(fi.FullName, dstPath & "\" & sImageName)
                                    Catch ex As Exception
                                        WriteLogEntry(sImageName & " image file already exists")
                                        bCopyFailed = True
                                    End Try
                                End If

                                ' Annotations are applied only when the image reached the
                                ' destination without an exception, and then onto the destination
                                ' file.
                                If chkConvertAnnotations.Checked AndAlso Not bCopyFailed Then
                                    Try
                                        ax.AddAnnotations(ObjID, dstPath & "\" & sImageName, True)
                                    Catch ex As Exception
                                        WriteLogEntry(sDocNum & "> Error converting annotations: " & fi.FullName)
                                    End Try
                                End If
                                Exit For
                            Else
                                WriteLogEntry(sDocNum & "> File not found: " & fi.FullName)
                                Exit For
                            End If
                        End If
                        ' This resets the name after a non-matching file, so after the loop
                        ' sImageName is always the destination name and never a source .bin name.
                        sImageName = sDocNum & "-" & intPageNum.ToString.PadLeft(4, "0"c) & ".tif"
                    Next
                Else
                    WriteLogEntry("File not found for doc " & sDocNum)
                End If

                ' The Images row is written whether or not the folder existed or the copy
                ' succeeded, so a rerun skips rows already recorded for this document and name.
                ImageID = GetImageID(condest, DestDocID, sImageName)
                If ImageID = 0 Then
                    sSqlraw = "INSERT INTO Images ([DocID], [RelativePath], [FileName], [PageNumber]) VALUES (" &
                        DestDocID & ", '" &
                        SqlSafe(sRelativeImagePath) & "', '" &
                        SqlSafe(sImageName) & "', " &
                        intPageNum & ")"
                    CmdAE.CommandText = sSqlraw
                    CmdAE.ExecuteNonQuery()
                Else
                    WriteLogEntry("Image table record exists for FileName " & sImageName)
                End If
            Loop
            ' Each document's file reader is closed before the next document row is read, so only
            ' one file reader is open at a time.
            rs1.Close()
        Loop
        rs.Close()
        ' Only the commands are disposed here; the connections belong to the caller.
        Cmd.Dispose()
        Cmd1.Dispose()
        Cmd2.Dispose()
        CmdAE.Dispose()

    End Sub

End Class
