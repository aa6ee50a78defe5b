' Copies documents from a source database into the destination document tables, reading each row
' of the table named by sDTname and then that document's page rows from the table named by
' sDLname. For each document it builds a document number from a template and, only when no
' document with that number exists yet, inserts Documents, EventLog and DocInstruments rows,
' adding Instruments and DeptInstruments rows when missing. Each page's .bin file is then found on
' disk, copied or moved into a department and date folder under the destination resource path,
' optionally annotated through an AXAnnotations instance, and recorded in Images. Form controls
' supply the path IDs, date, folder name, instrument, department and copy mode.
Imports System.Data.OleDb

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Both connections must already be open, since the method never opens them. conSrc is shared
    ''' by the document, page and path commands, so the document reader stays open while the page
    ''' and path queries run; condest receives every write.
    ''' </summary>
    Public Sub ConvertWard(ByVal conSrc As OleDbConnection, ByVal condest As OleDbConnection)

        Dim cmdDocs As New OleDbCommand
        Dim cmdPaths As New OleDbCommand
        Dim cmdPages As New OleDbCommand
        Dim cmdDest As New OleDbCommand
        Dim ax As New AXAnnotations
        Dim bCopyFailed As Boolean
        Dim resource_path As String
        Dim relative_path As String
        Dim sDocNumber, sValue, sValue2 As String
        Dim iDeptNum, iNumPages As Integer
        Dim iInstrumentID, iDocID As Integer
        Dim iSrcDocID As Integer
        Dim dtInstruments As DataTable
        Dim iAnnPathID As Integer
        Dim iImagePathID As Integer
        Dim iImageID, iObjID As Int32
        Dim iDeptInstID As Integer
        Dim myDataReader As OleDbDataReader
        Dim myImagesReader As OleDbDataReader
        Dim sSql As String
        Dim sImageName As String
        Dim dInstrDate As Date
        Dim sDeptName As String
        Dim sAnnPath As String
        Dim sDocNum As String
        Dim sImagePath As String
        Dim sBook As String
        Dim sInstrDate As String
        Dim sSrcImagePath As String
        Dim iNewDocID As Integer
        Dim sPage As String
        Dim sDestFolder As String

        sDocNumber = String.Empty
        sValue = String.Empty
        sValue2 = String.Empty

        If txtSrcImages.Text <> "" Then
            ' Val reads the leading number of the text, so non-numeric input gives path ID 0
            ' rather than the default.
            iImagePathID = Val(txtSrcImages.Text & "")
        Else
            iImagePathID = 1
        End If


        If txtAnnPath.Text <> "" Then
            iAnnPathID = Val(txtAnnPath.Text & "")
        Else
            iAnnPathID = 2
        End If

        ' The template may hold [field1] and [field2] placeholders, which are filled from each
        ' source row below.
        sDocNumber = txtDocNumber.Text & ""
        cmdDocs.Connection = conSrc
        cmdPaths.Connection = conSrc
        cmdPages.Connection = conSrc
        cmdDest.Connection = condest

        Dim sInstrument As String = cboInstruments.Text
        ' Loaded once and reloaded only after an instrument is inserted, so later lookups in the
        ' loop see the new row.
        dtInstruments = GetInstruments(condest)

        Dim sFileNumber As String
        Dim sImageFolderName As String

        If IsDate(txtDate.Text) Then
            ' sInstrDate is a string, so the parsed date is kept in the current culture's text
            ' form and converted back further down; invalid or blank input falls back to a fixed
            ' default date.
            sInstrDate = DateValue(txtDate.Text)
        Else
            sInstrDate = DateValue("1/1/1908")
        End If



        sImageFolderName = txtImageFolderName.Text & ""

        If String.IsNullOrEmpty(sImageFolderName) Then
            sImageFolderName = "SAMPLE_REGION"

        Else
            sImageFolderName = txtImageFolderName.Text
        End If


        sSql = "SELECT * FROM xtender." & sDTname

        cmdDocs.CommandText = sSql
        myDataReader = cmdDocs.ExecuteReader
        While myDataReader.Read

            iSrcDocID = Val(myDataReader.Item("docid") & "")

            sDocNum = sDocNumber & ""
            ' With the template "[field1]-[field2]", field1 "12" and field2 "34", the number
            ' becomes "12-34".
            sDocNum = sDocNum.Replace("[field1]", Trim(myDataReader.Item("field1") & ""))
            sDocNum = sDocNum.Replace("[field2]", Trim(myDataReader.Item("field2") & ""))


            sFileNumber = ""

            sBook = myDataReader.Item("field1") & ""
            sPage = myDataReader.Item("field2") & ""

            ' The department is looked up again for every source row, and an empty selection gives
            ' department 0.
            If cboDepartments.Text <> "" Then
                iDeptNum = GetDeptID(condest, cboDepartments.Text)
            Else
                iDeptNum = 0
            End If

            iNumPages = Val(myDataReader.Item("numobjects") & "")

            ' Numbers longer than 20 characters are cut to their first 20, so two source documents
            ' can map to the same number and the second is then treated as already existing.
            If sDocNum.Length > 20 Then
                WriteLogEntry("Truncating DocNumber for doc " & sDocNum)
                sDocNum = sDocNum.Substring(0, 20)
            End If

            UpdateStatus("Converting data for doc " & sDocNum, False)

            ' A result of 0 is taken to mean no destination document has this number; otherwise
            ' the existing ID is reused and only images are added.
            iDocID = GetDocID(condest, sDocNum)

            iNewDocID = iDocID

            If iDocID = 0 Then


                sSql = "INSERT INTO Documents (DocNumber, DepartmentID, Pages, RecordDateTime, FileNumber, CreateDateTime)" _
                        & " VALUES ('" & SqlSafe(sDocNum) & "', " & iDeptNum & ", " & iNumPages & ", '" & sInstrDate & "', '" & sFileNumber & "', '" & Date.Now.ToShortDateString & " " & Date.Now.ToShortTimeString & "')"
                cmdDest.CommandText = sSql
                cmdDest.ExecuteNonQuery()

                ' The new ID is read back by document number, as the insert does not return it.
                iNewDocID = GetDocID(condest, sDocNum)

                'Get Instrument ID.. ADD IF NOT THERE
                iInstrumentID = GetInstrumentID(dtInstruments, sInstrument)
                If iInstrumentID = 0 Then

                    sSql = "INSERT INTO Instruments ([Name], [IsDocumentType], [Active], [CanRelease])" _
                            & " Values ('" & SqlSafe(sInstrument) & "', " & 1 & ", " & 1 & ", " & 0 & ")"
                    cmdDest.CommandText = sSql
                    cmdDest.ExecuteNonQuery()
                    ' Reloading the table is what lets GetInstrumentID find the row just inserted.
                    dtInstruments.Clear()
                    dtInstruments = GetInstruments(condest)
                    iInstrumentID = GetInstrumentID(dtInstruments, sInstrument)
                End If


                sSql = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [Workstation])" _
                & " VALUES ('Document Created', " & 1 & ", '" & Date.Now.ToLongTimeString & " " & Date.Now.ToShortDateString & "', 'Document was converted into Document Pro.', " & 2 & ", " & iNewDocID & ", '" & GetMachineName() & "')"
                cmdDest.CommandText = sSql
                cmdDest.ExecuteNonQuery()

                'Add Instrument to DocInstruments
                sSql = "INSERT INTO DocInstruments ([DocID], [InstrumentID], [Book], [Page], [IsPrimary])" _
                        & " VALUES (" & iNewDocID & ", " & iInstrumentID & ", '" & SqlSafe(sBook) & "', '" & SqlSafe(sPage) & "', " & 1 & ")"
                cmdDest.CommandText = sSql
                cmdDest.ExecuteNonQuery()


                'Add to DeptInstruments
                sSql = "SELECT DeptInstrumentID FROM DeptInstruments WHERE DeptID = " & iDeptNum & " AND  InstrumentID = " & iInstrumentID

                cmdDest.CommandText = sSql
                ' ExecuteScalar returns Nothing when no row matches, which the implicit conversion
                ' turns into 0, so a missing link is inserted.
                iDeptInstID = cmdDest.ExecuteScalar
                If iDeptInstID = 0 Then
                    sSql = "INSERT INTO DeptInstruments (DeptID, InstrumentID) VALUES (" & iDeptNum & ", " & iInstrumentID & ")"
                    cmdDest.CommandText = sSql
                    cmdDest.ExecuteNonQuery()
                End If

            Else
                WriteLogEntry("Document record exists for doc " & sDocNum)
            End If

            'Add images
            sSql = "SELECT * FROM xtender." & sDLname & " WHERE DocID = " & iSrcDocID & " ORDER BY ObjectID"

            cmdPages.CommandText = sSql
            myImagesReader = cmdPages.ExecuteReader

            sSql = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
            cmdDest.CommandText = sSql
            ' The Options value is concatenated with Images as a folder, so every destination
            ' folder lies under resource_path\Images\.
            resource_path = cmdDest.ExecuteScalar & "\Images\"
            sDeptName = GetDeptName(condest, iNewDocID)

            sSql = "SELECT path FROM xtender.ae_paths WHERE pathid = " & iImagePathID
            cmdPaths.CommandText = sSql
            ' Source images are found under the path of iImagePathID, then the image folder name,
            ' then a 0 folder; the object bucket is appended per page.
            sSrcImagePath = cmdPaths.ExecuteScalar & "\" & sImageFolderName & "\0"
            sSql = "SELECT path FROM xtender.ae_paths WHERE pathid = " & iAnnPathID
            cmdPaths.CommandText = sSql
            sAnnPath = cmdPaths.ExecuteScalar & "\0"
            dInstrDate = DateValue(sInstrDate)
            ' The format escapes the backslashes, giving department, then year, then abbreviated
            ' month name, then day as nested folders.
            relative_path = sDeptName & "\" & Format(dInstrDate, "yyyy\\MMM\\dd")

            'Loop through the images for this document
            Dim iPageNum As Integer
            Dim sPageNum As String

            While myImagesReader.Read

                iPageNum = Val(myImagesReader.Item("pagenum") & "")
                sPageNum = iPageNum.ToString.PadLeft(4, "0"c)
                iObjID = Val(myImagesReader.Item("objectid") & "")
                bCopyFailed = False

                ' Objects are bucketed in groups of 1024, so object 5000 gives Int(4.88) = 4 and
                ' the folder ends in \4.
                sImagePath = sSrcImagePath & "\" & Int(iObjID / 1024)

                ' Page 7 of document 12-34 becomes 12-34-0007.tif, and this name is used for the
                ' Images row even when no file is found.
                sImageName = sDocNum & "-" & iPageNum.ToString.PadLeft(4, "0"c) & ".tif"

                UpdateStatus("Converting images for doc " & sDocNum, False)


                If IO.Directory.Exists(sImagePath) Then

                    Dim di As IO.DirectoryInfo

                    di = New IO.DirectoryInfo(sImagePath)

                    For Each oFile As System.IO.FileInfo In di.GetFiles("*.bin", IO.SearchOption.TopDirectoryOnly)

                        sImageName = oFile.Name

                        ' Val reads the leading digits of a name such as 5000.bin, so the file
                        ' matches when that number equals the page's objectid.
                        If Val(sImageName) = myImagesReader.Item("objectid") Then

                            sImageName = sImageName.Substring(0, sImageName.LastIndexOf("."))
                            sImageName = sDocNum & "-" & iPageNum.ToString.PadLeft(4, "0"c) & ".tif"

                            sDestFolder = resource_path & relative_path

                            If Not IO.Directory.Exists(sDestFolder) Then
                                IO.Directory.CreateDirectory(sDestFolder)
                            End If

                            'Copy file to dest folder
                            If IO.File.Exists(oFile.FullName) Then
                                ' radCopy overwrites an existing target, radCopySkip copies
                                ' without overwriting so an existing target throws and is logged,
                                ' and the remaining mode moves the file, which also fails if the
                                ' target exists.
                                If radCopy.Checked Then

                                    If IO.File.Exists(sDestFolder & "\" & sImageName) Then
                                        Try
                                            IO.File.Copy(oFile.FullName, sDestFolder & "\" & sImageName, True)
                                        Catch ex As Exception
                                            WriteLogEntry("Overwriting file " & sImageName)
                                            bCopyFailed = True
                                        End Try
                                    Else
                                        'file is not there, so only a failed copy sets bCopyFailed
                                        Try
                                            IO.File.Copy(oFile.FullName, sDestFolder & "\" & sImageName, True)
                                        Catch ex As Exception
                                            WriteLogEntry(sImageName & " image file could not be copied")
                                            bCopyFailed = True
                                        End Try
                                    End If

                                ElseIf radCopySkip.Checked Then
                                    Try
                                        IO.File.Copy(oFile.FullName, sDestFolder & "\" & sImageName)
                                    Catch ex As Exception
                                        WriteLogEntry(sImageName & " image file already exists")
                                        bCopyFailed = True
                                    End Try
                                Else
                                    Try
                                        IO.File.Move(oFile.FullName, sDestFolder & "\" & sImageName)
                                    Catch ex As Exception
                                        WriteLogEntry(sImageName & " image file already exists")
                                        bCopyFailed = True
                                    End Try
                                End If


                                ' Skipped when the copy or move above failed, so a file already
                                ' at the target is not annotated again.
                                If chkConvertAnnotations.Checked AndAlso Not bCopyFailed Then
                                    Try
                                        ax.AddAnnotations(iObjID, sDestFolder & "\" & sImageName, True)
                                    Catch ex As Exception
                                        WriteLogEntry(sDocNum & "> " & "Error converting annotations: " & oFile.FullName)
                                    End Try
                                End If

                            Else
                                WriteLogEntry(sDocNum & "> " & "File not found: " & oFile.FullName)
                                Exit For
                            End If

                            ' Only the first matching .bin file is handled for each page row.
                            Exit For
                        Else
                            ' Resets the name in case an earlier pass through the loop changed it,
                            ' so the Images row keeps the expected name.
                            sImageName = sDocNum & "-" & iPageNum.ToString.PadLeft(4, "0"c) & ".tif"
                        End If
                    Next
                Else
                    WriteLogEntry("File not found for doc " & sDocNum)
                End If

                'Add to Images
                iImageID = GetImageID(condest, iNewDocID, sImageName)
                If iImageID = 0 Then
                    sSql = "INSERT INTO Images ([DocID], [RelativePath], [FileName], [PageNumber]) VALUES (" & iNewDocID & ", '" & SqlSafe(relative_path) & "', '" & SqlSafe(sImageName) & "', " & iPageNum & ")"
                    cmdDest.CommandText = sSql
                    cmdDest.ExecuteNonQuery()
                Else
                    WriteLogEntry("Image table record exists for FileName " & sImageName)

                End If
            End While
            ' The page reader is closed before the next document runs cmdPages again.
            myImagesReader.Close()

        End While

        ' The commands are disposed here, but the connections stay open for the caller.
        myDataReader.Close()
        cmdDocs.Dispose()
        cmdPaths.Dispose()
        cmdPages.Dispose()
        cmdDest.Dispose()
    End Sub


End Class
