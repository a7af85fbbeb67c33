Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Public Class frmMain
    'Path of the data file, set at form's Load event
    Private sFilePath As String
    'Path of the definition (.lib) file, set at form's Load event
    Private sFileNameLib As String

    'File hash computing variables
    Private md5 As MD5CryptoServiceProvider
    'Location of the cached copy of the data file
    Private sLowFileCopy As String
    'File hash code
    Private sHash As String

    'Known hash codes of the data file (name, hash)
    Private dKnownHashes As Dictionary(Of String, String)

    'Array with separators used to split the definition file into lines
    Private asSeparatorsLine() As String
    'Array with separators used to split a line into definition, info message and annotation
    Private asSeparatorsArgComment() As String
    'Array with separators used to split the address from the arguments
    Private asSeparatorsArgAddress() As String
    'Array with separators used to split the rows count from the rest of the arguments
    Private asSeparatorsArgBits() As String
    'Array with separators used to split the annotation into lines
    Private asSeparatorsAnnotation() As String
    'Array with separators used to split words
    Private asSeparatorsWord() As String

    'Byte widths of the different primitive data types
    Private aiTypeByteWidths() As Integer
    'TextBox widths needed to display one byte in base 2, 8 and 16
    Private aiTextBoxTextWidths() As Integer
    'TextBox widths needed to display the different primitive data types in base 10
    Private aiTextBoxDecimalWidths() As Integer
    'The height of the TextBoxes (based on the font used)
    Private iTextBoxHeight As Integer
    'Array with text colours for the TextBoxes of the different primitive data types
    Private aColorTextBoxTexts() As Color
    'Data colors to be used
    Private ColorDataError As Color
    Private ColorEmptyBox As Color
    Private ColorDisabledBox As Color

    'The array that holds the actual data file contents
    Private abFileContents() As Byte
    'The parsed definition file in an appropriate list
    Private lGroups As List(Of ParsedGroup)

    Private bFormLoaded As Boolean

#Region "Form specific"

    Private Sub InitVariables()
        'Default file names
        sFilePath = "data1.low"
        sFileNameLib = "data1.lib"

        'Get command line arguments
        For Each Argument As String In My.Application.CommandLineArgs
            ' The last argument with a matching extension wins.
            If Argument.Length > 4 Then
                Select Case Strings.Right(Argument, 4).ToUpperInvariant()
                    Case ".LOW"
                        sFilePath = Argument
                    Case ".LIB"
                        sFileNameLib = Argument
                End Select
            End If
        Next

        'Initialize appropriate variables
        md5 = New MD5CryptoServiceProvider
        dKnownHashes = New Dictionary(Of String, String)
        asSeparatorsLine = {vbCrLf}
        asSeparatorsArgComment = {";"}
        asSeparatorsArgAddress = {"#"}
        asSeparatorsArgBits = {"x", "X", "*"}
        asSeparatorsAnnotation = {"|"}
        asSeparatorsWord = {" "}
        ' Widths in bytes by type index, three types for each width of 1, 2, 4 and 8.
        ' aColorTextBoxTexts and aiTextBoxDecimalWidths use the same index.
        aiTypeByteWidths = {1, 1, 1, 2, 2, 2, 4, 4, 4, 8, 8, 8}

        Dim tempGraphics As Graphics = Me.CreateGraphics
        Dim tempTextBox As New TextBox

        'Calculate TextBoxes widths for one byte in base 2, 8 and 16
        aiTextBoxTextWidths = {GetTextWidth(tempGraphics, tempTextBox, "00000000"), GetTextWidth(tempGraphics, tempTextBox, "000"), GetTextWidth(tempGraphics, tempTextBox, "WW")}

        'Calculate TextBoxes widths based on relevant primitive's maximum length
        aiTextBoxDecimalWidths = {GetTextWidth(tempGraphics, tempTextBox, SByte.MinValue.ToString(Globalization.CultureInfo.InvariantCulture)),
                                  GetTextWidth(tempGraphics, tempTextBox, Byte.MaxValue.ToString(Globalization.CultureInfo.InvariantCulture)),
                                  GetTextWidth(tempGraphics, tempTextBox, "W"),
                                  GetTextWidth(tempGraphics, tempTextBox, Int16.MinValue.ToString(Globalization.CultureInfo.InvariantCulture)),
                                  GetTextWidth(tempGraphics, tempTextBox, UInt16.MaxValue.ToString(Globalization.CultureInfo.InvariantCulture)),
                                  GetTextWidth(tempGraphics, tempTextBox, "WW"),
                                  GetTextWidth(tempGraphics, tempTextBox, Int32.MinValue.ToString(Globalization.CultureInfo.InvariantCulture)),
                                  GetTextWidth(tempGraphics, tempTextBox, UInt32.MaxValue.ToString(Globalization.CultureInfo.InvariantCulture)),
                                  GetTextWidth(tempGraphics, tempTextBox, Single.MinValue.ToString("R", Globalization.CultureInfo.InvariantCulture)),
                                  GetTextWidth(tempGraphics, tempTextBox, Int64.MinValue.ToString(Globalization.CultureInfo.InvariantCulture)),
                                  GetTextWidth(tempGraphics, tempTextBox, UInt64.MaxValue.ToString(Globalization.CultureInfo.InvariantCulture)),
                                  GetTextWidth(tempGraphics, tempTextBox, Double.MinValue.ToString("R", Globalization.CultureInfo.InvariantCulture))}

        'TextBox height
        iTextBoxHeight = tempTextBox.Height

        'Creating the base colors array for the TextBoxes corresponding to the primitives
        aColorTextBoxTexts = {Color.Black, Color.Blue, Color.DarkRed, Color.Black, Color.Blue, Color.DarkRed, Color.Black, Color.Blue, Color.DarkMagenta, Color.Black, Color.Blue, Color.DarkMagenta}

        'Data colors
        ColorDataError = Color.FromArgb(255, 255, 95, 95)
        ColorEmptyBox = Color.Yellow
        ColorDisabledBox = Color.DarkGray
    End Sub

    Private Sub SetupTooltips()
        ToolTip1.SetToolTip(lblMd5, "Green: known file version. Red: unknown file version.")
    End Sub

    Private Function GetTextWidth(ByRef tempGraphics As Graphics, ByRef fontBox As TextBox, ByRef sText As String) As Integer
        ' Adds the box border, the outer width minus the client width, to the measured text width.
        Return CInt(Math.Round(tempGraphics.MeasureString(sText.ToUpperInvariant, fontBox.Font, New PointF(0, 0), StringFormat.GenericDefault).Width, MidpointRounding.AwayFromZero)) + fontBox.Width - fontBox.ClientRectangle.Width
    End Function

#End Region

