' Copies every document record from the source table named by sDTname into the destination
' database and moves its page files into a dated department folder. For each source record it
' builds a document number from a template and creates the Documents row if none exists. For a new
' document it also adds the instrument, event log, DocInstruments and DeptInstruments rows. It
' then walks that document's link rows from sDLname, finds each page's .bin file in the source
' store and copies or moves it as a .tif. Finally it adds an Images row for each page. Settings
' come from the form's controls and are read once per call or once per record.
Imports System.Data.OleDb
Imports System.IO
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Both connections must already be open. The caller keeps ownership of them, and this method
    ''' only disposes the commands it creates.
    ''' </summary>
    Public Sub ConvertMisc(ByVal conSrc As OleDbConnection, ByVal condest As OleDbConnection)

        ' Separate commands are used because drTotal stays open on cmd while cmd_GetObjects and
        ' cmd_GetNV run further queries on the same source connection, and the provider has to
        ' allow that.
        Dim cmd As New OleDb.OleDbCommand
        Dim cmd_GetObjects As New OleDb.OleDbCommand
        Dim cmd_GetNV As New OleDb.OleDbCommand
        Dim cmdDest As New OleDb.OleDbCommand

        Dim objAnnotations As New AXAnnotations
        Dim bCopyFailed As Boolean
        Dim drTotal As OleDbDataReader
        Dim drObjects As OleDbDataReader
        Dim dtInstruments As DataTable
        Dim dDate As Date

        Dim iDocID As Integer
        Dim iDocIDCopy As Integer
        Dim iSrcDocID As Integer
        Dim iImageID As Integer
        Dim iInstID As Integer
        Dim iInstrumentID As Integer
        Dim iObjectID As Integer
        Dim iAnnPathID As Integer
        Dim iImagePathID As Integer
        Dim iPages As Integer
        Dim strPg As String
        Dim strAnnPath As String
        Dim iDeptID As Integer
        Dim strDocNum As String
        Dim strDocNumFormat As String = String.Empty
        Dim strFName As String
        Dim strSrcFolder As String
        Dim strSrcRoot As String
        Dim strRelFolder As String
        Dim strDestFolder As String
        Dim strImageFolder As String
        Dim strDeptName As String
        Dim strqField1 As String
        Dim strqField2 As String = String.Empty
        Dim strInstName As String
        Dim strDate As String = String.Empty
        Dim strImageFName As String = String.Empty
        Dim strSQL As String
        Dim strImageFolderName As String = String.Empty

        If txtSrcImages.Text <> "" Then
            ' Val gives 0 for non-numeric text, so an entry such as "abc" yields path id 0 rather
            ' than the default of 1.
            iImagePathID = Val(txtSrcImages.Text & "")
        Else
            iImagePathID = 1
        End If

        If txtAnnPath.Text <> "" Then
            ' Same rule as the image path: a blank box defaults to 2, but non-numeric text becomes
            ' 0.
            iAnnPathID = Val(txtAnnPath.Text & "")
        Else
            iAnnPathID = 2
        End If

        ' The template may contain [field1] and [field2] placeholders. For example,
        ' "D-[field1]-[field2]" with field1 " 12 " and field2 "7" becomes "D-12-7" after trimming.
        strDocNumFormat = txtDocNumber.Text & String.Empty

        cmd.Connection = conSrc
        cmd_GetObjects.Connection = conSrc
        cmd_GetNV.Connection = conSrc
        cmdDest.Connection = condest

        strInstName = cboInstruments.Text
        ' The instrument table is loaded once here and reloaded only after a new instrument is
        ' inserted.
        dtInstruments = GetInstruments(condest)

        If IsDate(Me.txtDate.Text) Then
            strDate = CStr(DateValue(txtDate.Text))
        Else
            strDate = CStr(DateValue("1/1/1908"))
        End If

        strImageFolderName = txtImageFolderName.Text & String.Empty

        ' A blank folder name falls back to MISC, which becomes a segment of the source image
        ' path.
        If String.IsNullOrEmpty(strImageFolderName) Then
            strImageFolderName = "MISC"
        Else
            strImageFolderName = txtImageFolderName.Text
        End If

        strSQL = "SELECT * FROM xtender." & sDTname

        cmd.CommandText = strSQL
        drTotal = cmd.ExecuteReader

        'For each Total record...
        Do While drTotal.Read

            ' The source docid is kept only to select this document's link rows from sDLname.
            iSrcDocID = Val(drTotal("docid") & "")

            strDocNum = strDocNumFormat & String.Empty
            ' Appending "" turns a null field1 or field2 into empty text.
            strDocNum = strDocNum.Replace("[field1]", Trim(drTotal("field1") & ""))
            strDocNum = strDocNum.Replace("[field2]", Trim(drTotal("field2") & ""))

            strFName = ""

            ' Book and Page take the raw, untrimmed field text, unlike the trimmed values placed
            ' in the document number.
            strqField1 = drTotal("field1") & ""
            strqField2 = drTotal("field2") & ""

            If cboDepartments.Text <> "" Then
                iDeptID = GetDeptID(condest, cboDepartments.Text)
            Else
                iDeptID = 0
            End If

            ' numobjects is the page count of the new document. iPages is later reused as the page
            ' number of each link row.
            iPages = Val(drTotal("numobjects") & "")

            If strDocNum.Length > 20 Then
                WriteLogEntry("Truncating DocNumber for doc " & strDocNum)
                ' Keeps only the first 20 characters, so two numbers that share their first 20
                ' characters resolve to the same destination document.
                strDocNum = strDocNum.Substring(0, 20)
            End If

            UpdateStatus("Converting data for doc " & strDocNum, False)

            ' A result of 0 is treated as no existing document. iDocIDCopy holds the id that all
            ' later rows attach to.
            iDocID = GetDocID(condest, strDocNum)
            iDocIDCopy = iDocID

            If iDocID = 0 Then
                ' FileNumber is always written empty because strFName is blank. CreateDateTime is
                ' the current clock rendered as text.
                strSQL = "INSERT INTO Documents (DocNumber, DepartmentID, Pages, RecordDateTime, FileNumber, CreateDateTime) VALUES ('" & SqlSafe(strDocNum) & "', " & iDeptID & ", " & iPages & ", '" & strDate & "', '" & strFName & "', '" & Now.ToShortDateString & " " & Now.ToShortTimeString & "')"
                cmdDest.CommandText = strSQL
                cmdDest.ExecuteNonQuery()

                ' The new key is found again by document number, since the insert does not return
                ' it.
                iDocIDCopy = GetDocID(condest, strDocNum)

                'Get Instrument ID
                iInstrumentID = GetInstrumentID(dtInstruments, strInstName)
                ' An instrument missing from the cached table is inserted once. The cache is then
                ' reloaded so this and later records resolve its id.
                If iInstrumentID = 0 Then
                    'Add the Instrument
                    strSQL = "INSERT INTO Instruments ([Name], [IsDocumentType], [Active], [CanRelease]) Values ('" & SqlSafe(strInstName) & "', " & 1 & ", " & 1 & ", " & 0 & ")"
                    cmdDest.CommandText = strSQL
                    cmdDest.ExecuteNonQuery()
                    dtInstruments.Clear()
                    dtInstruments = GetInstruments(condest)
                    iInstrumentID = GetInstrumentID(dtInstruments, strInstName)
                End If

                'Log it
                strSQL = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [Workstation]) VALUES ('Document Created', " & 1 & ", '" & Now.ToLongTimeString & " " & Now.ToShortDateString & "', 'Document was converted into Document Pro.', " & 2 & ", " & iDocIDCopy & ", '" & GetMachineName() & "')"
                ' The event log row is tied to the new document id and the current machine name.
                cmdDest.CommandText = strSQL
                cmdDest.ExecuteNonQuery()

                ' Add the Doc-Instrument link
                strSQL = "INSERT INTO DocInstruments ([DocID], [InstrumentID], [Book], [Page], [IsPrimary]) VALUES (" & iDocIDCopy & ", " & iInstrumentID & ", '" & SqlSafe(strqField1) & "', '" & SqlSafe(strqField2) & "', " & 1 & ")"
                cmdDest.CommandText = strSQL
                cmdDest.ExecuteNonQuery()
                strSQL = "SELECT DeptInstrumentID FROM DeptInstruments WHERE DeptID = " & iDeptID & " AND  InstrumentID = " & iInstrumentID
                cmdDest.CommandText = strSQL
                ' ExecuteScalar returns Nothing when no row matches, and CInt(Nothing) is 0, which
                ' triggers the insert.
                iInstID = CInt(cmdDest.ExecuteScalar())
                If iInstID = 0 Then
                    strSQL = "INSERT INTO DeptInstruments (DeptID, InstrumentID) VALUES (" & iDeptID & ", " & iInstrumentID & ")"
                    cmdDest.CommandText = strSQL
                    cmdDest.ExecuteNonQuery()
                End If
            Else
                ' For an existing document only the metadata inserts are skipped. Its pages below
                ' are still processed and linked to the existing id.
                WriteLogEntry("Document record exists for doc " & strDocNum)
            End If

            ' Ordering by ObjectID fixes the order in which pages are processed and Images rows
            ' are added.
            strSQL = "SELECT * FROM xtender." & sDLname & " WHERE DocID = " & iSrcDocID & " ORDER BY ObjectID"

            cmd_GetObjects.CommandText = strSQL
            drObjects = cmd_GetObjects.ExecuteReader

            'Get the image folder, subject to change from drive letter
            strSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"

            cmdDest.CommandText = strSQL
            ' The destination image root is read from Options for each document, so a change to
            ' resource_path during a run takes effect at the next record.
            strImageFolder = cmdDest.ExecuteScalar & "\Images\"

            ' The folder is named after the department stored on the destination document, which
            ' can differ from the combo choice when the document already existed.
            strDeptName = GetDeptName(condest, iDocIDCopy)

            strSQL = "SELECT path FROM xtender.ae_paths WHERE pathid = " & iImagePathID
            cmd_GetNV.CommandText = strSQL
            ' The source root becomes path\folder\0. Object files sit in numbered subfolders
            ' beneath it.
            strSrcRoot = cmd_GetNV.ExecuteScalar & "\" & strImageFolderName & "\0"

            'get the annotation path
            strSQL = "SELECT path FROM xtender.ae_paths WHERE pathid = " & iAnnPathID
            cmd_GetNV.CommandText = strSQL

            strAnnPath = cmd_GetNV.ExecuteScalar & "\0"

            dDate = DateValue(strDate)

            ' In the format string each "\\" yields a literal backslash. Thus 3/5/2004 gives
            ' "2004\Mar\05", and the month abbreviation follows the current culture.
            strRelFolder = strDeptName & "\" & Format(dDate, "yyyy\\MMM\\dd")

            'For each ae_link record
            Do While drObjects.Read

                iPages = Val(drObjects("pagenum") & "")
                ' Page 3 pads to "0003", giving names such as D-12-7-0003.tif.
                strPg = iPages.ToString.PadLeft(4, "0"c)
                iObjectID = Val(drObjects("objectid") & "")

                bCopyFailed = False

                ' Objects are bucketed 1024 per folder. Objectid 2500 gives Int(2.44) = 2, so the
                ' file is looked for in root\2.
                strSrcFolder = strSrcRoot & "\" & CStr(Int(iObjectID / 1024))

                ' The default name is set before the search so the Images row still has a file
                ' name when no file is found.
                strImageFName = strDocNum & "-" & iPages.ToString.PadLeft(4, "0"c) & ".tif"

                UpdateStatus("Converting images for doc " & strDocNum, False)

                If Directory.Exists(strSrcFolder) Then
                    Dim orderDir As New DirectoryInfo(strSrcFolder)
                    For Each ObjectFile As FileInfo In orderDir.GetFiles("*.bin", SearchOption.TopDirectoryOnly)

                        strImageFName = ObjectFile.Name

                        ' Val reads the leading number of a name such as "2500.bin" as 2500, which
                        ' is then compared with the row's objectid.
                        If Val(strImageFName) = drObjects("objectid") Then
                            strImageFName = strImageFName.Substring(0, strImageFName.LastIndexOf("."))

                            strImageFName = strDocNum & "-" & iPages.ToString.PadLeft(4, "0"c) & ".tif"

                            ' The destination is the resource images root plus Dept\yyyy\MMM\dd,
                            ' created on demand.
                            strDestFolder = strImageFolder & strRelFolder

                            If Not Directory.Exists(strDestFolder) Then
                                Directory.CreateDirectory(strDestFolder)
                            End If

                            If File.Exists(ObjectFile.FullName) Then

                                ' Move into the images folder
                                If radCopy.Checked Then
                                    ' In overwrite mode both branches copy with overwrite and
                                    ' differ only in the message logged on failure.
                                    If File.Exists(strDestFolder & "\" & strImageFName) Then
                                        Try
                                            File.Copy(ObjectFile.FullName, strDestFolder & "\" & strImageFName, True)
                                        Catch ex As Exception
                                            WriteLogEntry("Overwriting file " & strImageFName)
                                            bCopyFailed = True
                                        End Try
                                    Else
                                        Try
                                            File.Copy(ObjectFile.FullName, strDestFolder & "\" & strImageFName, True)
                                        Catch ex As Exception
                                            WriteLogEntry(strImageFName & " image file could not be copied")
                                            bCopyFailed = True
                                        End Try
                                    End If
                                ElseIf radCopySkip.Checked Then
                                    Try
                                        ' Without the overwrite flag an existing target throws.
                                        ' This is logged as already existing and marks the page as
                                        ' failed.
                                        File.Copy(ObjectFile.FullName, strDestFolder & "\" & strImageFName)
                                    Catch ex As Exception
                                        WriteLogEntry(strImageFName & " image file already exists")
                                        bCopyFailed = True
                                    End Try
                                Else
                                    Try
                                        ' Moving removes the source file, so a rerun of this mode
                                        ' no longer finds it. An existing target makes the move
                                        ' throw.
                                        File.Move(ObjectFile.FullName, strDestFolder & "\" & strImageFName)
                                    Catch ex As Exception
                                        WriteLogEntry(strImageFName & " image file already exists")
                                        bCopyFailed = True
                                    End Try
                                End If

                                ' Annotations are attached only after a successful transfer. An
                                ' annotation error is logged and does not stop the page.
                                If chkConvertAnnotations.Checked = True AndAlso Not bCopyFailed Then
                                    Try
                                        objAnnotations.AddAnnotations(iObjectID, strDestFolder & "\" & strImageFName, True)
                                    Catch ex As Exception
                                        WriteLogEntry(strDocNum & "> Error converting annotations: " & ObjectFile.FullName)
                                    End Try
                                End If
                                ' Scanning stops at the first file whose number matches, whether
                                ' or not it could be transferred.
                                Exit For
                            Else
                                WriteLogEntry(strDocNum & "> File not found: " & ObjectFile.FullName)
                            End If
                            Exit For
                        Else
                            ' A non-matching file leaves the default name in place, so the Images
                            ' row uses the expected .tif name.
                            strImageFName = strDocNum & "-" & iPages.ToString.PadLeft(4, "0"c) & ".tif"
                        End If
                    Next
                Else
                    ' A missing bucket folder is logged, but the Images row below is still added.
                    WriteLogEntry("File not found for doc " & strDocNum)
                End If

                ' Update Image Table
                iImageID = GetImageID(condest, iDocIDCopy, strImageFName)

                ' The row is added whether or not the file was transferred, and only when the
                ' document has no row with this file name.
                If iImageID = 0 Then
                    strSQL = "INSERT INTO Images ([DocID], [RelativePath], [FileName], [PageNumber]) VALUES (" & iDocIDCopy & ", '" & SqlSafe(strRelFolder) & "', '" & SqlSafe(strImageFName) & "', " & iPages & ")"
                    cmdDest.CommandText = strSQL
                    cmdDest.ExecuteNonQuery()
                Else
                    WriteLogEntry("Image table record exists for FileName " & strImageFName)
                End If

            Loop
            ' The inner reader is closed before the next document so cmd_GetObjects can open a new
            ' one.
            drObjects.Close()

        Loop

        ' The outer reader closes only after every source record is processed, and the commands
        ' are disposed after it.
        drTotal.Close()

        cmd.Dispose()
        cmd_GetObjects.Dispose()
        cmd_GetNV.Dispose()
        cmdDest.Dispose()

    End Sub
End Class
