'The rules of the definition file and of the boxes that the jobs rest on
Public Class RuleTests

    <Fact>
    Public Sub LimitsComeFromBracketsInTheInfoMessage()
        ' Bytes 6 to 9 read 00 00 80 3F, the FLOAT 1.0 shown in Ratio; byte 10 is "a" for Lower
        ' and byte 11 is A0 for Mode.
        Dim abData(63) As Byte
        abData(0) = 1
        abData(1) = 6
        abData(8) = &H80 : abData(9) = &H3F
        abData(10) = AscW("a"c) : abData(11) = &HA0
        Using session As New EditorSession(abData,
                                           "0 # BYTE! ; Set [0 1 5 to 9]",
                                           "1 # BYTE! ; Reversed [10 to 5]",
                                           "2 # CHAR! ; Letters [ABC]",
                                           "3 # BYTE! ; Nested [[0 to 9]]",
                                           "4 # CHAR! ; Open [AB",
                                           "5 # SBYTE! ; Signed [-5 to 5]",
                                           "6 # FLOAT! ; Ratio [0.5 to 1.5]",
                                           "A # CHAR! ; Lower [abc]",
                                           "B # FLAGS ; Mode [A0 B1]")
            Dim txtSet As TextBox = session.Box("Set [0 1 5 to 9]")
            ' The brackets list single values and ranges: 7 falls in 5 to 9 and 1 is listed, but 3
            ' is in neither.
            Assert.True(session.Enter(txtSet, "7"))
            Assert.False(session.Enter(txtSet, "3"))
            Assert.True(session.Enter(txtSet, "1"))

            Dim txtReversed As TextBox = session.Box("Reversed [10 to 5]")
            ' A range written high to low still bounds the value, so 7 is taken and 11 refused.
            Assert.False(session.Enter(txtReversed, "11"))
            Assert.True(session.Enter(txtReversed, "7"))

            ' For CHAR fields the brackets list the allowed characters one by one.
            Dim txtLetters As TextBox = session.Box("Letters [ABC]")
            Assert.False(session.Enter(txtLetters, "D"))
            Assert.True(session.Enter(txtLetters, "B"))
            Assert.True(session.Enter(session.Box("Lower [abc]"), "b"))

            'Hex letters may be typed in lowercase; they are kept and stored as shown
            Dim txtMode As TextBox = session.Box("Mode [A0 B1]")
            ' Lowercase hex is accepted, shown in upper case and stored as 0xB1 at byte 11.
            Assert.True(session.Enter(txtMode, "b1"))
            Assert.Equal("B1", txtMode.Text)
            session.Click("bttSave")
            Assert.Equal(&HB1, EditorSession.Data()(11))

            Dim txtSigned As TextBox = session.Box("Signed [-5 to 5]")
            Assert.False(session.Enter(txtSigned, "-6"))
            Assert.True(session.Enter(txtSigned, "-3"))

            Dim txtRatio As TextBox = session.Box("Ratio [0.5 to 1.5]")
            Assert.Equal("1", txtRatio.Text)
            Assert.False(session.Enter(txtRatio, "2"))
            Assert.True(session.Enter(txtRatio, "1.25"))

            ' Nested brackets and an unclosed bracket are expected to leave their boxes disabled.
            Assert.False(session.Box("Nested [[0 to 9]]").Enabled)
            Assert.False(session.Box("Open [AB").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub CountsAndBasesShapeTheBoxes()
        Dim abData(63) As Byte
        ' A5 shows as 10100101 in binary, 245 in octal, 165 in decimal and, as an SBYTE, 165 - 256
        ' = -91.
        abData(0) = &HA5
        Using session As New EditorSession(abData,
                                           "0 # 3x4 BYTE ; Grid",
                                           "0 # BYTEb ; Bin",
                                           "0 # BYTEo ; Oct",
                                           "0 # BYTEd ; Dec",
                                           "0 # BYTEh ; Hex",
                                           "0 # FLAGS ; Flags [A5]",
                                           "0 # SBYTE ; Signed")
            Dim atxtGrid() As TextBox = session.Boxes("Grid")
            ' 3x4 makes 12 boxes in rows of 4, so box 4 starts a second row under box 0.
            Assert.Equal(12, atxtGrid.Length)
            Assert.Equal(atxtGrid(0).Left, atxtGrid(4).Left)
            Assert.True(atxtGrid(4).Top > atxtGrid(3).Top)

            Dim asInfos() As String = {"Bin", "Oct", "Dec", "Hex", "Flags [A5]", "Signed"}
            Assert.Equal({"10100101", "245", "165", "A5", "A5", "-91"}, asInfos.Select(Function(sInfo) session.Box(sInfo).Text))
        End Using
    End Sub

    <Fact>
    Public Sub EditsStoreTheBytesOfTheirType()
        Dim abData(63) As Byte
        ' Bytes 8 to 11 read 00 00 C0 7F as a FLOAT that is not a number, and bytes 12 to 15 are
        ' bits that must come back unchanged after a round trip through their text.
        abData(4) = &HE9
        abData(10) = &HC0 : abData(11) = &H7F
        abData(12) = &HDB : abData(13) = &HF : abData(14) = &H49 : abData(15) = &H40
        Using session As New EditorSession(abData, "0 # FLOATh ; Raw", "4 # CHAR ; Accent", "5 # SBYTE ; Signed", "8 # FLOAT ; Ratio", "C # FLOAT ; Pi")
            'A float that is not a number can be left as shown
            Assert.True(session.Enter(session.Box("Ratio"), "NaN"))
            'Leaving a float box as shown keeps all of its bits
            Assert.True(session.Enter(session.Box("Pi"), session.Box("Pi").Text))
            'The character box shows byte E9 as the character of that code
            Assert.Equal(ChrW(&HE9).ToString(), session.Box("Accent").Text)
            ' The hex text of a FLOATh field is the float's bits, stored low byte first as 00 00
            ' 80 3F at offset 0.
            Assert.True(session.Enter(session.Box("Raw"), "3F800000"))
            ' -1 as an SBYTE is stored as FF.
            Assert.True(session.Enter(session.Box("Signed"), "-1"))
            session.Click("bttSave")
            Assert.Equal(New Byte() {0, 0, &H80, &H3F, &HE9, &HFF}, EditorSession.Data().Take(6))
            Assert.Equal(abData.Skip(12).Take(4), EditorSession.Data().Skip(12).Take(4))
        End Using
    End Sub

    <Fact>
    Public Sub CommentBlocksNestAndAreSkipped()
        Using session As New EditorSession(New Byte(63) {}, "; a comment", "/* outer", "/*", "0 # NOTHING", "*/", "x", "*/", "0 # BYTE ; Kept")
            Assert.Empty(session.Messages)
            Assert.Equal("0", session.Box("Kept").Text)
        End Using
    End Sub

End Class
