Imports System.IO
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class INIFilesTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own random folder, and
    ''' Dispose removes it with everything in it.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly FileName As String

    Public Sub New()
        Directory.CreateDirectory(Folder)
        FileName = Path.Combine(Folder, "begins.ini")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

    <Fact>
    Public Sub ReadsAndWritesBeginsAsTheServiceWritesIt()
        File.WriteAllText(FileName, "[BEGINS]" & vbCrLf & "BEGINPOSTINSTALL=TRUE" & vbCrLf & "EXECUTESONDA=FALSE" & vbCrLf & "STOPSERVICE=FALSE" & vbCrLf)
        Dim ini As New INIFiles(FileName)

        ' Replacing an existing key rewrites only its line, so the order of the other lines and
        ' their values stay as they were.
        ini.WriteString("BEGINS", "EXECUTESONDA", "TRUE")

        Assert.Equal("TRUE", ini.GetString("BEGINS", "EXECUTESONDA", "FALSE"))
        Assert.Equal("TRUE", ini.GetString("BEGINS", "BEGINPOSTINSTALL", "FALSE"))
        Assert.Equal({"[BEGINS]", "BEGINPOSTINSTALL=TRUE", "EXECUTESONDA=TRUE", "STOPSERVICE=FALSE"}, File.ReadAllLines(FileName))
    End Sub

    <Fact>
    Public Sub GivesTheDefaultForAMissingFileSectionOrKey()
        Dim ini As New INIFiles(FileName)
        ' The file does not exist yet at this point, so the default comes from the File.Exists
        ' check.
        Assert.Equal("none", ini.GetString("BEGINS", "STOPSERVICE", "none"))

        File.WriteAllText(FileName, "[BEGINS]" & vbCrLf & "STOPSERVICE=TRUE" & vbCrLf & "[OTHER]" & vbCrLf & "EXECUTESONDA=TRUE" & vbCrLf)
        Assert.Equal("none", ini.GetString("MISSING", "STOPSERVICE", "none"))
        ' EXECUTESONDA exists only under [OTHER], and FindKey stops at the next section header, so
        ' the BEGINS lookup gives the default.
        Assert.Equal("none", ini.GetString("BEGINS", "EXECUTESONDA", "none"))
    End Sub

    <Fact>
    Public Sub AddsAMissingKeyToItsSectionAndAMissingSectionToTheFile()
        File.WriteAllText(FileName, "[BEGINS]" & vbCrLf & "STOPSERVICE=FALSE" & vbCrLf & vbCrLf & "[OTHER]" & vbCrLf & "KEY=1" & vbCrLf)
        Dim ini As New INIFiles(FileName)

        ini.WriteString("BEGINS", "EXECUTESONDA", "TRUE")
        ini.WriteString("NEW", "KEY", "2")

        ' The new key lands after STOPSERVICE and before the blank line, since insertion follows
        ' the last non-blank line of the section, while the unknown section [NEW] is appended at
        ' the end of the file.
        Assert.Equal({"[BEGINS]", "STOPSERVICE=FALSE", "EXECUTESONDA=TRUE", "", "[OTHER]", "KEY=1", "[NEW]", "KEY=2"}, File.ReadAllLines(FileName))
        Assert.Equal("1", ini.GetString("OTHER", "KEY", ""))
        Assert.Equal("2", ini.GetString("NEW", "KEY", ""))
    End Sub

End Class
