' Converts discharge records from a source database, whose tables sit in the xtender schema, into
' Documents, Parties, instrument links and Images rows in the destination database, and places
' each page's .bin file into a dated resource folder under a document-and-page TIFF name. An outer
' reader walks the source document rows sorted by book and page. For each row, the destination
' document and its grantor party are created only if no document already has that number, and a
' grantee party is always added. A second reader then lists that document's page objects, and each
' page's file is copied or moved and given an image record. Source reads go through the conSrc
' commands and all writes go through cmdWork on condest.
Imports System.IO
Imports System.Data.OleDb
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


    Public Sub ConvertDischarge(ByVal conSrc As OleDbConnection, ByVal condest As OleDb.OleDbConnection)
        Dim cmdDocs As New OleDbCommand
        Dim cmdPages As New OleDbCommand
        Dim cmdFind As New OleDbCommand
        Dim cmdWork As New OleDbCommand
        Dim readAERoot As OleDbDataReader
        Dim readAEBin As OleDbDataReader
        Dim instruments As DataTable
        Dim sqlstring As String
        Dim sRecordStartDate As String
        Dim sDocNum As String
        Dim iPageCount As Integer
        Dim iDeptID As Integer
        Dim iAEDocID As Integer
        Dim iFoundDocID As Integer
        Dim iDocID As Integer
        Dim iInstrID As Integer
        Dim iDeptInstrID As Integer
        Dim iImageID As Integer
        Dim sDoBook As String
        Dim sDoPage As String
        Dim sPagenum As String
        Dim iPageNum As Integer
        Dim sGrantorName As String = "U.S. MILITARY"
        Dim axAnnotations As New AXAnnotations
        Dim sInstrument As String
        Dim iGranteeSort As Integer
        Dim sTiffName As String
        Dim bCopyFailed As Boolean
        Dim dRecordDate As Date
        Dim objID As Integer
        Dim iAnnPath As Integer
        Dim iImagePath As Integer
        Dim sAnnPath As String
        Dim sImagePath As String
        Dim sDeptName As String
        Dim sResourcePath As String
        Dim sDischargePath As String
        Dim sSrcFolder As String
        Dim fiBin As FileInfo
        Dim diBinFolder As DirectoryInfo
        Dim sRelPath As String

        ' Val of an empty box gives 0, but these path IDs are only used when their text box is
        ' non-empty; otherwise the queries below fall back to path IDs 4 and 5.
        iImagePath = Val(txtSrcImages.Text & "")
        iAnnPath = Val(txtAnnPath.Text & "")

        cmdDocs.Connection = conSrc
        cmdPages.Connection = conSrc
        cmdFind.Connection = conSrc
        cmdWork.Connection = condest

        sInstrument = cboInstruments.Text
        ' The instrument table is loaded once here and reloaded only when a new instrument is
        ' inserted, so lookups inside the loop do not go back to the database each time.
        instruments = GetInstruments(condest)

        ' The single record date applies to every converted document. It goes into RecordDateTime
        ' and also sets the dated folder path. DateValue drops any time part, and an unparsable
        ' entry falls back to 1/1/1900.
        If IsDate(txtDate.Text) Then
            sRecordStartDate = DateValue(txtDate.Text)
        Else
            sRecordStartDate = DateValue("1/1/1900")
        End If

        ' An empty department box leaves DeptID 0 on every document and DeptInstruments link.
        If cboDepartments.Text <> "" Then
            iDeptID = GetDeptID(condest, cboDepartments.Text)
        Else
            iDeptID = 0
        End If

        ' Rows are sorted by book and page, so rows that share a document number come one after
        ' another. That is what lets iGranteeSort count grantees of the same document upward.
        sqlstring = "SELECT * FROM xtender." & sDTname & " ORDER BY field4, field5"

        cmdDocs.CommandText = sqlstring
        readAERoot = cmdDocs.ExecuteReader

        While readAERoot.Read
            Dim strLandName As String
            Dim strTract As String
            Dim strAuto As String
            Dim sGranteeName As String

            strLandName = readAERoot("field1") & ""
            strTract = readAERoot("field2") & ""
            strAuto = readAERoot("field3") & ""
            sDoBook = readAERoot("field4") & ""
            sDoPage = readAERoot("field5") & ""
            ' The source docid is kept separately because it, not the built doc number, is what
            ' selects this document's page objects below.
            iAEDocID = Val(readAERoot("docid") & "")

            ' Book 12 and page 345 give "ML-12-345". Names longer than 20 characters are cut to
            ' their first 20, so two long numbers can end up sharing one destination document.
            sDocNum = "ML-" & sDoBook & "-" & sDoPage

            iPageCount = Val(readAERoot("numobjects") & "")

            sGranteeName = strLandName & ", " & strTract & " " & strAuto


            'check document length
            If sDocNum.Length > 20 Then
                WriteLogEntry("Truncating DocNumber for doc " & sDocNum)
                sDocNum = sDocNum.Substring(0, 20)
            End If

            'try to get DocID of existing document record
            UpdateStatus("Converting discharge for " & sGranteeName, False)
            ' A non-zero result means an earlier row or an earlier run already created this
            ' document. Only the grantee party and the images are then added to it.
            iFoundDocID = GetDocID(condest, sDocNum)
            iDocID = iFoundDocID

            'if no doc record exists, then create document, image, and instrument page records
            If iFoundDocID = 0 Then
                ' we don't have a doc record for this doc
                iGranteeSort = 1

                'create doc record
                sqlstring = "INSERT INTO Documents (DocNumber, DepartmentID, Pages, RecordDateTime, CreateDateTime) VALUES ('" & _
                            SqlSafe(sDocNum) & "', " & _
                            iDeptID & ", " & _
                             iPageCount & ", '" & _
                            sRecordStartDate & "', '" & Now.ToShortDateString & " " & Now.ToShortTimeString & "')"

                cmdWork.CommandText = sqlstring
                cmdWork.ExecuteNonQuery()

                ' The insert does not return the new key, so the ID is read back by doc number for
                ' use in the rows that follow.
                iDocID = GetDocID(condest, sDocNum)


                'get the instrumentid or create a new one
                iInstrID = GetInstrumentID(instruments, sInstrument)
                ' GetInstrumentID returning 0 means the combo box text is not yet an instrument.
                ' It is inserted as an active document type that cannot be released.
                If iInstrID = 0 Then
                    'create new instrument
                    sqlstring = "INSERT INTO Instruments ([Name], [IsDocumentType], [Active], [CanRelease]) Values ('" & SqlSafe(sInstrument) & "', " & 1 & ", " & 1 & ", " & 0 & ")"

                    cmdWork.CommandText = sqlstring
                    cmdWork.ExecuteNonQuery()

                    ' The cached table is reloaded so that this row gets the new ID and later rows
                    ' find the instrument instead of inserting it again.
                    instruments.Clear()
                    instruments = GetInstruments(condest)

                    iInstrID = GetInstrumentID(instruments, sInstrument)
                End If

                ' The creation event is logged under user ID 1 with item type 2, pointing at the
                ' new DocID.
                sqlstring = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [Workstation]) " & _
                "VALUES ('Document Created', " & 1 & ", '" & Now.ToLongTimeString & " " & Now.ToShortDateString & "', " & _
                "'Document was converted into Document Pro.', " & 2 & ", " & iDocID & ", '" & GetMachineName() & "')"

                cmdWork.CommandText = sqlstring
                cmdWork.ExecuteNonQuery()

                'create doc index and instrument record
                sqlstring = "INSERT INTO DocInstruments ([DocID], [InstrumentID], [Book], [Page], [IsPrimary]) VALUES (" & iDocID & ", " & iInstrID & ", '" & SqlSafe(sDoBook) & "', '" & SqlSafe(sDoPage) & "', " & 1 & ")"
                cmdWork.CommandText = sqlstring
                cmdWork.ExecuteNonQuery()

                sqlstring = "SELECT DeptInstrumentID FROM DeptInstruments WHERE DeptID = " & iDeptID & _
                " AND  InstrumentID = " & iInstrID

                cmdWork.CommandText = sqlstring
                ' When no link row exists, ExecuteScalar returns Nothing, which converts to 0 here
                ' and triggers the insert. The department and instrument pair is therefore linked
                ' only once.
                iDeptInstrID = cmdWork.ExecuteScalar
                If iDeptInstrID = 0 Then
                    sqlstring = "INSERT INTO DeptInstruments (DeptID, InstrumentID) VALUES (" & _
                    iDeptID & ", " & _
                    iInstrID & ")"

                    cmdWork.CommandText = sqlstring
                    cmdWork.ExecuteNonQuery()
                End If

                'create grantor partyname
                sqlstring = "INSERT INTO Parties (Docid, PartyName, PartyType, SortOrder) VALUES ( " & _
                            iDocID & ", '" & _
                            SqlSafe(sGrantorName) & "', " & _
                            1 & ", " & _
                            1 & ")"

                cmdWork.CommandText = sqlstring
                cmdWork.ExecuteNonQuery()
            Else
                WriteLogEntry("Document record exists for doc " & sDocNum)
            End If


            'create grantee partyname record
            sqlstring = "INSERT INTO Parties (Docid, PartyName, PartyType, SortOrder) VALUES ( " & _
                        iDocID & ", '" & _
                        SqlSafe(sGranteeName) & "', " & _
                        2 & ", " & _
                        iGranteeSort & ")"

            cmdWork.CommandText = sqlstring
            cmdWork.ExecuteNonQuery()
            ' The counter grows across consecutive rows of the same document. For example, three
            ' source rows for ML-12-345 give grantee sort orders 1, 2 and 3.
            iGranteeSort = iGranteeSort + 1

            'get bin root objects for secondary grantee page images
            sqlstring = "SELECT * FROM xtender." & sDLname & " WHERE docid = " & iAEDocID & _
                        " ORDER BY objectid"

            cmdPages.CommandText = sqlstring
            readAEBin = cmdPages.ExecuteReader

            sqlstring = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
            cmdWork.CommandText = sqlstring
            ' The Images subfolder is appended to the resource_path option. Concatenating a
            ' missing option yields just "\Images\".
            sResourcePath = cmdWork.ExecuteScalar() & "\Images\"

            sDeptName = GetDeptName(condest, iDocID)

            If txtSrcImages.Text = "" Then
                sqlstring = "SELECT path FROM xtender.ae_paths WHERE pathid = 4"
            Else
                sqlstring = "SELECT path FROM xtender.ae_paths WHERE pathid = " & iImagePath
            End If

            cmdFind.CommandText = sqlstring
            ' "\0" is appended to the configured path, and the object bucket folder is added per
            ' page below.
            sImagePath = cmdFind.ExecuteScalar & "\0"

            If txtAnnPath.Text = "" Then
                sqlstring = "SELECT path FROM xtender.ae_paths WHERE pathid = 5"
            Else
                sqlstring = "SELECT path FROM xtender.ae_paths WHERE pathid = " & iAnnPath
            End If

            cmdFind.CommandText = sqlstring
            sAnnPath = cmdFind.ExecuteScalar & "\0"


            dRecordDate = DateValue(sRecordStartDate)

            ' With English month names, a record date of 3/15/2001 and department "Land" give
            ' "Land\2001\Mar\15". The doubled backslash in the format string produces a literal
            ' backslash.
            sRelPath = sDeptName & "\" & Format(dRecordDate, "yyyy\\MMM\\dd")

            While readAEBin.Read
                iPageNum = Val(readAEBin("pagenum") & "")
                sPagenum = iPageNum.ToString.PadLeft(4, "0")
                objID = Val(readAEBin("objectid") & "")
                bCopyFailed = False

                ' Object files are grouped into folders of 1024 by integer division. Object 3000
                ' gives Int(2.93) = 2, so its file is looked for in ...\0\2.
                sSrcFolder = sImagePath & "\" & Int(objID / 1024)

                ' This default name is also what the image record gets when the folder or the
                ' matching file is missing.
                sTiffName = sDocNum & "-" & iPageNum.ToString.PadLeft(4, "0") & ".tif"

                If Directory.Exists(sSrcFolder) Then
                    diBinFolder = New DirectoryInfo(sSrcFolder)
                    For Each fiBin In diBinFolder.GetFiles("*.bin", SearchOption.TopDirectoryOnly)
                        sTiffName = fiBin.Name
                        ' Val reads the leading digits of the file name, so "3000.bin" matches
                        ' object ID 3000.
                        If Val(sTiffName) = (readAEBin("objectid")) Then

                            sTiffName = sTiffName.Substring(0, sTiffName.LastIndexOf("."))

                            'rename the bin files to our doc-pagenum.tif 
                            sTiffName = sDocNum & "-" & iPageNum.ToString.PadLeft(4, "0") & ".tif"

                            ' The destination folder is created on demand for the first page that
                            ' lands in it.
                            sDischargePath = sResourcePath & sRelPath

                            If Not Directory.Exists(sDischargePath) Then
                                Directory.CreateDirectory(sDischargePath)
                            End If

                            If File.Exists(fiBin.FullName) Then

                                ' There are three modes. Copy overwrites an existing target,
                                ' copy-skip fails and logs when the target exists, and any other
                                ' choice moves the file out of the source folder.
                                If radCopy.Checked Then
                                    ' Both branches copy with overwrite allowed. They differ only
                                    ' in the message logged when the copy throws.
                                    If File.Exists(sDischargePath & "\" & sTiffName) Then
                                        Try
                                            File.Copy(fiBin.FullName, sDischargePath & "\" & sTiffName, True)
                                        Catch aex As Exception
                                            WriteLogEntry("Overwriting file " & sTiffName)
                                            bCopyFailed = True
                                        End Try
                                    Else
                                        Try
                                            File.Copy(fiBin.FullName, sDischargePath & "\" & sTiffName, True)
                                        Catch aex As Exception
                                            WriteLogEntry(sTiffName & " image file could not be copied")
                                            bCopyFailed = True
                                        End Try
                                    End If
                                ElseIf radCopySkip.Checked Then
                                    Try
                                        File.Copy(fiBin.FullName, sDischargePath & "\" & sTiffName)
                                    Catch aex As Exception
                                        WriteLogEntry(sTiffName & " image file already exists")
                                        bCopyFailed = True
                                    End Try
                                Else
                                    Try
                                        File.Move(fiBin.FullName, sDischargePath & "\" & sTiffName)
                                    Catch axe As Exception
                                        WriteLogEntry(sTiffName & " image file already exists")
                                        bCopyFailed = True
                                    End Try
                                End If

                                ' This runs only when the copy or move above succeeded. An
                                ' annotation failure is logged and does not stop the page.
                                If chkConvertAnnotations.Checked AndAlso Not bCopyFailed Then
                                    Try
                                        axAnnotations.AddAnnotations(objID, sDischargePath & "\" & sTiffName, True)
                                    Catch aex As Exception
                                        WriteLogEntry(sDocNum & "> Error converting annotations: " & fiBin.FullName)
                                    End Try
                                End If


                                ' Only the first matching .bin is handled. The scan stops here
                                ' whether or not the file could be placed.
                                Exit For
                            Else
                                WriteLogEntry(sDocNum & "> File not found: " & fiBin.FullName)
                                Exit For
                            End If
                        End If

                        'rename the bin files to our doc-pagenum.tif 
                        sTiffName = sDocNum & "-" & iPageNum.ToString.PadLeft(4, "0") & ".tif"
                    Next
                Else
                    WriteLogEntry("File not found for doc " & sDocNum)
                End If


                ' Looking up by document and file name keeps a rerun from inserting a duplicate
                ' Images row for a page that already has one.
                iImageID = GetImageID(condest, iDocID, sTiffName)
                If iImageID = 0 Then
                    'create image record
                    sqlstring = "INSERT INTO Images ([DocID], [RelativePath], [FileName], [PageNumber]) VALUES (" & iDocID & ", '" &
                      SqlSafe(sRelPath) & "', '" & SqlSafe(sTiffName) & "', " & iPageNum & ")"

                    cmdWork.CommandText = sqlstring
                    cmdWork.ExecuteNonQuery()
                Else
                    WriteLogEntry("Image table record exists for doc " & sDocNum & " page " & iPageNum)
                End If

            End While
            ' The page reader is closed before the next document's page query runs again on
            ' cmdPages.
            readAEBin.Close()
        End While
        readAERoot.Close()

        ' The commands are disposed, but both connections stay open for the caller to manage.
        cmdDocs.Dispose()
        cmdFind.Dispose()
        cmdPages.Dispose()
        cmdWork.Dispose()
    End Sub
End Class
