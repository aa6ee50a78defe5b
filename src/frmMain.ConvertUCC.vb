' Converts each document row of a source archive table into destination database records and
' places its page images in a dated folder tree. ConvertUCC reads document rows on conSrc and,
' only when no destination document has that number, inserts the Documents, Instruments, EventLog,
' DocInstruments, DeptInstruments and Parties rows on condest. It then reads that document's page
' rows in object id order. For each page it finds a matching .bin file, copies or moves it as
' DocNumber-NNNN.tif, optionally adds annotations, and inserts an Images row if none exists. Both
' connections must already be open, and conSrc carries the open document reader while page and
' path commands also run on it.
Option Explicit On
Imports System.IO
Imports System.Data.OleDb

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'this module contains LOWtoSQL procedures
#Region "LOW Conversion Process"

    ''' <summary>
    ''' Writes converted documents, data and RLIs to SQL database
    ''' </summary>
    Public Sub ConvertUCC(ByVal conSrc As OleDbConnection, ByVal condest As OleDbConnection)
        ' The first three commands read the source archive on conSrc. Only olecmd writes to
        ' condest.
        Dim cmdDocs As OleDbCommand = New OleDbCommand
        Dim cmdPages As OleDbCommand = New OleDbCommand
        Dim cmdPaths As OleDbCommand = New OleDbCommand
        Dim olecmd As OleDbCommand = New OleDbCommand
        Dim axAnnot As New AXAnnotations
        Dim bCopyFailed As Boolean
        Dim rdr As OleDbDataReader
        Dim rdrL As OleDbDataReader

        Dim sSQL As String
        Dim dttmp As DateTime
        Dim lDeptID As Integer
        Dim lDeptInstrID As Integer
        Dim lImagePathID As Integer
        Dim lAnnotationPathID As Integer
        Dim lExistingDocID As Integer
        Dim lDocID As Integer
        Dim lDocID_Source As Integer
        Dim lPageNum As Integer
        Dim lObjectID As Integer
        Dim lImageID As Integer
        Dim sDocNumberSource As String = String.Empty
        Dim sBook As String = String.Empty
        Dim sPage As String = String.Empty
        Dim sImagePath As String = String.Empty
        Dim sRelPath As String = String.Empty
        Dim sInstrFolder As String = String.Empty
        Dim sAnnPath As String = String.Empty
        Dim sPubLabel As String = String.Empty
        Dim sCaseName As String = String.Empty
        Dim lPubID As Integer = 0
        Dim lDirID As Integer = 0
        Dim sPartyName As String = String.Empty
        Dim lobSortOrder As Integer = 1
        Dim sRecordDate As String
        Dim sFileNumber As String
        Dim sFileName As String
        Dim sInstrName As String
        Dim sResourcePath As String
        Dim sPageNum As String
        Dim lInstrID As Integer
        Dim sRelFolder As String
        Dim sAnnVol As String
        Dim sSourceImagePath As String
        Dim sDeptName As String
        Dim sImageFolder As String
        Dim lNumPages As Integer
        Dim sImagePathS As String
        Dim dtRecordDate As DateTime

        'Get image path for import
        If txtSrcImages.Text <> "" Then
            ' Val reads only the leading numeric part of the text, so "3a" gives 3 and non-numeric
            ' text gives 0; an empty box gives pathid 1.
            lImagePathID = Val(txtSrcImages.Text & "")
        Else
            lImagePathID = 1
        End If

        If txtAnnPath.Text <> "" Then
            ' Same parsing as the image path id; an empty box gives pathid 2.
            lAnnotationPathID = Val(txtAnnPath.Text & "")
        Else
            lAnnotationPathID = 2
        End If

        sDocNumberSource = txtDocNumber.Text & String.Empty
        cmdDocs.Connection = conSrc
        cmdPages.Connection = conSrc
        cmdPaths.Connection = conSrc
        olecmd.Connection = condest

        sInstrName = cboInstruments.Text

        'get Instruments recordset from SQL
        Dim rsInstr As DataTable
        ' The instrument table is cached for the whole run and reloaded only after a new
        ' instrument is inserted.
        rsInstr = GetInstruments(condest)

        sImageFolder = txtImageFolderName.Text & String.Empty
        If String.IsNullOrEmpty(sImageFolder) Then
            sImageFolder = "UCC"
        Else
            sImageFolder = txtImageFolderName.Text
        End If

        sSQL = "SELECT * FROM xtender." & sDTname
        cmdDocs.CommandText = sSQL
        rdr = cmdDocs.ExecuteReader
        Do While rdr.Read

            lDocID_Source = Val(rdr("docid") & "")

            sDocNumberSource = Trim(rdr("field1") & "")
            sRecordDate = rdr("field3") & String.Empty
            If Not String.IsNullOrEmpty(sRecordDate) Then
                If IsDate(sRecordDate) AndAlso Year(DateValue(sRecordDate)) > 1800 Then
                    dtRecordDate = DateValue(sRecordDate)
                    sRecordDate = dtRecordDate.ToShortDateString
                Else
                    WriteLogEntry(sDocNumberSource & "> invalid record date " & sRecordDate & ". Defaulting to 1/1/1908.")
                    ' Assigning the Date to a String formats it with the current culture, so the
                    ' fallback matches the format of valid dates.
                    sRecordDate = DateValue("1/1/1908")
                End If
            Else
                ' An empty date gets the same fallback, but nothing is logged.
                sRecordDate = DateValue("1/1/1908")
            End If

            sFileNumber = sDocNumberSource

            'Set document values
            'AXIS to SQL 
            sPartyName = Trim(rdr("field2") & String.Empty)
            ' The department comes from the combo box, so every document in the run gets the same
            ' department; no selection stores 0.
            If cboDepartments.Text <> "" Then
                lDeptID = GetDeptID(condest, cboDepartments.Text)
            Else
                lDeptID = 0
            End If
            lNumPages = Val(rdr("numobjects") & "")
            ' Both values are cut to 20 characters so they stay equal; two numbers sharing their
            ' first 20 characters resolve to one document, and the second is treated as existing.
            If sDocNumberSource.Length > 20 Then
                WriteLogEntry("Truncating DocNumber for doc " & sDocNumberSource)
                sDocNumberSource = sDocNumberSource.Substring(0, 20)
                sFileNumber = sFileNumber.Substring(0, 20)
            End If
            UpdateStatus("Converting data for doc " & sDocNumberSource, False)

            ' If the number already exists, all metadata inserts are skipped, but its pages are
            ' still processed into the existing DocID.
            lExistingDocID = GetDocID(condest, sDocNumberSource)
            lDocID = lExistingDocID
            If lExistingDocID = 0 Then

                sSQL = ("INSERT INTO Documents (DocNumber, DepartmentID, Pages, RecordDateTime, FileNumber, CreateDateTime) VALUES ('" & SqlSafe(sDocNumberSource) & "', " & lDeptID & ", " & lNumPages & ", '" & sRecordDate & "', '" & SqlSafe(sFileNumber) & "', '" & Now.ToShortDateString & " " & Now.ToShortTimeString & "')")
                olecmd.CommandText = sSQL
                olecmd.ExecuteNonQuery()

                ' The new key is read back by document number, which relies on the number being
                ' unique in Documents.
                lDocID = GetDocID(condest, sDocNumberSource)

                ' The instrument name comes from the combo box; if it is missing it is inserted
                ' once, and the reloaded table lets later documents find it.
                lInstrID = GetInstrumentID(rsInstr, sInstrName)
                If lInstrID = 0 Then
                    sSQL = "INSERT INTO Instruments ([Name], [IsDocumentType], [Active], [CanRelease]) Values ('" & SqlSafe(sInstrName) & "', " & 1 & ", " & 1 & ", " & 0 & ")"
                    olecmd.CommandText = sSQL
                    olecmd.ExecuteNonQuery()
                    'Refresh Instruments
                    rsInstr.Clear()
                    rsInstr = GetInstruments(condest)
                    lInstrID = GetInstrumentID(rsInstr, sInstrName)
                End If

                sSQL = ("INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [Workstation]) " & _
                "VALUES ('Document Created', " & 1 & ", '" & Now.ToLongTimeString & " " & Now.ToShortDateString & "', 'Document was converted into Document Pro.', " & 2 & ", " & lDocID & ", '" & GetMachineName() & "')")
                olecmd.CommandText = sSQL
                olecmd.ExecuteNonQuery()

                ' sBook and sPage are not assigned anywhere in this method, so Book and Page are
                ' stored as empty strings.
                sSQL = "INSERT INTO DocInstruments ([DocID], [InstrumentID], [Book], [Page], [IsPrimary]) VALUES (" & lDocID & ", " & lInstrID & ", '" & SqlSafe(sBook) & "', '" & SqlSafe(sPage) & "', " & 1 & ")"
                olecmd.CommandText = sSQL
                olecmd.ExecuteNonQuery()

                sSQL = "SELECT DeptInstrumentID FROM DeptInstruments WHERE DeptID = " & lDeptID & " AND  InstrumentID = " & lInstrID
                olecmd.CommandText = sSQL
                ' ExecuteScalar returns Nothing when no pairing exists; converting that to Integer
                ' gives 0, which triggers the insert.
                lDeptInstrID = olecmd.ExecuteScalar()
                If lDeptInstrID = 0 Then
                    sSQL = "INSERT INTO DeptInstruments (DeptID, InstrumentID) VALUES (" & lDeptID & ", " & lInstrID & ")"
                    olecmd.CommandText = sSQL
                    olecmd.ExecuteNonQuery()
                End If

                'insert party into SQL
                sSQL = "INSERT INTO Parties ([DocID], [PartyName], [PartyType], [SortOrder]) VALUES (" & lDocID & ", '" & SqlSafe(sPartyName) & "', " & 1 & ", " & lobSortOrder & ")"
                olecmd.CommandText = sSQL
                olecmd.ExecuteNonQuery()

            Else
                WriteLogEntry("Document record exists for doc " & sDocNumberSource)
            End If

            'Get the pages of this document
            sSQL = "SELECT * FROM xtender." & sDLname & " WHERE DocID = " & lDocID_Source & " ORDER BY ObjectID"
            cmdPages.CommandText = sSQL

            rdrL = cmdPages.ExecuteReader

            sSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
            olecmd.CommandText = sSQL
            ' If the option row is missing, Nothing concatenates as an empty string, leaving just
            ' "\Images\".
            sResourcePath = olecmd.ExecuteScalar & "\Images\"

            'Get the department folder
            sDeptName = GetDeptName(condest, lDocID)

            'Set image path to volume for this doc
            sSQL = "SELECT path FROM xtender.ae_paths WHERE pathid = " & lImagePathID
            cmdPaths.CommandText = sSQL
            sSourceImagePath = cmdPaths.ExecuteScalar & "\" & sImageFolder & "\0"

            sSQL = "SELECT path FROM xtender.ae_paths WHERE pathid = " & lAnnotationPathID
            cmdPaths.CommandText = sSQL
            sAnnVol = cmdPaths.ExecuteScalar & "\0"

            dttmp = DateValue(sRecordDate)
            ' The doubled backslashes print as literal separators, so a record date of 5/7/2003 in
            ' department "Land" gives "Land\2003\May\07", with a culture-dependent month
            ' abbreviation.
            sRelFolder = sDeptName & "\" & Format(dttmp, "yyyy\\MMM\\dd")

            'Get Annotations
            Do While rdrL.Read

                lPageNum = Val(rdrL("pagenum") & "")
                sPageNum = lPageNum.ToString.PadLeft(4, "0")
                lObjectID = Val(rdrL("objectid") & "")

                bCopyFailed = False

                ' Object files are grouped into subfolders by whole division of the object id by
                ' 1024; for example, object 5000 gives Int(4.88) = 4, so the folder ends in
                ' "\0\4".
                sImagePathS = sSourceImagePath & "\" & Int(lObjectID / 1024)

                ' Default target name: document "A12", page 3 gives "A12-0003.tif". This name is
                ' also used for the Images row when no source file is found.
                sFileName = sDocNumberSource & "-" & lPageNum.ToString.PadLeft(4, "0") & ".tif"

                UpdateStatus("Converting images for doc " & sDocNumberSource, False)

                'Process Images
                If Directory.Exists(sImagePathS) Then
                    Dim dirInfo As New IO.DirectoryInfo(sImagePathS)

                    For Each fiImage As FileInfo In dirInfo.GetFiles("*.bin", SearchOption.TopDirectoryOnly)
                        sFileName = fiImage.Name

                        ' Val("5000.bin") yields 5000, so a file matches when its leading number
                        ' equals the page's object id.
                        If Val(sFileName) = rdrL("objectid") Then

                            sFileName = sFileName.Substring(0, sFileName.LastIndexOf("."))
                            sFileName = sDocNumberSource & "-" & lPageNum.ToString.PadLeft(4, "0") & ".tif"

                            ' sImagePathS is reused as the destination folder; this is only
                            ' possible because the scan stops right after this file.
                            sImagePathS = sResourcePath & sRelFolder
                            If Not Directory.Exists(sImagePathS) Then
                                Directory.CreateDirectory(sImagePathS)
                            End If
                            If File.Exists(fiImage.FullName) Then
                                ' radCopy overwrites an existing target; radCopySkip copies
                                ' without overwrite, so an existing target throws and is logged;
                                ' otherwise the file is moved, which also fails if the target
                                ' exists.
                                If radCopy.Checked Then
                                    ' Both branches copy with overwrite; they differ only in the
                                    ' message logged on failure.
                                    If System.IO.File.Exists(sImagePathS & "\" & sFileName) Then
                                        Try
                                            File.Copy(fiImage.FullName, sImagePathS & "\" & sFileName, True)
                                        Catch ex As Exception
                                            WriteLogEntry("Overwriting file " & sFileName)
                                            bCopyFailed = True
                                        End Try
                                    Else
                                        Try
                                            File.Copy(fiImage.FullName, sImagePathS & "\" & sFileName, True)
                                        Catch ex As Exception
                                            WriteLogEntry(sFileName & " image file could not be copied")
                                            bCopyFailed = True
                                        End Try
                                    End If
                                ElseIf radCopySkip.Checked() Then
                                    Try
                                        File.Copy(fiImage.FullName, sImagePathS & "\" & sFileName)
                                    Catch ex As Exception
                                        WriteLogEntry(sFileName & " image file already exists")
                                        bCopyFailed = True
                                    End Try
                                Else
                                    Try
                                        File.Move(fiImage.FullName, sImagePathS & "\" & sFileName)
                                    Catch ex As Exception
                                        WriteLogEntry(sFileName & " image file already exists")
                                        bCopyFailed = True
                                    End Try
                                End If

                                'Annotations
                                If chkConvertAnnotations.Checked AndAlso Not bCopyFailed Then

                                    Try
                                        axAnnot.AddAnnotations(lObjectID, sImagePathS & "\" & sFileName, True)
                                    Catch ex As Exception
                                        WriteLogEntry(sDocNumberSource & "> Error converting annotations: " & fiImage.FullName)
                                    End Try

                                End If

                                ' Only the first matching file per page is used.
                                Exit For
                            Else
                                WriteLogEntry(sDocNumberSource & "> File not found: " & fiImage.FullName)
                                Exit For

                            End If

                        End If

                        sFileName = sDocNumberSource & "-" & lPageNum.ToString.PadLeft(4, "0") & ".tif"
                    Next
                Else

                    ' A missing bucket folder is only logged, and the Images row below is still
                    ' inserted with the default file name.
                    WriteLogEntry("File not found for doc " & sDocNumberSource)
                End If

                ' The Images row is keyed by document id and file name, so rerunning a conversion
                ' does not add duplicate rows.
                lImageID = GetImageID(condest, lDocID, sFileName)
                'Insert Image Into SQL DB
                If lImageID = 0 Then
                    sSQL = "INSERT INTO Images ([DocID], [RelativePath], [FileName], [PageNumber]) VALUES (" & lDocID & ", '" & SqlSafe(sRelFolder) & "', '" & SqlSafe(sFileName) & "', " & lPageNum & ")"
                    olecmd.CommandText = sSQL
                    olecmd.ExecuteNonQuery()
                Else
                    WriteLogEntry("Image table record exists for FileName " & sFileName)
                End If

            Loop
            rdrL.Close()

        Loop

        rdr.Close()

        ' Only the commands are disposed; both connections are left open for the caller.
        cmdDocs.Dispose()
        cmdPages.Dispose()
        cmdPaths.Dispose()
        olecmd.Dispose()

    End Sub


#End Region

End Class
