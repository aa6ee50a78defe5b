Imports System.Data.OleDb

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Walks every source document row in xtender.&lt;sDTname&gt;, creates the destination document
    ''' records when missing, then brings over that document's pages. Documents already present
    ''' still get their images processed.
    ''' </summary>
    Public Sub ConvertWard(ByVal conSrc As OleDbConnection, ByVal condest As OleDbConnection)

        Dim cmdSql1 As New OleDbCommand
        Dim cmdSQLDt As New OleDbCommand
        Dim cmdSqlAnn As New OleDbCommand
        Dim cmdDest As New OleDbCommand
        Dim ax As New AXAnnotations
        Dim bCopyFailed As Boolean
        Dim resource_path As String
        Dim relative_path As String
        Dim sDocNumber, sValue, sValue2 As String
        Dim iDeptNum, iNumPages As Integer
        Dim iLocatorID, iDocID As Integer
        Dim iSrcDocID As Integer
        Dim doctypeDT As DataTable
        Dim iPathId As Integer
        Dim iAnnPath As Integer
        Dim iImageNum, iObjID As Int32
        Dim iExists As Integer
        Dim myDataReader As OleDbDataReader
        Dim myImagesReader As OleDbDataReader
        Dim sSql As String
        Dim sImageName As String
        Dim dInstrDate As Date
        Dim sDeptName As String
        Dim sAePath As String
        Dim sTmp As String
        Dim sImagePath As String
        Dim sOldDocNumber As String
        Dim sInstrDate As String
        Dim sMirrorDest As String
        Dim iNewDocID As Integer
        Dim sOldDocID As String
        Dim sTmpHold As String

        sDocNumber = String.Empty
        sValue = String.Empty
        sValue2 = String.Empty

        ' txtSrcImages picks the ae_paths row holding the source image files; it defaults to 1.
        ' Non-numeric text gives Val = 0.
        If txtSrcImages.Text <> "" Then
            iAnnPath = Val(txtSrcImages.Text & "")
        Else
            iAnnPath = 1
        End If


        If txtAnnPath.Text <> "" Then
            iPathId = Val(txtAnnPath.Text & "")
        Else
            iPathId = 2
        End If

        sDocNumber = txtDocNumber.Text & ""
        cmdSql1.Connection = conSrc
        cmdSQLDt.Connection = conSrc
        cmdSqlAnn.Connection = conSrc
        cmdDest.Connection = condest

        Dim sInstrument As String = cboInstruments.Text
        doctypeDT = GetInstruments(condest)

        Dim sIntrument As String
        Dim sImageFolderName As String

        ' Falls back to 1/1/1908 when the entered date does not parse. Every document in the run
        ' gets this same date.
        If IsDate(txtDate.Text) Then
            sInstrDate = DateValue(txtDate.Text)
        Else
            sInstrDate = DateValue("1/1/1908")
        End If



        sImageFolderName = txtImageFolderName.Text & ""

        ' An empty folder name falls back to SAMPLE_REGION under the source path.
        If String.IsNullOrEmpty(sImageFolderName) Then
            sImageFolderName = "SAMPLE_REGION"

        Else
            sImageFolderName = txtImageFolderName.Text
        End If


        sSql = "SELECT * FROM xtender." & sDTname

        cmdSql1.CommandText = sSql
        myDataReader = cmdSql1.ExecuteReader
        While myDataReader.Read

            iSrcDocID = Val(myDataReader.Item("docid") & "")

            sTmp = sDocNumber & ""
            ' The DocNumber template takes trimmed source fields. For example, template
            ' "[field1]-[field2]" with field1 "12 " and field2 "345" gives "12-345".
            sTmp = sTmp.Replace("[field1]", Trim(myDataReader.Item("field1") & ""))
            sTmp = sTmp.Replace("[field2]", Trim(myDataReader.Item("field2") & ""))


            sIntrument = ""

            sOldDocNumber = myDataReader.Item("field1") & ""
            sOldDocID = myDataReader.Item("field2") & ""

            ' With no department chosen, documents and DeptInstruments rows are stored with
            ' department 0.
            If cboDepartments.Text <> "" Then
                iDeptNum = GetDeptID(condest, cboDepartments.Text)
            Else
                iDeptNum = 0
            End If

            iNumPages = Val(myDataReader.Item("numobjects") & "")

            ' DocNumber is cut to 20 characters before the lookup. Source documents whose numbers
            ' agree in their first 20 characters therefore resolve to the same destination
            ' document.
            If sTmp.Length > 20 Then
                WriteLogEntry("Truncating DocNumber for doc " & sTmp)
                sTmp = sTmp.Substring(0, 20)
            End If

            UpdateStatus("Converting data for doc " & sTmp, False)

            iDocID = GetDocID(condest, sTmp)

            iNewDocID = iDocID

            If iDocID = 0 Then


                sSql = "INSERT INTO Documents (DocNumber, DepartmentID, Pages, RecordDateTime, FileNumber, CreateDateTime)" _
                        & " VALUES ('" & SqlSafe(sTmp) & "', " & iDeptNum & ", " & iNumPages & ", '" & sInstrDate & "', '" & sIntrument & "', '" & Date.Now.ToShortDateString & " " & Date.Now.ToShortTimeString & "')"
                cmdDest.CommandText = sSql
                cmdDest.ExecuteNonQuery()

                ' The insert does not return the new key, so the document is read back by its
                ' number.
                iNewDocID = GetDocID(condest, sTmp)

                'Get Instrument ID.. ADD IF NOT THERE
                iLocatorID = GetInstrumentID(doctypeDT, sInstrument)
                If iLocatorID = 0 Then

                    sSql = "INSERT INTO Instruments ([Name], [IsDocumentType], [Active], [CanRelease])" _
                            & " Values ('" & SqlSafe(sInstrument) & "', " & 1 & ", " & 1 & ", " & 0 & ")"
                    cmdDest.CommandText = sSql
                    cmdDest.ExecuteNonQuery()
                    ' Reloading the table lets later documents with the same instrument find it
                    ' instead of inserting it again.
                    doctypeDT.Clear()
                    doctypeDT = GetInstruments(condest)
                    iLocatorID = GetInstrumentID(doctypeDT, sInstrument)
                End If


                sSql = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [Workstation])" _
                & " VALUES ('Document Created', " & 1 & ", '" & Date.Now.ToLongTimeString & " " & Date.Now.ToShortDateString & "', 'Document was converted into Document Pro.', " & 2 & ", " & iNewDocID & ", '" & GetMachineName() & "')"
                cmdDest.CommandText = sSql
                cmdDest.ExecuteNonQuery()

                'Add Instrument to DocInstruments
                sSql = "INSERT INTO DocInstruments ([DocID], [InstrumentID], [Book], [Page], [IsPrimary])" _
                        & " VALUES (" & iNewDocID & ", " & iLocatorID & ", '" & SqlSafe(sOldDocNumber) & "', '" & SqlSafe(sOldDocID) & "', " & 1 & ")"
                cmdDest.CommandText = sSql
                cmdDest.ExecuteNonQuery()


                'Add to DeptInstruments
                sSql = "SELECT DeptInstrumentID FROM DeptInstruments WHERE DeptID = " & iDeptNum & " AND  InstrumentID = " & iLocatorID

                cmdDest.CommandText = sSql
                ' ExecuteScalar returns Nothing when no row matches, which converts to 0 here and
                ' triggers the insert.
                iExists = cmdDest.ExecuteScalar
                If iExists = 0 Then
                    sSql = "INSERT INTO DeptInstruments (DeptID, InstrumentID) VALUES (" & iDeptNum & ", " & iLocatorID & ")"
                    cmdDest.CommandText = sSql
                    cmdDest.ExecuteNonQuery()
                End If

            Else
                WriteLogEntry("Document record exists for doc " & sTmp)
            End If

            'Add images
            sSql = "SELECT * FROM xtender." & sDLname & " WHERE DocID = " & iSrcDocID & " ORDER BY ObjectID"

            cmdSqlAnn.CommandText = sSql
            myImagesReader = cmdSqlAnn.ExecuteReader

            sSql = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
            cmdDest.CommandText = sSql
            ' "\Images\" is appended here, so the target folder is
            ' <resource_path>\Images\<relative_path>.
            resource_path = cmdDest.ExecuteScalar & "\Images\"
            ' The folder follows the department stored on the destination document. For an
            ' existing document this may differ from the combo box choice.
            sDeptName = GetDeptName(condest, iNewDocID)

            sSql = "SELECT path FROM xtender.ae_paths WHERE pathid = " & iAnnPath
            cmdSQLDt.CommandText = sSql
            ' Source images live under <ae_paths path>\<folder name>\0, with a numbered subfolder
            ' per 1024 objects.
            sMirrorDest = cmdSQLDt.ExecuteScalar & "\" & sImageFolderName & "\0"
            sSql = "SELECT path FROM xtender.ae_paths WHERE pathid = " & iPathId
            cmdSQLDt.CommandText = sSql
            sAePath = cmdSQLDt.ExecuteScalar & "\0"
            dInstrDate = DateValue(sInstrDate) & ""
            ' Builds the dated folder, for example "Recorder\2009\Mar\05". The month abbreviation
            ' follows the current culture.
            relative_path = sDeptName & "\" & Format(dInstrDate, "yyyy\\MMM\\dd")

            'Loop through the images for this document
            Dim iPageNum As Integer
            Dim sPageNum As String

            While myImagesReader.Read

                iPageNum = Val(myImagesReader.Item("pagenum") & "")
                sPageNum = iPageNum.ToString.PadLeft(4, "0"c)
                iObjID = Val(myImagesReader.Item("objectid") & "")
                bCopyFailed = False

                ' Source images are bucketed 1024 objects per folder. For example, objectid 5000
                ' gives Int(5000 / 1024) = 4, so the file is looked for under ...\0\4.
                sImagePath = sMirrorDest & "\" & Int(iObjID / 1024)

                sImageName = sTmp & "-" & iPageNum.ToString.PadLeft(4, "0"c) & ".tif"

                UpdateStatus("Converting images for doc " & sTmp, False)


                If IO.Directory.Exists(sImagePath) Then

                    Dim di As IO.DirectoryInfo

                    di = New IO.DirectoryInfo(sImagePath)

                    For Each oFile As System.IO.FileInfo In di.GetFiles("*.bin", IO.SearchOption.TopDirectoryOnly)

                        sImageName = oFile.Name

                        ' Val reads only the leading digits of the file name, so "5000.bin"
                        ' matches objectid 5000. Files whose names start with anything other than
                        ' the object ID never match.
                        If Val(sImageName) = myImagesReader.Item("objectid") Then

                            sImageName = sImageName.Substring(0, sImageName.LastIndexOf("."))
                            sImageName = sTmp & "-" & iPageNum.ToString.PadLeft(4, "0"c) & ".tif"

                            sTmpHold = resource_path & relative_path

                            If Not IO.Directory.Exists(sTmpHold) Then
                                IO.Directory.CreateDirectory(sTmpHold)
                            End If

                            'Copy file to dest folder
                            If IO.File.Exists(oFile.FullName) Then
                                ' Copy overwrites existing targets, copy-skip throws (and logs)
                                ' when the target exists, and any other choice moves the source
                                ' file away.
                                If radCopy.Checked Then

                                    If IO.File.Exists(sTmpHold & "\" & sImageName) Then
                                        Try
                                            IO.File.Copy(oFile.FullName, sTmpHold & "\" & sImageName, True)
                                        Catch ex As Exception
                                            WriteLogEntry("Overwriting file " & sImageName)
                                            bCopyFailed = True
                                        End Try
                                    Else
                                        'file is not there, so only a failed copy sets bCopyFailed
                                        Try
                                            IO.File.Copy(oFile.FullName, sTmpHold & "\" & sImageName, True)
                                        Catch ex As Exception
                                            WriteLogEntry(sImageName & " image file could not be copied")
                                            bCopyFailed = True
                                        End Try
                                    End If

                                ElseIf radCopySkip.Checked Then
                                    Try
                                        IO.File.Copy(oFile.FullName, sTmpHold & "\" & sImageName)
                                    Catch ex As Exception
                                        WriteLogEntry(sImageName & " image file already exists")
                                        bCopyFailed = True
                                    End Try
                                Else
                                    Try
                                        IO.File.Move(oFile.FullName, sTmpHold & "\" & sImageName)
                                    Catch ex As Exception
                                        WriteLogEntry(sImageName & " image file already exists")
                                        bCopyFailed = True
                                    End Try
                                End If


                                ' Skipped when the copy or move above failed, so a file already
                                ' at the target is not annotated again.
                                If chkConvertAnnotations.Checked AndAlso Not bCopyFailed Then
                                    Try
                                        ax.AddAnnotations(iObjID, sTmpHold & "\" & sImageName, True)
                                    Catch ex As Exception
                                        WriteLogEntry(sTmp & "> " & "Error converting annotations: " & oFile.FullName)
                                    End Try
                                End If

                            Else
                                WriteLogEntry(sTmp & "> " & "File not found: " & oFile.FullName)
                                Exit For
                            End If

                            ' Only the first matching file is used for a page.
                            Exit For
                        Else
                            ' Restores the computed page name after a non-matching file overwrote
                            ' it. This way the Images row below still gets the expected name when
                            ' no file matches.
                            sImageName = sTmp & "-" & iPageNum.ToString.PadLeft(4, "0"c) & ".tif"
                        End If
                    Next
                Else
                    WriteLogEntry("File not found for doc " & sTmp)
                End If

                'Add to Images
                iImageNum = GetImageID(condest, iNewDocID, sImageName)
                If iImageNum = 0 Then
                    sSql = "INSERT INTO Images ([DocID], [RelativePath], [FileName], [PageNumber]) VALUES (" & iNewDocID & ", '" & SqlSafe(relative_path) & "', '" & SqlSafe(sImageName) & "', " & iPageNum & ")"
                    cmdDest.CommandText = sSql
                    cmdDest.ExecuteNonQuery()
                Else
                    WriteLogEntry("Image table record exists for FileName " & sImageName)

                End If
            End While
            ' The image reader is closed per document before the next document row opens a new
            ' one.
            myImagesReader.Close()

        End While

        myDataReader.Close()
        cmdSql1.Dispose()
        cmdSQLDt.Dispose()
        cmdSqlAnn.Dispose()
        cmdDest.Dispose()
    End Sub


End Class
