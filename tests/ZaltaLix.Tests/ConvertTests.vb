''' <summary>
''' Convert as the button runs it, for each application, on the stand-in server and an image store.
''' Convert Annotations is checked, as a user converting annotated archives does.
''' </summary>
Public Class ConvertTests

    ''' <summary>Opens the window on the server, chooses the application, sets the rest and clicks Convert.</summary>
    Private Shared Function Convert(ByVal srv As StandIn, ByVal appName As String, Optional ByVal docNumber As String = "",
                                    Optional ByVal schema As String = "xtender", Optional ByVal recordDate As String = "") As List(Of String)
        ' The Window is disposed when the function returns, so each call gets a fresh form over
        ' the same StandIn, and later calls see the rows and files that earlier calls left.
        Using w As New Window
            w.Open(srv, appName, schema)
            w.Type(w.Form.txtDocNumber, docNumber)
            w.Type(w.Form.txtDate, recordDate)
            ' With Convert Annotations checked, every newly placed page gets a sibling .ann file
            ' holding its object id, which AssertDocument reads back.
            w.Form.chkConvertAnnotations.Checked = True
            w.Form.btnConvert.PerformClick()
            ' A finished click must leave the button enabled again; if it stayed disabled, no
            ' further Convert could run on that form.
            Assert.True(w.Form.btnConvert.Enabled)
            ' The messages shown during the click come back in order, so a clean run compares
            ' equal to the single entry "Done!".
            Return w.Messages
        End Using
    End Function

    ''' <summary>
    ''' Checks one converted document: its Documents, DocInstruments, EventLog and Images rows, the
    ''' department's instrument, and each page placed (and annotated) from its object's .bin.
    ''' Returns the new DocID.
    ''' </summary>
    Private Shared Function AssertDocument(ByVal srv As StandIn, ByVal docNumber As String, ByVal recordDate As String, ByVal book As String,
                                           ByVal page As String, ByVal datePath As String, ParamArray objectIds() As Integer) As String
        ' Assert.Single fails on a missing or duplicated DocNumber, so a run that inserts the
        ' document twice is caught here. Each row comes back as its column values joined with
        ' pipes, which the Split below relies on.
        Dim doc = Assert.Single(srv.Rows("docpro", "SELECT DocID, DepartmentID, Pages, RecordDateTime FROM Documents WHERE DocNumber = ?", docNumber))
        Dim docid = doc.Split("|"c)(0)
        ' Pages must equal the number of object ids passed, one page per object. For P-1 with 5000
        ' and 5001, the row reads docid|1|2|1/1/1908.
        Assert.Equal(docid & "|1|" & objectIds.Length & "|" & recordDate, doc)
        Assert.Equal({"1|" & book & "|" & page & "|1"}, srv.Rows("docpro", "SELECT InstrumentID, Book, Page, IsPrimary FROM DocInstruments WHERE DocID = ?", docid))
        Assert.Equal({"Document Created|2|Document was converted into Document Pro."}, srv.Rows("docpro", "SELECT Title, ItemType, Details FROM EventLog WHERE ItemID = ?", docid))
        ' Exactly one DeptInstruments link may exist after the conversion, so a run that added one
        ' per document would fail here.
        Assert.Equal({"1|1"}, srv.Rows("docpro", "SELECT DeptID, InstrumentID FROM DeptInstruments"))
        Dim images = srv.Rows("docpro", "SELECT RelativePath, FileName, PageNumber FROM Images WHERE DocID = ? ORDER BY PageNumber", docid)
        Assert.Equal(objectIds.Length, images.Count)
        ' Pages are numbered from 1, and page i comes from the i-th object id, so the order of the
        ' ids passed matters.
        For i = 1 To objectIds.Length
            ' The page number is padded to four digits, so P-1's second page is P-1-0002.tif.
            Dim fileName = docNumber & "-" & i.ToString("0000") & ".tif"
            ' The stored RelativePath sits under Recorder and uses backslashes even though
            ' datePath is written with slashes, so 1908/Jan/01 is expected as
            ' Recorder\1908\Jan\01.
            Assert.Equal("Recorder\" & datePath.Replace("/", "\") & "|" & fileName & "|" & i, images(i - 1))
            Assert.Equal("object " & objectIds(i - 1), File.ReadAllText(srv.PlacedPage(datePath, fileName)))
            ' The .ann text is the object id that AXAnnotations.AddAnnotations writes beside the
            ' page, which shows the annotation pass ran on this very page.
            Assert.Equal(objectIds(i - 1).ToString(), File.ReadAllText(srv.PlacedPage(datePath, fileName) & ".ann"))
        Next
        Return docid
    End Function

    Private Shared Sub AssertLogged(ByVal srv As StandIn, ByVal line As String)
        ' The log must start with a Begin line and contain an End line. The wanted line must stand
        ' alone between newlines, so a match inside a longer line does not count.
        Dim log = srv.Log()
        Assert.StartsWith("Begin conversion [", log)
        Assert.Contains(Environment.NewLine & line & Environment.NewLine, log)
        Assert.Contains(Environment.NewLine & "End conversion [", log)
    End Sub

    <Fact>
    Public Sub PlatsConvertsWithLegalsCitiesAndSubdivisions()
        Using srv As New StandIn
            ' The fourth argument is the number of index field values, and the values after them
            ' are object ids. Here there are two ids, so P-1 gets two pages.
            srv.AddApp(1, "PLATS", "PLATS", 9, {"P-1", "B1", "P2", "5", "140", "0", "Minot", "Eastwood", "corner lot", 5000, 5001})
            Assert.Equal({"Done!"}, Convert(srv, "PLATS"))
            Dim docid = AssertDocument(srv, "P-1", "1/1/1908", "B1", "P2", "1908/Jan/01", 5000, 5001)
            ' The expected Legals row stores section "5" as 05 and the "0" field as empty text. It
            ' links the city and subdivision by id 1 to the rows checked next.
            Assert.Equal({docid & "|1|1|140||05|corner lot"}, srv.Rows("docpro", "SELECT DocID, CityID, SubdivisionID, Twp, Rge, Sec, Notes FROM Legals"))
            Assert.Equal({"1|Minot"}, srv.Rows("docpro", "SELECT CityID, CityName FROM Cities"))
            Assert.Equal({"1|1|Eastwood"}, srv.Rows("docpro", "SELECT SubdivisionID, CityID, SubdivisionName FROM Subdivisions"))
            AssertLogged(srv, "Converting images and data for Plats...")
        End Using
    End Sub

    <Fact>
    Public Sub CornerRecordsConvertWithLegals()
        Using srv As New StandIn
            srv.AddApp(1, "CRN_REC", "CNR_REC", 4, {"C-9", "7", "0", "81", 2048})
            ' This application carries no record date among its fields, so the date typed into the
            ' window is used, giving the 2021/Mar/05 folder.
            Assert.Equal({"Done!"}, Convert(srv, "CRN_REC", recordDate:="3/5/2021"))
            Dim docid = AssertDocument(srv, "C-9", "3/5/2021", "", "", "2021/Mar/05", 2048)
            ' Here "7" becomes section 07 and the "0" field is again stored empty. There is no
            ' city or subdivision, so both ids are 0.
            Assert.Equal({docid & "|0|0||81|07|"}, srv.Rows("docpro", "SELECT DocID, CityID, SubdivisionID, Twp, Rge, Sec, Notes FROM Legals"))
            AssertLogged(srv, "Converting images and data for Corner Records...")
        End Using
    End Sub

    <Fact>
    Public Sub TractsConvertUnderTheDocNumberTemplate()
        Using srv As New StandIn
            srv.AddApp(1, "TRACT", "TRACT", 2, {"T7 ", "12", 10})
            ' The template fills [field1] and [field2] from the index values. The trailing space
            ' in "T7 " does not reach the DocNumber TRT7-12, though the Notes check below shows it
            ' is kept there.
            Assert.Equal({"Done!"}, Convert(srv, "TRACT", docNumber:="TR[field1]-[field2]"))
            Dim docid = AssertDocument(srv, "TRT7-12", "1/1/1908", "12", "", "1908/Jan/01", 10)
            Assert.Equal({"T7 "}, srv.Rows("docpro", "SELECT Notes FROM Documents WHERE DocID = ?", docid))
            AssertLogged(srv, "Converting images and data for Tracts...")
        End Using
    End Sub

    <Fact>
    Public Sub RealEstateConvertsWithItsOwnRecordDates()
        Using srv As New StandIn
            ' R-2's date 5/3/1750 is rejected and replaced with 1/1/1908, the same date used when
            ' no date is given. The checks below cover both the stored row and the logged warning.
            srv.AddApp(1, "REAL", "REAL", 4, {"R-1", "3/15/2001", "B7", "P9", 1023, 1024}, {"R-2", "5/3/1750", "B8", "P1", 3000})
            Assert.Equal({"Done!"}, Convert(srv, "REAL"))
            AssertDocument(srv, "R-1", "3/15/2001", "B7", "P9", "2001/Mar/15", 1023, 1024)
            Assert.Single(srv.Rows("docpro", "SELECT * FROM Documents WHERE DocNumber = 'R-2' AND RecordDateTime = '1/1/1908'"))
            AssertLogged(srv, "R-2> invalid record date 5/3/1750. Defaulting to 1/1/1908.")
            AssertLogged(srv, "Converting images and data for Real Estate...")
        End Using
    End Sub

    <Fact>
    Public Sub RealEstateArchivesConvertFromTheirOwnFolders()
        Using srv As New StandIn
            srv.AddApp(1, "REAL_ARCHIVE", "REAL_ARCHIVE", 4, {"A-1", "3/15/2001", "B7", "P9", 1})
            srv.AddApp(2, "REAL_ARCHIVE2", "REAL_ARCHIVE2", 4, {"A-2", "4/16/2002", "B8", "P1", 2})
            ' Each archive application reads its own folder and logs its own heading. The third
            ' run over REAL_ARCHIVE must not add a second instrument row for A-1.
            Assert.Equal({"Done!"}, Convert(srv, "REAL_ARCHIVE"))
            AssertDocument(srv, "A-1", "3/15/2001", "B7", "P9", "2001/Mar/15", 1)
            AssertLogged(srv, "Converting images and data for Real Estate Archives...")
            Assert.Equal({"Done!"}, Convert(srv, "REAL_ARCHIVE2"))
            Assert.Equal("object 2", File.ReadAllText(srv.PlacedPage("2002/Apr/16", "A-2-0001.tif")))
            AssertLogged(srv, "Converting images and data for additional Real Estate Archives...")
            Assert.Equal({"Done!"}, Convert(srv, "REAL_ARCHIVE"))
            Assert.Single(srv.Rows("docpro", "SELECT * FROM DocInstruments JOIN Documents USING (DocID) WHERE DocNumber = 'A-1'"))
        End Using
    End Sub

    <Fact>
    Public Sub MiscConvertsUnderTheDocNumberTemplate()
        Using srv As New StandIn
            srv.AddApp(1, "MISC", "MISC", 2, {"M1", "A", 5}, {"M2", "B", 6})
            ' Both documents take their number from the template, so M2 and B become M2-B, whose
            ' only page is M2-B-0001.tif.
            Assert.Equal({"Done!"}, Convert(srv, "MISC", docNumber:="[field1]-[field2]"))
            AssertDocument(srv, "M1-A", "1/1/1908", "M1", "A", "1908/Jan/01", 5)
            Assert.Equal({"M2-B-0001.tif"}, srv.Rows("docpro", "SELECT FileName FROM Images JOIN Documents USING (DocID) WHERE DocNumber = 'M2-B'"))
            AssertLogged(srv, "Converting images and data for Misc...")
        End Using
    End Sub

    <Fact>
    Public Sub UccConvertsWithItsPartyFromThreeFields()
        Using srv As New StandIn
            srv.AddApp(1, "UCC", "UCC", 3, {"U-1", "ACME LLC", "6/1/1999", 7})
            Assert.Equal({"Done!"}, Convert(srv, "UCC"))
            Dim docid = AssertDocument(srv, "U-1", "6/1/1999", "", "", "1999/Jun/01", 7)
            ' PartyName comes from the party field with type and sort order 1, and the FileNumber
            ' check below expects it to equal the DocNumber.
            Assert.Equal({docid & "|ACME LLC|1|1"}, srv.Rows("docpro", "SELECT DocID, PartyName, PartyType, SortOrder FROM Parties"))
            Assert.Equal({"U-1"}, srv.Rows("docpro", "SELECT FileNumber FROM Documents"))
            AssertLogged(srv, "Converting images and data for UCC...")
            Assert.DoesNotContain("FIDLAR", srv.Log())
        End Using
    End Sub

    <Fact>
    Public Sub WardCountyConvertsUnderTheDocNumberTemplate()
        Using srv As New StandIn
            srv.AddApp(1, "WARD_COUNTY", "SAMPLE_REGION", 2, {"W1", "22", 4000})
            ' A template may use the fields in any order: [field2]_[field1] over W1 and 22 gives
            ' 22_W1, even though the folder name differs from the application name.
            Assert.Equal({"Done!"}, Convert(srv, "WARD_COUNTY", docNumber:="[field2]_[field1]"))
            AssertDocument(srv, "22_W1", "1/1/1908", "W1", "22", "1908/Jan/01", 4000)
            AssertLogged(srv, "Converting images and data for Ward County...")
        End Using
    End Sub

    <Fact>
    Public Sub GrantorGranteeNumbersItsDocumentsFromTheDocNumber()
        Using srv As New StandIn
            srv.AddApp(1, "GRANTOR-GRANTEE", "GRANTOR-GRANTEE", 3, {"", "SMITH", "JONES", 8}, {"", "DOE", "ROE", 9})
            ' For this application the Document Number is a starting number, not a template.
            ' Documents are numbered from one past it and padded to three digits, so 41 gives 042
            ' and then 043. Book and page come from the third and second fields.
            Assert.Equal({"Done!"}, Convert(srv, "GRANTOR-GRANTEE", docNumber:="41"))
            AssertDocument(srv, "042", "1/1/1908", "JONES", "SMITH", "1908/Jan/01", 8)
            Using w As New Window
                Assert.True(w.Form.Label15.Visible)
            End Using
            Assert.Equal({"043-0001.tif"}, srv.Rows("docpro", "SELECT FileName FROM Images JOIN Documents USING (DocID) WHERE DocNumber = '043'"))
            AssertLogged(srv, "Converting images and data for Grantor-Grantee...")
        End Using
    End Sub

    <Fact>
    Public Sub GrantorGranteeWithoutADocNumberWarnsAndWritesNothingAndTheNextConvertRuns()
        ' The StandIn and the window live across two clicks, so the second Convert checks that the
        ' refused first one left the form usable.
        Using srv As New StandIn, w As New Window
            srv.AddApp(1, "GRANTOR-GRANTEE", "GRANTOR-GRANTEE", 3, {"", "SMITH", "JONES", 8})
            srv.AddApp(2, "MISC", "MISC", 2, {"M1", "A", 5})
            w.Open(srv, "GRANTOR-GRANTEE")
            w.Form.btnConvert.PerformClick()
            ' Without a number the run is refused before anything is written: the only message is
            ' the prompt, and Documents and Images stay empty.
            Assert.Equal({"Please enter a numeric value in the Document Number field"}, w.Messages)
            Assert.Empty(srv.Rows("docpro", "SELECT * FROM Documents"))
            Assert.Empty(srv.Rows("docpro", "SELECT * FROM Images"))
            Assert.True(w.Form.btnConvert.Enabled)

            ' Switching the application on the same form must give a normal run, showing that
            ' nothing left over from the refused run blocks it.
            w.Form.cboApplication.SelectedItem = "MISC"
            w.Type(w.Form.txtDocNumber, "[field1]")
            w.Form.btnConvert.PerformClick()
            Assert.Equal("Done!", w.Messages.Last())
            Assert.Equal({"M1"}, srv.Rows("docpro", "SELECT DocNumber FROM Documents"))
            AssertLogged(srv, "Converting images and data for Misc...")
        End Using
    End Sub

    <Fact>
    Public Sub LowApplicationsConvertFromTheDboSchema()
        Using srv As New StandIn
            ' REC01_RE3's empty date field falls back to 1/1/1908, as the folder of its placed
            ' page below shows.
            srv.AddApp(1, "REC01_RE2", "REC01_RE2", 2, {"L-1", "2/28/2010", 11})
            srv.AddApp(2, "REC01_RE3", "REC01_RE3", 2, {"L-2", "", 12})
            ' These applications are read through the dbo schema. OleDbConnection attaches the
            ' same database file under both xtender and dbo, so either name resolves.
            Assert.Equal({"Done!"}, Convert(srv, "REC01_RE2", schema:="dbo"))
            AssertDocument(srv, "L-1", "2/28/2010", "", "", "2010/Feb/28", 11)
            Assert.Equal({"Done!"}, Convert(srv, "REC01_RE3", schema:="dbo"))
            Assert.Equal("object 12", File.ReadAllText(srv.PlacedPage("1908/Jan/01", "L-2-0001.tif")))
            AssertLogged(srv, "Converting images and data...")
        End Using
    End Sub

    <Fact>
    Public Sub FidlarConvertsItsImagesAndData()
        Using srv As New StandIn
            ' FIDLAR reads the REAL folder here, and its empty date field gives way to the typed
            ' 7/4/2020.
            srv.AddApp(1, "FIDLAR", "REAL", 4, {"F-1", "", "B3", "P4", 100, 101})
            Assert.Equal({"Done!"}, Convert(srv, "FIDLAR", recordDate:="7/4/2020"))
            AssertDocument(srv, "F-1", "7/4/2020", "B3", "P4", "2020/Jul/04", 100, 101)
            AssertLogged(srv, "Converting FIDLAR images and data...")
        End Using
    End Sub

    <Theory>
    <InlineData("PLATS", "PLATS", 9, "", "xtender", "")>
    <InlineData("CRN_REC", "CNR_REC", 4, "", "xtender", "")>
    <InlineData("TRACT", "TRACT", 2, "TR[field1]-[field2]", "xtender", "TR-")>
    <InlineData("REAL", "REAL", 4, "", "xtender", "")>
    <InlineData("REAL_ARCHIVE", "REAL_ARCHIVE", 4, "", "xtender", "")>
    <InlineData("MISC", "MISC", 2, "[field1]-[field2]", "xtender", "-")>
    <InlineData("UCC", "UCC", 3, "", "xtender", "")>
    <InlineData("WARD_COUNTY", "SAMPLE_REGION", 2, "[field2]_[field1]", "xtender", "_")>
    <InlineData("REC01_RE2", "REC01_RE2", 2, "", "dbo", "")>
    <InlineData("FIDLAR", "REAL", 4, "", "xtender", "")>
    Public Sub NullIndexFieldsConvertAsEmptyText(ByVal appName As String, ByVal folder As String, ByVal fieldCount As Integer,
                                                 ByVal docNumber As String, ByVal schema As String, ByVal expected As String)
        Using srv As New StandIn
            ' Every index field is DBNull and a single object id 5000 follows, so each case must
            ' convert one page without failing on the nulls.
            srv.AddApp(1, appName, folder, fieldCount, Enumerable.Repeat(CObj(DBNull.Value), fieldCount).Concat({CObj(5000)}).ToArray())
            Assert.Equal({"Done!"}, Convert(srv, appName, docNumber, schema))
            ' Null fields count as empty text, so the DocNumber keeps only the template's literal
            ' characters. For example, TR[field1]-[field2] becomes TR-, and the DocNumber is empty
            ' when there is no template.
            Assert.Equal({expected}, srv.Rows("docpro", "SELECT DocNumber FROM Documents"))
        End Using
    End Sub

    <Fact>
    Public Sub AConvertThatFailsGivesTheWindowBackWithItsLogWritten()
        Using srv As New StandIn, w As New Window
            srv.AddApp(1, "MISC", "MISC", 2, {"M1", "A", 5})
            w.Open(srv, "MISC")
            ' The source database name now points at no file, so OleDbConnection.Open throws
            ' FileNotFoundException out of the click.
            w.Type(w.Form.txtSrcDatabase, "missing")
            Assert.Throws(Of FileNotFoundException)(Sub() w.Form.btnConvert.PerformClick())
            ' Even when the click throws, the button is re-enabled, the cursor reset and the log
            ' already begun, so the user gets the window back.
            Assert.True(w.Form.btnConvert.Enabled)
            Assert.Equal(Cursors.Default, w.Form.Cursor)
            Assert.StartsWith("Begin conversion [", srv.Log())
        End Using
    End Sub

End Class

''' <summary>The image options, a second run and Convert Annotations left unchecked.</summary>
Public Class ImageOptionTests

    Private Shared Sub Convert(ByVal w As Window, ByVal mode As RadioButton)
        ' Convert Annotations stays unchecked unless a test checks it. Earlier runs on the same
        ' window add to the message list, so only the last message is compared.
        mode.Checked = True
        w.Form.btnConvert.PerformClick()
        Assert.Equal("Done!", w.Messages.Last())
    End Sub

    <Fact>
    Public Sub EachImageOptionDoesWhatItSaysAndASecondRunAddsNoRecords()
        Using srv As New StandIn, w As New Window
            srv.AddApp(1, "REAL", "REAL", 4, {"R-1", "3/15/2001", "B7", "P9", 5000})
            w.Open(srv, "REAL")
            Dim page = srv.PlacedPage("2001/Mar/15", "R-1-0001.tif")
            Directory.CreateDirectory(Path.GetDirectoryName(page))
            ' A stale file at the target shows that radCopy overwrites: after the run it holds the
            ' object's content.
            File.WriteAllText(page, "old")
            Convert(w, w.Form.radCopy)
            Assert.Equal("object 5000", File.ReadAllText(page))

            File.WriteAllText(page, "kept")
            ' Copy-skip leaves an existing page as it is. It logs the existing document and image
            ' records instead of inserting them again, so each table still has one row.
            Convert(w, w.Form.radCopySkip)
            Assert.Equal("kept", File.ReadAllText(page))
            Assert.Contains("R-1-0001.tif image file already exists", srv.Log())
            Assert.Contains("Document record exists for doc R-1", srv.Log())
            Assert.Contains("Image table record exists for FileName R-1-0001.tif", srv.Log())
            Assert.Single(srv.Rows("docpro", "SELECT * FROM Documents"))
            Assert.Single(srv.Rows("docpro", "SELECT * FROM Images"))

            File.Delete(page)
            ' Move places the page and removes the source .bin. With annotations unchecked, no
            ' .ann appears.
            Convert(w, w.Form.radMove)
            Assert.Equal("object 5000", File.ReadAllText(page))
            Assert.False(File.Exists(srv.Bin("REAL", 5000)))
            Assert.False(File.Exists(page & ".ann"))
        End Using
    End Sub

    <Fact>
    Public Sub APageKeptFromAnEarlierRunIsNotAnnotatedAgain()
        Using srv As New StandIn, w As New Window
            srv.AddApp(1, "REAL", "REAL", 4, {"R-1", "3/15/2001", "B7", "P9", 5000})
            w.Open(srv, "REAL")
            Dim page = srv.PlacedPage("2001/Mar/15", "R-1-0001.tif")
            Directory.CreateDirectory(Path.GetDirectoryName(page))
            File.WriteAllText(page, "kept")
            w.Form.chkConvertAnnotations.Checked = True
            ' A page skipped because it already exists is not annotated either, even with Convert
            ' Annotations checked, so no .ann is written beside it.
            Convert(w, w.Form.radCopySkip)
            Assert.Equal("kept", File.ReadAllText(page))
            Assert.False(File.Exists(page & ".ann"))
        End Using
    End Sub

    <Fact>
    Public Sub AMissingImageFolderIsLoggedAndThePageStillRecorded()
        Using srv As New StandIn, w As New Window
            srv.AddApp(1, "REAL", "REAL", 4, {"R-1", "3/15/2001", "B7", "P9", 5000})
            ' Removing the folder that holds the object's .bin makes the page copy fail. The run
            ' logs the failure, still writes the Images row and ends with Done!.
            Directory.Delete(Path.GetDirectoryName(srv.Bin("REAL", 5000)), True)
            w.Open(srv, "REAL")
            Convert(w, w.Form.radCopy)
            Assert.Contains("File not found for doc R-1", srv.Log())
            Assert.Equal({"R-1-0001.tif"}, srv.Rows("docpro", "SELECT FileName FROM Images"))
        End Using
    End Sub

End Class
