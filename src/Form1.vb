''' <summary>
''' Rewrites a flight simulator's scenery.cfg to add or remove two Pridavia scenery areas, driven by
''' the command line as soon as the form loads. Button1_Click reads a folder, a mode letter and an
''' install path from the arguments. ReadINIfile then has ConvertINIfile make a CRLF copy of the
''' file and parses that copy into the shared CFGfile arrays. UninstallArea and InstallArea edit
''' those arrays in memory, and WriteINIfile writes them to a new file that replaces the original.
''' The arrays are the only state these steps share, so parsing must come before any edit and
''' writing after all of them.
''' </summary>
Public Class Form1
    ' Version 6 - 08 Jan 12 - creating this to uninstall existing areas so can repair a screwed up install
    Dim FileIn As Integer
    Dim FileOut As Integer
    Dim InputParamString As String
    Dim PathToFile As String
    Dim InstallPath As String
    Dim SceneryPathName As String
    Dim SceneryBackupPathName As String
    Dim SceneryTempPathName As String
    Dim Abort As Boolean
    ''' <summary>
    ''' Reset to False at the start of each run; when True, the message boxes it gates show the
    ''' parsed values.
    ''' </summary>
    Dim Testing As Boolean
    ''' <summary>
    ''' Section names in file order, 1-based, at most 1500; index 0 is never written out.
    ''' </summary>
    Dim CFGfileSectionName(1500) As String
    Dim CFGfileSectionLength(1500) As Integer
    ''' <summary>
    ''' CFGfilePointer(s, n) is the CFGfileContent row of the nth entry of section s, so sections
    ''' are moved or removed by moving these indexes, not the text. A section holds at most 50
    ''' entries.
    ''' </summary>
    Dim CFGfilePointer(5000, 50) As Integer
    ''' <summary>
    ''' Column 0 holds an entry's key and column 1 its value. Rows are only ever appended, up to
    ''' 5000; an uninstalled section's rows stay here but are no longer referenced.
    ''' </summary>
    Dim CFGfileContent(5000, 1) As String
    Dim CFGfileSectionCount As Integer
    ''' <summary>
    ''' Last filled CFGfileContent row; InstallArea keeps appending from it after ReadINIfile.
    ''' </summary>
    Dim CFGfileContentPointer As Integer

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim count As Integer
        Dim HashPoint As Integer
        Dim ModeLetter As String
        Dim adduninstall As Boolean
        Abort = False
        Testing = False


        ' With no arguments there is nothing to parse, and every later step is skipped through
        ' Abort.
        If Microsoft.VisualBasic.Command() = "" Then
            MessageBox.Show("Path to the SCENERY.CFG file was not specified, so the Scenery Library " & _
                   "could not be updated. Please enable this scenery area manually in the flight simulator's " & _
                   "Scenery Library. See the licence file for details of the scenery areas required.", _
                   "Pridavia Config Tool - Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Abort = True
        Else
            InputParamString = Microsoft.VisualBasic.Command() ' "(c:\scenery.cfg I)"
            ' Drops the first and last characters, the wrapping shown in the example above.
            InputParamString = Mid(InputParamString, 2, Len(InputParamString) - 2)

            If Testing Then
                MessageBox.Show(InputParamString)
            End If

            ' Only the last "#" counts. A "#" is required, because without one HashPoint stays 0
            ' and the Left call below gets a negative length.
            For count = 1 To Len(InputParamString)
                If Mid(InputParamString, count, 1) = "#" Then
                    HashPoint = count
                    
                End If
            Next

            ' Expected layout is folder, one separator, mode letter, '#', install path. For
            ' 'C:\Sim I#D:\Inst' the last '#' is at 9, so the folder is the first 6 characters
            ' 'C:\Sim', the mode letter is at 8 and the install path is the 7 characters after the
            ' '#'.
            PathToFile = Microsoft.VisualBasic.Left(InputParamString, HashPoint - 3)
            ModeLetter = Mid(InputParamString, HashPoint - 1, 1)
            InstallPath = Microsoft.VisualBasic.Right(InputParamString, Len(InputParamString) - HashPoint)
            If Testing Then
                MessageBox.Show("==" & PathToFile & "==", "Pridavia Config Tool", MessageBoxButtons.OK, MessageBoxIcon.Information)
                MessageBox.Show("==" & InstallPath & "==", "Pridavia Config Tool", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            SceneryPathName = PathToFile & "\scenery.cfg"
            SceneryBackupPathName = PathToFile & "\PridaviaInstallBackup.cfg"
            SceneryTempPathName = PathToFile & "\tempscenery.cfg"

            ' Only an upper-case 'I' selects install; any other letter means uninstall.
            If ModeLetter = "I" Then
                adduninstall = True
                If Testing Then MessageBox.Show("TESTER INFO - Installed Config Tool EXE is running, will attempt to INSTALL to " & SceneryPathName, "Pridavia Config Tool", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                adduninstall = False
                If Testing Then MessageBox.Show("TESTER INFO - Installed Config Tool EXE is running, will attempt to uninstall from " & SceneryPathName, "Pridavia Config Tool", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

            ' A missing scenery.cfg stops the run before anything is read or written.
            If Not System.IO.File.Exists(SceneryPathName) Then
                Abort = True
                MessageBox.Show(SceneryPathName & " was not found, so the Scenery Library " & _
                       "could not be updated. Please enable this scenery area manually in the flight simulator's " & _
                       "Scenery Library. See the licence file for details of the scenery areas required.", _
                       "Pridavia Config Tool - Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else
                ReadINIfile(SceneryPathName)
                If Testing Then MsgBox("TESTER INFO - read " & SceneryPathName)
            End If
        End If


        If Abort = False Then

            If Testing Then MsgBox("CFG updater testing mode is ON")

            If Testing Then MsgBox(CFGfileSectionCount)

            ' Removing the existing entry first means a reinstall replaces it instead of adding a
            ' duplicate, and in uninstall mode this call is the removal itself. Each call removes
            ' one matching section only.
            UninstallArea("Pridavia for Orbx Airports", sender, e)
            If adduninstall = True Then
                ' InstallArea numbers each new area and layer one above the current highest.
                ' Removing and re-adding the libraries after the airports therefore gives the
                ' libraries the higher layer number of the two.
                InstallArea("Pridavia for Orbx Airports", InstallPath + "\Pridavia-Orbx\Airports", sender, e)
                UninstallArea("Pridavia Libraries", sender, e)
                InstallArea("Pridavia Libraries", InstallPath + "\PridaviaLibraries", sender, e)
            Else
                If MessageBox.Show("Do you wish to remove the PridaviaLibraries entry from the flight simulator's " & _
                       "Scenery Library (DO NOT remove this if you have any other Pridavia scenery products installed)? Note " & _
                       "that the PridaviaLibraries folder itself will NOT be removed in either case.", "Pridavia Config Tool", _
                       MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                    UninstallArea("Pridavia Libraries", sender, e)
                End If
            End If

            ' The new file is fully written as scenery.cfgtmp before the original is deleted and
            ' the new file renamed into its place.
            WriteINIfile(SceneryPathName + "tmp")
            System.IO.File.Delete(SceneryPathName)
            Rename((SceneryPathName + "tmp"), SceneryPathName)

        End If

        End

    End Sub

    ''' <summary>
    ''' Compares only the value of every entry in every section, under any key and case-sensitively.
    ''' If several sections match, the last one's name is returned; an empty result means no match.
    ''' </summary>
    Function AreaExists(ByVal AreaName As String, ByVal sender As System.Object, ByVal e As System.EventArgs) As String
        'Does an area with this name exist already?
        'Used to find out whether the Pridavia install area exists - if so it has to be updated
        'Returns area name if it exists, "" otherwise

        Dim section As Integer
        Dim content As Integer
        AreaExists = ""

        For section = 1 To CFGfileSectionCount
            For content = 1 To CFGfileSectionLength(section)
                If CFGfileContent(CFGfilePointer(section, content), 1) = AreaName Then AreaExists = CFGfileSectionName(section)
            Next
        Next
        Return AreaExists

    End Function

    Private Sub InstallArea(ByVal AreaName As String, ByVal InstallHere As String, ByVal sender As System.Object, ByVal e As System.EventArgs)
        'Install an area and associated layer in the scenery.cfg file

        Dim x As Integer
        Dim y As Integer
        Dim MaxSectionNumber As Integer
        Dim MaxLayerNumber As Integer
        Dim SectionNumber As Integer
        Dim LayerNumber As Integer
        Dim SectionNumberString As String
        Dim LayerNumberString As String

        ' Both maxima start at 0, so a file with no Area sections or Layer entries gets Area.001
        ' and layer 1.
        MaxSectionNumber = 0
        MaxLayerNumber = 0

        For x = 1 To CFGfileSectionCount
            ' Only names of eight or more characters starting with 'Area.' in any case count. Val
            ' reads the three characters after the dot, so 'Area.042' gives 42; characters after
            ' those three are ignored.
            If Len(CFGfileSectionName(x)) > 7 Then
                If UCase(Microsoft.VisualBasic.Left(CFGfileSectionName(x), 5)) = "AREA." Then
                    SectionNumber = Val(Mid(CFGfileSectionName(x), 6, 3))
                    If SectionNumber > MaxSectionNumber Then MaxSectionNumber = SectionNumber
                End If
            End If
            ' Layer values are gathered from every section, not only Area ones, and Val gives 0
            ' for non-numeric text.
            For y = 1 To CFGfileSectionLength(x)
                If UCase(CFGfileContent(CFGfilePointer(x, y), 0)) = "LAYER" Then
                    LayerNumber = Val(CFGfileContent(CFGfilePointer(x, y), 1))
                    If LayerNumber > MaxLayerNumber Then MaxLayerNumber = LayerNumber
                End If
            Next
        Next

        MaxSectionNumber = MaxSectionNumber + 1
        ' Str puts a leading space before a positive number, which Right strips: 42 gives ' 42'
        ' then '42', padded below to '042', while 9 becomes '009'. From 1000 up, all digits are
        ' kept.
        SectionNumberString = Microsoft.VisualBasic.Right(Str(MaxSectionNumber), Len(Str(MaxSectionNumber)) - 1)
        If MaxSectionNumber < 10 Then SectionNumberString = "0" + SectionNumberString
        If MaxSectionNumber < 100 Then SectionNumberString = "0" + SectionNumberString
        MaxLayerNumber = MaxLayerNumber + 1
        ' Layer numbers are written without padding.
        LayerNumberString = Microsoft.VisualBasic.Right(Str(MaxLayerNumber), Len(Str(MaxLayerNumber)) - 1)

        ' The new section goes after all existing ones with exactly five entries, each appended as
        ' a new content row and linked through CFGfilePointer.
        CFGfileSectionCount = CFGfileSectionCount + 1
        CFGfileSectionName(CFGfileSectionCount) = "Area." + SectionNumberString
        CFGfileSectionLength(CFGfileSectionCount) = 5
        CFGfileContentPointer = CFGfileContentPointer + 1
        CFGfileContent(CFGfileContentPointer, 0) = "Title"
        CFGfileContent(CFGfileContentPointer, 1) = AreaName
        CFGfilePointer(CFGfileSectionCount, 1) = CFGfileContentPointer
        CFGfileContentPointer = CFGfileContentPointer + 1
        CFGfileContent(CFGfileContentPointer, 0) = "Layer"
        CFGfileContent(CFGfileContentPointer, 1) = LayerNumberString
        CFGfilePointer(CFGfileSectionCount, 2) = CFGfileContentPointer
        CFGfileContentPointer = CFGfileContentPointer + 1
        CFGfileContent(CFGfileContentPointer, 0) = "Local"
        CFGfileContent(CFGfileContentPointer, 1) = InstallHere
        CFGfilePointer(CFGfileSectionCount, 3) = CFGfileContentPointer
        CFGfileContentPointer = CFGfileContentPointer + 1
        CFGfileContent(CFGfileContentPointer, 0) = "Active"
        CFGfileContent(CFGfileContentPointer, 1) = "TRUE"
        CFGfilePointer(CFGfileSectionCount, 4) = CFGfileContentPointer
        CFGfileContentPointer = CFGfileContentPointer + 1
        CFGfileContent(CFGfileContentPointer, 0) = "Required"
        CFGfileContent(CFGfileContentPointer, 1) = "FALSE"
        CFGfilePointer(CFGfileSectionCount, 5) = CFGfileContentPointer

    End Sub

    Private Sub UninstallArea(ByVal AreaName As String, ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim SectionNumber As Integer
        Dim section As Integer
        Dim x As Integer

        ' Uninstalls an associated layer in the scenery.cfg file
        ' First, locate correct matching line (area/title)
        ' Then write them all over it

        SectionNumber = 0
        ' The key test ignores case, but the title must match exactly; when several sections
        ' match, the last one is chosen.
        For section = 1 To CFGfileSectionCount
            For x = 1 To CFGfileSectionLength(section)
                If UCase(CFGfileContent(CFGfilePointer(section, x), 0)) = "TITLE" And CFGfileContent(CFGfilePointer(section, x), 1) = AreaName Then SectionNumber = section
            Next
        Next

        If SectionNumber > 0 Then
            ' Each later section moves down one slot with its name, length and content indexes, so
            ' file order is kept; the content rows themselves are untouched.
            If SectionNumber < CFGfileSectionCount Then
                For section = SectionNumber To CFGfileSectionCount - 1
                    CFGfileSectionName(section) = CFGfileSectionName(section + 1)
                    CFGfileSectionLength(section) = CFGfileSectionLength(section + 1)
                    For x = 1 To CFGfileSectionLength(section)
                        CFGfilePointer(section, x) = CFGfilePointer(section + 1, x)
                    Next
                Next
            End If
            ' Lowering the count hides the last slot, which is either the removed section or a
            ' duplicate left by the shift.
            CFGfileSectionCount = CFGfileSectionCount - 1


        End If


    End Sub

    ''' <summary>
    ''' Reads one byte at a time, turning each into a character, until a carriage return, which is
    ''' consumed but not returned. Line feeds are skipped, so the LF of a CRLF pair is dropped at
    ''' the start of the next call. At end of file the characters read so far are returned, possibly
    ''' none.
    ''' </summary>
    Function ReadLine(ByVal FileHandle As Integer) As String
        Dim done As Boolean
        Dim ThisByte As Byte
        Dim outstring As String

        outstring = ""
        done = False

        Do While (Not EOF(FileIn)) And (Not done)
            FileGet(FileHandle, ThisByte)
            If ThisByte = 13 Then
                done = True
            Else
                If ThisByte = 10 Then
                    'return set of characters, line feed next
                Else
                    outstring = outstring + Chr(ThisByte)
                End If
            End If
        Loop

        Return outstring

    End Function

    ''' <summary>
    ''' Writes the text followed by CR and LF, the ending ReadLine splits on.
    ''' </summary>
    Sub WriteLine(ByVal FileHandle As Integer, ByVal outstring As String)
        FilePut(FileHandle, outstring)
        FilePut(FileHandle, Chr(13))
        FilePut(FileHandle, Chr(10))
    End Sub

    ''' <summary>
    ''' True for an empty string or one made only of spaces; tabs and other characters count as
    ''' content.
    ''' </summary>
    Function BlankLine(ByVal TestLine As String) As Boolean
        Dim count As Integer
        Dim length As Integer

        length = 0

        If Len(TestLine) > 0 Then
            For count = 1 To Len(TestLine)
                If Mid(TestLine, count, 1) <> " " Then
                    length = length + 1
                End If
            Next
        End If

        If length = 0 Then
            BlankLine = True
        Else
            BlankLine = False
        End If

    End Function

    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' Runs the whole update as soon as the form loads, with no click needed. Button1_Click
        ' ends with End, which terminates the process, so the form is not shown.
        Button1_Click(sender, e)
    End Sub

    Private Sub ReadINIfile(ByVal INIfilename As String)
        'Read ini file (only 2 levels) into CFGfile array

        Dim ThisLength As Integer
        Dim letter As Integer
        Dim SectionContent As Boolean
        Dim LineContent As String

        If Testing Then
            MessageBox.Show("Entering Install sub", "Pridavia Config Tool", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        ' Counters are reset so a read starts from empty arrays; old content rows are overwritten
        ' rather than cleared.
        CFGfileSectionCount = 0
        CFGfileContentPointer = 0
        ' Parsing reads the normalised copy, the same name plus '2', not the original file.
        ConvertINIfile(INIfilename)
        FileIn = FreeFile()
        FileOpen(FileIn, INIfilename + "2", OpenMode.Binary)
        Do While Not (EOF(FileIn))
            LineContent = ReadLine(FileIn)
            ThisLength = Len(LineContent)
            ' Lines with neither '[' nor '=', such as blank lines, are dropped and do not appear
            ' in the rewritten file.
            If Not (LineHasNoSectionOrEntry(LineContent)) Then
                ' A header keeps everything between its first and last character, so the line must
                ' end with ']' and carry no trailing spaces.
                If Microsoft.VisualBasic.Left(LineContent, 1) = "[" Then
                    CFGfileSectionCount = CFGfileSectionCount + 1
                    CFGfileSectionName(CFGfileSectionCount) = Mid(LineContent, 2, ThisLength - 2)
                    CFGfileSectionLength(CFGfileSectionCount) = 0
                Else
                    ' Finds the first '=' and splits there: for 'Layer=12' letter stops at 6, the
                    ' key is 'Layer' and the value is '12'.
                    letter = 0
                    SectionContent = False
                    Do While ((letter <= ThisLength) And (Not SectionContent))
                        letter = letter + 1
                        If Mid(LineContent, letter, 1) = "=" Then SectionContent = True
                    Loop
                    ' An entry before the first header is counted under section 0, which the
                    ' writing and search loops never visit, so it is not kept.
                    CFGfileSectionLength(CFGfileSectionCount) = CFGfileSectionLength(CFGfileSectionCount) + 1
                    CFGfileContentPointer = CFGfileContentPointer + 1
                    CFGfileContent(CFGfileContentPointer, 0) = Microsoft.VisualBasic.Left(LineContent, letter - 1)
                    LineContent = Microsoft.VisualBasic.Right(LineContent, ThisLength - letter)
                    ' Only trailing spaces are removed; spaces beside '=' stay in the key and
                    ' value, and later lookups compare them as they are.
                    While Microsoft.VisualBasic.Right(LineContent, 1) = " " ' bodge to get rid of possible trailing spaces
                        LineContent = Microsoft.VisualBasic.Left(LineContent, Len(LineContent) - 1)
                    End While
                    CFGfileContent(CFGfileContentPointer, 1) = LineContent
                    CFGfilePointer(CFGfileSectionCount, CFGfileSectionLength(CFGfileSectionCount)) = CFGfileContentPointer
                End If
            End If
        Loop
        FileClose(FileIn)

    End Sub

    ''' <summary>
    ''' True when the line holds neither "[" nor "=", so it is neither a section header nor an entry.
    ''' </summary>
    Function LineHasNoSectionOrEntry(ByVal inputline As String) As Boolean
        Dim letter As Integer
        Dim NoSectionOrEntry As Boolean
        Dim ThisLength As Integer

        NoSectionOrEntry = True
        ThisLength = Len(inputline)

        If ThisLength > 0 Then
            ' A '[' or '=' anywhere in the line counts, not only at its start.
            For letter = 1 To ThisLength
                If Mid(inputline, letter, 1) = "[" Or _
                   Mid(inputline, letter, 1) = "=" Then NoSectionOrEntry = False
            Next
        End If
        Return NoSectionOrEntry

    End Function

    Private Sub WriteINIfile(ByVal INIfilename As String)
        'Write CFGfile sections out to new ini file (only 2 levels)

        Dim section As Integer
        Dim line As Integer

        

        FileOut = FreeFile()
        ' Binary mode does not shorten a file, so a copy left from an earlier run goes first.
        System.IO.File.Delete(INIfilename)
        FileOpen(FileOut, INIfilename, OpenMode.Binary)
        ' Sections are written in array order, so removed ones vanish and new ones come last; a
        ' blank line follows only sections that have at least one entry.
        For section = 1 To CFGfileSectionCount
            WriteLine(FileOut, "[" + CFGfileSectionName(section) + "]")
            If CFGfileSectionLength(section) > 0 Then
                For line = 1 To CFGfileSectionLength(section)
                    WriteLine(FileOut, CFGfileContent(CFGfilePointer(section, line), 0) + "=" + CFGfileContent(CFGfilePointer(section, line), 1))
                Next
                WriteLine(FileOut, "")
            End If
        Next
        FileClose(FileOut)

    End Sub

    Private Sub ConvertINIfile(ByVal INIfilename As String)
        'FSX scenery.cfg ini file has different line feed/carriage return characters
        'presumably due either to packaging zip by developers or unzipping by installer
        'on different system. .NET treats it as binary, but VB6 treats it as text out of the box!

        Dim SceneryInfile As System.IO.StreamReader
        Dim TempOutfile As System.IO.StreamWriter
        Dim line As String


        ' Latin-1 carries every byte over as it is, so the copy holds the file's own bytes in
        ' whatever ANSI code page it was saved. A file that starts with a byte order mark is
        ' decoded by it and written as UTF-8 without the mark.
        SceneryInfile = New System.IO.StreamReader(INIfilename, System.Text.Encoding.GetEncoding(28591))
        ' Peek makes the reader inspect the first bytes, so CurrentEncoding already reports a byte
        ' order mark's encoding when it is checked below.
        SceneryInfile.Peek()
        If SceneryInfile.CurrentEncoding.CodePage = 28591 Then
            ' Both writers overwrite any copy left from an earlier run.
            TempOutfile = New System.IO.StreamWriter(INIfilename + "2", False, SceneryInfile.CurrentEncoding)
        Else
            TempOutfile = New System.IO.StreamWriter(INIfilename + "2")
        End If
        TempOutfile.NewLine = vbCrLf
        While Not SceneryInfile.EndOfStream
            ' StreamReader.ReadLine accepts CR, LF or CRLF endings, and WriteLine emits CRLF on
            ' every platform, as set above.
            line = SceneryInfile.ReadLine
            TempOutfile.WriteLine(line)
        End While
        SceneryInfile.Close()
        TempOutfile.Close()

    End Sub

End Class