#Region "Functional"

    'Main data loading function (data file read and definition file parsing)
    Private Function ReloadLibContents() As Boolean
        ' The data file is loaded first because the parser checks addresses against its length;
        ' AndAlso skips parsing when loading fails.
        If LoadLowFile() AndAlso ParseLibFileDataIntoListsSuccessfully() Then
            'File's sections to tabs allocation and main data displaying
            DisplayGroups()
            DisplayFileHash()

            'Return success
            Return True
        Else
            'Return failure
            Return False
        End If
    End Function

    Private Function LoadLowFile() As Boolean
        'Load the data file from disk
        Dim fileStreamArray As FileStream = Nothing
        Dim iArrayDim As Integer = OpenFile(fileStreamArray, sFilePath)

        ' -1 means OpenFile already reported the problem; 0 means the file is empty.
        If iArrayDim > 0 Then
            'Initialize byte array with data file dimension
            ReDim abFileContents(iArrayDim - 1)

            'Create a BinaryReader object from the FileStream
            Using brArray As New BinaryReader(fileStreamArray)
                'Read in the data file into the byte array
                brArray.Read(abFileContents, 0, iArrayDim)
            End Using
            'Close the FileStream
            fileStreamArray.Close()

            'Calculate hash
            sHash = ByteArrayToHexString(md5.ComputeHash(abFileContents))

            'Return success
            Return True
        ElseIf iArrayDim = 0 Then
            'Close the FileStream
            fileStreamArray.Close()
            MsgBox("Data1.low file seems to be empty." & vbCrLf & "The file will not be loaded.", MsgBoxStyle.Critical, "Error opening file: " & sFilePath)
        End If

        'Return failure
        Return False
    End Function

    ''' <summary>
    ''' Returns the file length, or -1 after showing a message when the file is missing, cannot be
    ''' opened or is over Int32.MaxValue bytes. On success the caller owns fileStream and must close
    ''' it.
    ''' </summary>
    Private Function OpenFile(ByRef fileStream As FileStream, ByRef sFilePath As String) As Integer
        If File.Exists(sFilePath) Then
            Try
                'Open the stream for reading
                fileStream = New FileStream(sFilePath, FileMode.Open, FileAccess.Read)
            Catch
                MsgBox("File cannot be opened!" & vbCrLf & "Make sure that the file is not used by another program.", MsgBoxStyle.Critical, "Error opening file: " & sFilePath)
                Return -1
            End Try

            '2 GB should be enough to store the data file
            Dim lnFileLength As Long
            Try
                lnFileLength = fileStream.Length
            Catch
                MsgBox("File length could not be estimated!" & vbCrLf & "File cannot be read.", MsgBoxStyle.Critical, "Error opening file: " & sFilePath)
                Return -1
            End Try

            If lnFileLength <= Int32.MaxValue Then
                'Return file's length
                Return CInt(lnFileLength)
            Else
                MsgBox("File is too big!" & vbCrLf & "File cannot be read.", MsgBoxStyle.Critical, "Error opening file: " & sFilePath)
                Return -1
            End If
        Else
            MsgBox("File is not existent!" & vbCrLf & "It seems that it was moved after the program was executed.", MsgBoxStyle.Critical, "Error opening file: " & sFilePath)
            Return -1
        End If
    End Function

    Private Function ByteArrayToHexString(ByVal abBytes As Byte()) As String
        Dim sHex As String = String.Empty

        ' Hashes from MD5 lines are compared with this text.
        For i As Integer = abBytes.GetLowerBound(0) To abBytes.GetUpperBound(0)
            sHex &= abBytes(i).ToString("X2")
        Next

        Return sHex.ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Parses the definition file into lGroups and the known hashes. At the first bad line it shows
    ''' a message naming the line and returns False; lGroups then holds the lines before it. Must
    ''' run after LoadLowFile, since addresses are checked against the data length.
    ''' </summary>
    Private Function ParseLibFileDataIntoListsSuccessfully() As Boolean
        'Comment block nesting level
        Dim iRegionLevel As Integer

        'Load the .lib definition file from disk
        Dim fileStreamLib As FileStream = Nothing

        If OpenFile(fileStreamLib, sFileNameLib) >= 0 Then
            'Read whole stream data in a string
            Dim sFileContents As String
            Dim asLines() As String
            Using srLib As New StreamReader(fileStreamLib)
                sFileContents = srLib.ReadToEnd()
            End Using
            'Close the FileStream
            fileStreamLib.Close()

            'Flush variables from previous run
            dKnownHashes.Clear()
            lGroups = New List(Of ParsedGroup)

            'Parse sFileContents into appropriate list
            asLines = sFileContents.Split(asSeparatorsLine, StringSplitOptions.None)
            For iLine As Integer = 0 To asLines.GetUpperBound(0)
                'Get line
                sFileContents = asLines(iLine).Trim()

                'Skip empty lines
                If sFileContents.Length <> 0 Then
                    ' A one-character line outside a comment block is an error, a bare ";"
                    ' included; inside a block it is ignored.
                    If sFileContents.Length = 1 AndAlso iRegionLevel = 0 Then
                        LibParsingErrorMsg(iLine)
                        Return False
                    End If

                    Dim asArgsInGroup() As String
                    'Find the end of the first keyword
                    Dim iSepChr As Integer = sFileContents.IndexOf(" ", StringComparison.Ordinal)

                    'Get the first keyword to properly process the line
                    If iSepChr >= 0 Then
                        Select Case sFileContents.Substring(0, iSepChr).ToUpperInvariant()
                            Case "/*"
                                iRegionLevel += 1
                            Case ";"
                                Continue For
                            Case "TAB"
                                If iRegionLevel = 0 Then
                                    ' "TAB", a space and at least one more character; the rest of
                                    ' the line names the tab.
                                    If sFileContents.Length >= 5 Then
                                        'A tab start is stored as a group without address
                                        Dim GroupTab As New ParsedGroup
                                        GroupTab.FieldIndex = -1
                                        GroupTab.InfoMessage = sFileContents.Substring(iSepChr).TrimStart()
                                        lGroups.Add(GroupTab)
                                        Continue For
                                    End If
                                    LibStructureErrorMsg(iLine)
                                    Return False
                                End If
                            Case "MD5"
                                If iRegionLevel = 0 Then
                                    ' "MD5 name hash" needs exactly two words after the keyword.
                                    ' The hash is uppercased to match ByteArrayToHexString. A
                                    ' repeated name is a malformed line.
                                    If sFileContents.Length >= 7 Then
                                        asArgsInGroup = sFileContents.Substring(iSepChr + 1).Split(asSeparatorsWord, StringSplitOptions.RemoveEmptyEntries)
                                        If asArgsInGroup.Length = 2 AndAlso Not dKnownHashes.ContainsKey(asArgsInGroup(0)) Then
                                            dKnownHashes.Add(asArgsInGroup(0), asArgsInGroup(1).ToUpperInvariant())
                                            Continue For
                                        End If
                                    End If
                                    LibStructureErrorMsg(iLine)
                                    Return False
                                End If
                        End Select
                    Else
                        Select Case sFileContents.ToUpperInvariant()
                            Case "*/"
                                iRegionLevel -= 1
                                If iRegionLevel = 0 Then
                                    Continue For
                                ElseIf iRegionLevel < 0 Then
                                    LibStructureErrorMsg(iLine)
                                    Return False
                                End If
                            Case "/*"
                                iRegionLevel += 1
                            Case ";"
                                Continue For
                        End Select
                    End If

                    ' A definition line is "address # [rows x] columns type[base][!] ; info ;
                    ' annotation", for example "1C # 3x4 USHORTh! ; Speeds [0 to FF]". Empty ";"
                    ' sections are dropped, so an empty info message moves the annotation into its
                    ' place.
                    If iRegionLevel <= 0 Then
                        'Split the line in groups
                        asArgsInGroup = sFileContents.Split(asSeparatorsArgComment, StringSplitOptions.RemoveEmptyEntries)

                        If asArgsInGroup.Length >= 1 AndAlso asArgsInGroup.Length <= 3 Then
                            'Separate address from the rest of the arguments
                            Dim asArgAddress() As String = asArgsInGroup(0).Split(asSeparatorsArgAddress, StringSplitOptions.RemoveEmptyEntries)
                            If asArgAddress.Length = 2 Then
                                Dim ParsedGrp As New ParsedGroup

                                'Parse attribute address
                                sFileContents = asArgAddress(0).ToUpperInvariant()
                                iSepChr = 0
                                ' The address is hex; spaces inside it are skipped and any other
                                ' character fails the line.
                                sFileContents = GetStringBySeparators(sFileContents, iSepChr, "0123456789ABCDEF", " ", True)
                                If sFileContents Is Nothing Then
                                    LibStructureErrorMsg(iLine)
                                    Return False
                                End If

                                Try
                                    ParsedGrp.FieldIndex = Convert.ToInt32(sFileContents, 16)
                                Catch
                                    LibStructureErrorMsg(iLine)
                                    Return False
                                End Try

                                ' Only the start is checked here; elements past the end of the
                                ' data are disabled when displayed. Hex "FFFFFFFF" converts to -1
                                ' and is rejected.
                                If ParsedGrp.FieldIndex < 0 OrElse ParsedGrp.FieldIndex >= abFileContents.Length Then
                                    LibStructureErrorMsg(iLine)
                                    Return False
                                End If

                                'Parse attribute counts and type
                                Dim asArgBits() As String = asArgAddress(1).Split(asSeparatorsArgBits, StringSplitOptions.RemoveEmptyEntries)
                                If asArgBits.Length = 1 OrElse asArgBits.Length = 2 Then
                                    Dim iLastIndex As Integer = asArgBits.GetUpperBound(0)
                                    ' The last part is read backward from its end: first the
                                    ' optional "!", then the base letter, then the type name. Each
                                    ' step leaves iSepChr on the first character it did not take.
                                    iSepChr = asArgBits(iLastIndex).Length - 1

                                    'Parse whether the values have to be checked against limits
                                    sFileContents = GetStringBySeparatorsBackward(asArgBits(iLastIndex), iSepChr, "!", " ", False)
                                    ' "!" turns on checking against the limits in the info
                                    ' message.
                                    ParsedGrp.FieldIsLimited = sFileContents.Length > 0

                                    'Parse storage base
                                    sFileContents = GetStringBySeparatorsBackward(asArgBits(iLastIndex), iSepChr, "bodh", " ", False)
                                    If sFileContents.Length > 0 Then
                                        Select Case sFileContents
                                            Case "b"
                                                ParsedGrp.FieldBase = 2
                                            Case "o"
                                                ParsedGrp.FieldBase = 8
                                            Case "d"
                                                ParsedGrp.FieldBase = 10
                                            Case "h"
                                                ParsedGrp.FieldBase = 16
                                            Case Else
                                                LibParsingErrorMsg(iLine)
                                                Return False
                                        End Select
                                    End If

                                    'Parse attribute type
                                    sFileContents = GetStringBySeparatorsBackward(asArgBits(iLastIndex).ToUpperInvariant(), iSepChr, "ABCDEFGHIJKLMNOPQRSTUVWXYZ", " ", False)
                                    Select Case sFileContents
                                        Case "SBYTE"
                                            If ParsedGrp.FieldBase = 0 Then ParsedGrp.FieldBase = 10
                                            ParsedGrp.FieldTypeIndex = ENUM_Types.SFC_SByte
                                        Case "BYTE"
                                            If ParsedGrp.FieldBase = 0 Then ParsedGrp.FieldBase = 10
                                            ParsedGrp.FieldTypeIndex = ENUM_Types.SFC_Byte
                                        Case "CHAR"
                                            If ParsedGrp.FieldBase = 0 Then ParsedGrp.FieldBase = 10
                                            ParsedGrp.FieldTypeIndex = ENUM_Types.SFC_Char
                                        ' FLAGS is a Byte shown in hex by default and always
                                        ' limited, so its line needs an info message with allowed
                                        ' values.
                                        Case "FLAGS"
                                            With ParsedGrp
                                                .FieldIsLimited = True
                                                If .FieldBase = 0 Then .FieldBase = 16
                                                .FieldTypeIndex = ENUM_Types.SFC_Byte
                                            End With
                                        Case "SHORT"
                                            If ParsedGrp.FieldBase = 0 Then ParsedGrp.FieldBase = 10
                                            ParsedGrp.FieldTypeIndex = ENUM_Types.SFC_SInteger
                                        Case "USHORT"
                                            If ParsedGrp.FieldBase = 0 Then ParsedGrp.FieldBase = 10
                                            ParsedGrp.FieldTypeIndex = ENUM_Types.SFC_UInteger
                                        Case "WCHAR"
                                            If ParsedGrp.FieldBase = 0 Then ParsedGrp.FieldBase = 10
                                            ParsedGrp.FieldTypeIndex = ENUM_Types.SFC_WChar
                                        Case "INT"
                                            If ParsedGrp.FieldBase = 0 Then ParsedGrp.FieldBase = 10
                                            ParsedGrp.FieldTypeIndex = ENUM_Types.SFC_Int
                                        Case "UINT"
                                            If ParsedGrp.FieldBase = 0 Then ParsedGrp.FieldBase = 10
                                            ParsedGrp.FieldTypeIndex = ENUM_Types.SFC_UInt
                                        Case "FLOAT"
                                            If ParsedGrp.FieldBase = 0 Then ParsedGrp.FieldBase = 10
                                            ParsedGrp.FieldTypeIndex = ENUM_Types.SFC_Float
                                        Case "LONG"
                                            If ParsedGrp.FieldBase = 0 Then ParsedGrp.FieldBase = 10
                                            ParsedGrp.FieldTypeIndex = ENUM_Types.SFC_SLong
                                        Case "ULONG"
                                            If ParsedGrp.FieldBase = 0 Then ParsedGrp.FieldBase = 10
                                            ParsedGrp.FieldTypeIndex = ENUM_Types.SFC_ULong
                                        Case "DOUBLE"
                                            If ParsedGrp.FieldBase = 0 Then ParsedGrp.FieldBase = 10
                                            ParsedGrp.FieldTypeIndex = ENUM_Types.SFC_Double
                                        Case Else
                                            LibParsingErrorMsg(iLine)
                                            Return False
                                    End Select

                                    'Process arguments count
                                    If asArgBits.Length = 1 Then
                                        ' iSepChr >= 0 means characters remain before the type
                                        ' name. They must be digits and spaces giving a positive
                                        ' count; without them the field is a single element.
                                        If iSepChr >= 0 Then
                                            sFileContents = GetStringBySeparatorsBackward(asArgBits(0), iSepChr, "0123456789", " ", True)
                                            If sFileContents Is Nothing OrElse Not Int32.TryParse(sFileContents, ParsedGrp.FieldColumns) OrElse ParsedGrp.FieldColumns <= 0 Then
                                                LibParsingErrorMsg(iLine)
                                                Return False
                                            End If
                                            ParsedGrp.FieldRows = 1
                                        Else
                                            ParsedGrp.FieldColumns = 1
                                            ParsedGrp.FieldRows = 1
                                        End If
                                    Else
                                        ' With a rows part the column count is required, so
                                        ' "3xUSHORT" fails.
                                        If iSepChr >= 0 Then
                                            sFileContents = GetStringBySeparatorsBackward(asArgBits(1), iSepChr, "0123456789", " ", True)
                                            If sFileContents Is Nothing OrElse Not Int32.TryParse(sFileContents, ParsedGrp.FieldColumns) OrElse ParsedGrp.FieldColumns <= 0 Then
                                                LibParsingErrorMsg(iLine)
                                                Return False
                                            End If

                                            'Parse the rows count
                                            iSepChr = 0
                                            sFileContents = GetStringBySeparators(asArgBits(0), iSepChr, "0123456789", " ", True)
                                            ' Example "3x4 USHORT": 3 rows from the first part, 4
                                            ' columns from the second, 12 elements.
                                            If sFileContents Is Nothing OrElse Not Int32.TryParse(sFileContents, ParsedGrp.FieldRows) OrElse ParsedGrp.FieldRows <= 0 Then
                                                LibParsingErrorMsg(iLine)
                                                Return False
                                            End If
                                        Else
                                            LibParsingErrorMsg(iLine)
                                            Return False
                                        End If
                                    End If

                                    'Info message
                                    If asArgsInGroup.Length >= 2 Then
                                        ParsedGrp.InfoMessage = asArgsInGroup(1).Trim()

                                        'Parse annotation if any
                                        If asArgsInGroup.Length = 3 Then
                                            sFileContents = asArgsInGroup(2).TrimStart()
                                            If sFileContents.Length > 0 Then
                                                ' "|" splits the annotation into tooltip lines.
                                                Dim asSplit() As String = sFileContents.Split(asSeparatorsAnnotation, StringSplitOptions.RemoveEmptyEntries)
                                                sFileContents = asSplit(0).TrimEnd()
                                                For iSepChr = 1 To asSplit.GetUpperBound(0)
                                                    sFileContents = sFileContents & vbCrLf & asSplit(iSepChr).Trim()
                                                Next
                                                ParsedGrp.TooltipText = sFileContents
                                            End If
                                        End If
                                    Else
                                        'Limits need an info message
                                        If ParsedGrp.FieldIsLimited Then
                                            LibParsingErrorMsg(iLine)
                                            Return False
                                        End If

                                        'Set info message automatically
                                        ParsedGrp.InfoMessage = "Address 0x" & Hex(ParsedGrp.FieldIndex)
                                    End If

                                    'Append group
                                    lGroups.Add(ParsedGrp)
                                Else
                                    LibParsingErrorMsg(iLine)
                                    Return False
                                End If
                            Else
                                LibParsingErrorMsg(iLine)
                                Return False
                            End If
                        Else
                            LibParsingErrorMsg(iLine)
                            Return False
                        End If
                    End If
                End If
            Next

            'File has been read successfully
            Return True
        Else
            If fileStreamLib IsNot Nothing Then fileStreamLib.Close()

            'Return unsuccessfully
            Return False
        End If
    End Function

    Private Sub LibParsingErrorMsg(ByVal iLine As Integer)
        MsgBox("Data1.lib file cannot be parsed and correctly loaded.", MsgBoxStyle.Critical, "Error parsing file at line " & (iLine + 1))
    End Sub

    Private Sub LibStructureErrorMsg(ByVal iLine As Integer)
        MsgBox("Data1.lib file has a malformed structure and cannot be loaded.", MsgBoxStyle.Critical, "Error parsing file at line " & (iLine + 1))
    End Sub

    ''' <summary>
    ''' Reads forward from iSeparatorChar, collecting characters from strValidChars and skipping
    ''' those in strSkippedChars. On any other character it returns Nothing when isStopEarly is
    ''' set, else it stops with the index left on that character. iSeparatorChar is ByRef so the
    ''' caller carries on from there. strArg must be longer than iSeparatorChar.
    ''' </summary>
    Private Function GetStringBySeparators(ByRef strArg As String, ByRef iSeparatorChar As Integer, ByRef strValidChars As String, ByRef strSkippedChars As String, ByVal isStopEarly As Boolean) As String
        'Declare essential variables
        Dim sValue As String = String.Empty
        Dim sChar As String

        'Search for Token
        Do
            'Read the character
            sChar = strArg.Substring(iSeparatorChar, 1)

            'Add valid character to token
            If strValidChars.Contains(sChar) Then
                sValue &= sChar
            ElseIf Not strSkippedChars.Contains(sChar) Then
                If isStopEarly Then
                    Return Nothing
                Else
                    Exit Do
                End If
            End If

            'Move the search to next character
            iSeparatorChar += 1

        Loop While iSeparatorChar < strArg.Length

        Return sValue
    End Function

    ''' <summary>
    ''' Same as GetStringBySeparators but moving backward, building the token in reading order. The
    ''' index ends at -1 when it reached the start; called there, it returns an empty token.
    ''' </summary>
    Private Function GetStringBySeparatorsBackward(ByRef strArg As String, ByRef iSeparatorChar As Integer, ByRef strValidChars As String, ByRef strSkippedChars As String, ByVal isStopEarly As Boolean) As String
        'Declare essential variables
        Dim sValue As String = String.Empty
        Dim sChar As String

        'Search for Token
        Do While iSeparatorChar >= 0
            'Read the character
            sChar = strArg.Substring(iSeparatorChar, 1)

            'Add valid character to token
            If strValidChars.Contains(sChar) Then
                sValue = sChar & sValue
            ElseIf Not strSkippedChars.Contains(sChar) Then
                If isStopEarly Then
                    Return Nothing
                Else
                    Exit Do
                End If
            End If

            'Move the search to previous character
            iSeparatorChar -= 1

        Loop

        Return sValue
    End Function

    ''' <summary>
    ''' Green when the hash matches an MD5 line, whose name is shown; red when MD5 lines exist but
    ''' none match; black when the definition lists none.
    ''' </summary>
    Private Sub DisplayFileHash()
        If abFileContents IsNot Nothing Then
            'File hash code
            sHash = ByteArrayToHexString(md5.ComputeHash(abFileContents))

            'Check if the hash is a known one ... if so, paint it green
            If dKnownHashes.Count > 0 Then
                For Each kvpKnownHash As KeyValuePair(Of String, String) In dKnownHashes
                    If kvpKnownHash.Value = sHash Then
                        lblMd5.ForeColor = Color.Green
                        lblMd5.Text = kvpKnownHash.Key & " - MD5: " & sHash
                        Return
                    End If
                Next
                'Coloring
                lblMd5.ForeColor = Color.Red
            Else
                'Coloring
                lblMd5.ForeColor = Color.Black
            End If
            'Display hash code
            lblMd5.Text = "MD5: " & sHash
        Else
            sHash = Nothing
            lblMd5.ForeColor = Color.Red
            lblMd5.Text = "Unknown"
        End If
    End Sub

    Private Sub DisplayGroups()
        Dim sTabName As String = String.Empty
        Dim iPage As Integer = 0

        'Start with the first TabPage
        Dim CurrentPage As TabPage = TabControl1.TabPages(0)
        ' Starting far below any page bottom forces a new page for fields that come before the
        ' first TAB line. Halving Integer.MaxValue keeps the sum with the group height from
        ' overflowing. Such a page is named by its number alone, since the tab name is still
        ' empty.
        Dim iRegionTop As Integer = Integer.MaxValue \ 2
        For groupIndex As Integer = 0 To lGroups.Count - 1
            Dim fieldGrp As ParsedGroup = lGroups(groupIndex)

            'Create new page because of the new tab definition
            If fieldGrp.FieldIndex = -1 Then
                ' A TAB line that repeats the current tab name keeps adding to the same page
                ' series.
                If sTabName <> fieldGrp.InfoMessage Then
                    sTabName = fieldGrp.InfoMessage
                    iPage = 1

                    'Initialize new TabPage
                    CurrentPage = New TabPage(sTabName & iPage)
                    iRegionTop = 0

                    'Add the page to TabControl
                    TabControl1.TabPages.Add(CurrentPage)
                End If
            Else
                'Create a new group to box the parsed fields
                Dim FieldGroup As New GroupBox
                ' The group's Tag is its index in lGroups; the validation handlers use it to find
                ' a box's definition.
                FieldGroup.Tag = groupIndex
                FieldGroup.Text = " " & fieldGrp.InfoMessage & " "

                'Calculate the width of the TextBoxes
                Dim iBoxWidth As Integer
                If fieldGrp.FieldBase = 10 Then
                    iBoxWidth = aiTextBoxDecimalWidths(fieldGrp.FieldTypeIndex)
                Else
                    iBoxWidth = aiTypeByteWidths(fieldGrp.FieldTypeIndex)
                    Select Case fieldGrp.FieldBase
                        Case 2
                            iBoxWidth *= aiTextBoxTextWidths(0)
                        Case 8
                            iBoxWidth *= aiTextBoxTextWidths(1)
                        Case 16
                            iBoxWidth *= aiTextBoxTextWidths(2)
                    End Select
                End If

                'Loop through the rows
                For iRow As Integer = 0 To fieldGrp.FieldRows - 1
                    'Loop through the columns
                    For iColumn As Integer = 0 To fieldGrp.FieldColumns - 1
                        Dim fieldTextBox As New TextBox
                        With fieldTextBox
                            'Assign field index
                            .Tag = iColumn + iRow * fieldGrp.FieldColumns

                            'Adjust field's position and size
                            .SetBounds(iColumn * iBoxWidth + 8, (iRow + 1) * iTextBoxHeight, iBoxWidth, iTextBoxHeight)
                            .ForeColor = aColorTextBoxTexts(fieldGrp.FieldTypeIndex)

                            'Center-align text in box
                            .TextAlign = HorizontalAlignment.Center
                        End With

                        ' Boxes whose value cannot be shown, that run past the end of the data or
                        ' that break the field's limits are grayed and disabled. They get no
                        ' validation handlers, so they are never written.
                        If SetTextboxPropertiesSuccessfully(fieldTextBox, fieldGrp) Then
                            If fieldTextBox.TextLength = 0 Then fieldTextBox.BackColor = ColorEmptyBox

                            AddHandler fieldTextBox.Validating, AddressOf TextBox_Validating
                            AddHandler fieldTextBox.Validated, AddressOf TextBox_Validated
                        Else
                            'Disable and gray those fields which are not recognized
                            fieldTextBox.BackColor = ColorDisabledBox
                            fieldTextBox.Enabled = False
                        End If

                        'Add the textbox to the groupbox
                        FieldGroup.Controls.Add(fieldTextBox)
                    Next
                Next

                ' Boxes start one box height down, leaving the top row for the group caption; the
                ' extra 8 pixels are a bottom margin.
                FieldGroup.Size = New Size(CurrentPage.Width - 16, (fieldGrp.FieldRows + 1) * iTextBoxHeight + 8)

                'Add a new page if the actual one is full
                If iRegionTop + 16 + FieldGroup.Height >= CurrentPage.Height Then
                    iPage += 1

                    'Create a new TabPage with an incremented name
                    CurrentPage = New TabPage(sTabName & iPage)
                    iRegionTop = 0

                    'Add the page to TabControl
                    TabControl1.TabPages.Add(CurrentPage)
                End If

                'Add top distance from the last added control
                iRegionTop += 8

                FieldGroup.Location = New Point(8, iRegionTop)
                CurrentPage.Controls.Add(FieldGroup)

                If fieldGrp.TooltipText IsNot Nothing Then
                    'Add annotations as tooltips
                    ToolTip1.SetToolTip(FieldGroup, fieldGrp.TooltipText)
                End If

                iRegionTop += FieldGroup.Height
            End If
        Next
    End Sub

    ''' <summary>
    ''' Shows the box's element from abFileContents. Returns False when the element's bytes pass the
    ''' end of the data, when a character is a control character, or when a limited field holds a
    ''' value its limits do not allow.
    ''' </summary>
    Private Function SetTextboxPropertiesSuccessfully(ByRef fieldTextBox As TextBox, ByRef fieldGrp As ParsedGroup) As Boolean
        'TextBox index is needed to determine the beginning of the bytes to be read
        Dim iValueIndex As Integer = DirectCast(fieldTextBox.Tag, Integer)

        Dim iTypeWidth As Integer = aiTypeByteWidths(fieldGrp.FieldTypeIndex)
        ' Element index times type width gives the byte offset from the field start.
        iValueIndex = fieldGrp.FieldIndex + iValueIndex * iTypeWidth

        If iValueIndex + iTypeWidth <= abFileContents.Length Then
            Dim sValue As String = Nothing

            If fieldGrp.FieldBase = 10 Then
                Select Case fieldGrp.FieldTypeIndex
                    Case ENUM_Types.SFC_SByte
                        sValue = GetByteToSByte(abFileContents(iValueIndex)).ToString(Globalization.CultureInfo.InvariantCulture)
                    Case ENUM_Types.SFC_Byte
                        sValue = abFileContents(iValueIndex).ToString(Globalization.CultureInfo.InvariantCulture)
                    Case ENUM_Types.SFC_Char
                        Dim bCharCode As Byte = abFileContents(iValueIndex)
                        ' Zero shows as an empty box; Convert.ToChar maps each byte to the code
                        ' point of the same number.
                        If bCharCode > 0 Then
                            'Value cannot be a non-printable character
                            Dim chValue As Char = Convert.ToChar(bCharCode)
                            If Char.IsControl(chValue) Then
                                Return False
                            End If
                            sValue = chValue.ToString()
                        Else
                            'Null characters are shown empty
                            sValue = String.Empty
                        End If
                    Case ENUM_Types.SFC_SInteger
                        sValue = BitConverter.ToInt16(abFileContents, iValueIndex).ToString(Globalization.CultureInfo.InvariantCulture)
                    Case ENUM_Types.SFC_UInteger
                        sValue = BitConverter.ToUInt16(abFileContents, iValueIndex).ToString(Globalization.CultureInfo.InvariantCulture)
                    Case ENUM_Types.SFC_WChar
                        Dim cUnicodeChar As Char = BitConverter.ToChar(abFileContents, iValueIndex)
                        If Not Char.IsControl(cUnicodeChar) Then
                            sValue = cUnicodeChar.ToString()
                        Else
                            'Value cannot be a non-printable character
                            Return False
                        End If
                    Case ENUM_Types.SFC_Int
                        sValue = BitConverter.ToInt32(abFileContents, iValueIndex).ToString(Globalization.CultureInfo.InvariantCulture)
                    Case ENUM_Types.SFC_UInt
                        sValue = BitConverter.ToUInt32(abFileContents, iValueIndex).ToString(Globalization.CultureInfo.InvariantCulture)
                    Case ENUM_Types.SFC_Float
                        sValue = BitConverter.ToSingle(abFileContents, iValueIndex).ToString("R", Globalization.CultureInfo.InvariantCulture)
                    Case ENUM_Types.SFC_SLong
                        sValue = BitConverter.ToInt64(abFileContents, iValueIndex).ToString(Globalization.CultureInfo.InvariantCulture)
                    Case ENUM_Types.SFC_ULong
                        sValue = BitConverter.ToUInt64(abFileContents, iValueIndex).ToString(Globalization.CultureInfo.InvariantCulture)
                    Case ENUM_Types.SFC_Double
                        sValue = BitConverter.ToDouble(abFileContents, iValueIndex).ToString("R", Globalization.CultureInfo.InvariantCulture)
                End Select
            Else
                'Converting the file binary values to the field's base
                Select Case iTypeWidth
                    Case 1
                        sValue = Convert.ToString(abFileContents(iValueIndex), fieldGrp.FieldBase)
                    Case 2
                        sValue = Convert.ToString(BitConverter.ToUInt16(abFileContents, iValueIndex), fieldGrp.FieldBase)
                    Case 4
                        sValue = Convert.ToString(BitConverter.ToUInt32(abFileContents, iValueIndex), fieldGrp.FieldBase)
                    Case 8
                        ' Convert.ToString has no base overload for UInt64. For bases other than
                        ' 10 it writes a negative Int64 as its two's-complement bits, which gives
                        ' the same digits as the unsigned value.
                        sValue = Convert.ToString(BitConverter.ToInt64(abFileContents, iValueIndex), fieldGrp.FieldBase)
                End Select

                'Hexadecimal letters in uppercase
                sValue = sValue.ToUpperInvariant()
            End If

            If Not fieldGrp.FieldIsLimited OrElse IsWithinLimits(sValue, fieldGrp) Then
                fieldTextBox.Text = sValue
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Example: 200 becomes -56.
    ''' </summary>
    Private Function GetByteToSByte(ByVal b As Byte) As SByte
        Dim iValue As Integer = b

        If iValue <= SByte.MaxValue Then
            Return CSByte(iValue)
        Else
            Return CSByte(iValue - 256)
        End If
    End Function

    'Check the input before leaving the TextBox
    Private Sub TextBox_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        Dim txtBox As TextBox = CType(sender, TextBox)

        'The GroupBox's Tag is the index of the parsed group
        Dim iGroupIndex As Integer = DirectCast(txtBox.Parent.Tag, Integer)

        'Save text in storing variable
        Dim sText As String = txtBox.Text

        ' Hex letters are checked and kept in uppercase, as they are shown; other text, such as
        ' NaN or a lowercase character, is checked and stored as typed.
        If lGroups(iGroupIndex).FieldBase <> 10 Then sText = sText.ToUpperInvariant()
        txtBox.Text = sText

        If SetDataBoxIntoFile(txtBox, lGroups(iGroupIndex), True) Then
            If txtBox.Text.Length > 0 Then
                txtBox.BackColor = SystemColors.Window
            Else
                txtBox.BackColor = ColorEmptyBox
            End If
        Else
            txtBox.BackColor = ColorDataError
            'Cancel input
            e.Cancel = True
        End If
    End Sub

    'Store the TextBox input
    Private Sub TextBox_Validated(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim txtBox As TextBox = CType(sender, TextBox)

        'The GroupBox's Tag is the index of the parsed group
        Dim iGroupIndex As Integer = DirectCast(txtBox.Parent.Tag, Integer)

        SetDataBoxIntoFile(txtBox, lGroups(iGroupIndex), False)
    End Sub

    ''' <summary>
    ''' Converts the box text into the bytes of the field's type. When bCheckOnly is True the
    ''' text is only checked; otherwise its bytes replace the element in abFileContents. Returns
    ''' False on text that does not parse, does not fit the type or breaks the limits.
    ''' </summary>
    Private Function SetDataBoxIntoFile(ByRef txtDataBox As TextBox, ByRef lstGroup As ParsedGroup, ByVal bCheckOnly As Boolean) As Boolean
        'Determine the type which the data box actually stores
        Dim dataType As ENUM_Types
        Dim abBytesNeeded() As Byte

        ' Outside base 10 the text is read as an unsigned number of the same width, so a float
        ' edited in hex sets its raw bits. Example: FLOAT in base h, "3F800000" stores 1.0.
        If lstGroup.FieldBase = 10 Then
            dataType = lstGroup.FieldTypeIndex
        Else
            Select Case aiTypeByteWidths(lstGroup.FieldTypeIndex)
                Case 1
                    dataType = ENUM_Types.SFC_Byte
                Case 2
                    dataType = ENUM_Types.SFC_UInteger
                Case 4
                    dataType = ENUM_Types.SFC_UInt
                Case 8
                    dataType = ENUM_Types.SFC_ULong
            End Select
        End If

        'Store the data into a byte array
        abBytesNeeded = Nothing

        Select Case dataType
            Case ENUM_Types.SFC_SByte
                Dim bByteStored As SByte
                Try
                    bByteStored = Convert.ToSByte(txtDataBox.Text, lstGroup.FieldBase)
                Catch
                    Return False
                End Try
                abBytesNeeded = {GetSByteToByte(bByteStored)}

            Case ENUM_Types.SFC_Byte
                Dim bByteStored As Byte
                Try
                    bByteStored = Convert.ToByte(txtDataBox.Text, lstGroup.FieldBase)
                Catch
                    Return False
                End Try
                abBytesNeeded = {bByteStored}

            Case ENUM_Types.SFC_Char
                Select Case txtDataBox.Text.Length
                    Case 0
                        ' New Byte(0) {} holds one zero byte, so clearing a CHAR box writes zero,
                        ' matching how zero is shown.
                        abBytesNeeded = New Byte(0) {}
                    Case 1
                        ' Latin-1 gives back the byte that the box shows, as Convert.ToChar read it.
                        abBytesNeeded = Encoding.GetEncoding("iso-8859-1").GetBytes(txtDataBox.Text)
                    Case Else
                        Return False
                End Select

            Case ENUM_Types.SFC_SInteger
                Dim sIntStored As Int16
                Try
                    sIntStored = Convert.ToInt16(txtDataBox.Text, lstGroup.FieldBase)
                Catch
                    Return False
                End Try
                abBytesNeeded = BitConverter.GetBytes(sIntStored)

            Case ENUM_Types.SFC_UInteger
                Dim uiWordStored As UInt16
                Try
                    uiWordStored = Convert.ToUInt16(txtDataBox.Text, lstGroup.FieldBase)
                Catch
                    Return False
                End Try
                abBytesNeeded = BitConverter.GetBytes(uiWordStored)

            Case ENUM_Types.SFC_WChar
                If txtDataBox.Text.Length = 1 Then
                    ' The byte order matches BitConverter, which reads the value back with
                    ' BitConverter.ToChar.
                    If BitConverter.IsLittleEndian Then
                        abBytesNeeded = Encoding.Unicode.GetBytes(txtDataBox.Text)
                    Else
                        abBytesNeeded = Encoding.BigEndianUnicode.GetBytes(txtDataBox.Text)
                    End If
                Else
                    Return False
                End If

            Case ENUM_Types.SFC_Int
                Dim iIntStored As Int32
                Try
                    iIntStored = Convert.ToInt32(txtDataBox.Text, lstGroup.FieldBase)
                Catch
                    Return False
                End Try
                abBytesNeeded = BitConverter.GetBytes(iIntStored)

            Case ENUM_Types.SFC_UInt
                Dim uiUIntStored As UInt32
                Try
                    uiUIntStored = Convert.ToUInt32(txtDataBox.Text, lstGroup.FieldBase)
                Catch
                    Return False
                End Try
                abBytesNeeded = BitConverter.GetBytes(uiUIntStored)

            Case ENUM_Types.SFC_Float
                Dim fSingleStored As Single
                Try
                    fSingleStored = Single.Parse(txtDataBox.Text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture)
                Catch
                    Return False
                End Try
                abBytesNeeded = BitConverter.GetBytes(fSingleStored)

            Case ENUM_Types.SFC_SLong
                Dim lnLongStored As Int64
                Try
                    lnLongStored = Convert.ToInt64(txtDataBox.Text, lstGroup.FieldBase)
                Catch
                    Return False
                End Try
                abBytesNeeded = BitConverter.GetBytes(lnLongStored)

            Case ENUM_Types.SFC_ULong
                Dim ulnULongStored As UInt64
                Try
                    ulnULongStored = Convert.ToUInt64(txtDataBox.Text, lstGroup.FieldBase)
                Catch
                    Return False
                End Try
                abBytesNeeded = BitConverter.GetBytes(ulnULongStored)

            Case ENUM_Types.SFC_Double
                Dim nNumericStored As Double
                Try
                    nNumericStored = Double.Parse(txtDataBox.Text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture)
                Catch
                    Return False
                End Try
                abBytesNeeded = BitConverter.GetBytes(nNumericStored)

        End Select

        'Check against the limits if required
        If lstGroup.FieldIsLimited Then
            If Not IsWithinLimits(txtDataBox.Text, lstGroup) Then
                Return False
            End If
        End If

        'Store the bytes in the data array
        If Not bCheckOnly Then
            Dim iDisplayedIndex As Integer = DirectCast(txtDataBox.Tag, Integer)
            Dim typeWidth As Integer = aiTypeByteWidths(lstGroup.FieldTypeIndex)
            iDisplayedIndex = lstGroup.FieldIndex + iDisplayedIndex * typeWidth

            ' BitConverter writes in the machine's byte order, the same order used when reading,
            ' so values round-trip.
            For bytesBitIndex As Integer = 0 To typeWidth - 1
                abFileContents(iDisplayedIndex + bytesBitIndex) = abBytesNeeded(bytesBitIndex)
            Next
        End If

        Return True
    End Function

    ''' <summary>
    ''' Checks a value against the limits written in brackets in the group's info message. Returns
    ''' False when the message holds no limits at all, so a limited field needs at least one
    ''' bracketed value.
    ''' </summary>
    Private Function IsWithinLimits(ByRef sText As String, ByRef lstGroup As ParsedGroup) As Boolean
        Dim iSepChr As Integer
        Dim iBracketsOpen As Integer
        Dim sSelectedString As String = String.Empty
        Dim sChar As String
        Dim iChr As Integer
        Dim sBase As String
        Dim sSpecialChars As String
        Dim iType As Integer
        Dim storedList As List(Of String)

        'Character fields accept only the characters written between the brackets
        If lstGroup.FieldTypeIndex = ENUM_Types.SFC_Char OrElse lstGroup.FieldTypeIndex = ENUM_Types.SFC_WChar Then
            For iChr = 0 To lstGroup.InfoMessage.Length - 1
                sChar = lstGroup.InfoMessage.Substring(iChr, 1)

                If sChar = "[" Then
                    iSepChr += 1
                    If iSepChr > 1 Then Return False
                ElseIf sChar = "]" Then
                    iSepChr -= 1
                    If iSepChr < 0 Then Return False
                ElseIf iSepChr = 1 Then
                    sSelectedString &= sChar
                End If
            Next

            ' String.Contains returns True for an empty input, so an empty character box passes
            ' whenever the brackets are balanced. Nested or unbalanced brackets reject every
            ' value.
            Return iSepChr = 0 AndAlso sSelectedString.Contains(sText)
        Else
            'Valid digits of the field
            sBase = Nothing
            If lstGroup.FieldBase = 10 Then
                Select Case lstGroup.FieldTypeIndex
                    Case ENUM_Types.SFC_SByte, ENUM_Types.SFC_SInteger, ENUM_Types.SFC_Int, ENUM_Types.SFC_SLong
                        sBase = "-0123456789"
                    Case ENUM_Types.SFC_Byte, ENUM_Types.SFC_UInteger, ENUM_Types.SFC_UInt, ENUM_Types.SFC_ULong
                        sBase = "0123456789"
                    Case ENUM_Types.SFC_Float, ENUM_Types.SFC_Double
                        sBase = "-0123456789.Ee"
                End Select
            Else
                ' Digits for bases 2, 8 and 16 are the first FieldBase characters, so hex limits
                ' must use uppercase letters.
                sBase = "0123456789ABCDEF".Substring(0, lstGroup.FieldBase)
            End If

            'Characters of the range keyword
            sSpecialChars = "TOto"

            storedList = New List(Of String)

            'Character types: 0 open bracket, 1 close bracket, 2 digit, 3 keyword character, 4 other
            iType = 4
            For iChr = 0 To lstGroup.InfoMessage.Length - 1
                sChar = lstGroup.InfoMessage.Substring(iChr, 1)

                If sChar = "[" Then
                    iSepChr = 0
                ElseIf sChar = "]" Then
                    iSepChr = 1
                ElseIf sBase.Contains(sChar) Then
                    iSepChr = 2
                ElseIf sSpecialChars.Contains(sChar) Then
                    iSepChr = 3
                Else
                    iSepChr = 4
                End If

                ' A token ends whenever the character class changes. Digits and keyword letters
                ' are only collected while exactly one bracket is open, so text outside brackets
                ' never becomes a limit.
                If iSepChr <> iType Then
                    'Store the finished token
                    If sSelectedString.Length > 0 Then
                        ' A token equal to the input accepts it at once, so single values can be
                        ' listed beside ranges. Example: "[0 1 5 to 9]" accepts 1 and 7 but not 3.
                        If sSelectedString = sText Then Return True
                        storedList.Add(sSelectedString)
                        sSelectedString = String.Empty
                    End If

                    Select Case iSepChr
                        Case 0
                            iBracketsOpen += 1
                            iType = iSepChr
                        Case 1
                            iBracketsOpen -= 1
                            iType = iSepChr
                        Case 2
                            If iBracketsOpen = 1 Then
                                sSelectedString &= sChar
                                iType = iSepChr
                            End If
                        Case 3
                            If iBracketsOpen = 1 Then
                                sSelectedString &= sChar
                                iType = iSepChr
                            End If
                        Case 4
                            iType = iSepChr
                    End Select
                Else
                    ' Two brackets of the same kind in a row reject the value.
                    Select Case iType
                        Case 0
                            Return False
                        Case 1
                            Return False
                        Case 2
                            sSelectedString &= sChar
                        Case 3
                            sSelectedString &= sChar
                    End Select
                End If
            Next

            'Check the ranges
            If storedList.Count > 0 Then
                ' The keyword can only sit between two limits, so only inner tokens are tested.
                ' Each "to" compares the value with its neighbours in either order: "[10 to 5]"
                ' accepts 7.
                For iChr = 1 To storedList.Count - 2
                    sSelectedString = storedList(iChr).ToUpperInvariant()
                    If sSelectedString = "TO" Then
                        ' Type indexes come in threes, as the width and colour tables show:
                        ' remainder 0 is a signed type, 1 an unsigned one and 2 the char or
                        ' floating type. Limits are parsed in the field's own base.
                        iSepChr = lstGroup.FieldTypeIndex Mod 3

                        If iSepChr = 0 Then
                            'Signed values
                            Dim lnValue As Int64
                            Try
                                lnValue = Convert.ToInt64(sText, lstGroup.FieldBase)
                            Catch
                                Return False
                            End Try
                            Dim lnLimit1 As Int64
                            Try
                                lnLimit1 = Convert.ToInt64(storedList(iChr - 1), lstGroup.FieldBase)
                            Catch
                                Return False
                            End Try
                            Dim lnLimit2 As Int64
                            Try
                                lnLimit2 = Convert.ToInt64(storedList(iChr + 1), lstGroup.FieldBase)
                            Catch
                                Return False
                            End Try

                            If lnValue >= lnLimit1 AndAlso lnValue <= lnLimit2 OrElse lnValue >= lnLimit2 AndAlso lnValue <= lnLimit1 Then Return True
                        ElseIf iSepChr = 1 Then
                            'Unsigned values
                            Dim ulnValue As UInt64
                            Try
                                ulnValue = Convert.ToUInt64(sText, lstGroup.FieldBase)
                            Catch
                                Return False
                            End Try
                            Dim ulnLimit1 As UInt64
                            Try
                                ulnLimit1 = Convert.ToUInt64(storedList(iChr - 1), lstGroup.FieldBase)
                            Catch
                                Return False
                            End Try
                            Dim ulnLimit2 As UInt64
                            Try
                                ulnLimit2 = Convert.ToUInt64(storedList(iChr + 1), lstGroup.FieldBase)
                            Catch
                                Return False
                            End Try

                            If ulnValue >= ulnLimit1 AndAlso ulnValue <= ulnLimit2 OrElse ulnValue >= ulnLimit2 AndAlso ulnValue <= ulnLimit1 Then Return True
                        ElseIf lstGroup.FieldBase = 10 Then
                            'Floating point values
                            Dim nValue As Double
                            Try
                                nValue = Convert.ToDouble(sText, Globalization.CultureInfo.InvariantCulture)
                            Catch
                                Return False
                            End Try
                            Dim nLimit1 As Double
                            Try
                                nLimit1 = Convert.ToDouble(storedList(iChr - 1), Globalization.CultureInfo.InvariantCulture)
                            Catch
                                Return False
                            End Try
                            Dim nLimit2 As Double
                            Try
                                nLimit2 = Convert.ToDouble(storedList(iChr + 1), Globalization.CultureInfo.InvariantCulture)
                            Catch
                                Return False
                            End Try

                            If nValue >= nLimit1 AndAlso nValue <= nLimit2 OrElse nValue >= nLimit2 AndAlso nValue <= nLimit1 Then Return True
                        Else
                            Return False
                        End If
                    End If
                Next
            End If

            Return False
        End If
    End Function

    ''' <summary>
    ''' Example: -56 becomes 200, the same bits.
    ''' </summary>
    Private Function GetSByteToByte(ByVal b As SByte) As Byte
        Dim iValue As Integer = b

        'Keep the bit values
        If iValue >= 0 Then
            Return CByte(iValue)
        Else
            Return CByte(iValue + 256)
        End If
    End Function

    Private Sub ResetForm()
        'Empty stored parsed data
        sHash = Nothing
        dKnownHashes.Clear()
        abFileContents = Nothing
        lGroups = Nothing
        ClearTabsFromPreviousDisplay()
    End Sub

    Private Sub ClearTabsFromPreviousDisplay()
        'Initialize a value of current tabs count
        Dim iTabsCount As Integer = TabControl1.TabPages.Count

        'Clean tabs from previous display if any
        If iTabsCount > 1 Then
            Do
                iTabsCount -= 1
                'Disposing a page removes it and frees its boxes
                TabControl1.TabPages(iTabsCount).Dispose()
            Loop While iTabsCount <> 1

            'Remove tooltips for previous tabs
            ToolTip1.RemoveAll()
            'Set the tooltips of the main page again
            SetupTooltips()
        End If
    End Sub

    Private Function SaveLibFileContents() As Boolean
        'Save the data file to disk
        If abFileContents IsNot Nothing Then
            Dim fileStreamArray As FileStream = Nothing
            ' FileMode.Open does not truncate. The array has the length read at load, so the write
            ' covers the whole file as loaded.
            If WriteToFile(fileStreamArray, sFilePath) Then
                'Create a BinaryWriter object from the FileStream
                Using writerArray As New BinaryWriter(fileStreamArray)
                    writerArray.Write(abFileContents)
                End Using
                'Close the FileStream
                fileStreamArray.Close()

                'Data written successfully
                Return True
            End If
            'Close the FileStream
            If fileStreamArray IsNot Nothing Then fileStreamArray.Close()
        End If

        'Data written unsuccessfully
        Return False
    End Function

    Private Function WriteToFile(ByRef fileStream As FileStream, ByRef sFilePath As String) As Boolean
        If File.Exists(sFilePath) Then
            Try
                'Open the stream for writing
                fileStream = New FileStream(sFilePath, FileMode.Open, FileAccess.Write)
            Catch
                MsgBox("File cannot be opened!" & vbCrLf & "Make sure that the file is not used by another program.", MsgBoxStyle.Critical, "Error opening file: " & sFilePath)
                Return False
            End Try
        Else
            MsgBox("File is not existent!" & vbCrLf & "It seems that it was moved after the program was executed.", MsgBoxStyle.Critical, "Error opening file: " & sFilePath)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Uses abFileContents as scratch space: fills it with 255, then clears each byte a field
    ''' covers, so a byte found already cleared is covered again. The count is the number of extra
    ''' fields: three fields on 0x20 give "Addr: 20(2)".
    ''' </summary>
    Private Function GetOverlappingBytesReport() As String
        'Fill the array in blocks of 4 bytes
        Dim iArrayBytesCount As Integer = (abFileContents.GetUpperBound(0) >> 2 << 2) - 1
        Dim iArrayIndex As Integer

        For iArrayIndex = 0 To iArrayBytesCount Step 4
            abFileContents(iArrayIndex) = 255
            abFileContents(iArrayIndex + 1) = 255
            abFileContents(iArrayIndex + 2) = 255
            abFileContents(iArrayIndex + 3) = 255
        Next
        For iArrayIndex = iArrayIndex To abFileContents.GetUpperBound(0)
            abFileContents(iArrayIndex) = 255
        Next

        'Addresses covered by more than one field
        Dim sdOverlaps As New SortedDictionary(Of Integer, Integer)

        'Mark the bytes covered by each field
        For Each dataContainer As ParsedGroup In lGroups
            ' Tab entries have FieldColumns 0, so they cover no bytes.
            iArrayBytesCount = dataContainer.FieldColumns * dataContainer.FieldRows * aiTypeByteWidths(dataContainer.FieldTypeIndex)
            ' Bytes past the end of the data are not counted.
            For iArrayIndex = dataContainer.FieldIndex To Math.Min(dataContainer.FieldIndex + iArrayBytesCount, abFileContents.Length) - 1
                If abFileContents(iArrayIndex) = 0 Then
                    If sdOverlaps.ContainsKey(iArrayIndex) Then
                        sdOverlaps(iArrayIndex) += 1
                    Else
                        sdOverlaps.Add(iArrayIndex, 1)
                    End If
                Else
                    abFileContents(iArrayIndex) = 0
                End If
            Next
        Next

        'Initialize builder to append text
        Dim sbReport As New StringBuilder

        sbReport.AppendLine("Bytes covered by more than one field: " & sdOverlaps.Count & ".")

        'List the addresses
        If sdOverlaps.Count > 0 Then
            sbReport.AppendLine()
            iArrayBytesCount = 0
            For Each kvpOverlap As KeyValuePair(Of Integer, Integer) In sdOverlaps
                sbReport.Append("Addr: ")
                sbReport.Append(Hex(kvpOverlap.Key))
                sbReport.Append("("c)
                sbReport.Append(kvpOverlap.Value)
                sbReport.Append(")"c)

                'Add new line after 5 entries
                iArrayBytesCount += 1
                If iArrayBytesCount = 5 Then
                    sbReport.AppendLine()
                    iArrayBytesCount = 0
                End If
            Next
        End If

        Return sbReport.ToString()
    End Function

    Private Sub ShowWaitCursor()
        'Show wait cursor until process is complete
        Cursor = Cursors.WaitCursor
    End Sub

    Private Sub ShowDefaultCursor()
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Copies the data file as loaded into a Caches folder beside the definition file, or the
    ''' current directory when that path has no folder. The copy is named after the data file with
    ''' the known version name as extension, or "Unknown". Example: "cfg\data1.lib", "data1.low",
    ''' known name "v2" gives "cfg\Caches\data1.v2". An existing copy is kept, so undo returns to
    ''' the first copy made for that version.
    ''' </summary>
    Private Function CopyLowToNewPath() As Boolean
        Dim sTempDestFolder As String

        'Put the copy in a Caches folder beside the definition file
        If sFileNameLib.Contains(Path.DirectorySeparatorChar) Then
            sTempDestFolder = sFileNameLib.Substring(0, sFileNameLib.LastIndexOf(Path.DirectorySeparatorChar) + 1) & "Caches" & Path.DirectorySeparatorChar

            'Create a directory called Caches if does not exist
            If Not Directory.Exists(sTempDestFolder) Then
                Directory.CreateDirectory(sTempDestFolder)
            End If
        Else
            sTempDestFolder = String.Empty
        End If

        'Combine with the data file's name without extension
        sTempDestFolder &= Path.GetFileNameWithoutExtension(sFilePath) & "."

        'Use the name of the known hash as extension
        If dKnownHashes.Count > 0 Then
            For Each kvpKnownHash As KeyValuePair(Of String, String) In dKnownHashes
                If kvpKnownHash.Value = sHash Then
                    sTempDestFolder &= kvpKnownHash.Key
                End If
            Next
        End If
        'Fix unspecified extension
        If sTempDestFolder.EndsWith(".", StringComparison.Ordinal) Then sTempDestFolder &= "Unknown"

        ' Remember the location of the copy before making it, so that undo reports a copy that
        ' failed instead of reloading as if it had restored it.
        sLowFileCopy = sTempDestFolder

        If Not File.Exists(sTempDestFolder) Then
            Try
                File.Copy(sFilePath, sTempDestFolder)
            Catch
                Return False
            End Try
        End If

        Return True
    End Function

    ''' <summary>
    ''' Replaces the data file with the cached copy. Returns True without copying when no copy was
    ''' tried, and False, forgetting the copy, when the copy has gone or could not be made.
    ''' </summary>
    Private Function RestoreLowFromCachedLoc() As Boolean
        If sLowFileCopy IsNot Nothing Then
            If File.Exists(sLowFileCopy) Then
                If File.Exists(sFilePath) Then
                    Try
                        File.Delete(sFilePath)
                        File.Copy(sLowFileCopy, sFilePath)
                    Catch ex As Exception
                        Return False
                    End Try
                End If
            Else
                'Forget the copy and return fail if the copied file does not exist
                sLowFileCopy = Nothing
                Return False
            End If
        End If
        Return True
    End Function

#End Region

#Region "Events"

    ''' <summary>
    ''' The backup is only taken here, so undo returns to the file as found at startup.
    ''' </summary>
    Private Sub Me_Load(sender As Object, e As EventArgs) Handles Me.Load
        'Initialize variables
        InitVariables()
        SetupTooltips()

        Me.Text = Application.ProductName & " " & Application.ProductVersion
        GroupBox1.Text = sFilePath

        If ReloadLibContents() Then
            CopyLowToNewPath()
        End If

        bFormLoaded = True
    End Sub

    Private Sub frmMain_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' Group widths follow the page width, so the pages are rebuilt. Values come from
        ' abFileContents, which already holds validated edits, so no edit is lost. Minimized
        ' windows are skipped.
        If bFormLoaded AndAlso lGroups IsNot Nothing AndAlso WindowState <> FormWindowState.Minimized Then
            ShowWaitCursor()
            ClearTabsFromPreviousDisplay()
            DisplayGroups()
            ShowDefaultCursor()
        End If
    End Sub

    Private Sub bttSave_Click(sender As Object, e As EventArgs) Handles bttSave.Click
        Dim bSaved As Boolean = SaveLibFileContents()
        ' The hash label is refreshed from memory after every save attempt.
        DisplayFileHash()
        If bSaved Then
            MsgBox("File saved successfully: " & sFilePath, MsgBoxStyle.Information)
        End If
    End Sub

    Private Sub bttUndo_Click(sender As Object, e As EventArgs) Handles bttUndo.Click
        If RestoreLowFromCachedLoc() Then
            ' The handler does not use its arguments.
            bttReload_Click(Nothing, Nothing)
        Else
            MsgBox("The original file could not be restored!", MsgBoxStyle.Critical)
        End If
    End Sub

    Private Sub bttReload_Click(sender As Object, e As EventArgs) Handles bttReload.Click
        ShowWaitCursor()
        ResetForm()
        Dim bReloaded As Boolean = ReloadLibContents()
        ShowDefaultCursor()
        If bReloaded Then
            MsgBox("Files reloaded successfully:" & vbCrLf & sFilePath & vbCrLf & sFileNameLib, MsgBoxStyle.Information)
        End If
    End Sub

    Private Sub bttCheck_Click(sender As Object, e As EventArgs) Handles bttCheck.Click
        'Nothing to check when the data or definition file failed to load
        If abFileContents Is Nothing OrElse lGroups Is Nothing Then Return
        ShowWaitCursor()
        ' The report overwrites the loaded contents, so both files are reloaded from disk
        ' afterwards and unsaved edits are lost.
        Dim sReport As String = GetOverlappingBytesReport()
        ResetForm()
        ReloadLibContents()
        ShowDefaultCursor()
        MsgBox(sReport & vbCrLf & sFileNameLib, MsgBoxStyle.Exclamation)
    End Sub

    Private Sub frmMain_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        ' md5 is created in InitVariables.
        md5.Dispose()
    End Sub

#End Region

    'A parsed line of the definition file
    Private NotInheritable Class ParsedGroup
        ''' <summary>
        ''' Start byte of the field, or -1 for an entry that opens a tab named by InfoMessage.
        ''' </summary>
        Public FieldIndex As Integer
        ''' <summary>
        ''' Columns per row.
        ''' </summary>
        Public FieldColumns As Integer
        ''' <summary>
        ''' Rows.
        ''' </summary>
        Public FieldRows As Integer
        ''' <summary>
        ''' True when values are checked against the bracketed limits in InfoMessage.
        ''' </summary>
        Public FieldIsLimited As Boolean
        ''' <summary>
        ''' 2, 8, 10 or 16.
        ''' </summary>
        Public FieldBase As Integer
        ''' <summary>
        ''' Index into the type tables set up in InitVariables.
        ''' </summary>
        Public FieldTypeIndex As ENUM_Types
        Public InfoMessage As String
        Public TooltipText As String
    End Class

End Class
