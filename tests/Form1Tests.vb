''' <summary>
''' Starts the built MelteRa.exe as a user does, under Mono with MONO_IOMAP=all on the display
''' that the tests run on, against a scenery.cfg written to a new temporary folder. Its boxes are
''' answered with xdotool. The tests of this class run one at a time, so one box shows at a time.
''' </summary>
Public Class Form1Tests
    Implements IDisposable

    Dim MelteRaExe As String = Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "src", "bin", "Debug", "net48", "MelteRa.exe")
    Dim Folder As String = Directory.CreateTempSubdirectory().FullName
    Dim SceneryPathName As String = Path.Combine(Folder, "scenery.cfg")

    ' Three sections as WriteINIfile writes them back, with CRLF line ends.
    Const OldSections As String = "[General]" & vbCrLf & "Title=FS Scenery" & vbCrLf & vbCrLf & _
        "[Area.001]" & vbCrLf & "Title=Default Terrain" & vbCrLf & "Layer=1" & vbCrLf & vbCrLf & _
        "[Area.002]" & vbCrLf & "Title=Addon Scenery" & vbCrLf & "Layer=2" & vbCrLf & "Active=TRUE" & vbCrLf & vbCrLf

    Function Area(ByVal Number As Integer, ByVal Title As String, ByVal Local As String) As String
        Return "[Area." & Format(Number, "000") & "]" & vbCrLf & "Title=" & Title & vbCrLf & "Layer=" & Number & vbCrLf & _
            "Local=/opt/pr\" & Local & vbCrLf & "Active=TRUE" & vbCrLf & "Required=FALSE" & vbCrLf & vbCrLf
    End Function

    Function Airports(ByVal Number As Integer) As String
        Return Area(Number, "Pridavia for Orbx Airports", "Pridavia-Orbx\Airports")
    End Function

    Function Libraries(ByVal Number As Integer) As String
        Return Area(Number, "Pridavia Libraries", "PridaviaLibraries")
    End Function

    ''' <summary>
    ''' Runs MelteRa with this argument, or none when it is "", and answers the box whose title
    ''' fits the regular expression BoxTitle, unless it is "", by pressing Keys.
    ''' </summary>
    Sub RunMelteRa(ByVal Argument As String, ByVal BoxTitle As String, ByVal Keys As String)
        Dim StartInfo As New ProcessStartInfo("mono")
        Dim MelteRa As Process
        Dim Answer As Process
        Dim Answered As Boolean = True

        StartInfo.ArgumentList.Add(MelteRaExe)
        If Argument <> "" Then StartInfo.ArgumentList.Add(Argument)
        StartInfo.WorkingDirectory = Folder
        StartInfo.Environment("MONO_IOMAP") = "all"
        StartInfo.RedirectStandardError = True
        MelteRa = Process.Start(StartInfo)
        If BoxTitle <> "" Then
            Answer = Process.Start("xdotool", ("search --sync --limit 1 --name " & BoxTitle & " windowfocus --sync key " & Keys).Split(" "c))
            Answered = Answer.WaitForExit(30000) AndAlso Answer.ExitCode = 0
            If Not Answered Then Answer.Kill()
        End If
        If Not MelteRa.WaitForExit(60000) Then MelteRa.Kill()
        Assert.True(Answered, "no box titled " & BoxTitle & " was answered")
        Assert.True(MelteRa.HasExited AndAlso MelteRa.ExitCode = 0, "MelteRa did not end by itself " & MelteRa.StandardError.ReadToEnd())
    End Sub

    <Fact>
    Sub InstallAddsBothAreasAfterTheOthersAndReplacesThemOnASecondInstall()
        File.WriteAllText(SceneryPathName, OldSections)
        RunMelteRa(Folder & " I#/opt/pr", "", "")
        Assert.Equal(OldSections & Airports(3) & Libraries(4), File.ReadAllText(SceneryPathName))

        RunMelteRa(Folder & " I#/opt/pr", "", "")
        Assert.Equal(OldSections & Airports(5) & Libraries(6), File.ReadAllText(SceneryPathName))

        ' A title saved in an ANSI code page keeps its accented letter.
        Dim Accented As String = OldSections.Replace("Addon", "Aéroport")
        File.WriteAllText(SceneryPathName, Accented, System.Text.Encoding.Latin1)
        RunMelteRa(Folder & " I#/opt/pr", "", "")
        Assert.Equal(Accented & Airports(3) & Libraries(4), File.ReadAllText(SceneryPathName, System.Text.Encoding.Latin1))
    End Sub

    <Theory>
    <InlineData("Return", False)>
    <InlineData("Tab Return", True)>
    Sub UninstallRemovesAirportsAndLibrariesOnlyWhenAnsweredYes(ByVal Keys As String, ByVal LibrariesKept As Boolean)
        File.WriteAllText(SceneryPathName, OldSections & Airports(3) & Libraries(4))
        RunMelteRa(Folder & " U#/opt/pr", "Tool$", Keys)
        Assert.Equal(OldSections & If(LibrariesKept, Libraries(4), ""), File.ReadAllText(SceneryPathName))
    End Sub

    <Fact>
    Sub NoSceneryCfgOrNoArgumentShowsTheErrorBoxAndWritesNothing()
        RunMelteRa(Folder & " I#/opt/pr", "Error$", "Return")
        Assert.Empty(Directory.GetFileSystemEntries(Folder))

        File.WriteAllText(SceneryPathName, OldSections)
        RunMelteRa("", "Error$", "Return")
        Assert.Equal({SceneryPathName}, Directory.GetFileSystemEntries(Folder))
        Assert.Equal(OldSections, File.ReadAllText(SceneryPathName))
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

End Class
