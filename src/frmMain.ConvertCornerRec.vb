' Copies one department's documents and page images from an xtender source database into the
' destination document tables, and copies or moves each page image into a dated folder. The outer
' loop reads each row of the source table named by sDTname and finds or creates its Documents
' record. A new record also gets its instrument, event log, department link and legal rows. An
' inner loop reads that document's rows from the table named by sDLname in ObjectID order and
' places each page's .bin file under the destination resource path. Both loops share the cmdGen
' command on the destination connection, and it is reused for every query and insert.
Imports System.IO

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Public Sub ConvertCornerRec(ByVal conSrc As OleDb.OleDbConnection, ByVal condest As OleDb.OleDbConnection)
        Dim cmdDocs As New OleDb.OleDbCommand
        Dim cmdLinks As New OleDb.OleDbCommand
        Dim cmdPaths As New OleDb.OleDbCommand
        Dim cmdGen As New OleDb.OleDbCommand
        Dim rDocs As OleDb.OleDbDataReader
        Dim rLinks As OleDb.OleDbDataReader
        ' Used only after a successful copy or move, and only when annotation conversion is
        ' checked.
        Dim objAnnoConn As New AXAnnotations
        Dim bCopyFailed As Boolean

        Dim sDestImagePath As String = String.Empty
        Dim sRelativeDestFolder As String = String.Empty
        Dim sDeptName As String = String.Empty

        Dim dtInstruments As DataTable
        Dim dIDate As DateTime
        Dim iAnnPathID As Integer
        Dim iImagePathID As Integer
        Dim iCurDeptID As Integer
        Dim iInstrumentID As Integer
        Dim iSrcDocID As Integer
        Dim iDocID As Integer
        Dim iCurDocID As Integer
        Dim iPage As Integer
        Dim iObjID As Integer
        Dim iImageID As Integer
        Dim iCityID As Integer = 0
        Dim iSubdivisionID As Integer = 0

        Dim sDocNumber As String = String.Empty
        Dim sInstrument As String
        Dim sRange As String
        Dim sSection As String
        Dim sSrcPath As String
        Dim sAnnPath As String

        Dim sBook As String = String.Empty
        Dim sPage As String = String.Empty
        Dim sNotes As String = String.Empty

        Dim sImgFileName As String
        Dim sImagePath As String
        Dim sPageNum As String

        Dim sSrcFilePath As String

        Dim sSQL As String
        Dim sImagesSrcRoot As String
        Dim sDocFolder As String
        Dim sFileNum As String
        Dim sInputDate As String

        'Check for empty image path value
        If txtSrcImages.Text <> "" Then
            ' Val turns non-numeric text into 0. A blank box falls back to path id 1 here and to
            ' path id 2 below, and these ids are looked up in xtender.ae_paths.
            iImagePathID = Val(txtSrcImages.Text & "")
        Else
            iImagePathID = 1
        End If

        'Check for empty annotation path value
        If txtAnnPath.Text <> "" Then
            iAnnPathID = Val(txtAnnPath.Text & "")
        Else
            iAnnPathID = 2
        End If

        sDocNumber = txtDocNumber.Text & ""

        'Init documents command
        cmdDocs.Connection = conSrc

        'Init links command
        cmdLinks.Connection = conSrc

        'Init paths command
        cmdPaths.Connection = conSrc

        'Init sql command
        cmdGen.Connection = condest

        'Documents
        sInstrument = cboInstruments.Text
        ' Loaded once and reused for every document, then reloaded only after a new instrument row
        ' is inserted.
        dtInstruments = GetInstruments(condest)

        If IsDate(txtDate.Text) Then
            ' Stored as text, so the date goes through a string here and is parsed back with
            ' DateValue when the folder name is built. The fixed value below is used whenever the
            ' box does not hold a date.
            sInputDate = DateValue(txtDate.Text)
        Else
            sInputDate = DateValue("1/1/1908")
        End If

        sImagesSrcRoot = txtImageFolderName.Text & ""
        If String.IsNullOrEmpty(sImagesSrcRoot) Then
            ' Default source subfolder used when the folder-name box is blank.
            sImagesSrcRoot = "CNR_REC"
        Else
            sImagesSrcRoot = txtImageFolderName.Text
        End If

        'Get documents
        sSQL = "SELECT * FROM xtender." & sDTname
        cmdDocs.CommandText = sSQL
        rDocs = cmdDocs.ExecuteReader

        'Loop through documents
        Do While rDocs.Read
            Dim sTownship As String
            ' The source docid is kept apart from the destination id because the links query below
            ' filters on it.
            iSrcDocID = Val(rDocs.Item("docid") & "")
            sFileNum = Trim(rDocs.Item("field1") & "")

            sImgFileName = ""
            sSection = rDocs.Item("field2") & ""
            If Not String.IsNullOrEmpty(sSection) Then
                ' Pads a one-character section to two digits, so "5" becomes "05". An empty
                ' section stays empty.
                sSection = sSection.PadLeft(2, "0")
            End If
            sTownship = rDocs.Item("field3") & ""
            ' A township or range of "0" is stored as an empty string in Legals.
            If sTownship = "0" Then
                sTownship = String.Empty
            End If

            sRange = rDocs.Item("field4") & ""
            If sRange = "0" Then
                sRange = String.Empty
            End If

            If cboDepartments.Text <> "" Then
                ' Looked up again for each document, although the combo box value does not change
                ' inside the loop.
                iCurDeptID = GetDeptID(condest, cboDepartments.Text)
            Else
                iCurDeptID = 0
            End If

            Dim iPages As Integer
            ' Val gives 0 when numobjects is empty or not numeric, and that 0 is stored as the
            ' page count.
            iPages = Val(rDocs.Item("numobjects") & "")

            'Truncate doc name if needed
            If sFileNum.Length > 20 Then
                WriteLogEntry("Truncating DocNumber for doc " & sFileNum)
                ' Keeps the document number to 20 characters. That same truncated value is used to
                ' match existing documents and to name the image files.
                sFileNum = sFileNum.Substring(0, 20)
                If sImgFileName.Length > 20 Then sImgFileName = sImgFileName.Substring(0, 20)
            End If

            'Update status
            UpdateStatus("Converting data for doc " & sFileNum, False)

            'Get doc id
            iCurDocID = GetDocID(condest, sFileNum)

            ' Keeps the existing id so that pages of an already converted document are still
            ' matched and linked below.
            iDocID = iCurDocID

            'Create new document record
            If iCurDocID = 0 Then
                ' The record date comes from the date box, not the source row. Every text value
                ' passes through SqlSafe before it is joined into the SQL.
                sSQL = "INSERT INTO Documents (DocNumber, DepartmentID, Pages, RecordDateTime, FileNumber, CreateDateTime) VALUES ('" & SqlSafe(sFileNum) & "', " & iCurDeptID & ", " & iPages & ", '" & sInputDate & "', '" & SqlSafe(sImgFileName) & "', '" & Now.ToShortDateString & " " & Now.ToShortTimeString & "')"
                cmdGen.CommandText = sSQL
                cmdGen.ExecuteNonQuery()

                'Get the doc id
                iDocID = GetDocID(condest, sFileNum)

                'Get instrument id
                iInstrumentID = GetInstrumentID(dtInstruments, sInstrument)

                'Add instrument type
                If iInstrumentID = 0 Then
                    ' Adds a missing instrument as an active document type that cannot be
                    ' released, then reloads the cached table so its new id can be found.
                    sSQL = "INSERT INTO Instruments ([Name], [IsDocumentType], [Active], [CanRelease]) Values ('" & SqlSafe(sInstrument) & "', " & 1 & ", " & 1 & ", " & 0 & ")"
                    cmdGen.CommandText = sSQL
                    cmdGen.ExecuteNonQuery()
                    dtInstruments.Clear()
                    dtInstruments = GetInstruments(condest)
                    iInstrumentID = GetInstrumentID(dtInstruments, sInstrument)
                End If

                'Add Event Log for new doc
                sSQL = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [Workstation]) VALUES (" & _
                            "'Document Created', " & _
                            1 & ", " & _
                            "'" & Now.ToLongTimeString & " " & Now.ToShortDateString & "', " & _
                            "'Document was converted into Document Pro.', " & _
                            2 & ", " & _
                            iDocID & ", " & _
                            "'" & GetMachineName() & "'" & _
                       ")"
                cmdGen.CommandText = sSQL
                cmdGen.ExecuteNonQuery()

                'Add instrument info
                sSQL = "INSERT INTO DocInstruments ([DocID], [InstrumentID], [Book], [Page], [IsPrimary]) VALUES (" & iDocID & ", " & iInstrumentID & ", '" & SqlSafe(sBook) & "', '" & SqlSafe(sPage) & "', " & 1 & ")"
                cmdGen.CommandText = sSQL
                cmdGen.ExecuteNonQuery()

                'Add instrument to department juristiction
                sSQL = "SELECT DeptInstrumentID FROM DeptInstruments WHERE DeptID = " & iCurDeptID & " AND  InstrumentID = " & iInstrumentID
                cmdGen.CommandText = sSQL
                Dim iDeptInstrumentID As Integer

                ' When no row matches, ExecuteScalar returns Nothing, and Nothing converts to 0
                ' for an Integer, so 0 means the department is not yet linked.
                iDeptInstrumentID = cmdGen.ExecuteScalar

                'Check for record
                If iDeptInstrumentID = 0 Then
                    'Add record
                    sSQL = "INSERT INTO DeptInstruments (DeptID, InstrumentID) VALUES (" & iCurDeptID & ", " & iInstrumentID & ")"
                    cmdGen.CommandText = sSQL
                    cmdGen.ExecuteNonQuery()
                End If

                'Add legal info
                sSQL = "INSERT INTO Legals ([DocID], [CityID], [SubdivisionID], [Twp], [Rge], [Sec], [Notes]) VALUES (" & _
                            iDocID & ", " & _
                            iCityID & ", " & _
                            iSubdivisionID & ", " & _
                            "'" & SqlSafe(sTownship) & "', " & _
                            "'" & SqlSafe(sRange) & "', " & _
                            "'" & SqlSafe(sSection) & "', " & _
                            "'" & SqlSafe(sNotes) & "'" & _
                        ")"

                cmdGen.CommandText = sSQL
                cmdGen.ExecuteNonQuery()
            Else
                ' An existing document gets no new metadata rows, but its images are still
                ' processed below.
                WriteLogEntry("Document record exists for doc " & sFileNum)
            End If

            'Links
            sSQL = "SELECT * FROM xtender." & sDLname & " WHERE DocID = " & iSrcDocID & " ORDER BY ObjectID"
            cmdLinks.CommandText = sSQL
            ' The previous links reader was closed at the end of the last document, so the command
            ' can run again.
            rLinks = cmdLinks.ExecuteReader

            'Get resource path
            sSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
            cmdGen.CommandText = sSQL
            ' Ends with a backslash, so the relative document folder can be appended straight to
            ' it.
            sDestImagePath = cmdGen.ExecuteScalar & "\Images\"

            'Get department name for image storage
            sDeptName = GetDeptName(condest, iDocID)

            'Get root path to the images
            sSQL = "SELECT path FROM xtender.ae_paths WHERE pathid = " & iImagePathID
            cmdPaths.CommandText = sSQL
            ' Source images sit under the ae_paths root, the chosen subfolder and a "\0" folder,
            ' and are then split into subfolders by object id below.
            sSrcPath = cmdPaths.ExecuteScalar & "\" & sImagesSrcRoot & "\0"

            'Get root path
            sSQL = "SELECT path FROM xtender.ae_paths WHERE pathid = " & iAnnPathID
            cmdPaths.CommandText = sSQL
            sAnnPath = cmdPaths.ExecuteScalar & "\0"

            'Relative document folder
            dIDate = DateValue(sInputDate)
            ' Builds the department folder, then the year, the abbreviated month name and the
            ' two-digit day, joined by single backslashes. The escaped backslashes in the format
            ' string come out as literal separators.
            sDocFolder = sDeptName & "\" & Format(dIDate, "yyyy\\MMM\\dd")

            'Loop through objects
            Do While rLinks.Read
                iPage = Val(rLinks.Item("pagenum") & "")
                sPageNum = iPage.ToString.PadLeft(4, "0")
                iObjID = Val(rLinks.Item("objectid") & "")
                ' Reset for each page, so a failed copy only blocks annotation conversion for that
                ' page.
                bCopyFailed = False

                'Get source path
                sSrcFilePath = sSrcPath & "\" & Int(iObjID / 1024)
                ' Expected destination name: document A123, page 3 becomes "A123-0003.tif". It is
                ' set before the search so the image record still has a name when no file matches.
                sImgFileName = sFileNum & "-" & (iPage).ToString.PadLeft(4, "0") & ".tif"

                'Update status
                UpdateStatus("Converting images for doc " & sFileNum, False)

                If Directory.Exists(sSrcFilePath) Then
                    Dim diFile As New DirectoryInfo(sSrcFilePath)

                    'Loop through directory
                    For Each fiImage As FileInfo In diFile.GetFiles("*.bin", System.IO.SearchOption.TopDirectoryOnly)
                        'Get file name
                        sImgFileName = fiImage.Name

                        'Check for matching File
                        If Val(sImgFileName) = rLinks.Item("objectid") Then
                            'Get doc name
                            sImgFileName = sImgFileName.Substring(0, sImgFileName.LastIndexOf("."))

                            'Create image name
                            sImgFileName = sFileNum & "-" & iPage.ToString.PadLeft(4, "0") & ".tif"

                            'Create relative path
                            sImagePath = sDestImagePath & sDocFolder

                            ' The dated folder is created on first use, so later pages of the same
                            ' day reuse it.
                            If Not Directory.Exists(sImagePath) Then Directory.CreateDirectory(sImagePath)

                            If File.Exists(fiImage.FullName) Then
                                'Check for overwriting
                                If radCopy.Checked = True Then
                                    If File.Exists(sImagePath & "\" & sImgFileName) Then
                                        Try
                                            File.Copy(fiImage.FullName, sImagePath & "\" & sImgFileName, True)
                                        Catch ex As Exception
                                            WriteLogEntry("Overwriting file " & sImgFileName)
                                            bCopyFailed = True
                                        End Try
                                    Else
                                        Try
                                            File.Copy(fiImage.FullName, sImagePath & "\" & sImgFileName, True)
                                        Catch ex As Exception
                                            WriteLogEntry(sImgFileName & " image file could not be copied")
                                            bCopyFailed = True
                                        End Try
                                    End If
                                ElseIf radCopySkip.Checked = True Then
                                    Try
                                        File.Copy(fiImage.FullName, sImagePath & "\" & sImgFileName)
                                    Catch ex As Exception
                                        WriteLogEntry(sImgFileName & " image file already exists")
                                        bCopyFailed = True
                                    End Try
                                Else
                                    Try
                                        File.Move(fiImage.FullName, sImagePath & "\" & sImgFileName)
                                    Catch ex As Exception
                                        WriteLogEntry(sImgFileName & " image file already exists")
                                        bCopyFailed = True
                                    End Try
                                End If

                                'Convert annotations
                                If chkConvertAnnotations.Checked AndAlso Not bCopyFailed Then
                                    Try
                                        objAnnoConn.AddAnnotations(iObjID, sImagePath & "\" & sImgFileName, True)
                                    Catch exA As Exception
                                        WriteLogEntry(sFileNum & "> Error converting annotations: " & fiImage.FullName)
                                    End Try
                                End If

                            Else
                                WriteLogEntry(sFileNum & "> File not found: " & fiImage.FullName)
                            End If

                            ' Only the first matching .bin file in the subfolder is used for a
                            ' page.
                            Exit For
                        End If

                        ' Restores the expected .tif name after each non-matching file, because
                        ' the loop sets the variable to the raw .bin name.
                        sImgFileName = sFileNum & "-" & (iPage).ToString.PadLeft(4, "0") & ".tif"
                    Next

                Else
                    WriteLogEntry("File not found for doc " & sFileNum)
                End If

                'Get existing image ID
                iImageID = GetImageID(condest, iDocID, sImgFileName)

                'Check for record
                If iImageID = 0 Then
                    'Create image record
                    sSQL = "INSERT INTO Images ([DocID], [RelativePath], [FileName], [PageNumber]) VALUES (" & iDocID & ", '" & SqlSafe(sDocFolder) & "', '" & SqlSafe(sImgFileName) & "', " & iPage & ")"
                    cmdGen.CommandText = sSQL
                    cmdGen.ExecuteNonQuery()
                Else
                    WriteLogEntry("Image table record exists for FileName " & sImgFileName)
                End If
            Loop
            ' Must be closed before the next document's links query reuses cmdLinks.
            rLinks.Close()
        Loop
        rDocs.Close()

        'Clean up resources
        cmdDocs.Dispose()
        ' The readers are already closed at this point. Only the commands are disposed, and the
        ' connections stay with the caller.
        cmdLinks.Dispose()
        cmdPaths.Dispose()
        cmdGen.Dispose()
    End Sub

End Class
