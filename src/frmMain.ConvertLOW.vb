' Migrates documents from a source database into a destination document database and file tree,
' using settings read from the form's controls. ConvertLOW reads each row of the source document
' table. When the document number is new, it creates the Documents, instrument, event log and
' department-instrument rows in the destination. It then reads that document's object rows in
' ObjectID order. For each object it finds the matching .bin file in the bucketed source folder,
' copies or moves it to a department and date folder under the destination resource path,
' optionally adds annotations, and records an Images row. Lookups through GetDocID, GetImageID and
' GetInstrumentID make repeated runs skip rows that already exist.
Imports System.Data.OleDb
Imports System.IO

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Source reads go through three commands on conSrc. Every write and destination lookup goes
    ''' through cmdInsert on condest, so that one command is reused for inserts and scalar queries
    ''' and has its CommandText replaced before each use.
    ''' </summary>
    Public Sub ConvertLOW(ByVal conSrc As OleDbConnection, ByVal condest As OleDbConnection)
        Dim cmdGetDocs As New OleDbCommand
        Dim cmdGetPages As New OleDbCommand
        Dim cmdGetPath As New OleDbCommand
        Dim cmdInsert As New OleDbCommand

        Dim drDocuments As OleDbDataReader
        Dim drImages As OleDbDataReader
        Dim dtInstruments As DataTable

        Dim strSQL As String
        Dim strInstrument As String
        Dim strBook As String
        Dim strPage As String
        Dim strFileNo As String

        Dim strRecordDate As String
        Dim dRecordDate As Date
        Dim iDeptID As Integer
        Dim iSrcDocID As Integer
        Dim iDocID As Integer
        Dim iDocInstID As Integer
        Dim iInstID As Integer
        Dim iObjectCount As Integer
        Dim iObjectID As Integer
        Dim iPageNum As Integer
        Dim iImageID As Integer
        Dim sAnnRoot As String
        Dim strImageName As String
        Dim sSrcImagePath As String
        Dim sImageRoot As String
        Dim sDestImageFolder As String
        Dim strRelativePath As String
        Dim sDeptFolder As String
        Dim strDocNumber As String
        Dim strFileNumber As String = String.Empty
        Dim strSrcFolder As String
        Dim strFormattedPageNum As String
        Dim iCurrentDocID As Integer
        Dim iSrcPathID As Integer
        Dim iAnnPathID As Integer
        Dim objAnnotations As New AXAnnotations
        Dim bCopyFailed As Boolean

        strBook = String.Empty
        strPage = String.Empty

        ' Set the source folder path ID to 1 if this value is not entered
        If txtSrcImages.Text <> "" Then
            ' Val reads the leading number of the text, so an entry with no leading digits gives
            ' path ID 0 rather than the default.
            iSrcPathID = Val(txtSrcImages.Text & "")
        Else
            iSrcPathID = 1
        End If

        ' Set the annotation folder path id to 2 if this value is not entered
        If txtAnnPath.Text <> "" Then
            iAnnPathID = Val(txtAnnPath.Text & "")
        Else
            iAnnPathID = 2
        End If

        strDocNumber = txtDocNumber.Text & String.Empty

        cmdGetDocs.Connection = conSrc
        cmdGetPages.Connection = conSrc
        cmdGetPath.Connection = conSrc
        cmdInsert.Connection = condest

        strInstrument = cboInstruments.Text

        ' The instrument table is loaded once here and reloaded only after a new instrument is
        ' inserted, so GetInstrumentID searches this in-memory copy instead of querying for each
        ' document.
        dtInstruments = GetInstruments(condest)

        ' Get the image folder name
        Dim strImageFolderName As String = txtImageFolderName.Text & String.Empty

        ' A blank folder name falls back to the application chosen in cboApplication. The name
        ' becomes a segment of the source image path built for each document.
        If String.IsNullOrEmpty(strImageFolderName) Then
            strImageFolderName = cboApplication.Text
        Else
            strImageFolderName = txtImageFolderName.Text
        End If

        ' Get the stuff from the Document, Objects, Image table
        strSQL = "SELECT * FROM dbo." & sDTname

        cmdGetDocs.CommandText = strSQL

        drDocuments = cmdGetDocs.ExecuteReader

        ' Each source row yields one destination document; docid links it to its object rows and
        ' field1 supplies the document number.
        While drDocuments.Read

            iSrcDocID = Val(drDocuments("docid") & "")
            strFileNumber = Trim(drDocuments("field1") & String.Empty)

            strRecordDate = drDocuments("field2") & String.Empty
            If Not String.IsNullOrEmpty(strRecordDate) Then

                ' Dates that parse but have a year of 1800 or earlier count as invalid. A valid
                ' date is normalized to the short date form so it can be embedded in the SQL text
                ' and parsed again below with DateValue.
                If IsDate(strRecordDate) AndAlso Year(DateValue(strRecordDate)) > 1800 Then
                    strRecordDate = DateValue(strRecordDate).ToShortDateString
                Else
                    WriteLogEntry(strFileNumber & "> invalid record date " & strRecordDate & ". Defaulting to 1/1/1908.")
                    strRecordDate = DateValue("1/1/1908")
                End If

            Else
                ' An empty date takes the same default, but without a log entry.
                strRecordDate = DateValue("1/1/1908")
            End If

            ' File number, book and page are emptied for each document and nothing refills them,
            ' so the Documents and DocInstruments rows get empty strings for these columns.
            strFileNo = ""
            strBook = ""
            strPage = ""

            ' Check if any department is selected
            If cboDepartments.Text <> "" Then
                ' With no department selected the ID is 0, and that value goes into the Documents
                ' and DeptInstruments rows.
                iDeptID = GetDeptID(condest, cboDepartments.Text)
            Else
                iDeptID = 0
            End If

            iObjectCount = Val(drDocuments("numobjects") & "")

            ' Truncate some
            If strFileNumber.Length > 20 Then
                ' Truncation happens before the lookup and insert, so a 25-character number is
                ' stored and matched as its first 20 characters. Two source numbers that share
                ' those 20 characters map to the same destination document.
                WriteLogEntry("Truncating DocNumber for doc " & strFileNumber)
                strFileNumber = strFileNumber.Substring(0, 20)
            End If

            UpdateStatus("Converting data for doc " & strFileNumber, False)

            iDocID = GetDocID(condest, strFileNumber)  ' Does this doc document record already exists.

            iCurrentDocID = iDocID

            ' An existing document keeps its ID and skips all record creation below, but its
            ' images are still processed against that ID.
            If iDocID = 0 Then  ' 0 means not found.
                ' Create the document record.
                strSQL = "INSERT INTO Documents (DocNumber, DepartmentID, Pages, RecordDateTime, FileNumber, CreateDateTime) VALUES (?, " & iDeptID & ", " & iObjectCount & ", '" & strRecordDate & "', '" & strFileNo & "', '" & Now().ToShortDateString & " " & Now.ToShortTimeString & "')"
                ' The ? placeholder is filled positionally from the parameter added next, and
                ' OleDb ignores the @DocNumber name. Clearing the parameters afterwards keeps that
                ' value from attaching to the next statement run on this shared command.
                cmdInsert.CommandText = strSQL
                cmdInsert.Parameters.AddWithValue("@DocNumber", strFileNumber)
                cmdInsert.ExecuteNonQuery()
                cmdInsert.Parameters.Clear()

                'Get the just inserted DocID.
                iCurrentDocID = GetDocID(condest, strFileNumber)

                ' Make sure this instrument exists in the database
                iInstID = GetInstrumentID(dtInstruments, strInstrument)
                ' A zero ID means the instrument name was not in the table. After inserting it,
                ' the table is reloaded so the second lookup finds the new ID.
                If iInstID = 0 Then
                    ' Need to create this instrument
                    strSQL = "INSERT INTO Instruments ([Name], [IsDocumentType], [Active], [CanRelease]) Values ('" & SqlSafe(strInstrument) & "', " & 1 & ", " _
                        & 1 & ", " & 0 & ")"
                    cmdInsert.CommandText = strSQL
                    cmdInsert.ExecuteNonQuery()

                    ' Reset the instruments because a new one was added
                    dtInstruments.Clear()
                    dtInstruments = GetInstruments(condest)
                    iInstID = GetInstrumentID(dtInstruments, strInstrument)
                End If

                'Log the doc creation.
                strSQL = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [Workstation]) VALUES (" _
                    & "'Document Created', " & 1 & ", '" & Now.ToLongTimeString & " " & Now.ToShortDateString & "'," _
                    & " 'Document was converted into Document Pro.', " & 2 & ", " & iCurrentDocID & ", '" & GetMachineName() & "')"
                ' The event row uses user ID 1 and item type 2, with the new document's ID as the
                ' item, stamped with the current time and the machine name.
                cmdInsert.CommandText = strSQL
                cmdInsert.ExecuteNonQuery()

                strSQL = "INSERT INTO DocInstruments ([DocID], [InstrumentID], [Book], [Page], [IsPrimary]) VALUES (" _
                    & iCurrentDocID & ", " & iInstID & ", '" & SqlSafe(strBook) & "', '" & SqlSafe(strPage) & "', " & 1 & ")"
                ' The new document's instrument link is marked primary and carries the empty book
                ' and page values.
                cmdInsert.CommandText = strSQL
                cmdInsert.ExecuteNonQuery()

                strSQL = "SELECT DeptInstrumentID FROM DeptInstruments WHERE DeptID = " & iDeptID & " AND  InstrumentID = " & iInstID
                cmdInsert.CommandText = strSQL
                ' When no DeptInstruments row matches, ExecuteScalar returns Nothing, which
                ' converts to 0 here and triggers the insert below.
                iDocInstID = cmdInsert.ExecuteScalar

                If iDocInstID = 0 Then
                    ' Need to add the department instrument
                    strSQL = "INSERT INTO DeptInstruments (DeptID, InstrumentID) VALUES (" & iDeptID & ", " & iInstID & ")"
                    cmdInsert.CommandText = strSQL
                    cmdInsert.ExecuteNonQuery()
                End If
            Else
                WriteLogEntry("Document record exists for doc " & strFileNumber)
            End If

            ' Create the object and image records.
            strSQL = "SELECT * FROM dbo." & sDLname & " WHERE DocID = " & iSrcDocID & " ORDER BY ObjectID"

            ' Object rows for this one source document are read in ObjectID order, each carrying
            ' its page number.
            cmdGetPages.CommandText = strSQL

            drImages = cmdGetPages.ExecuteReader

            strSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"

            cmdInsert.CommandText = strSQL

            ' The destination image root is read from the Options table for every document. The
            ' department folder comes from the destination document that was just created or
            ' found.
            sImageRoot = cmdInsert.ExecuteScalar & "\Images\"

            sDeptFolder = GetDeptName(condest, iCurrentDocID)

            strSQL = "SELECT path FROM dbo.ae_paths WHERE pathid = " & iSrcPathID
            cmdGetPath.CommandText = strSQL

            ' The source root is the path row for iSrcPathID, plus the image folder name and a
            ' fixed \0 segment; the bucket number for each object is appended inside the loop.
            sSrcImagePath = cmdGetPath.ExecuteScalar() & "\" & strImageFolderName & "\0"

            strSQL = "SELECT path FROM dbo.ae_paths WHERE pathid = " & iAnnPathID
            cmdGetPath.CommandText = strSQL

            sAnnRoot = cmdGetPath.ExecuteScalar() & "\0"

            dRecordDate = DateValue(strRecordDate)

            ' Escaped backslashes in the format produce literal separators, so department folder
            ' Clerk and record date 3/15/2004 give Clerk\2004\Mar\15, with the month abbreviation
            ' taken from the current culture. This path is both the destination subfolder and the
            ' RelativePath stored in Images.
            strRelativePath = sDeptFolder & "\" & Format(dRecordDate, "yyyy\\MMM\\dd")

            ' Loop through the images and store them into the database and file system.
            While drImages.Read
                iPageNum = Val(drImages("pagenum") & "")
                strFormattedPageNum = iPageNum.ToString.PadLeft(4, "0")
                iObjectID = Val(drImages("objectid") & "")

                bCopyFailed = False

                ' Source files are bucketed 1024 objects per folder: object ID 3000 gives
                ' Int(2.93) = 2, so its file is searched in sSrcImagePath\2.
                strSrcFolder = sSrcImagePath & "\" & Int(iObjectID / 1024)

                ' The default name is the document number, a dash and the four-digit page, so file
                ' number A12 with page 7 gives A12-0007.tif. The name keeps this value when no
                ' source file matches, and the Images row is written under it.
                strImageName = strFileNumber & "-" & iPageNum.ToString.PadLeft(4, "0") & ".tif"

                UpdateStatus("Converting images for doc " & strFileNumber, False)

                ' Verify the source path exists
                If Directory.Exists(strSrcFolder) Then
                    ' Loop through and copy each file and build the dest and relative path
                    Dim dirInfo As New DirectoryInfo(strSrcFolder)
                    Dim File As System.IO.FileInfo
                    Dim arrFiles As FileInfo() = dirInfo.GetFiles("*.bin", SearchOption.TopDirectoryOnly)

                    For Each File In arrFiles

                        strImageName = File.Name  ' to get around the .bin extension

                        ' Val reads the leading digits of the file name, so 3000.bin matches
                        ' object ID 3000. The first match is processed and Exit For stops the
                        ' scan, leaving the other files in the bucket untouched.
                        If Val(strImageName) = drImages("objectid") Then
                            strImageName = strImageName.Substring(0, strImageName.LastIndexOf("."))

                            strImageName = strFileNumber & "-" & iPageNum.ToString.PadLeft(4, "0") & ".tif"

                            sDestImageFolder = sImageRoot & strRelativePath

                            ' Verify the destination path exists
                            If Not Directory.Exists(sDestImageFolder) Then
                                Directory.CreateDirectory(sDestImageFolder)
                            End If

                            ' The file was listed earlier but is checked again here, since it
                            ' could have been moved or deleted after the listing.
                            If System.IO.File.Exists(File.FullName) Then
                                ' radCopy overwrites any existing destination file. Both branches
                                ' make the same call and differ only in the log text written on
                                ' failure.
                                If radCopy.Checked Then
                                    ' Overwrite the file
                                    If System.IO.File.Exists(sDestImageFolder & "\" & strImageName) Then
                                        Try
                                            System.IO.File.Copy(File.FullName, sDestImageFolder & "\" & strImageName, True)
                                        Catch ex As Exception
                                            WriteLogEntry("Overwriting file " & strImageName)
                                            bCopyFailed = True
                                        End Try
                                    Else
                                        Try
                                            System.IO.File.Copy(File.FullName, sDestImageFolder & "\" & strImageName, True)
                                        Catch ex As Exception
                                            WriteLogEntry(strImageName & " image file could not be copied")
                                            bCopyFailed = True
                                        End Try
                                    End If

                                ElseIf radCopySkip.Checked Then
                                    ' Skip if it already exists
                                    Try
                                        ' Without the overwrite flag, Copy throws when the
                                        ' destination exists, so an already converted page is left
                                        ' in place and logged.
                                        System.IO.File.Copy(File.FullName, sDestImageFolder & "\" & strImageName)
                                    Catch ex As Exception
                                        WriteLogEntry(strImageName & " image file already exists")
                                        bCopyFailed = True
                                    End Try
                                Else
                                    ' Just move the file
                                    Try
                                        ' Move removes the source file and throws if the
                                        ' destination already exists, which is logged the same
                                        ' way.
                                        System.IO.File.Move(File.FullName, sDestImageFolder & "\" & strImageName)
                                    Catch ex As Exception
                                        WriteLogEntry(strImageName & " image file already exists")
                                        bCopyFailed = True
                                    End Try
                                End If

                                ' This runs after any of the three modes, unless the copy or move
                                ' failed, and it works on the destination path.
                                If chkConvertAnnotations.Checked AndAlso Not bCopyFailed Then  ' Convert the Annotations
                                    Try
                                        ' Annotation errors are logged and do not stop the page,
                                        ' and the Images row is still written below.
                                        objAnnotations.AddAnnotations(iObjectID, sDestImageFolder & "\" & strImageName, True)
                                    Catch ex As Exception
                                        WriteLogEntry(strFileNumber & "> Error converting annotations: " & File.FullName)
                                    End Try
                                End If

                            Else
                                WriteLogEntry(strFileNumber & "> File not found: " & File.FullName)
                            End If

                            Exit For

                        Else
                            strImageName = strFileNumber & "-" & iPageNum.ToString.PadLeft(4, "0") & ".tif"
                        End If
                    Next

                Else
                    ' A missing bucket folder is logged, yet the Images row below is still created
                    ' under the default name.
                    WriteLogEntry("File not found for doc " & strFileNumber)
                End If

                'Look for image record.  If we find one, don't do anything.
                iImageID = GetImageID(condest, iCurrentDocID, strImageName)

                ' GetImageID matches on document ID and file name, so rerunning the conversion
                ' adds no duplicate Images rows. The two ? placeholders take RelativePath and then
                ' FileName, in the order the parameters are added.
                If iImageID = 0 Then
                    strSQL = "INSERT INTO Images ([DocID], [RelativePath], [FileName], [PageNumber]) VALUES (" _
                        & iCurrentDocID & ", ?, ?, " & iPageNum & ")"
                    cmdInsert.CommandText = strSQL
                    cmdInsert.Parameters.AddWithValue("@RelativePath", strRelativePath)
                    cmdInsert.Parameters.AddWithValue("@FileName", strImageName)
                    cmdInsert.ExecuteNonQuery()
                    cmdInsert.Parameters.Clear()
                Else
                    WriteLogEntry("Image table record exists for FileName " & strImageName)
                End If

            End While

            ' Each document's object reader is closed before the outer loop reads the next
            ' document and opens a new one.
            drImages.Close()

        End While

        drDocuments.Close()

        ' The commands are disposed only after both readers are closed. The connections belong to
        ' the caller and are left open.
        cmdGetDocs.Dispose()
        cmdGetPages.Dispose()
        cmdGetPath.Dispose()
        cmdInsert.Dispose()

    End Sub

End Class
