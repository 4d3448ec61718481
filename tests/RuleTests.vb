''' <summary>
''' The rules the jobs rest on: HelperClass and the step classes, called as ReadXml calls them, with
''' the lines they log caught from NewFunctionCall.
''' </summary>
Public Class RuleTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own folder and an empty
    ''' logged list.
    ''' </summary>
    Private ReadOnly r As New ScriptRun
    ''' <summary>
    ''' This list collects each line a step raises through NewFunctionCall, and the tests index it
    ''' by the order of those events.
    ''' </summary>
    Private ReadOnly logged As New List(Of String)

    ''' <summary>
    ''' Step methods take an XmlAttributeCollection, so the element is serialized and reloaded as an
    ''' XmlDocument.
    ''' </summary>
    Private Shared Function Attributes(ByVal element As XElement) As Xml.XmlAttributeCollection
        Dim doc As New Xml.XmlDocument
        ' ToString writes the attribute values escaped, so LoadXml returns the same values the
        ' literal held.
        doc.LoadXml(element.ToString)
        Return doc.DocumentElement.Attributes
    End Function

    <Fact>
    Public Sub GetAttribValueMatchesNamesInAnyCaseAndReadsBooleansAsText()
        ' The literal gives File the value "a &amp; b", and the expected "a & b" shows that
        ' GetAttribValue decodes that entity once more. The attribute names are capitalized here
        ' but looked up in lower case.
        Dim a = Attributes(<step File="a &amp;amp; b" Overwrite="TRUE" Wait="yes"/>)
        Assert.Equal("a & b", HelperClass.GetAttribValue(a, "file"))
        ' With the flag set, TRUE gives "True", while yes and a missing attribute give "False";
        ' without the flag, a missing attribute gives an empty string.
        Assert.Equal("True", HelperClass.GetAttribValue(a, "overwrite", True))
        Assert.Equal("False", HelperClass.GetAttribValue(a, "wait", True))
        Assert.Equal("False", HelperClass.GetAttribValue(a, "missing", True))
        Assert.Equal("", HelperClass.GetAttribValue(a, "missing"))
    End Sub

    <Fact>
    Public Sub ReplaceInFileFillsPasswordsOncePerCallAndEscapesAmpersands()
        ' The first line's $pwd$ is to become a 16-character password and each %PWD8% one of 8
        ' characters; the second line adds an ampersand and %StartupPath%.
        IO.File.WriteAllText(r.P("t.txt"), "$pwd$ %PWD8%" & vbLf & "%PWD8% & %StartupPath%" & vbLf)
        ' The result comes back as the text "True", not as a Boolean.
        Assert.Equal("True", HelperClass.ReplaceInFile(r.P("t.txt"), "$pwd$", "%PWD16%"))
        Dim lines = IO.File.ReadAllLines(r.P("t.txt"))
        ' The second word of the first line is the 8-character password filled in there.
        Dim pwd8 = lines(0).Split(" "c)(1)
        Assert.Matches("^[0-9A-Za-w]{16} [0-9A-Za-w]{8}$", lines(0))
        ' The same 8-character value on both lines shows that %PWD8% is drawn once per call; the &
        ' became &amp;, and %StartupPath% became this process's startup path.
        Assert.Equal(pwd8 & " &amp; " & Windows.Forms.Application.StartupPath, lines(1))
        ' A missing file gives "False" instead of an exception.
        Assert.Equal("False", HelperClass.ReplaceInFile(r.P("missing.txt"), "a", "b"))
    End Sub

    <Fact>
    Public Sub RegistryKeysSplitIntoHiveAndSubKey()
        Assert.Equal(HelperClass.RegKeys.HKEY_LOCAL_MACHINE, HelperClass.GetRegKey("HKLM\Software\X"))
        Assert.Equal(HelperClass.RegKeys.HKEY_CURRENT_USER, HelperClass.GetRegKey("hkey_current_user\Software"))
        ' A prefix that names no known hive yields HKEY_CLASSES_ROOT.
        Assert.Equal(HelperClass.RegKeys.HKEY_CLASSES_ROOT, HelperClass.GetRegKey("Other\Software"))
        ' GetSubKey drops the hive and the backslash after it.
        Assert.Equal("Software\X", HelperClass.GetSubKey("HKLM\Software\X"))
    End Sub

    <Fact>
    Public Sub CopyDirKeepsExistingFilesWithoutOverwriteAndSubfoldersOnlyWhenAsked()
        IO.Directory.CreateDirectory(r.P("src/sub"))
        IO.File.WriteAllText(r.P("src/a.txt"), "new")
        IO.File.WriteAllText(r.P("src/sub/b.txt"), "b")
        IO.Directory.CreateDirectory(r.P("dst"))
        IO.File.WriteAllText(r.P("dst/a.txt"), "old")
        ' With both flags off, the existing a.txt keeps "old" and the subfolder is not copied.
        HelperClass.CopyDir(r.P("src"), r.P("dst"), False, False)
        Assert.Equal("old", IO.File.ReadAllText(r.P("dst/a.txt")))
        Assert.False(IO.Directory.Exists(r.P("dst/sub")))
        ' With both flags on, a.txt is replaced and sub is copied too.
        HelperClass.CopyDir(r.P("src"), r.P("dst"), True, True)
        Assert.Equal("new", IO.File.ReadAllText(r.P("dst/a.txt")))
        Assert.True(IO.File.Exists(r.P("dst/sub/b.txt")))
    End Sub

    <Fact>
    Public Sub DirectoryStepsLeaveAnExistingDestinationWithoutOverwrite()
        Dim steps As New OemInstall.Directory
        AddHandler steps.NewFunctionCall, AddressOf logged.Add
        IO.Directory.CreateDirectory(r.P("src"))
        IO.File.WriteAllText(r.P("src/a.txt"), "a")
        IO.Directory.CreateDirectory(r.P("dst"))
        ' Copying into an existing destination without overwrite leaves it empty, and renaming
        ' onto it leaves src where it was.
        steps.Copy(Attributes(<copy source=<%= r.P("src") %> destination=<%= r.P("dst") %>/>))
        steps.Rename(Attributes(<rename source=<%= r.P("src") %> destination=<%= r.P("dst") %>/>))
        Assert.Empty(IO.Directory.GetFiles(r.P("dst")))
        Assert.True(IO.File.Exists(r.P("src/a.txt")))
        steps.Delete(Attributes(<delete path=<%= r.P("none") %>/>))
        ' Copy, rename and delete each log one line, so the fourth entry is the exception from
        ' deleting a folder that does not exist.
        Assert.StartsWith("Exception: ", logged(3))
    End Sub

    <Fact>
    Public Sub FileStepsSkipAnExistingDestinationAndRenameNeedsItsFolder()
        Dim steps As New OemInstall.File
        AddHandler steps.NewFunctionCall, AddressOf logged.Add
        IO.File.WriteAllText(r.P("a.txt"), "a")
        IO.File.WriteAllText(r.P("b.txt"), "b")
        ' Without overwrite, copying onto the existing b.txt leaves its text unchanged and logs
        ' only the step line, with no exception.
        steps.Copy(Attributes(<copy source=<%= r.P("a.txt") %> destination=<%= r.P("b.txt") %>/>))
        Assert.Equal("b", IO.File.ReadAllText(r.P("b.txt")))
        Assert.Single(logged)
        ' The folder no does not exist, so the rename fails: entry 0 is the copy, 1 the rename and
        ' 2 its exception.
        steps.Rename(Attributes(<rename source=<%= r.P("a.txt") %> destination=<%= r.P("no/a.txt") %>/>))
        Assert.StartsWith("Exception: ", logged(2))
        Assert.True(IO.File.Exists(r.P("a.txt")))
    End Sub

    <Fact>
    Public Sub ConfigFileCopiesOnlyAFoundValueAndQuotesNames()
        Dim steps As New OemInstall.ConfigFile
        AddHandler steps.NewFunctionCall, AddressOf logged.Add
        ' A name holding an apostrophe must still be found by the copy below.
        steps.WriteValue(Attributes(<writevalue file=<%= r.P("a.config") %> name="it's" value="v"/>))
        ' The name none was never written, so nothing is copied and b.config is not created.
        steps.CopyValue(Attributes(<copyvalue sfile=<%= r.P("a.config") %> sname="none" dfile=<%= r.P("b.config") %> dname="x"/>))
        Assert.False(IO.File.Exists(r.P("b.config")))
        steps.CopyValue(Attributes(<copyvalue sfile=<%= r.P("a.config") %> sname="it's" dfile=<%= r.P("b.config") %> dname="x"/>))
        Assert.Contains("<OptionValue>v</OptionValue>", IO.File.ReadAllText(r.P("b.config")))
        Assert.DoesNotContain(logged, Function(l) l.StartsWith("Exception"))
    End Sub

    <Fact>
    Public Sub IniCopyValueOfAnEmptyOrMissingValueLeavesTheDestination()
        ' No handler is attached, since only the destination file is checked.
        Dim steps As New OemInstall.IniFile
        ' The key empty exists with no value, and the key missing is not in the file at all.
        IO.File.WriteAllText(r.P("s.ini"), "[S]" & vbLf & "empty=" & vbLf)
        IO.File.WriteAllText(r.P("d.ini"), "[D]" & vbLf & "k=old" & vbLf)
        For Each name In {"empty", "missing"}
            steps.CopyValue(Attributes(<copyvalue sfile=<%= r.P("s.ini") %> ssection="S" sname=<%= name %> dfile=<%= r.P("d.ini") %> dsection="D" dname="k"/>))
        Next
        ' Neither copy touched k=old.
        Assert.Equal({"[D]", "k=old"}, IO.File.ReadAllLines(r.P("d.ini")))
    End Sub

    <Fact>
    Public Sub RegistryCopyValueFromAMissingKeyIsLogged()
        Dim steps As New OemInstall.Registry
        AddHandler steps.NewFunctionCall, AddressOf logged.Add
        ' The source key does not exist, so entry 0 is the step line and entry 1 its exception.
        steps.CopyValue(Attributes(<copyvalue skey="HKCU\Software\OemInstallTests\none" sname="n" dkey="HKCU\Software\OemInstallTests\none" dname="m"/>))
        Assert.StartsWith("Exception: ", logged(1))
    End Sub

    <Fact>
    Public Sub ExecuteFunctionLogsAnErrorReturnOrAMissingFunctionAsException()
        Dim steps As New OemInstall.RunAssembly
        AddHandler steps.NewFunctionCall, AddressOf logged.Add
        ' Fails returns a text that starts with Error:, and None is no member of ScriptTarget.
        For Each name In {"Fails", "None"}
            steps.ExecuteFunction(Attributes(<executefunction file=<%= GetType(ScriptTarget).Assembly.Location %> namespace=<%= GetType(ScriptTarget).FullName %> function=<%= name %>/>))
        Next
        ' A return starting with "Error:" is logged as an exception carrying that text.
        Assert.Equal("Exception: Error: it failed", logged(1))
        ' For None, entry 2 is the step line, 3 this message and 4 the exception that follows it.
        Assert.Equal("Error: MI Is Nothing at AssemblyFromFile", logged(3))
        Assert.StartsWith("Exception: ", logged(4))
    End Sub

    <Fact>
    Public Sub ResourcesOfTheUiLanguageComeFirstElseEnglish()
        ' LANG is set only for the started program, which takes its UI language from it.
        For Each lang In {"de_DE.UTF-8", "fr_FR.UTF-8"}
            ' German finds resource_de, and since no resource_fr exists, French falls back to
            ' resource_en.
            r.Run(<oeminstall>
                      <resource_en><Name value="en"/></resource_en>
                      <resource_de><Name value="de"/></resource_de>
                      <directory><create path=<%= r.P("%Name%-" & lang) %>/></directory>
                  </oeminstall>, lang:=lang)
        Next
        Assert.True(IO.Directory.Exists(r.P("de-de_DE.UTF-8")))
        Assert.True(IO.Directory.Exists(r.P("en-fr_FR.UTF-8")))
    End Sub
End Class
