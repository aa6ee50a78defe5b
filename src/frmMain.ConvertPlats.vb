' Two routines on the main form copy records from a legacy source into the destination database.
' ConvertSubdivisions reads distinct subdivision names over ODBC and inserts them into
' Subdivisions. ConvertPlats walks each source document row. When the document number is not
' already in the destination, it creates a Documents row with its instrument, event log entry,
' DeptInstruments link and Legals row. For every document it then walks the document's object
' rows, copies or moves each matching .bin file into a dated folder under the destination resource
' path, and records an Images row. Options come from form controls, and source table names come
' from sDTname and sDLname.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.IO
Imports System.Windows.Forms
Imports System.Deployment.Application

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Subroutines"

#Region "Conversion Routines"

    ''' <summary>
    ''' Inserts one Subdivisions row per distinct source value; nothing checks the destination
    ''' first, so running this twice inserts each name again.
    ''' </summary>
    Sub ConvertSubdivisions(conSrc As OdbcConnection, ByVal condest As OleDbConnection)

        Dim cmdSrc As New OdbcCommand
        Dim cmdDest As New OleDbCommand
        Dim sCmd As String

        cmdSrc.Connection = conSrc
        cmdDest.Connection = condest

        Dim rsSrc As OdbcDataReader
        sCmd = "SELECT DISTINCT [Subdivision] FROM ae_dt1.txt"
        cmdSrc.CommandText = sCmd
        rsSrc = cmdSrc.ExecuteReader

        While rsSrc.Read
            ' Appending "" turns a DBNull field into an empty string, so the Replace below does
            ' not fail on a null subdivision.
            Dim sSubName As String = rsSrc("Subdivision") & ""

            ' Single quotes are stripped before the name is shown and inserted, so "O'Neil Acres"
            ' is stored as "ONeil Acres".
            sSubName = sSubName.Replace("'", "")
            UpdateStatus("Converting Subdivision " & sSubName, False)

            ' Only a value of exactly one space is skipped; an empty string from a null field
            ' still passes this test and is inserted.
            If sSubName <> " " Then
                sCmd = "INSERT INTO Subdivisions ([SubdivisionName]) Values ('" & SqlSafe(sSubName) & "')"
                cmdDest.CommandText = sCmd
                cmdDest.ExecuteNonQuery()
            End If
        End While

        rsSrc.Close()
        cmdSrc.Dispose()
        cmdDest.Dispose()
    End Sub

    ''' <summary>
    ''' For each source document, it looks up or creates the destination document and its related
    ''' rows, then places each page image and records it in Images, reading options and destination
    ''' settings from the form and database as it goes.
    ''' </summary>
    Sub ConvertPlats(ByVal conSrc As OleDbConnection, ByVal condest As OleDbConnection)

        Dim cmdSrc As New OleDbCommand
        Dim cmdSrcPics As New OleDbCommand
        Dim cmdSrcPath As New OleDbCommand
        Dim cmdDest As New OleDbCommand
        Dim axAnn As New AXAnnotations
        Dim sCmd As String
        Dim rsSrc As OleDbDataReader
        Dim rsSrcPics As OleDbDataReader
        Dim dt As DataTable
        Dim dtRecord As Date
        Dim lCity As Integer
        Dim lInstrument As Integer
        Dim iAnnPath As Integer
        Dim iSrcImages As Integer
        Dim lSrcDocID As Integer
        Dim lFoundDocID As Integer
        Dim lDocID As Integer
        Dim lDeptID As Integer
        Dim lDeptInstrumentID As Integer
        Dim lImageID As Integer
        Dim lSubID As Integer
        Dim iPages As Integer
        Dim sInstruments As String
        Dim sFileNumber As String
        Dim sBook As String
        Dim sPage As String
        Dim sDocNumber As String
        Dim iPage As Integer
        Dim sSection As String
        Dim sTownship As String
        Dim sRange As String
        Dim sCity As String
        Dim sSub As String
        Dim sImageFolderName As String
        Dim sNote As String
        Dim sDate As String
        Dim bCopyFailed As Boolean
        Dim lObjID As Integer
        Dim sDepartment As String = String.Empty
        Dim sRelPath As String
        Dim sImagePath As String
        Dim sSrcImagePath As String
        Dim sAnnPath As String
        Dim sDestPath As String
        Dim sSrcFolder As String
        Dim sRelFileName As String

        ' Path IDs fall back to 1 for source images and 2 for annotations when the box is empty;
        ' Val gives 0 for non-numeric text, and that 0 is then used as the pathid in the ae_paths
        ' lookups.
        If txtSrcImages.Text <> "" Then
            iSrcImages = Val(txtSrcImages.Text & "")
        Else
            iSrcImages = 1
        End If
        If txtAnnPath.Text <> "" Then
            iAnnPath = Val(txtAnnPath.Text & "")
        Else
            iAnnPath = 2
        End If

        ' This value is overwritten for each document by GetDeptName before it is ever used in a
        ' path.
        sDepartment = txtDocNumber.Text & ""

        cmdSrc.Connection = conSrc
        cmdSrcPics.Connection = conSrc
        cmdSrcPath.Connection = conSrc
        cmdDest.Connection = condest

        sInstruments = cboInstruments.Text
        ' The instrument table is loaded once and reloaded only after a new instrument name is
        ' inserted, so name lookups stay in step with the destination.
        dt = GetInstruments(condest)

        ' An empty or invalid date falls back to the fixed default; sDate holds the date as text,
        ' which goes into RecordDateTime and is parsed again with DateValue to build the image
        ' folder path.
        If IsDate(txtDate.Text) Then
            sDate = DateValue(txtDate.Text)
        Else
            sDate = DateValue("1/1/1908")
        End If

        sImageFolderName = txtImageFolderName.Text & ""
        ' An empty folder name box falls back to PLATS, the subfolder under the source image path
        ' that holds the page files.
        If String.IsNullOrEmpty(sImageFolderName) Then
            sImageFolderName = "PLATS"
        Else
            sImageFolderName = txtImageFolderName.Text
        End If

        '****SOURCE LOOP******************
        sCmd = "SELECT * FROM xtender." & sDTname

        ' Each row is one document; field1 through field9 map to document number, book, page,
        ' section, township, range, city, subdivision and note.
        cmdSrc.CommandText = sCmd
        rsSrc = cmdSrc.ExecuteReader

        While rsSrc.Read()

            lSrcDocID = Val(rsSrc("docid") & "")
            sDocNumber = Trim(rsSrc("field1") & "")
            sFileNumber = ""
            sBook = rsSrc("field2") & ""
            sPage = rsSrc("field3") & ""
            sSection = rsSrc("field4") & ""
            ' Section is left-padded to two digits, so "7" becomes "07", while an empty section
            ' stays empty; township and range of "0" are stored as empty.
            If Not String.IsNullOrEmpty(sSection) Then
                sSection = sSection.PadLeft(2, "0")
            End If
            sTownship = rsSrc("field5") & ""
            If sTownship = "0" Then sTownship = String.Empty
            sRange = rsSrc("field6") & ""
            If sRange = "0" Then sRange = String.Empty
            sSub = rsSrc("field8") & ""
            sCity = rsSrc("field7") & ""
            sNote = rsSrc("field9") & ""

            ' City is resolved first because the subdivision lookup is keyed by the city ID as
            ' well as the name.
            lCity = GetCityID(condest, sCity)
            lSubID = GetSubID(condest, lCity, sSub)
            If cboDepartments.Text <> "" Then
                lDeptID = GetDeptID(condest, cboDepartments.Text)
            Else
                lDeptID = 0
            End If
            iPages = Val(rsSrc("numobjects") & "")

            ' Document numbers longer than 20 characters keep only their first 20, so two source
            ' numbers sharing those characters resolve to the same destination document through
            ' GetDocID.
            If sDocNumber.Length > 20 Then
                WriteLogEntry("Truncating DocNumber for doc " & sDocNumber)
                sDocNumber = sDocNumber.Substring(0, 20)
                If sFileNumber.Length > 20 Then
                    sFileNumber = sFileNumber.Substring(0, 20)
                End If
            End If

            UpdateStatus("Converting plats for doc " & sDocNumber, False)
            ' A non-zero ID means the document exists: none of the document, instrument, event
            ' log, DeptInstruments or Legals inserts run, but its images are still processed below
            ' under the existing ID.
            lFoundDocID = GetDocID(condest, sDocNumber)

            lDocID = lFoundDocID
            'Write Document 
            If lFoundDocID = 0 Then
                sCmd = "INSERT INTO Documents (DocNumber, DepartmentID, Pages, RecordDateTime, FileNumber, CreateDateTime) " & _
                       "VALUES ('" & SqlSafe(sDocNumber) & "', " & lDeptID & ", " & iPages & ", '" & sDate & "', '" & sFileNumber & "', '" & Now.ToShortDateString & " " & Now.ToShortTimeString & "')"
                cmdDest.CommandText = sCmd
                cmdDest.ExecuteNonQuery()

                ' The new DocID is read back by number because the INSERT does not return the
                ' generated key.
                lDocID = GetDocID(condest, sDocNumber)
                lInstrument = GetInstrumentID(dt, sInstruments)
                ' A missing instrument name is added as an active document type that cannot be
                ' released, then the table is reloaded so its new ID can be found.
                If lInstrument = 0 Then
                    sCmd = "INSERT INTO Instruments ([Name], [IsDocumentType], [Active], [CanRelease]) " & _
                            "Values ('" & SqlSafe(sInstruments) & "', " & 1 & ", " & 1 & ", " & 0 & ")"
                    cmdDest.CommandText = sCmd
                    cmdDest.ExecuteNonQuery()
                    dt.Clear()
                    dt = GetInstruments(condest)
                    lInstrument = GetInstrumentID(dt, sInstruments)
                End If

                sCmd = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [Workstation]) VALUES (" &
                    "'Document Created', " & 1 & ", '" & Now.ToLongTimeString & " " & Now.ToShortDateString & "', " &
                    "'Document was converted into Document Pro.', " & 2 & ", " & lDocID & ", '" & GetMachineName() & "'" &
                    ")"
                cmdDest.CommandText = sCmd
                cmdDest.ExecuteNonQuery()

                sCmd = "INSERT INTO DocInstruments ([DocID], [InstrumentID], [Book], [Page], [IsPrimary]) VALUES (" &
                        lDocID & ", " & lInstrument & ", '" & SqlSafe(sBook) & "', '" & SqlSafe(sPage) & "', " & 1 & ")"
                cmdDest.CommandText = sCmd
                cmdDest.ExecuteNonQuery()

                'Create related records in other tables

                sCmd = "SELECT DeptInstrumentID FROM DeptInstruments WHERE DeptID = " & lDeptID & " AND  InstrumentID = " & lInstrument

                cmdDest.CommandText = sCmd
                ' When no row matches, ExecuteScalar returns Nothing, which becomes 0 in the
                ' Integer and triggers the insert of the department and instrument link.
                lDeptInstrumentID = cmdDest.ExecuteScalar()
                If lDeptInstrumentID = 0 Then
                    sCmd = "INSERT INTO DeptInstruments (DeptID, InstrumentID) VALUES (" & lDeptID & ", " & lInstrument & ")"
                    cmdDest.CommandText = sCmd
                    cmdDest.ExecuteNonQuery()
                End If

                ' One Legals row per new document carries city, subdivision, township, range,
                ' section and note.
                sCmd = "INSERT INTO Legals ([DocID], [CityID], [SubdivisionID], [Twp], [Rge], [Sec], [Notes]) VALUES (" &
                    lDocID & ", " & lCity & ", " & lSubID & ", '" & SqlSafe(sTownship) & "', '" & SqlSafe(sRange) & "', '" & SqlSafe(sSection) & "', '" & SqlSafe(sNote) & "'" &
                    ")"
                cmdDest.CommandText = sCmd
                cmdDest.ExecuteNonQuery()

            Else
                WriteLogEntry("Document record exists for doc " & sDocNumber)
            End If
            'write document object file entries
            sCmd = "SELECT * FROM xtender." & sDLname & " WHERE DocID = " & lSrcDocID & " ORDER BY ObjectID"
            ' The source page rows are read for the source docid, not the destination DocID, in
            ' ObjectID order.
            cmdSrcPics.CommandText = sCmd
            rsSrcPics = cmdSrcPics.ExecuteReader

            sCmd = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
            cmdDest.CommandText = sCmd
            ' The destination image root is the resource_path option followed by \Images\, queried
            ' again for each document.
            sImagePath = cmdDest.ExecuteScalar & "\Images\"

            sDepartment = GetDeptName(condest, lDocID)

            sCmd = "SELECT path FROM xtender.ae_paths WHERE pathid = " & iSrcImages
            cmdSrcPath.CommandText = sCmd
            ' The source root is the ae_paths entry for iSrcImages, then the folder name, then
            ' "\0"; a path "D:\AX" gives "D:\AX\PLATS\0".
            sSrcImagePath = cmdSrcPath.ExecuteScalar & "\" & sImageFolderName & "\0"

            sCmd = "SELECT path FROM xtender.ae_paths WHERE pathid = " & iAnnPath
            cmdSrcPath.CommandText = sCmd
            ' Annotation paths are looked up the same way but are not used further in this
            ' routine.
            sAnnPath = cmdSrcPath.ExecuteScalar & "\0"

            dtRecord = DateValue(sDate)
            ' In the format string, each "\\" becomes a literal backslash, so the relative path is
            ' the department name, then four-digit year, abbreviated month name and two-digit day
            ' as nested folders.
            sRelPath = sDepartment & "\" & Format(dtRecord, "yyyy\\MMM\\dd")

            While rsSrcPics.Read
                iPage = Val(rsSrcPics("pagenum") & "")
                sPage = iPage.ToString.PadLeft(4, "0")
                lObjID = Val(rsSrcPics("objectid") & "")
                bCopyFailed = False
                ' Objects are grouped 1024 per subfolder: object 5000 gives Int(5000 / 1024) = 4,
                ' so its file is looked for in "...\0\4".
                sSrcFolder = sSrcImagePath & "\" & Int(lObjID / 1024)
                sRelFileName = sDocNumber & "-" & iPage.ToString.PadLeft(4, "0") & ".tif"
                UpdateStatus("Converting images for doc " & sDocNumber, False)
                If Directory.Exists(sSrcFolder) Then
                    Dim dInfo As New DirectoryInfo(sSrcFolder)
                    ' Val reads the leading digits of a file name, so "5000.bin" matches object
                    ' 5000; the first match ends the scan through Exit For.
                    For Each fiFile As FileInfo In dInfo.GetFiles("*.bin", SearchOption.TopDirectoryOnly)

                        sRelFileName = fiFile.Name
                        If Val(sRelFileName) = rsSrcPics("objectid") Then
                            sRelFileName = sRelFileName.Substring(0, sRelFileName.LastIndexOf("."))
                            ' The target name is the document number plus the zero-padded page, so
                            ' page 3 of doc "P123" becomes "P123-0003.tif", whatever the source
                            ' file was called.
                            sRelFileName = sDocNumber & "-" & iPage.ToString.PadLeft(4, "0") & ".tif"
                            sDestPath = sImagePath & sRelPath
                            If Not Directory.Exists(sDestPath) Then
                                Directory.CreateDirectory(sDestPath)
                            End If
                            If File.Exists(fiFile.FullName) Then
                                ' There are three modes: radCopy overwrites an existing target;
                                ' radCopySkip copies without overwrite and logs when the target
                                ' exists; anything else moves the source file.
                                If radCopy.Checked Then
                                    If File.Exists(sDestPath & "\" & sRelFileName) Then
                                        Try
                                            IO.File.Copy(fiFile.FullName, sDestPath & "\" & sRelFileName, True)
                                        Catch ex As Exception
                                            WriteLogEntry("Overwriting file " & sRelFileName)
                                            bCopyFailed = True
                                        End Try
                                    Else
                                        Try
                                            IO.File.Copy(fiFile.FullName, sDestPath & "\" & sRelFileName, True)
                                        Catch ex As Exception
                                            WriteLogEntry(sRelFileName & " image file could not be copied")
                                            bCopyFailed = True
                                        End Try
                                    End If
                                ElseIf radCopySkip.Checked Then
                                    Try
                                        IO.File.Copy(fiFile.FullName, sDestPath & "\" & sRelFileName)
                                    Catch ex As Exception
                                        WriteLogEntry(sRelFileName & " image file already exists")
                                        bCopyFailed = True
                                    End Try
                                Else
                                    Try
                                        IO.File.Move(fiFile.FullName, sDestPath & "\" & sRelFileName)
                                    Catch ex As Exception
                                        WriteLogEntry(sRelFileName & " image file already exists")
                                        bCopyFailed = True
                                    End Try
                                End If
                                ' Annotations are skipped when the copy or move failed, so a file
                                ' already there is not annotated again.
                                If chkConvertAnnotations.Checked AndAlso Not bCopyFailed Then
                                    Try
                                        ' Annotations are looked up by the source object ID and
                                        ' written onto the file at its new destination.
                                        axAnn.AddAnnotations(lObjID, sDestPath & "\" & sRelFileName, True)
                                    Catch ex As Exception
                                        WriteLogEntry(sDocNumber & "> Error converting annotations: " & fiFile.FullName)
                                    End Try
                                End If
                            Else
                                WriteLogEntry(sDocNumber & "> File not found: " & fiFile.FullName)
                            End If
                            Exit For
                        End If
                        ' The target name is reset after each non-matching file, so after the scan
                        ' it holds the DocNumber-page name whether or not a file matched.
                        sRelFileName = sDocNumber & "-" & iPage.ToString.PadLeft(4, "0") & ".tif"
                    Next
                Else
                    WriteLogEntry("File not found for doc " & sDocNumber)
                End If
                ' An Images row is added even when no file was found or the copy failed, unless
                ' one with the same DocID and file name exists, so reruns do not duplicate rows.
                lImageID = GetImageID(condest, lDocID, sRelFileName)
                If lImageID = 0 Then
                    sCmd = "INSERT INTO Images ([DocID], [RelativePath], [FileName], [PageNumber]) VALUES (" & lDocID & ", '" & SqlSafe(sRelPath) & "', '" & SqlSafe(sRelFileName) & "', " & iPage & ")"
                    cmdDest.CommandText = sCmd
                    cmdDest.ExecuteNonQuery()

                Else
                    WriteLogEntry("Image table record exists for FileName " & sRelFileName)
                End If
            End While
            ' The page reader must be closed before the next source row reuses cmdSrcPics for
            ' another ExecuteReader.
            rsSrcPics.Close()
        End While

        rsSrc.Close()
        cmdSrc.Dispose()
        cmdSrcPics.Dispose()
        cmdSrcPath.Dispose()
        cmdDest.Dispose()
    End Sub

#End Region

#End Region


End Class
