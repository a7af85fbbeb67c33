'One test for each thing a user does with the editor
Public Class JobTests

    ''' <summary>
    ''' The two error texts the editor is expected to report for a bad definition; they are
    ''' constants so the InlineData attributes below can use them.
    ''' </summary>
    Public Const sParsing As String = "Data1.lib file cannot be parsed and correctly loaded."
    Public Const sStructure As String = "Data1.lib file has a malformed structure and cannot be loaded."

    <Fact>
    Public Sub StartShowsEachFieldOnItsPage()
        ' Fields read little-endian from this buffer: bytes FE FF give the SHORT -2 and 2C 01 give
        ' 0x012C = 300.
        Dim abData(63) As Byte
        abData(0) = 7
        abData(1) = &HFE : abData(2) = &HFF : abData(3) = &H2C : abData(4) = 1
        abData(9) = 200
        ' Bytes 34 12 at 0x3E give the USHORT 0x1234 = 4660; the Tail's second USHORT would start
        ' at 0x40, past the 64 bytes, so its box is expected disabled and grey.
        abData(&H3E) = &H34 : abData(&H3F) = &H12
        ' Offsets in the definition are hex, so "3E" and "10" are 0x3E and 0x10; Limited holds
        ' 200, outside [0 to 5], so its box is expected disabled.
        Using session As New EditorSession(abData,
                                           "0 # BYTE ; Before",
                                           "TAB Header",
                                           "1 # 2 SHORT ; Pair",
                                           "3E # 2 USHORT ; Tail",
                                           "8 # CHAR ; Letter",
                                           "9 # BYTE! ; Limited [0 to 5]",
                                           "10 # 40x1 BYTE ; Tall")
            ' A field before the first TAB line lands on page "1", and the tall grid is expected
            ' to spill from Header1 onto a second Header page.
            Assert.Equal({"Main Page", "1", "Header1", "Header2"}, session.PageNames())
            Assert.Equal("data1.low", session.Find(Of GroupBox)("GroupBox1").Text)
            Assert.Equal("7", session.Box("Before").Text)
            Assert.Equal({"-2", "300"}, session.Boxes("Pair").Select(Function(txtBox) txtBox.Text))
            Dim atxtTail() As TextBox = session.Boxes("Tail")
            Assert.Equal("4660", atxtTail(0).Text)
            Assert.True(atxtTail(0).Enabled)
            Assert.False(atxtTail(1).Enabled)
            Assert.Equal(Color.DarkGray, atxtTail(1).BackColor)
            Assert.Equal(Color.Yellow, session.Box("Letter").BackColor)
            Assert.False(session.Box("Limited [0 to 5]").Enabled)
            Assert.Equal("Header2", session.Box("Tall").Parent.Parent.Text)
            ' With no MD5 line the start-up copy of the data is named data1.Unknown.
            Assert.Equal(abData, File.ReadAllBytes("data1.Unknown"))
            Assert.Empty(session.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub StartWithFolderPathsBacksUpIntoCachesBesideTheDefinition()
        ' Its own folder is needed because the program runs as a separate process, on relative
        ' paths, outside EditorSession.
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Path.Combine(sFolder, "cfg"))
        Directory.CreateDirectory(Path.Combine(sFolder, "dat"))
        Dim abData() As Byte = {1, 2, 3, 4}
        File.WriteAllBytes(Path.Combine(sFolder, "dat", "my.low"), abData)
        File.WriteAllText(Path.Combine(sFolder, "cfg", "my.lib"), "0 # BYTE")
        Dim sCopy As String = Path.Combine(sFolder, "cfg", "Caches", "my.Unknown")

        'The program as the README starts it, from the build output beside the tests
        Dim sArguments As String = """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SFCEditor.exe") & """ " & Path.Combine("dat", "my.low") & " " & Path.Combine("cfg", "my.lib")
        ' Shell execution is off so WorkingDirectory is applied and both relative arguments
        ' resolve inside sFolder.
        Using prcEditor As Process = Process.Start(New ProcessStartInfo("mono", sArguments) With {.WorkingDirectory = sFolder, .UseShellExecute = False})
            Dim dtGiveUp As DateTime = DateTime.Now.AddSeconds(30)
            ' Waits until the copy exists at full length, so a half-written file is not read, or
            ' until the process ends or 30 seconds pass.
            Do Until File.Exists(sCopy) AndAlso New FileInfo(sCopy).Length = abData.Length OrElse prcEditor.HasExited OrElse DateTime.Now > dtGiveUp
                Threading.Thread.Sleep(100)
            Loop
            ' The editor stays open with its window, so it is killed once the copy is seen or the
            ' wait gives up.
            If Not prcEditor.HasExited Then prcEditor.Kill()
        End Using
        ' The folder is deleted even when the assertion fails.
        Try
            Assert.Equal(abData, File.ReadAllBytes(sCopy))
        Finally
            Directory.Delete(sFolder, True)
        End Try
    End Sub

    <Fact>
    Public Sub VersionLabelNamesKnownHash()
        'md5sum prints 3b5d3c7d207e37dceeedd301e35e2e58 for 64 zero bytes
        Using session As New EditorSession(New Byte(63) {}, "MD5 v1 3b5d3c7d207e37dceeedd301e35e2e58", "0 # BYTE")
            Dim lblMd5 As Label = session.Find(Of Label)("lblMd5")
            ' A hash that matches the data's MD5 puts the version name before it, in upper-case
            ' hex, and the copy is named after that version.
            Assert.Equal("v1 - MD5: 3B5D3C7D207E37DCEEEDD301E35E2E58", lblMd5.Text)
            Assert.Equal(Color.Green, lblMd5.ForeColor)
            Assert.True(File.Exists("data1.v1"))

            ' A hash that matches only in part is not taken as a match: the label loses the
            ' version name and turns red.
            EditorSession.WriteLib("MD5 v2 3b5d", "0 # BYTE")
            session.Click("bttReload")
            Assert.Equal("MD5: 3B5D3C7D207E37DCEEEDD301E35E2E58", lblMd5.Text)
            Assert.Equal(Color.Red, lblMd5.ForeColor)

            EditorSession.WriteLib("0 # BYTE")
            session.Click("bttReload")
            ' Without any MD5 line the label is black.
            Assert.Equal(Color.Black, lblMd5.ForeColor)
        End Using
    End Sub

    <Fact>
    Public Sub EditRefusesBadValuesAndKeepsGoodOnes()
        Using session As New EditorSession(New Byte(63) {}, "0 # USHORT ; Word", "2 # BYTE! ; Small [0 to 5]")
            Dim txtWord As TextBox = session.Box("Word")
            ' 70000 is above the USHORT range 0 to 65535, so the box is refused and coloured as a
            ' data error, and an empty box is refused too.
            Assert.False(session.Enter(txtWord, "70000"))
            Assert.Equal(EditorSession.ColorDataError, txtWord.BackColor)
            Assert.False(session.Enter(txtWord, ""))
            Assert.True(session.Enter(txtWord, "0"))

            Dim txtSmall As TextBox = session.Box("Small [0 to 5]")
            ' 6 is outside [0 to 5]; saving afterwards leaves the file all zeros, so the refused
            ' value is not written.
            Assert.False(session.Enter(txtSmall, "6"))
            session.Click("bttSave")
            Assert.Equal(New Byte(63) {}, EditorSession.Data())

            Assert.True(session.Enter(txtSmall, "5"))
            Assert.Equal(SystemColors.Window, txtSmall.BackColor)
            Assert.Equal("5", txtSmall.Text)
        End Using
    End Sub

    <Fact>
    Public Sub SaveWritesEditedBytes()
        ' "10" is offset 0x10; 1234 is 0x04D2, stored low byte first as D2 04.
        Using session As New EditorSession(New Byte(63) {}, "10 # USHORT ; Word")
            Assert.True(session.Enter(session.Box("Word"), "1234"))
            session.Click("bttSave")
            Dim abExpected(63) As Byte
            abExpected(&H10) = &HD2 : abExpected(&H11) = 4
            Assert.Equal(abExpected, EditorSession.Data())
            Assert.Equal({"SFCEditor: File saved successfully: data1.low"}, session.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub ReloadShowsChangesOnDisk()
        Using session As New EditorSession(New Byte(63) {}, "TAB Header", "0 # BYTE ; First")
            Dim abData(63) As Byte
            abData(0) = 9
            ' The data changes on disk after start, so Reload must read it again rather than reuse
            ' what the form holds.
            File.WriteAllBytes("data1.low", abData)
            session.Click("bttReload")
            Assert.Equal("9", session.Box("First").Text)
            ' The pages are rebuilt, not added again beside the old ones.
            Assert.Equal({"Main Page", "Header1"}, session.PageNames())
            Assert.Equal({"SFCEditor: Files reloaded successfully:" & vbCrLf & "data1.low" & vbCrLf & "data1.lib"}, session.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub UndoRestoresTheFileAsStarted()
        Dim abData(63) As Byte
        abData(0) = 3
        Using session As New EditorSession(abData, "0 # BYTE ; First")
            ' The backup taken at start, not the saved file, is what Undo puts back.
            Assert.True(session.Enter(session.Box("First"), "200"))
            session.Click("bttSave")
            Assert.Equal(200, EditorSession.Data()(0))
            session.Click("bttUndo")
            Assert.Equal(abData, EditorSession.Data())
            Assert.Equal("3", session.Box("First").Text)
        End Using

        'The copy's name holds a folder that does not exist, so no backup is made at start
        Using session As New EditorSession(New Byte(63) {}, "MD5 missing/v1 3b5d3c7d207e37dceeedd301e35e2e58", "0 # BYTE")
            ' With no backup made, Undo reports failure instead of restoring.
            session.Click("bttUndo")
            Assert.Equal({"SFCEditor: The original file could not be restored!"}, session.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub RecheckReportsOverlapsAndReloads()
        Dim abData(63) As Byte
        abData(&H20) = 9
        ' Three fields share byte 0x20, so only that one byte is doubly covered; Past's second INT
        ' would start at 0x40, past the data.
        Using session As New EditorSession(abData, "20 # BYTE ; A", "20 # BYTE ; B", "20 # BYTE ; C", "3C # 2 INT ; Past")
            Assert.True(session.Enter(session.Box("Past"), "5"))
            session.Click("bttCheck")
            Dim sReport As String = session.Messages.Single()
            Assert.StartsWith("SFCEditor: Bytes covered by more than one field: 1.", sReport)
            Assert.Contains("Addr: 20(2)", sReport)
            ' The check also reloads from disk, so A shows the file's 9 and the unsaved 5 in Past
            ' is dropped.
            Assert.Equal("9", session.Box("A").Text)
            Assert.Equal("0", session.Box("Past").Text)

            'With no data or no definition loaded there is nothing to check
            File.WriteAllBytes("data1.low", {})
            session.Click("bttReload")
            session.Click("bttCheck")
            File.WriteAllBytes("data1.low", abData)
            File.Delete("data1.lib")
            session.Click("bttReload")
            session.Click("bttCheck")
            ' The count runs over the whole test, the first report included.
            Assert.Equal(3, session.Messages.Count)
        End Using
    End Sub

    <Fact>
    Public Sub MaximiseRebuildsPagesKeepingEdits()
        Using session As New EditorSession(New Byte(63) {}, "TAB Header", "0 # BYTE ; First")
            Dim tpBefore As TabPage = session.Pages()(1)
            Assert.True(session.Enter(session.Box("First"), "42"))
            'No window manager runs under Xvfb, so the window is sized to the screen as maximising does
            session.Form.Bounds = Screen.PrimaryScreen.WorkingArea
            Application.DoEvents()
            ' The old page is disposed and replaced, yet the typed 42 survives the rebuild.
            Assert.NotSame(tpBefore, session.Pages()(1))
            Assert.True(tpBefore.IsDisposed)
            Assert.Equal("42", session.Box("First").Text)
            ' Each field's group box is expected to be 16 pixels narrower than its page.
            Assert.Equal(session.Pages()(1).Width - 16, session.Box("First").Parent.Width)
        End Using
    End Sub

    'A good tab and field come first, so the bad line is line iLine + 2 and no field tab is kept
    <Theory>
    <InlineData(sStructure, 2, "MD5 a 11", "MD5 a 22")>
    <InlineData(sParsing, 1, "0 # ; Name")>
    <InlineData(sParsing, 1, "0 # h ; Name")>
    <InlineData(sParsing, 1, "x")>
    <InlineData(sStructure, 1, "MD5 v1")>
    <InlineData(sStructure, 1, "*/")>
    <InlineData(sStructure, 1, "0G # BYTE")>
    <InlineData(sStructure, 1, "40 # BYTE")>
    <InlineData(sParsing, 1, "0 # FOO")>
    <InlineData(sParsing, 1, "0 # 0 BYTE")>
    <InlineData(sParsing, 1, "0 # 3xUSHORT")>
    <InlineData(sParsing, 1, "0 # BYTE!")>
    <InlineData(sParsing, 1, "0 # BYTE ; a ; b ; c")>
    Public Sub DefinitionMistakeNamesItsLine(ByVal sMessage As String, ByVal iLine As Integer, ByVal ParamArray asBadLines() As String)
        ' The two good lines come first, so the bad line's number in the message is iLine + 2.
        Dim asLib() As String = {"TAB Header", "0 # BYTE ; Good"}.Concat(asBadLines).ToArray()
        Using session As New EditorSession(New Byte(63) {}, asLib)
            Dim sExpected As String = "Error parsing file at line " & (iLine + 2) & ": " & sMessage
            Assert.Equal({sExpected}, session.Messages)
            ' After a parsing error even the good Header tab is not kept, only Main Page.
            Assert.Equal({"Main Page"}, session.PageNames())

            ' Reload parses the same file again and reports the same line.
            session.Click("bttReload")
            Assert.Equal({sExpected, sExpected}, session.Messages)
            Assert.Equal({"Main Page"}, session.PageNames())
        End Using
    End Sub

End Class
