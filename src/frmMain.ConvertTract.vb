' Migrates documents from a source database into a destination database, driven by settings read
' from the form's controls. For each row in the source table named by sDTname, it builds a
' document number from a template and looks that number up in the destination. If the number is
' new, it inserts the Documents, EventLog and DocInstruments rows, plus Instruments and
' DeptInstruments rows when those are missing. For every document, new or existing, it then reads
' the document's image rows from the sDLname table and finds each matching .bin file. It copies or
' moves that file into a dated folder under the destination resource path, optionally converts its
' annotations, and records the file in Images unless an identical record already exists.
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " OPERATIONS "

#Region " Convert Tract "

    ''' <summary>
    ''' conSrc serves only reads (documents, images, paths); condest serves all lookups and inserts
    ''' through the single reused destCmd.
    ''' </summary>
    Public Sub ConvertTract(ByVal conSrc As OleDb.OleDbConnection, ByVal condest As OleDb.OleDbConnection)
        Dim srcDocsCmd As New OleDb.OleDbCommand
        Dim srcImagesCmd As New OleDb.OleDbCommand
        Dim srcPathCmd As New OleDb.OleDbCommand
        Dim destCmd As New OleDb.OleDbCommand
        'create new instance of annotation
        Dim anns As New AXAnnotations

        'Old database data reader
        Dim rsSrcDocs As OleDb.OleDbDataReader
        Dim rsSrcImages As OleDb.OleDbDataReader

        ' Local cache of the destination Instruments table, used by GetInstrumentID; it is
        ' reloaded whenever an instrument is inserted so the new row can be found.
        Dim rsDestInst As DataTable

        Dim dDTDate As Date
        Dim sDTDate As String
        Dim lSrcDocID As Integer
        Dim lFoundDocID As Integer
        Dim lDocID As Integer
        Dim lExistingImageID As Integer
        Dim lDeptID As Integer
        Dim lDocInstID As Integer
        Dim lInstrumentID As Integer
        Dim lImagesPathID As Integer
        Dim lAnnsPathID As Integer
        Dim sNotes As String
        Dim sAnnPath As String
        Dim sSQL As String
        Dim sNewImage As String
        Dim sAnnotationString As String = String.Empty
        Dim sActualImagePath As String
        Dim sBookPage As String = String.Empty
        Dim sBook As String = String.Empty

        If txtSrcImages.Text <> "" Then
            ' Val reads only the leading number, so "3x" gives 3 and non-numeric text gives 0; an
            ' empty box falls back to path id 1 for images.
            lImagesPathID = Val(txtSrcImages.Text & "")

        Else
            lImagesPathID = 1
        End If

        If txtAnnPath.Text <> "" Then
            lAnnsPathID = Val(txtAnnPath.Text & "")
        Else
            ' An empty box falls back to path id 2 for annotations.
            lAnnsPathID = 2
        End If

        ' Template for document numbers: with "[field2]-[field1]", field1 "12" and field2 "B7", a
        ' document becomes "B7-12".
        Dim sDocNumber As String = txtDocNumber.Text & String.Empty

        srcDocsCmd.Connection = conSrc
        srcImagesCmd.Connection = conSrc
        srcPathCmd.Connection = conSrc
        destCmd.Connection = condest

        Dim sFileNumber As String
        Dim strInstruments As String = cboInstruments.Text
        rsDestInst = GetInstruments(condest)
        ' One record date applies to every converted document; an invalid or empty date box falls
        ' back to the fixed default, so a date is always available for the folder path later.
        If IsDate(txtDate.Text) Then
            sDTDate = DateValue(txtDate.Text)
        Else
            sDTDate = DateValue("1/1/1908")
        End If

        sSQL = "SELECT * FROM xtender." & sDTname
        srcDocsCmd.CommandText = sSQL
        rsSrcDocs = srcDocsCmd.ExecuteReader()

        While rsSrcDocs.Read
            'we have to get these values before we set the source sql connection props
            lSrcDocID = Val(rsSrcDocs("docid") & "")

            Dim sNumber As String = sDocNumber & String.Empty
            sNumber = sNumber.Replace("[field1]", Trim(rsSrcDocs("field1") & String.Empty))
            sNumber = sNumber.Replace("[field2]", Trim(rsSrcDocs("field2") & String.Empty))

            ''update book transposition
            sFileNumber = ""
            ' Book comes from field2 and Notes from field1, while Page and FileNumber are always
            ' written empty.
            sBook = rsSrcDocs("field2") & ""
            sNotes = rsSrcDocs("field1") & ""
            sBookPage = String.Empty
            ' Looked up per document from the same combo text; with no department chosen, 0 is
            ' stored as DepartmentID.
            If cboDepartments.Text <> "" Then lDeptID = GetDeptID(condest, cboDepartments.Text) Else lDeptID = 0
            Dim lNumObjects As Integer = Val(rsSrcDocs("numobjects") & "")
            '======> end book page transposition

            'make sure that the doc number does not exceed field limit in the db (although system fields will be unlimited)
            If sNumber.Length > 20 Then
                ' A 25-character number keeps only its first 20 characters, so two numbers sharing
                ' those 20 characters map to the same destination document.
                Me.WriteLogEntry("Truncating DocNumber for doc " & sNumber)
                sNumber = sNumber.Substring(0, 20)
            End If

            UpdateStatus("Converting plats for doc " & sNumber, False)
            'retrieve docID, if zero, create record
            lFoundDocID = GetDocID(condest, sNumber)
            ' lDocID starts as the found id and is replaced by the newly inserted id below, so
            ' later steps always use the destination id.
            lDocID = lFoundDocID

            If lFoundDocID = 0 Then

                ' RecordDateTime takes the form's date, while CreateDateTime takes the current
                ' date and time.
                sSQL = "INSERT INTO Documents (DocNumber, DepartmentID, Pages, RecordDateTime, FileNumber, Notes, CreateDateTime) VALUES ('" & _
                        SqlSafe(sNumber) & "', " & lDeptID & ", " & lNumObjects & ", '" & sDTDate & "', '" & sFileNumber & _
                        "', '" & SqlSafe(sNotes) & "', '" & Now.ToShortDateString & " " & Now.ToShortTimeString & "')"

                'Save it into the new DB
                destCmd.CommandText = sSQL
                destCmd.ExecuteNonQuery()
                'Get the new DocID

                lDocID = GetDocID(condest, sNumber)
                ' Every document gets the same instrument, taken from the combo text.
                lInstrumentID = GetInstrumentID(rsDestInst, strInstruments)
                ' 0 means the name is not in the cached table, so it is inserted as an active
                ' document type and the cache is reloaded before retrying the lookup.
                If (lInstrumentID = 0) Then
                    sSQL = "INSERT INTO Instruments ([Name], [IsDocumentType], [Active], [CanRelease]) Values ('" & SqlSafe(strInstruments) & "', " & 1 & ", " & 1 & ", " & 0 & ")"
                    destCmd.CommandText = sSQL
                    destCmd.ExecuteNonQuery()
                    rsDestInst.Clear()
                    rsDestInst = GetInstruments(condest)
                    lInstrumentID = GetInstrumentID(rsDestInst, strInstruments)
                End If
                'Add the record to the EventLog
                sSQL = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [Workstation]) VALUES ('Document Created', " & 1 & ", '" & Now.ToLongTimeString & " " & Now.ToShortDateString & "', 'Document was converted into Document Pro.', " & 2 & ", " & lDocID & ", '" & Me.GetMachineName & "')"

                destCmd.CommandText = sSQL
                destCmd.ExecuteNonQuery()
                'Add the record to the DocInstruments
                sSQL = "INSERT INTO DocInstruments ([DocID], [InstrumentID], [Book], [Page], [IsPrimary]) VALUES (" & _
                        lDocID & ", " & lInstrumentID & ", '" & SqlSafe(sBook) & "', '" & SqlSafe(sBookPage) & "', " & 1 & ")"
                destCmd.CommandText = sSQL
                destCmd.ExecuteNonQuery()
                'See if it exists in DeptInstruments
                sSQL = "SELECT DeptInstrumentID FROM DeptInstruments WHERE DeptID = " & lDeptID & " AND  InstrumentID = " & lInstrumentID
                destCmd.CommandText = sSQL
                ' When no row matches, ExecuteScalar returns Nothing, which VB converts to 0 for
                ' the Integer, triggering the insert below.
                lDocInstID = destCmd.ExecuteScalar

                If lDocInstID = 0 Then
                    'Add the record
                    sSQL = "INSERT INTO DeptInstruments (DeptID, InstrumentID) VALUES (" & lDeptID & ", " & lInstrumentID & ")"
                    destCmd.CommandText = sSQL
                    destCmd.ExecuteNonQuery()
                End If

            Else
                'the record is already in there so we don't care
                Me.WriteLogEntry("Document record exists for doc " & sNumber)
            End If

            'Get the all images for the current docID
            sSQL = "SELECT * FROM xtender." & sDLname & " WHERE DocID = " & lSrcDocID & " ORDER BY ObjectID"
            ' Ordering by ObjectID processes pages in source object order rather than by pagenum.
            srcImagesCmd.CommandText = sSQL
            rsSrcImages = srcImagesCmd.ExecuteReader

            'get the resource storage path from the destination DB
            sSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
            destCmd.CommandText = sSQL
            ' Queried once per document; images land under the configured resource path plus
            ' "\Images\".
            sNewImage = destCmd.ExecuteScalar & "\Images\"

            'get the department name of the document from the destination DB
            Dim sDeptName As String = Me.GetDeptName(condest, lDocID)

            'Grab the Source Image Path
            sSQL = "SELECT path FROM xtender.ae_paths WHERE pathid = " & lImagesPathID
            srcPathCmd.CommandText = sSQL
            ' Source files for path id N live under that path's "\TRACT\0" subfolder.
            sActualImagePath = srcPathCmd.ExecuteScalar & "\TRACT\0"

            sSQL = "SELECT path FROM xtender.ae_paths WHERE pathid = " & lAnnsPathID
            srcPathCmd.CommandText = sSQL
            sAnnPath = srcPathCmd.ExecuteScalar & "\0"

            'WE HAVE TO HAVE A DATE #############################
            dDTDate = DateValue(sDTDate)
            ' Relative folder shaped like department\year\abbreviated month\day; the doubled
            ' backslash in the format string yields one literal backslash, and the month name
            ' follows the current culture.
            Dim relSLPath As String = sDeptName & "\" & Format(dDTDate, "yyyy\\MMM\\dd")
            'get the images for the current document
            While rsSrcImages.Read
                Dim pnum As Integer = Val(rsSrcImages("pagenum") & "")
                Dim newpnum As String = pnum.ToString.PadLeft(4, "0")
                Dim objSrcID As Integer = Val(rsSrcImages("objectid") & "")
                Dim bCopyFailed As Boolean = False
                ' Files are bucketed by objectid divided by 1024, floored: objectid 2500 gives
                ' 2500/1024 = 2.44, so the folder ends in "\TRACT\0\2".
                Dim sFolderPath As String = sActualImagePath & "\" & Int(objSrcID / 1024)
                ' Target name is document number, a dash and the zero-padded page: page 3 of
                ' "B7-12" becomes "B7-12-0003.tif".
                Dim sFileName As String = sNumber & "-" & pnum.ToString.PadLeft(4, "0") & ".tif"
                UpdateStatus("Converting images for doc " & sNumber, False)
                If IO.Directory.Exists(sFolderPath) Then
                    ''get the file name for the current object ID
                    Dim di As New IO.DirectoryInfo(sFolderPath)
                    ' Scans every .bin file in the bucket; Val("2500.bin") reads 2500, so a file
                    ' matches when its numeric prefix equals the row's objectid.
                    For Each foundFile As IO.FileInfo In di.GetFiles("*.bin", IO.SearchOption.TopDirectoryOnly)
                        sFileName = foundFile.Name
                        If Val(sFileName) = rsSrcImages("objectid") Then
                            sFileName = sFileName.Substring(0, sFileName.LastIndexOf("."))
                            sFileName = sNumber & "-" & pnum.ToString.PadLeft(4, "0") & ".tif"

                            'create target folder
                            Dim curDir = sNewImage & relSLPath
                            ' The dated target folder is created only once a matching source file
                            ' is found.
                            If Not IO.Directory.Exists(curDir) Then IO.Directory.CreateDirectory(curDir)

                            'copy image
                            If IO.File.Exists(foundFile.FullName) Then
                                ' radCopy copies with overwrite (both branches do the same copy
                                ' and differ only in the logged text), radCopySkip copies without
                                ' overwrite, and any other choice moves the file, removing it from
                                ' the source.
                                If Me.radCopy.Checked Then
                                    If IO.File.Exists(curDir & "\" & sFileName) Then
                                        'overwrite
                                        Try
                                            IO.File.Copy(foundFile.FullName, curDir & "\" & sFileName, True)
                                        Catch ex As Exception
                                            Me.WriteLogEntry("Overwriting file " & sFileName)
                                            bCopyFailed = True
                                        End Try
                                    Else
                                        Try
                                            IO.File.Copy(foundFile.FullName, curDir & "\" & sFileName, True)
                                        Catch ex As Exception
                                            Me.WriteLogEntry(sFileName & " image file could not be copied")
                                            bCopyFailed = True
                                        End Try
                                    End If
                                ElseIf Me.radCopySkip.Checked Then
                                    Try
                                        ' Without the overwrite flag, File.Copy throws when the
                                        ' target exists, so an existing file is logged and marked
                                        ' failed, which also suppresses annotation conversion.
                                        IO.File.Copy(foundFile.FullName, curDir & "\" & sFileName)
                                    Catch ex As Exception
                                        Me.WriteLogEntry(sFileName & " image file already exists")
                                        bCopyFailed = True
                                    End Try
                                Else
                                    Try
                                        ' A move likewise throws if the target already exists,
                                        ' leaving the source file in place.
                                        IO.File.Move(foundFile.FullName, curDir & "\" & sFileName)
                                    Catch ex As Exception
                                        Me.WriteLogEntry(sFileName & " image file already exists")
                                        bCopyFailed = True
                                    End Try
                                End If
                                'convert annotations
                                If Me.chkConvertAnnotations.Checked AndAlso Not bCopyFailed Then
                                    Try
                                        ' Runs only when the copy above succeeded.
                                        anns.AddAnnotations(objSrcID, curDir & "\" & sFileName, True)
                                    Catch ex As Exception
                                        ' Annotation failures are only logged; the image record is
                                        ' still written below.
                                        Me.WriteLogEntry(sNumber & "> Error converting annotations: " & foundFile.FullName)
                                    End Try
                                End If
                                ' Only the first matching .bin file is used for each image row.
                                Exit For
                            Else
                                Me.WriteLogEntry(sNumber & "> File not found: " & foundFile.FullName)
                                Exit For
                            End If
                        End If
                        ' Restores the target name after each non-matching file, because the loop
                        ' variable step above overwrote it with the .bin file name; without this,
                        ' a missed match would store a .bin name in Images.
                        sFileName = sNumber & "-" & pnum.ToString.PadLeft(4, "0") & ".tif"
                    Next
                Else
                    Me.WriteLogEntry("File not found for doc " & sNumber)
                End If
                ' Runs whether or not a file was found or copied, so Images can reference a file
                ' that was never placed; the lookup on DocID and FileName keeps reruns from adding
                ' duplicate rows.
                lExistingImageID = GetImageID(condest, lDocID, sFileName)
                If lExistingImageID = 0 Then
                    'Finally save the image record to the DB
                    sSQL = "INSERT INTO Images ([DocID], [RelativePath], [FileName], [PageNumber]) VALUES (" & lDocID & ", '" & SqlSafe(relSLPath) & "', '" & SqlSafe(sFileName) & "', " & pnum & ")"
                    destCmd.CommandText = sSQL
                    destCmd.ExecuteNonQuery()
                Else
                    Me.WriteLogEntry("Image table record exists for FileName " & sFileName)
                End If

            End While
            ' The image reader is closed before the next source document row is read.
            rsSrcImages.Close()
        End While
        rsSrcDocs.Close()
        ' The commands are disposed only after both loops finish normally.
        srcDocsCmd.Dispose()
        srcImagesCmd.Dispose()
        srcPathCmd.Dispose()
        destCmd.Dispose()
    End Sub

#End Region

#End Region

End Class
