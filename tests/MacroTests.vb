''' <summary>
''' The macro file that RunMacroDialog hands to modCmdMacro.Macro: one command per line, with
''' comment and blank lines dropped.
''' </summary>
Public Class MacroTests

    ''' <summary>
    ''' The file is deleted as soon as the Macro is built, so the constructor must read every line;
    ''' the commands checked afterwards come from memory.
    ''' </summary>
    Private Shared Function LoadMacro(ParamArray lines() As String) As modCmdMacro.Macro
        Dim path As String = IO.Path.GetTempFileName()
        Try
            File.WriteAllLines(path, lines)
            Return New modCmdMacro.Macro(path)
        Finally
            File.Delete(path)
        End Try
    End Function

    <Fact>
    Public Sub MacroFile_GivesCommandsWithTheirArguments()
        Dim m = LoadMacro("' nightly batch",
                          "",
                          "load ""C:\in\part.stl"" 'first model",
                          "APPEND ""C:\in\lid.stl""",
                          "round(0.01)",
                          "units(mm 1000)",
                          "savemsg",
                          "saveseparate ""C:\out\parts.stl""",
                          "exit")
        Assert.False(m.FailedToLoad)
        ' Each command is flattened to "type|file|bool" so the whole list can be compared in one
        ' assertion.
        Dim got = m.Commands.Select(Function(c) c.type & "|" & c.file & "|" & c.bool.ToString).ToArray
        ' APPEND becomes load with True, saveseparate becomes save with True, savemsg becomes smsg
        ' with file -1, the units arguments are joined by a comma, exit has an empty file and
        ' True, and the trailing 'first model comment is cut from the path.
        Assert.Equal(New String() {
            "load|C:\in\part.stl|False",
            "load|C:\in\lid.stl|True",
            "round|0.01|False",
            "units|mm,1000|False",
            "smsg|-1|False",
            "save|C:\out\parts.stl|True",
            "exit||True"}, got)
    End Sub

    <Fact>
    Public Sub CommandsMissingTheirArgument_AreDropped_UnknownCommandIsKeptWithoutType()
        ' Of the five lines, load, round and units(mm) lack arguments and are dropped, frobnicate
        ' stays with a Nothing type but isValid, and clearmsg becomes clr.
        Dim m = LoadMacro("load", "round", "units(mm)", "frobnicate 3", "clearmsg")
        Assert.Equal(2, m.Commands.Count)
        Assert.Null(m.Commands(0).type)
        Assert.True(m.Commands(0).isValid)
        Assert.Equal("clr", m.Commands(1).type)
    End Sub

    <Fact>
    Public Sub ForwardSlashPath_IsKept_IndentedComment_IsDropped()
        Dim m = LoadMacro("load ""C:/in/part.stl""", "   ' indented note")
        Assert.Equal(New String() {"load|C:/in/part.stl"}, m.Commands.Select(Function(c) c.type & "|" & c.file).ToArray)
    End Sub

    <Fact>
    Public Sub MissingOrEmptyFile_FailsToLoad()
        Assert.True(New modCmdMacro.Macro(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString & ".imc")).FailedToLoad)
        ' With no lines, the file exists but is empty, and this also fails to load.
        Assert.True(LoadMacro().FailedToLoad)
    End Sub

End Class
