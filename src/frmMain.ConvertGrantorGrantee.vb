' Converts document records from a source database's xtender tables into the destination database,
' and copies or moves each page file into the destination image tree. An outer reader walks the
' table named by sDTname and gives each row a new sequential document number. It creates the
' Documents, EventLog, instrument and department-instrument rows when that number is not already
' present. An inner reader over the table named by sDLname then supplies that document's pages.
' Each page's .bin file is found in a source folder derived from ae_paths and the object ID,
' written under resource_path\Images, optionally annotated, and recorded in Images.
Imports System.Data.OleDb
Imports System.IO

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Both connections are used directly by the commands below, so they must already be open;
    ''' conSrc must expose the xtender schema and condest the Documents/Images tables.
    ''' </summary>
    Public Sub ConvertGrantorGrantee(ByVal conSrc As OleDbConnection, ByVal condest As OleDbConnection)

        Dim cmdSrcDT As New System.Data.OleDb.OleDbCommand
        Dim cmdSrcDL As New System.Data.OleDb.OleDbCommand
        Dim cmdSrcSDIR As New System.Data.OleDb.OleDbCommand
        Dim cmdDest As New System.Data.OleDb.OleDbCommand

        Dim srcDTdt As OleDbDataReader
        Dim srcDLdt As OleDbDataReader
        Dim destInstdt As DataTable
        Dim recordDate As Date

        Dim docID As Integer
        Dim destDocID As Integer
        Dim deptID As Integer
        Dim instID As Integer
        Dim srcPathID As Integer
        Dim annPathID As Integer
        Dim docCodeOld As Integer
        Dim pageNumber As Integer
        Dim objectID As Integer
        Dim scanDir As String
        Dim annDir As String
        Dim sSQL As String
        Dim instName As String
        Dim sGrantor As String
        Dim tempDate As String
        Dim docNumber As String = String.Empty

        Dim docCodetemp As String = String.Empty
        Dim pageNumberTemp As String = String.Empty
        Dim deptName As String = String.Empty
        Dim imagePath As String = String.Empty
        Dim grantor As String = String.Empty

        Dim AX As New AXAnnotations

        ' Val reads leading digits only, so "3x" gives 3 and non-numeric text gives 0; an empty
        ' box falls back to path ID 1 (and 2 for annotations below).
        If Me.txtSrcImages.Text <> "" Then
            srcPathID = Val(Me.txtSrcImages.Text & "")
        Else
            srcPathID = 1
        End If
        If Me.txtAnnPath.Text <> "" Then
            annPathID = Val(Me.txtAnnPath.Text & "")
        Else
            annPathID = 2
        End If

        docNumber = Me.txtDocNumber.Text & String.Empty

        cmdSrcDT.Connection = conSrc
        cmdSrcDL.Connection = conSrc
        cmdSrcSDIR.Connection = conSrc
        cmdDest.Connection = condest

        ' Cleared on entry; it is set only by the empty document-number abort below.
        mWarning = False

        'Instruments are really typical doc types
        instName = Me.cboInstruments.Text

        ' Cached once and reloaded only when a new instrument is inserted, so instrument lookups
        ' avoid a query per document.
        destInstdt = GetInstruments(condest)

        Dim docTitle As String
        Dim imageFolder As String

        ' tempDate is a String, so the date is turned into culture-formatted text; it is used as
        ' the SQL literal for RecordDateTime and parsed back later.
        If IsDate(Me.txtDate.Text) Then
            tempDate = DateValue(Me.txtDate.Text)
        Else
            tempDate = DateValue("1/1/1908")
        End If

        'THERE IS NO RECORD COLUMN OR ENTRY IN THE TEXT DOCTITLE, CREATING SOMETHING TEMP

        sSQL = "SELECT * FROM xtender." & sDTname
        cmdSrcDT.CommandText = sSQL
        ' The reader is opened before the document-number check, which is why the early exit must
        ' close it.
        srcDTdt = cmdSrcDT.ExecuteReader()
        'CHECK TO MAKE SURE A DOCNUMBER STARTING POINT WAS ENTERED
        If Me.txtDocNumber.Text = "" Then
            ' Only an empty box is rejected; non-numeric text passes and Val turns it into 0, so
            ' numbering then starts at 1.
            MessageBox.Show("Please enter a numeric value in the Document Number field")
            mWarning = True
            srcDTdt.Close()
            Exit Sub
        End If
        Dim imageFolderNameTemp As String
        imageFolderNameTemp = Me.txtImageFolderName.Text & String.Empty
        ' An empty folder name falls back to GRANTOR-GRANTEE, which becomes part of the source
        ' scan path.
        If String.IsNullOrEmpty(imageFolderNameTemp) Then
            imageFolder = "GRANTOR-GRANTEE"
        Else
            imageFolder = Me.txtImageFolderName.Text
        End If

        ' The counter is incremented before first use, so an entered "7" yields "008", "009", and
        ' so on; PadLeft only pads to three digits, so 1000 becomes "1001".
        docCodeOld = Val(docNumber & String.Empty)
        While srcDTdt.Read()
            ' The source docid keys the page query for this row and is unrelated to the new
            ' destination number.
            docID = Val((srcDTdt("docid") & ""))
            docCodeOld = docCodeOld + 1
            docCodetemp = docCodeOld.ToString()
            docCodetemp = docCodetemp.PadLeft(3, "0")
            docTitle = ""
            ' field3 and field2 end up in DocInstruments as Book and Page respectively.
            sGrantor = srcDTdt("field3") & ""
            grantor = srcDTdt("field2") & ""
            If cboDepartments.Text <> "" Then
                ' Looked up again for every source row; with no department chosen, 0 is stored as
                ' DepartmentID.
                deptID = GetDeptID(condest, cboDepartments.Text)
            Else
                deptID = 0
            End If
            ' The source object count is stored as Pages; the variable is later reused for each
            ' page's own number.
            pageNumber = Val(srcDTdt("numobjects") & "")

            'Account for truncation...
            If docCodetemp.Length > 20 Then
                ' Caps the document number at 20 characters before it is used in lookups, inserts
                ' and file names.
                WriteLogEntry("Truncating DocNumber for doc " & docCodetemp)
                docCodetemp = docCodetemp.Substring(0, 20)
            End If


            UpdateStatus("Converting data for doc " & docCodetemp, False)
            ' A result of 0 means no document has this number; an existing document skips creation
            ' but still receives its images.
            destDocID = GetDocID(condest, docCodetemp)
            Dim actualDocID As Integer = destDocID
            If destDocID = 0 Then
                'No doc by this name
                sSQL = "INSERT INTO Documents (DocNumber, DepartmentID, Pages, RecordDateTime, FileNumber, CreateDateTime) VALUES ('" & docCodetemp & "', " & deptID & ", " & pageNumber & ", '" & tempDate & "', '" & docTitle & "', '" & Now.ToShortDateString & " " & Now.ToShortTimeString & "')"
                ' The insert does not return the new key, so the document is looked up again by
                ' number right after.
                cmdDest.CommandText = sSQL
                cmdDest.ExecuteNonQuery()

                actualDocID = GetDocID(condest, docCodetemp)

                'Insert instrument and description
                instID = GetInstrumentID(destInstdt, instName)

                'If the instrument is not set in the destination instrument table then it is added
                If instID = 0 Then
                    ' A missing instrument is added as an active document type that cannot be
                    ' released; the table is then reloaded so the lookup finds its new ID.
                    sSQL = "INSERT INTO Instruments ([Name], [IsDocumentType], [Active], [CanRelease]) Values ('" & SqlSafe(instName) & "', " & 1 & ", " & 1 & ", " & 0 & ")"

                    cmdDest.CommandText = sSQL
                    cmdDest.ExecuteNonQuery()
                    destInstdt.Clear()
                    destInstdt = GetInstruments(condest)
                    instID = GetInstrumentID(destInstdt, instName)
                End If

                ' The creation is logged against user ID 1 with item type 2 and this machine's
                ' name.
                sSQL = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [Workstation]) VALUES ('Document Created', " & 1 & ", '" & Now.ToLongTimeString & " " & Now.ToShortDateString & "', 'Document was converted into Document Pro.', " & 2 & ", " & actualDocID & ", '" & GetMachineName() & "')"
                cmdDest.CommandText = sSQL
                cmdDest.ExecuteNonQuery()


                ' Links the document to the instrument as its primary instrument, with the two
                ' source fields stored as Book and Page.
                sSQL = "INSERT INTO DocInstruments ([DocID], [InstrumentID], [Book], [Page], [IsPrimary]) VALUES (" & actualDocID & ", " & instID & ", '" & SqlSafe(sGrantor) & "', '" & SqlSafe(grantor) & "', " & 1 & ")"
                cmdDest.CommandText = sSQL
                cmdDest.ExecuteNonQuery()


                'Assign appropriate department instrument doctype...
                sSQL = "SELECT DeptInstrumentID FROM DeptInstruments WHERE DeptID = " & deptID & " AND  InstrumentID = " & instID
                cmdDest.CommandText = sSQL
                ' When no row matches, ExecuteScalar returns Nothing, which converts to 0 and
                ' triggers the insert below.
                Dim deptInstID As Integer = cmdDest.ExecuteScalar()

                If deptInstID = 0 Then
                    sSQL = "INSERT INTO DeptInstruments (DeptID, InstrumentID) VALUES (" & deptID & ", " & instID & ")"
                    cmdDest.CommandText = sSQL
                    cmdDest.ExecuteNonQuery()
                End If

            Else
                'This document exists so we'll add the image data to the existing document
                WriteLogEntry("Document record exists for doc " & docCodetemp)
            End If

            ' Pages come back ordered by ObjectID, which sets the order in which files are written
            ' and registered.
            sSQL = "SELECT * FROM xtender." & sDLname & " WHERE DocID = " & docID & " ORDER BY ObjectID"
            cmdSrcDL.CommandText = sSQL
            srcDLdt = cmdSrcDL.ExecuteReader()

            sSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
            cmdDest.CommandText = sSQL
            ' The image root is read from the destination Options on every document.
            imagePath = cmdDest.ExecuteScalar() & "\Images\"

            deptName = GetDeptName(condest, actualDocID)

            sSQL = "SELECT path FROM xtender.ae_paths WHERE pathid = " & srcPathID
            cmdSrcSDIR.CommandText = sSQL
            ' Source files sit under the path for srcPathID, then the image folder name, then a
            ' literal 0 folder.
            scanDir = cmdSrcSDIR.ExecuteScalar() & "\" & imageFolder & "\0"

            sSQL = "SELECT path FROM xtender.ae_paths WHERE pathid = " & annPathID
            cmdSrcSDIR.CommandText = sSQL
            annDir = cmdSrcSDIR.ExecuteScalar() & "\0"

            ' Every document gets the same record date, because tempDate is set once before the
            ' loop.
            recordDate = DateValue(tempDate)

            Dim destSubDir As String
            ' In Format a backslash escapes the next character, so "\\" is a literal separator; 3
            ' Mar 2005 in department Deeds gives "Deeds\2005\Mar\03" (the month name depends on
            ' culture).
            destSubDir = deptName & "\" & Format(recordDate, "yyyy\\MMM\\dd")

            While srcDLdt.Read()
                pageNumber = Val(srcDLdt("pagenum") & "")
                pageNumberTemp = pageNumber.ToString.PadLeft(4, "0")
                objectID = Val(srcDLdt("objectid") & "")

                Dim bCopyFailed As Boolean = False
                Dim srcSubDir As String
                ' Objects are bucketed 1024 per folder: objectID 2050 gives 2050/1024 = 2.0019, so
                ' Int gives the subfolder 2.
                srcSubDir = scanDir & "\" & Int(objectID / 1024)

                Dim fileName As String
                ' This default name, e.g. "008-0003.tif" for page 3, is what gets registered in
                ' Images even when no source file is found.
                fileName = docCodetemp & "-" & pageNumber.ToString.PadLeft(4, "0") & ".tif"

                UpdateStatus("Converting images for doc " & docCodetemp, False)

                If Directory.Exists(srcSubDir) Then
                    Dim dirInfo As New DirectoryInfo(srcSubDir)
                    Dim subFile As FileInfo
                    ' Only the top folder is scanned; Val("2050.bin") reads 2050, which is matched
                    ' against the row's objectid.
                    For Each subFile In dirInfo.GetFiles("*.bin", SearchOption.TopDirectoryOnly)
                        fileName = subFile.Name
                        If Val(fileName) = srcDLdt("objectid") Then
                            fileName = fileName.Substring(0, fileName.LastIndexOf("."))
                            fileName = docCodetemp & "-" & pageNumber.ToString.PadLeft(4, "0") & ".tif"
                            Dim destDir As String
                            destDir = imagePath & destSubDir
                            ' Creates the dated department folder on first use.
                            If Not Directory.Exists(destDir) Then
                                Directory.CreateDirectory(destDir)
                            End If
                            If System.IO.File.Exists(subFile.FullName) Then
                                ' radCopy overwrites an existing target; radCopySkip copies
                                ' without overwrite, so an existing target throws and is logged;
                                ' otherwise the source file is moved.
                                If Me.radCopy.Checked Then
                                    If File.Exists(destDir & "\" & fileName) Then
                                        Try
                                            File.Copy(subFile.FullName, destDir & "\" & fileName, True)
                                        Catch ex As Exception
                                            WriteLogEntry("Overwriting file " & fileName)
                                            bCopyFailed = True
                                        End Try
                                    Else
                                        Try
                                            File.Copy(subFile.FullName, destDir & "\" & fileName, True)
                                        Catch ex As Exception
                                            WriteLogEntry(fileName & " image file could not be copied")
                                            bCopyFailed = True
                                        End Try
                                    End If
                                Else
                                    If Me.radCopySkip.Checked Then
                                        Try
                                            File.Copy(subFile.FullName, destDir & "\" & fileName)
                                        Catch ex As Exception
                                            WriteLogEntry(fileName & " image file already exists")
                                            bCopyFailed = True
                                        End Try
                                    Else
                                        Try
                                            File.Move(subFile.FullName, destDir & "\" & fileName)
                                        Catch ex As Exception
                                            WriteLogEntry(fileName & " image file already exists")
                                            bCopyFailed = True
                                        End Try
                                    End If
                                End If
                                ' Annotations are applied only to a file that was written
                                ' successfully; an annotation error is logged and does not stop
                                ' the page.
                                If Me.chkConvertAnnotations.Checked = True AndAlso Not bCopyFailed Then
                                    Try
                                        AX.AddAnnotations(objectID, destDir & "\" & fileName, True)
                                    Catch exAnnotation As Exception
                                        WriteLogEntry(docCodetemp & "> Error converting annotations: " & subFile.FullName)
                                    End Try
                                End If
                                ' Only the first matching .bin file is used per page.
                                Exit For
                            Else
                                WriteLogEntry(docCodetemp & "> File not found: " & subFile.FullName)
                                Exit For
                            End If

                        Else
                            ' Resets the name after a non-matching file, so fileName never holds a
                            ' .bin name when the loop ends without a match.
                            fileName = docCodetemp & "-" & pageNumber.ToString.PadLeft(4, "0") & ".tif"

                        End If

                    Next
                Else
                    ' A missing bucket folder is logged, but the Images row is still created
                    ' below.
                    WriteLogEntry("File not found for doc " & docCodetemp)
                End If

                Dim imageID As Integer

                ' The document ID and file name identify an existing image, so re-running does not
                ' duplicate rows.
                imageID = GetImageID(condest, actualDocID, fileName)

                If imageID = 0 Then

                    ' OleDb binds "?" placeholders by position, so the two parameters must be
                    ' added in this order; they are cleared afterwards because cmdDest is reused
                    ' for unparameterised commands.
                    sSQL = "INSERT INTO Images ([DocID], [RelativePath], [FileName], [PageNumber]) VALUES (" & actualDocID & ", ?, ?, " & pageNumber & ")"
                    cmdDest.CommandText = sSQL
                    cmdDest.Parameters.AddWithValue("@RelativePath", destSubDir)
                    cmdDest.Parameters.AddWithValue("@FileName", fileName)
                    cmdDest.ExecuteNonQuery()
                    cmdDest.Parameters.Clear()
                Else
                    WriteLogEntry("Image table record exists for FileName " & fileName)
                End If

            End While
            ' The page reader must be closed before the next outer row opens a new one on
            ' cmdSrcDL.
            srcDLdt.Close()

        End While

        srcDTdt.Close()

        ' All four commands are created locally and disposed here; the connections stay open for
        ' the caller.
        cmdSrcDT.Dispose()
        cmdSrcDL.Dispose()
        cmdSrcSDIR.Dispose()
        cmdDest.Dispose()
    End Sub
End Class
