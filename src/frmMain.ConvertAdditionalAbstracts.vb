' Copies documents, their instrument and abstractor rows, and page image files from a source
' imaging database into the destination database and its image folder tree. One reader walks the
' source document table in docid order. Each new document number is checked against the selected
' department, and only when no matching destination document exists are Documents, Instruments,
' Eventlog, DocInstruments, AssessorNumbers and Images rows written. For each object of such a
' document, the matching .bin file is found in a numbered subfolder of the source path, then
' copied or moved under the destination resource path and renamed from the document number and
' page. The form's department combo box, source path text boxes and copy-mode radio buttons steer
' the run, while lastnum and destcurdn carry state from one source row to the next.
Imports System.IO
Imports System.Data.OleDb

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Conversions"

    ''' <summary>
    ''' Does one pass over the source. conSrc serves the source document, object and path queries,
    ''' and conDest serves the option lookups and all inserts; both connections must already be open
    ''' because ExecuteScalar and ExecuteReader are called on them directly.
    ''' </summary>
    Public Sub ConvertAdditionalAbstracts(ByVal conSrc As OleDbConnection, ByVal conDest As OleDbConnection)
        '   This procedure for ANNEX only

        Dim myCommand As OleDbCommand = New OleDbCommand  ' for inserts, delete, etc
        Dim mySrcCommand As OleDbCommand = New OleDbCommand
        Dim objCommand As OleDbCommand = New OleDbCommand  ' for selects on the source tables
        Dim objCommandDest As OleDbCommand = New OleDbCommand  ' for object selects on the source image table
        Dim objDB As OleDbDataReader
        Dim daData As OleDbDataAdapter
        Dim dtAmend As DataTable                     ' just a page number for current doc (dx dl)
        Dim dtAmend2 As DataTable                    ' a page number  with objectid for current doc (dl ll)

        Dim dmID, dlobjid, numobject As Integer                 ' source doc record pk
        ' A non-zero value means the document already exists in the department, and every row for
        ' it is then skipped. It is only recomputed when the document number changes and a
        ' department is selected, so otherwise it carries over from the previous document.
        Dim destcurdn As Integer                 ' doc id for the current destination doc number
        Dim dbID As Integer                      ' doc id of the destination doc record
        Dim instID As Integer
        Dim dlpath, fullpath As String
        Dim dsrctype As Integer = 0                     ' 1 = abstract, 2 = main, 3 = currentowner
        Dim mytable, dlDir As String
        Dim destdir As String = ""
        daData = New OleDbDataAdapter
        dtAmend = New DataTable
        dtAmend2 = New DataTable
        Dim objectfile As String = ""
        Dim bCopyFailed As Boolean
        Dim objID As Integer
        Dim iImagePathID, iAnnPathID As Integer                 ' source path ids for images and annotations
        Dim dlfile As Integer

        dlfile = 0
        ' Val turns an empty or non-numeric box into 0. The empty case is handled instead by the
        ' default path ids in the lookups below, where this value is spliced directly into the
        ' query.
        iImagePathID = Val(txtSrcImages.Text & "")
        iAnnPathID = Val(txtAnnPath.Text & "")

        objCommand.Connection = conSrc
        myCommand.Connection = conDest
        ' objCommandDest is bound to the source connection and runs the object and path lookups,
        ' while mySrcCommand is bound to the destination.
        objCommandDest.Connection = conSrc
        mySrcCommand.Connection = conDest


        Dim resourcepath As String
        Dim AbstractDirectory As String
        Dim objref As String

        mytable = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        myCommand.CommandText = mytable
        ' The destination's resource_path option plus \Images\ is the root that every copied page
        ' lands under; it is read again for each object further down.
        resourcepath = myCommand.ExecuteScalar & "\Images\"


        '   ANNEX Directories ====================================================
        '   Directory location: At root containing folders "1" to "n" 1/2/3/4
        '   Subfolders: one per block of 1024 object ids, each containing .bin files named by object id
        If txtSrcImages.Text = "" Then
            ' With no image path id entered, path id 2 is used here. The per-object lookup further
            ' down uses 6 instead and replaces this value before any folder is searched.
            mytable = "SELECT path FROM xtender.ae_paths WHERE pathid = 2"
        Else
            mytable = "SELECT path FROM xtender.ae_paths WHERE pathid = " & iImagePathID
        End If
        objCommand.CommandText = mytable
        ' Appending \0 points at the first numbered root folder, and the object block subfolders
        ' are searched beneath it.
        AbstractDirectory = objCommand.ExecuteScalar & "\0"
        '   ====================================================================

        If txtAnnPath.Text = "" Then
            mytable = "SELECT path FROM xtender.ae_paths WHERE pathid = 2"
        Else
            mytable = "SELECT path FROM xtender.ae_paths WHERE pathid = " & iAnnPathID
        End If
        objCommand.CommandText = mytable
        ' The same lookup is done for the annotation path id, again falling back to path id 2 when
        ' the box is empty.
        dlDir = objCommand.ExecuteScalar & "\0"


        ' Only source documents with a non-empty field2 are read. Ordering by docid fixes the
        ' sequence in which lastnum compares document numbers from row to row.
        mytable = "SELECT * FROM xtender." & sDTname & " where field2 <> '' ORDER BY docid"

        objCommand.CommandText = mytable
        objDB = objCommand.ExecuteReader

        Dim lastnum, currentowner, docnum, instname As String
        Dim lineofbus As Integer
        Dim name1 As String = ""
        Dim book2bbook As String = ""
        Dim dol As Date
        Dim fi As FileInfo
        Dim di As DirectoryInfo
        Dim nar As String = ""
        Dim pagenum As Integer
        Dim fron, ex As Exception
        Dim bbook As String = ""

        While objDB.Read                            ' main read loop

            docnum = objDB.Item("field1") & ""
            ' This lookup runs for every row, so a later row whose document was created by an
            ' earlier row attaches its abstractor and images to that same DocID.
            dbID = GetDocID(conDest, docnum)

            instname = objDB.Item("field4") & ""
            book2bbook = objDB.Item("field2") & ""
            dmID = Val(objDB.Item("docid") & "")
            numobject = Val(objDB.Item("numobjects") & "")
            name1 = objDB.Item("field5") & ""
            ' A null date, and a date before 1800 (logged), become 1/1/1900 before any insert uses them.
            dol = If(IsDBNull(objDB.Item("field3")), CDate("1/1/1900"), DateValue(objDB.Item("field3")))
            If dol.Year < 1800 Then
                WriteLogEntry(docnum & "> invalid record date " & dol & ". Defaulting to 1/1/1900.")
                dol = CDate("1/1/1900")
            End If


            '   remember to set lastnum to "" during same doc conversions
            If Not book2bbook = "" Then
                nar = ""
                bbook = ""
                ' Worked example: field2 "A-123-45" gives nar "-45" and leaves "A-123". The second
                ' split gives bbook "-123" and leaves "A". The result is book "45-A" and page
                ' "123". With no dash at all, "123" becomes book "-123" and an empty page.
                If book2bbook.Contains("-") Then
                    nar = book2bbook.Substring(book2bbook.LastIndexOf("-"), book2bbook.Length - book2bbook.LastIndexOf("-"))
                    book2bbook = book2bbook.Substring(0, book2bbook.Length - nar.Length)
                End If
                If book2bbook.Contains("-") Then
                    bbook = book2bbook.Substring(book2bbook.LastIndexOf("-"), book2bbook.Length - book2bbook.LastIndexOf("-"))
                    book2bbook = book2bbook.Substring(0, book2bbook.Length - bbook.Length)
                End If

                ' The last dash segment moves to the front of the book value. With only one dash,
                ' bbook stays empty, so "10-20" becomes book "20-10" with no page.
                book2bbook = nar.Replace("-", "") & "-" & book2bbook
                bbook = bbook.Replace("-", "")
            Else
                book2bbook = ""
                bbook = ""
            End If

            '   find currentowner/instrument id --------------------------------------
            currentowner = cboDepartments.Text

            '   convert dn2bdocnum instname doc if needed ----------------------------
            If Not docnum = lastnum Then
                ' Without a selected department, neither lineofbus nor destcurdn is recomputed, so
                ' both keep their values from the previous document (both start at 0).
                If Not cboDepartments.Text = "" Then                        ' dept currently selected on pg 1
                    lineofbus = GetDeptID(conDest, currentowner)
                    ' The document number is passed as a parameter, while the integer department
                    ' id is spliced into the text. Val turns a null scalar (no match) into 0.
                    mytable = "SELECT DocID FROM Documents WHERE DocNumber = ? AND DepartmentID = " & lineofbus
                    myCommand.CommandText = mytable
                    myCommand.Parameters.AddWithValue("@DocNumber", docnum)
                    destcurdn = Val(myCommand.ExecuteScalar & "")
                    myCommand.Parameters.Clear()
                End If

                UpdateStatus("Converting records and images for doc " & docnum, False)
                ' A value of 0 means no document with this number exists in the department, so the
                ' whole document is built. Pages takes the source numobjects count, not the number
                ' of object rows found later.
                If destcurdn = 0 Then
                    '   insert destination if needed

                    mytable = "INSERT INTO Documents ([DocNumber], [DepartmentID], [RecordDateTime], [Pages], [CreateDateTime]) VALUES (?, " & lineofbus & ", '" & dol & "', " & numobject & ", '" & Now.ToShortDateString & " " & Now.ToShortTimeString & "')"
                    myCommand.CommandText = mytable
                    myCommand.Parameters.AddWithValue("@DocNumber", docnum)
                    myCommand.ExecuteNonQuery()
                    myCommand.Parameters.Clear()
                    ' The new DocID is read back by number because the insert does not return it,
                    ' and every later insert for this document depends on it.
                    dbID = GetDocID(conDest, docnum)            ' Now we can do instruments

                    '   instrument type.....
                    instID = GetInstrumentID(conDest, instname)
                    ' An unknown instrument name becomes a new active document-type instrument
                    ' that cannot be released; it is then looked up again to get its id.
                    If instID = 0 Then
                        mytable = "INSERT INTO Instruments ([Name], [IsDocumentType], [Active], [CanRelease]) VALUES ('" & SqlSafe(instname) & "', " & 1 & ", " & 1 & ", " & 0 & ")"
                        myCommand.CommandText = mytable
                        myCommand.ExecuteNonQuery()
                        instID = GetInstrumentID(conDest, instname)
                    End If

                    '   eventlog, doc and abstract instruments
                    mytable = "INSERT INTO Eventlog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [Workstation]) VALUES ('Document Created', " & 1 & ", '" & Now.ToShortDateString & " " & Now.ToLongTimeString & "', 'Document was converted into Document Pro.', " & 2 & ", " & dbID & ", '" & GetMachineName() & "')"
                    ' Logs one creation event per new document, recorded as user 1, with ItemType
                    ' 2 pointing at the new DocID.
                    myCommand.CommandText = mytable
                    myCommand.ExecuteNonQuery()

                    ' Links the document to its instrument as the primary one, storing the book
                    ' and page values derived from field2 above.
                    mytable = "INSERT INTO DocInstruments ([DocID], [InstrumentID], [Book], [Page], [IsPrimary]) VALUES (" & dbID & ", " & instID & ", ?, ?, " & 1 & ")"
                    myCommand.CommandText = mytable
                    myCommand.Parameters.AddWithValue("@Book", book2bbook)
                    myCommand.Parameters.AddWithValue("@Page", bbook)
                    myCommand.ExecuteNonQuery()
                    myCommand.Parameters.Clear()

                Else            '   an existing doc record was found in a different lob or instID, but must be skipped on the local  (again, rare)
                    ' The enclosing branch only runs when the number changed, so the duplicate is
                    ' logged once per document number.
                    If Not lastnum = docnum Then
                        WriteLogEntry(docnum & "> duplicate doc number in dept " & lineofbus)
                    End If
                End If
            End If
            '   reset counter
            lastnum = docnum
            '   --------------------------------------------------------------------------
            '                   have to look down a level

            If destcurdn = 0 Then
                '   Abstractor
                If Not name1 = "" Then       ' same doc abstractor
                    ' This runs for every source row of a newly created document, so each row's
                    ' field5 adds its own AssessorNumbers row. FromReceipt is always 0.
                    mytable = "INSERT INTO AssessorNumbers ([DocID], [AssessorNumber], [FromReceipt]) VALUES (" & dbID & ", '" & SqlSafe(name1) & "', " & 0 & ")"
                    myCommand.CommandText = mytable
                    myCommand.ExecuteNonQuery()
                End If

                'Grab all object info
                dtAmend2.Clear()
                ' Object rows are matched by the source docid, not by the document number.
                mytable = "SELECT pagenum, objectid FROM xtender." & sDLname & " WHERE docid = " & dmID
                objCommandDest.CommandText = mytable
                daData.SelectCommand = objCommandDest
                daData.Fill(dtAmend2)

                '   loop objects
                If dtAmend2.Rows.Count > 0 Then
                    For Each objRow As DataRow In dtAmend2.Rows
                        mytable = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
                        myCommand.CommandText = mytable
                        resourcepath = myCommand.ExecuteScalar & "\Images\"

                        ' The department name of the destination document becomes the first folder
                        ' of the relative image path.
                        destdir = GetDeptName(conDest, dbID)
                        '   --------------------------------------------------------------------------

                        '   ANNEX Directories ====================================================
                        '   Directory location: At root containing folders "1" to "n" 1/2/3/4
                        '   Subfolders: one per block of 1024 object ids, each containing .bin files named by object id
                        If txtSrcImages.Text = "" Then
                            mytable = "SELECT path FROM xtender.ae_paths WHERE pathid = 6"          ' txtSrcImages defaults to 0 if empty
                        Else
                            mytable = "SELECT path FROM xtender.ae_paths WHERE pathid = " & iImagePathID
                        End If
                        objCommandDest.CommandText = mytable
                        AbstractDirectory = objCommandDest.ExecuteScalar & "\0"


                        ' In the Format pattern, each \\ yields a literal backslash. A record date
                        ' of 3/5/1999 in department Dept therefore gives Dept\1999\Mar\05, with
                        ' the month abbreviation following the current culture.
                        objref = destdir & "\" & Format(dol, "yyyy\\MMM\\dd")
                        pagenum = Val(objRow("pagenum") & "")
                        ' bbook is reused here as the zero-padded page, so page 7 becomes 0007; it
                        ' no longer holds the instrument page.
                        bbook = pagenum.ToString().PadLeft(4, "0")
                        dlobjid = Val(objRow("objectid") & "")
                        bCopyFailed = False

                        '   get oid/page number directory for blob file (based on convention object/(page/(#)).(bin||tif))
                        'This is the directory we grab all of the files from.
                        dlpath = AbstractDirectory & "\" & Int(dlobjid / 1024)

                        ' dlpath groups objects in blocks of 1024: object id 5000 gives 5000/1024
                        ' = 4.88, Int gives 4, so the search folder is ...\0\4. The target name is
                        ' set first so that it is defined even when no .bin matches; doc 12345,
                        ' page 7 gives 12345-0007.tif.
                        objectfile = docnum & "-" & pagenum.ToString().PadLeft(4, "0") & ".tif"
                        If Directory.Exists(dlpath) Then
                            di = New DirectoryInfo(dlpath)
                            ' Each .bin name is read with Val, which takes the leading number, so
                            ' 5000.bin matches object id 5000.
                            For Each fi In di.GetFiles("*.bin", SearchOption.TopDirectoryOnly)
                                objectfile = fi.Name
                                'checking all of the bins in the given directory
                                If Val(objectfile) = dlobjid Then
                                    'This sets it to just the number (and removes the extension)
                                    objectfile = objectfile.Substring(0, objectfile.LastIndexOf("."))
                                    'This turns it back into the proper name
                                    objectfile = docnum & "-" & pagenum.ToString().PadLeft(4, "0") & ".tif"
                                    ' The destination folder is the resource path plus the
                                    ' department and date path, and it is created on demand before
                                    ' the copy.
                                    fullpath = resourcepath & objref
                                    '   If ~exist file directory then create it
                                    If Not Directory.Exists(fullpath) Then
                                        Directory.CreateDirectory(fullpath)
                                    End If
                                    '   copy the blob
                                    If File.Exists(fi.FullName) Then

                                        '   copy/over write
                                        If radCopy.Checked Then                             ' overwrite
                                            ' In overwrite mode, an existing target is replaced. A
                                            ' failure is logged and the run continues with the
                                            ' next object.
                                            If File.Exists(fullpath & "\" & objectfile) Then
                                                Try
                                                    File.Copy(fi.FullName, fullpath & "\" & objectfile, True)
                                                Catch fron                  ' on existing file, continue
                                                    WriteLogEntry("Overwriting file " & objectfile)
                                                    bCopyFailed = True
                                                End Try
                                            Else
                                                Try
                                                    File.Copy(fi.FullName, fullpath & "\" & objectfile, True)
                                                Catch ex
                                                    WriteLogEntry(objectfile & " image file could not be copied")
                                                    bCopyFailed = True
                                                End Try
                                            End If

                                            '   copy/existing to skip
                                        ElseIf radCopySkip.Checked Then        '   skip ex existing file
                                            Try
                                                ' Without the overwrite flag, File.Copy throws when
                                                ' the target already exists, and this mode logs that
                                                ' and treats it as a skip.
                                                File.Copy(fi.FullName, fullpath & "\" & objectfile)
                                            Catch ex
                                                WriteLogEntry(objectfile & " image file already exists")
                                                bCopyFailed = True
                                            End Try

                                        Else                                    ' copy/nothing selected = move
                                            Try
                                                ' With neither radio button checked, the source .bin
                                                ' is moved, which removes it from the source tree.
                                                ' File.Move throws if the target already exists.
                                                File.Move(fi.FullName, fullpath & "\" & objectfile)
                                            Catch ex
                                                WriteLogEntry(objectfile & " image file already exists")
                                                bCopyFailed = True
                                            End Try
                                        End If


                                        '   report file not found
                                    Else
                                        WriteLogEntry(docnum & "> File not found: " & fi.FullName & " page " & pagenum)
                                    End If
                                    ' The first match ends the scan, so later files in the block
                                    ' folder are never tested.
                                    Exit For
                                End If
                                ' Restores the target name after each non-matching file. After the
                                ' scan, objectfile therefore always holds the doc-page .tif name,
                                ' whether or not a match was found.
                                objectfile = docnum & "-" & pagenum.ToString().PadLeft(4, "0") & ".tif"
                            Next
                        Else
                            WriteLogEntry("File not found for doc " & docnum & " page " & pagenum)
                        End If


                        ' The Images row is looked up by document and target file name. It is
                        ' inserted when absent even if no source file was found or the copy
                        ' failed.
                        objID = GetImageID(conDest, dbID, objectfile)

                        If objID = 0 Then
                            ' RelativePath stores only the department and date part. The resource
                            ' path root is not included, because it is kept in the Options table.
                            mytable = "INSERT INTO Images ([DocID], [RelativePath], [FileName], [PageNumber]) VALUES (" & dbID & ", '" & SqlSafe(objref) & "', '" & SqlSafe(objectfile) & "', " & pagenum & ")"
                            myCommand.CommandText = mytable
                            myCommand.ExecuteNonQuery()

                        Else
                            WriteLogEntry("Image table record exists for FileName " & objectfile)
                        End If
                    Next
                End If

            End If


        End While
        myCommand.Dispose()
        objCommand.Dispose()
        mySrcCommand.Dispose()
        objCommandDest.Dispose()
        objDB.Close()

    End Sub

#End Region

End Class
