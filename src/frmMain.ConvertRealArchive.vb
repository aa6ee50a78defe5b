Option Strict Off
Option Explicit On

Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.Net.Mail
Imports System.IO
Imports System.Data.OleDb

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Documents table"
    ''' <summary>
    ''' For each row of the xtender table named by sDTname, creates the destination document and its
    ''' related rows when its number is new, then places each page image listed in sDLname and
    ''' records it in Images. Both names must be set before this is called, and both connections
    ''' must already be open.
    ''' </summary>
    Public Sub ConvertRealArchive(ByVal conSrc As OleDbConnection, ByVal condest As OleDbConnection)
        Dim kcmd As New OleDbCommand
        Dim kcmd2 As New OleDbCommand
        Dim kcmd3 As New OleDbCommand
        Dim kcmd4 As New OleDbCommand
        Dim kreader As OleDbDataReader
        Dim kimages As OleDbDataReader
        Dim ktable As DataTable
        Dim bCopyFailed As Boolean
        Dim dDate As Date
        Dim lPage As Integer
        Dim objXtndr As New AXAnnotations
        Dim iOldDocId As Integer
        Dim iDeptId As Integer
        Dim iDocId As Integer
        Dim iInstId As Integer
        Dim lDeptInstId As Integer
        Dim lObjectId As Integer
        Dim lImageId As Integer
        Dim lPages As Integer
        Dim sImagesSourcePath As String
        Dim sAnnotationsSourcePath As String
        Dim sImagePath As String
        Dim sDocNumber As String = String.Empty
        Dim sDocNum As String
        Dim sBegin As String
        Dim sDestImagesPath As String
        Dim sImageSourcePath As String
        Dim sImageFolderName As String
        Dim sDeptName As String
        Dim iImagesSourcePath As Integer
        Dim iAnnotationsSourcePath As Integer
        Dim sBookNum As String
        Dim sPageNum As String = String.Empty
        Dim sAppID As String = String.Empty
        Dim sFileNumber As String
        Dim sRecordDate As String
        If Not txtSrcImages.Text = "" Then
            ' Val reads only the leading digits, so text that is not a number gives path ID 0
            ' instead of an error.
            iImagesSourcePath = Val(txtSrcImages.Text & "")
        Else
            iImagesSourcePath = 1
        End If
        If Not txtAnnPath.Text = "" Then
            iAnnotationsSourcePath = Val(txtAnnPath.Text & "")
        Else
            iAnnotationsSourcePath = 2
        End If
        sDocNumber = Me.txtDocNumber.Text & String.Empty
        sImageFolderName = Me.txtImageFolderName.Text & String.Empty
        ' With no folder name typed, the name comes from the application choice, but only for
        ' REAL_ARCHIVE and REAL_ARCHIVE2. Any other choice leaves it empty.
        If String.IsNullOrEmpty(sImageFolderName) Then
            If cboApplication.Text = "REAL_ARCHIVE" Then
                sImageFolderName = "REAL_ARCHIVE"
            ElseIf cboApplication.Text = "REAL_ARCHIVE2" Then
                sImageFolderName = "REAL_ARCHIVE2"
            End If
        Else
            sImageFolderName = Me.txtImageFolderName.Text
        End If

        kcmd.Connection = conSrc
        kcmd2.Connection = conSrc
        kcmd3.Connection = conSrc
        kcmd4.Connection = condest
        Dim sInstrument As String = cboInstruments.Text
        ' The instrument table is loaded once, and reloaded only after a missing instrument is
        ' inserted.
        ktable = GetInstruments(condest)

        Dim sSQL As String = "SELECT * FROM xtender." & sDTname

        Dim sImageName As String
        Dim sPath As String
        kcmd.CommandText = sSQL
        kreader = kcmd.ExecuteReader
        Do While kreader.Read
            ' lObjectId holds the source docid until the image query below. The page loop then
            ' reuses it for each object id.
            lObjectId = Val(kreader("docid") & "")
            sDocNum = Trim(kreader("field1") & String.Empty)
            sRecordDate = kreader("field2") & String.Empty
            If Not String.IsNullOrEmpty(sRecordDate) Then
                ' Dates in 1800 or earlier are treated as invalid. For example, "5/2/1790" falls
                ' back to 1/1/1908.
                If IsDate(sRecordDate) AndAlso Year(DateValue(sRecordDate)) > 1800 Then
                    dDate = DateValue(sRecordDate)
                    sRecordDate = dDate.ToShortDateString
                Else
                    WriteLogEntry(sDocNum & "> invalid record date " & sRecordDate & ". Defaulting to 1/1/1908.")
                    ' Assigning a Date to this String gives the short date text of the current
                    ' culture.
                    sRecordDate = DateValue("1/1/1908")
                End If
            Else
                sRecordDate = DateValue("1/1/1908")
            End If

            sFileNumber = ""
            sBookNum = kreader("field3") & ""
            sPageNum = kreader("field4") & ""
            If Not cboDepartments.Text = "" Then
                ' The same department is looked up again for every row.
                iDeptId = GetDeptID(condest, cboDepartments.Text)
            Else
                iDeptId = 0
            End If
            lPages = Val(kreader("numobjects") & "")
            ' Two source numbers that match in their first 20 characters become one document
            ' number. The second row's pages then attach to the document the first row created.
            If sDocNum.Length > 20 Then
                WriteLogEntry("Truncating DocNumber for doc " & sDocNum)
                sDocNum = sDocNum.Substring(0, 20)
            End If
            UpdateStatus("Converting data for doc " & sDocNum, False)
            iDocId = GetDocID(condest, sDocNum)


            iOldDocId = iDocId
            ' Only a new document number gets the Documents, Instruments, EventLog,
            ' DeptInstruments and DocInstruments rows. An existing number goes straight to its
            ' images.
            If iDocId = 0 Then
                sSQL = "INSERT INTO Documents (DocNumber, DepartmentID, Pages, RecordDateTime, FileNumber, CreateDateTime) " & _
                    "VALUES ('" & SqlSafe(sDocNum) & "', " & iDeptId & ", " & lPages & ", " & _
                    "'" & sRecordDate & "', " & _
                    "'" & sFileNumber & "', " & _
                    "'" & Now.ToShortDateString & " " & Now.ToShortTimeString & "')"
                kcmd4.CommandText = sSQL
                kcmd4.ExecuteNonQuery()
                ' The new DocID is read back by number, because the insert does not return it.
                iDocId = GetDocID(condest, sDocNum)

                'need to create the instruments needed in the iStar
                'and insert in the join table for the departments if they are not already there
                iInstId = GetInstrumentID(ktable, sInstrument)
                ' After the missing instrument is inserted, the table is reloaded so that the
                ' lookup can find its new ID.
                If iInstId = 0 Then
                    'write instrument to datasource
                    sSQL = "INSERT INTO Instruments ([Name], [IsDocumentType], [Active], [CanRelease]) " & _
                        "Values ('" & SqlSafe(sInstrument) & "', " & 1 & ", " & 1 & ", " & 0 & ")"
                    kcmd4.CommandText = sSQL
                    kcmd4.ExecuteNonQuery()
                    'reload instruments table
                    ktable.Clear()
                    ktable = GetInstruments(condest)
                    iInstId = GetInstrumentID(ktable, sInstrument)
                End If

                'write eventlog entry for the new doc
                sSQL = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [Workstation]) " & _
                    "VALUES ('Document Created', " & 1 & ", '" & Now.ToLongTimeString & " " & Now.ToShortDateString & "', " & _
                    "'Document was converted into Document Pro.', " & 2 & ", " & iDocId & ", '" & GetMachineName() & "')"
                kcmd4.CommandText = sSQL
                kcmd4.ExecuteNonQuery()

                sSQL = "SELECT DeptInstrumentID FROM DeptInstruments WHERE DeptID = " & iDeptId
                sSQL = sSQL & " AND  InstrumentID = " & iInstId
                kcmd4.CommandText = sSQL
                ' When there is no row, ExecuteScalar returns Nothing, which becomes 0 here and
                ' leads to the insert below.
                lDeptInstId = kcmd4.ExecuteScalar

                If lDeptInstId = 0 Then
                    sSQL = "INSERT INTO DeptInstruments (DeptID, InstrumentID) " & _
                        "VALUES (" & iDeptId & ", " & iInstId & ")"
                    kcmd4.CommandText = sSQL
                    kcmd4.ExecuteNonQuery()
                End If

                'assign instrument to doc
                sSQL = "INSERT INTO DocInstruments ([DocID], [InstrumentID], [Book], [Page], [IsPrimary]) " & _
                    "VALUES (" & iDocId & ", " & iInstId & ", '" & SqlSafe(sBookNum) & "', '" & SqlSafe(sPageNum) & "', " & 1 & ")"
                kcmd4.CommandText = sSQL
                ' Book and page come from field3 and field4 of the source row, and the link is
                ' marked as primary.
                kcmd4.ExecuteNonQuery()
            End If

            'get the list of images for this doc
            sSQL = "SELECT * FROM xtender." & sDLname & " WHERE DocID = " & lObjectId & " ORDER BY ObjectID"
            ' This must run before the page loop, while lObjectId still holds the source docid.
            ' The loop overwrites it with each page's object id.
            kcmd2.CommandText = sSQL
            kimages = kcmd2.ExecuteReader

            sSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
            kcmd4.CommandText = sSQL
            ' If resource_path has no value, this gives the rooted path "\Images\".
            sImagePath = kcmd4.ExecuteScalar & "\Images\"

            ' The department name is read from the stored document. For an existing document, its
            ' folder therefore follows the department it already has, not the one chosen now.
            sDeptName = GetDeptName(condest, iDocId)

            sSQL = "SELECT path FROM xtender.ae_paths WHERE pathid = " & iImagesSourcePath
            kcmd3.CommandText = sSQL
            ' Source pages sit under the ae_paths root, then the image folder name, then "0", in
            ' subfolders of 1024 objects.
            sImagesSourcePath = kcmd3.ExecuteScalar & "\" & sImageFolderName & "\" & "0"

            sSQL = "SELECT path FROM xtender.ae_paths WHERE pathid = " & iAnnotationsSourcePath
            kcmd3.CommandText = sSQL
            sAnnotationsSourcePath = kcmd3.ExecuteScalar & "\" & "0"

            dDate = DateValue(sRecordDate)
            ' For example, department "Land" and 7/9/1952 give "Land\1952\Jul\09". The month
            ' abbreviation follows the current culture.
            sDestImagesPath = sDeptName & "\" & Format(dDate, "yyyy\\MMM\\dd")

            Do While kimages.Read
                lPage = Val(kimages("pagenum") & "")
                sBegin = lPage.ToString.PadLeft(4, "0")
                lObjectId = Val(kimages("objectid") & "")
                bCopyFailed = False
                ' Object 3000 gives Int(3000 / 1024) = 2, so the folder is ...\REAL_ARCHIVE\0\2.
                sImageSourcePath = sImagesSourcePath & "\" & Int(lObjectId / 1024)
                ' Page 7 of doc "A100" gives "A100-0007.tif".
                sImageName = sDocNum & "-" & lPage.ToString.PadLeft(4, "0") & ".tif"
                UpdateStatus("Converting images for doc " & sDocNum, False)
                If Not Directory.Exists(sImageSourcePath) Then
                    WriteLogEntry("File not found for doc " & sDocNum)
                Else
                    Dim dirInfo As New DirectoryInfo(sImageSourcePath)
                    ' Every .bin file in the subfolder is scanned, and each one's name replaces
                    ' sImageName until a match is found.
                    For Each srcFile As FileInfo In dirInfo.GetFiles("*.bin", SearchOption.TopDirectoryOnly)
                        sImageName = srcFile.Name
                        ' Val("3000.bin") is 3000, so a file matches on the numeric part of its
                        ' name.
                        If Val(sImageName) = kimages("objectid") Then

                            sImageName = sImageName.Substring(0, sImageName.LastIndexOf("."))
                            sImageName = sDocNum & "-" & lPage.ToString.PadLeft(4, "0") & ".tif"

                            sPath = sImagePath & sDestImagesPath

                            ' The dated target folder is created on first use, so it can be shared
                            ' by several documents.
                            If Not Directory.Exists(sPath) Then
                                Directory.CreateDirectory(sPath)
                            End If

                            If File.Exists(srcFile.FullName) Then
                                ' radCopy overwrites the target and radCopySkip keeps an existing
                                ' target. Any other choice moves the source file. Copy without
                                ' overwrite and Move both throw when the target exists, and that
                                ' is logged as a failure.
                                If Me.radCopy.Checked Then
                                    If File.Exists(sPath & "\" & sImageName) Then
                                        Try
                                            File.Copy(srcFile.FullName, sPath & "\" & sImageName, True)
                                        Catch ex As Exception
                                            WriteLogEntry("Overwriting file " & sImageName)
                                            bCopyFailed = True
                                        End Try
                                    Else
                                        Try
                                            File.Copy(srcFile.FullName, sPath & "\" & sImageName, True)
                                        Catch ex As Exception
                                            WriteLogEntry(sImageName & " image file could not be copied")
                                            bCopyFailed = True
                                        End Try
                                    End If
                                ElseIf Me.radCopySkip.Checked Then
                                    Try
                                        File.Copy(srcFile.FullName, sPath & "\" & sImageName)
                                    Catch ex As Exception
                                        WriteLogEntry(sImageName & " image file already exists")
                                        bCopyFailed = True
                                    End Try
                                Else
                                    Try
                                        File.Move(srcFile.FullName, sPath & "\" & sImageName)
                                    Catch ex As Exception
                                        WriteLogEntry(sImageName & " image file already exists")
                                        bCopyFailed = True
                                    End Try
                                End If

                                ' Annotations are added only after the image was placed without an
                                ' error.
                                If chkConvertAnnotations.Checked AndAlso Not bCopyFailed Then
                                    Try
                                        objXtndr.AddAnnotations(lObjectId, sPath & "\" & sImageName, True)
                                    Catch ex As Exception
                                        WriteLogEntry(sDocNum & "> Error converting annotations: " & srcFile.FullName)
                                    End Try
                                End If

                                ' Only the first matching .bin file is used for each object.
                                Exit For 'no need to continue after you copy attachment
                            Else
                                WriteLogEntry(sDocNum & "> File not found: " & srcFile.FullName)
                                Exit For
                            End If
                        End If
                        ' The scan overwrote sImageName, so it is reset to the target name.
                        ' GetImageID and the Images insert depend on that name.
                        sImageName = sDocNum & "-" & lPage.ToString.PadLeft(4, "0") & ".tif"
                    Next
                End If

                'write image record
                lImageId = GetImageID(condest, iDocId, sImageName)

                ' The Images row is keyed on DocID and file name, so a rerun does not add
                ' duplicates. The row is written even when no source file was found.
                If lImageId = 0 Then
                    sSQL = "INSERT INTO Images ([DocID], [RelativePath], [FileName], [PageNumber]) VALUES (" & _
                        iDocId & ", '" & SqlSafe(sDestImagesPath) & "', '" & SqlSafe(sImageName) & "', " & _
                        lPage & ")"
                    kcmd4.CommandText = sSQL
                    kcmd4.ExecuteNonQuery()
                Else
                    WriteLogEntry("Image table record exists for FileName " & sImageName)
                End If
            Loop
            ' The image reader is closed before the next document row opens a new one on kcmd2.
            kimages.Close()
        Loop

        ' The connections came from the caller and stay open. Only the commands and the outer
        ' reader are released here.
        kreader.Close()
        kcmd.Dispose()
        kcmd2.Dispose()
        kcmd3.Dispose()
        kcmd4.Dispose()

    End Sub
#End Region
End Class
