''' <summary>
''' One test a job of ../shared/JOBS.md: each writes a script, runs OemInstall.exe on it and checks
''' what results.
''' </summary>
Public Class JobTests

    ''' <summary>
    ''' Each test makes its own ScriptRun, whose constructor creates a fresh GUID-named temp folder,
    ''' so paths from P never collide across tests; Run writes the script to script.xml there and
    ''' passes that path as the only argument.
    ''' </summary>
    <Fact>
    Public Sub Job01_RunsTheScriptNamedOnTheCommandLine()
        Dim r As New ScriptRun
        ' An exit code of 0 and the created folder together show that the script named on the
        ' command line was read and its step carried out.
        Assert.Equal(0, r.Run(<oeminstall><directory><create path=<%= r.P("made") %>/></directory></oeminstall>))
        Assert.True(IO.Directory.Exists(r.P("made")))
    End Sub

    <Fact>
    Public Sub Job02_WithoutAnXmlArgumentRunsTheExesOwnScript()
        Dim r As New ScriptRun
        ' ChangeExtension turns the path of OemInstall.exe beside the test assembly into
        ' OemInstall.xml in the same folder, the script the program is expected to run when no
        ' script is named.
        Dim own As String = IO.Path.ChangeExtension(ScriptRun.ExePath, ".xml")
        Try
            Dim script = <oeminstall logfile=<%= r.P("log.txt") %>><directory><create path=<%= r.P("made") %>/></directory></oeminstall>
            ' It is written before the runs and deleted in Finally, so the exe's own script never
            ' outlives this test, even when an assertion fails.
            IO.File.WriteAllText(own, script.ToString)
            ' With script Nothing, no script.xml is written, and the empty args leave the command
            ' line as just the exe path.
            Assert.Equal(0, r.Run(Nothing, ""))
            ' An argument that names no .xml file is expected to fall back to the exe's own script
            ' as well.
            Assert.Equal(0, r.Run(Nothing, "notes.txt"))
            ' Each run logs one Directory.Create line, so two lines mean the second run appended
            ' to the first run's log instead of replacing it.
            Assert.Equal(2, r.LogLines.Length)
        Finally
            IO.File.Delete(own)
        End Try
    End Sub

    <Fact>
    Public Sub Job03_AMissingScriptEndsAtOnceWithoutError()
        Dim r As New ScriptRun
        ' Nothing is written before the run, so the path names a file that does not exist; the
        ' exit code is still expected to be 0.
        Assert.Equal(0, r.Run(Nothing, r.P("missing.xml")))
        ' Start skips writing script.xml when script is Nothing, so an empty folder shows the
        ' program created no log or other file.
        Assert.Empty(IO.Directory.GetFileSystemEntries(r.Dir))
    End Sub

    <Fact>
    Public Sub Job04_EveryStepAndErrorIsAppendedToTheLogFile()
        Dim r As New ScriptRun
        ' A line already in the log file shows that the program appends to the log instead of
        ' starting it anew.
        IO.File.WriteAllText(r.P("log.txt"), "earlier" & vbNewLine)
        ' The create succeeds, while deleting a folder that was never made fails, so one step ends
        ' in an error.
        r.Run(<oeminstall logfile=<%= r.P("log.txt") %>>
                  <directory>
                      <create path=<%= r.P("a") %>/>
                      <delete path=<%= r.P("none") %>/>
                  </directory>
              </oeminstall>)
        Dim lines = r.LogLines
        Assert.Equal("earlier", lines(0))
        ' Log lines carry text before the step name, so only their ends are compared.
        Assert.EndsWith("Directory.Create: Path=" & r.P("a"), lines(1))
        Assert.EndsWith("Directory.Delete: Path=" & r.P("none"), lines(2))
        ' A failing step logs its own line first and then a separate line with the exception.
        Assert.Contains(": Exception: ", lines(3))
    End Sub

    <Fact>
    Public Sub Job05_TheProgressWindowShowsOnlyWithProgressbarTrue()
        Dim r As New ScriptRun
        ' The started program counts the program's visible windows while the step runs.
        IO.File.WriteAllText(r.P("count.sh"), "xdotool search --onlyvisible --name '^OemInstall$' | wc -l > """ & r.P("count.txt") & """")
        ' The same script runs once with the window and once without, and each run creates a
        ' folder named after its setting.
        For Each shown In {"true", "false"}
            ' The start step waits for the shell script, so the count is taken while the program
            ' is still running its script, before the create step.
            Assert.Equal(0, r.Run(<oeminstall logfile=<%= r.P("log.txt") %> progressbar=<%= shown %>>
                                      <file><start file="/bin/sh" parameter=<%= r.P("count.sh") %> wait="true"/></file>
                                      <directory><create path=<%= r.P(shown) %>/></directory>
                                  </oeminstall>))
            ' One visible window titled OemInstall is expected with true and none with false; Trim
            ' removes the newline that wc writes.
            Assert.Equal(If(shown = "true", "1", "0"), IO.File.ReadAllText(r.P("count.txt")).Trim)
            Assert.True(IO.Directory.Exists(r.P(shown)))
        Next
        ' Both runs share log.txt and each logs its start and create steps, which gives four lines
        ' in all.
        Assert.Equal(4, r.LogLines.Length)
    End Sub

    <Fact>
    Public Sub Job06_ResourceStringsAndBuiltInPlaceholdersFillTheScript()
        Dim r As New ScriptRun
        ' The Odd value holds an ampersand, angle brackets and quotes, which the XML literal
        ' escapes in the attribute; the folder asserted below has the unescaped name, so the
        ' placeholder must be filled with the decoded value.
        r.Run(<oeminstall>
                  <resource_en><Folder value=<%= r.P("from-resource") %>/><Odd value=<%= r.P("R&D <1> ""2""") %>/></resource_en>
                  <directory>
                      <create path="%Folder%"/>
                      <create path="%Odd%"/>
                      <create path=<%= r.P("%Lang%-%PCName%-%PWD8%") %>/>
                  </directory>
              </oeminstall>)
        Assert.True(IO.Directory.Exists(r.P("from-resource")))
        Assert.True(IO.Directory.Exists(r.P("R&D <1> ""2""")))
        ' Only the folder made from the three built-in placeholders has two or more hyphens in its
        ' name, so this pattern picks it out from the others.
        Dim made = IO.Path.GetFileName(IO.Directory.GetDirectories(r.Dir, "*-*-*")(0))
        Dim lang = Threading.Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName
        ' The expected name is made of three parts: the two-letter UI language of this process,
        ' which the child inherits because no LANG is set; the machine name; and eight characters
        ' from the bracketed set.
        Assert.Matches("^" & lang & "-" & Environment.MachineName & "-[0-9A-Za-w]{8}$", made)
    End Sub

    <Fact>
    Public Sub Job07_MsgBoxYesRunsTheCategoryAndNoSkipsIt()
        Dim r As New ScriptRun
        ' Return answers Yes and Tab Return answers No, as the assertions after the loop expect;
        ' the answer also names the folder, so each pass is checked on its own.
        For Each answer In {"Return", "Tab Return"}
            ' Start returns at once, because the program stays blocked on the message box until
            ' Answer types the keys.
            Dim run = r.Start(<oeminstall>
                                  <directory MsgBox="Create it?" MsgBoxTitle="Ask"><create path=<%= r.P(answer) %>/></directory>
                                  <directory><create path=<%= r.P("always " & answer) %>/></directory>
                              </oeminstall>)
            ' The window is found by the MsgBoxTitle of the category.
            ScriptRun.Answer("Ask", answer)
            Assert.Equal(0, ScriptRun.Wait(run))
            ' The second category has no MsgBox, so it runs whatever the answer.
            Assert.True(IO.Directory.Exists(r.P("always " & answer)))
        Next
        Assert.True(IO.Directory.Exists(r.P("Return")))
        Assert.False(IO.Directory.Exists(r.P("Tab Return")))
    End Sub

    <Fact>
    Public Sub Job08_DirectoryStepsCopyRenameDeleteAndCreate()
        Dim r As New ScriptRun
        ' The nested file in src checks copying with subfolders, and the old b.txt in dst is there
        ' to be overwritten.
        IO.Directory.CreateDirectory(r.P("src/sub"))
        IO.File.WriteAllText(r.P("src/sub/b.txt"), "b")
        IO.Directory.CreateDirectory(r.P("dst"))
        IO.File.WriteAllText(r.P("dst/b.txt"), "old")
        ' The order matters: copied must exist before it is renamed, and src is deleted only after
        ' both copies have read from it.
        r.Run(<oeminstall>
                  <directory>
                      <copy source=<%= r.P("src") %> destination=<%= r.P("copied") %> includesubdirs="true"/>
                      <copy source=<%= r.P("src/sub") %> destination=<%= r.P("dst") %> overwrite="true"/>
                      <rename source=<%= r.P("copied") %> destination=<%= r.P("renamed") %>/>
                      <delete path=<%= r.P("src") %>/>
                      <create path=<%= r.P("new/deep") %>/>
                  </directory>
              </oeminstall>)
        ' The file under sub shows that includesubdirs copied the subfolder and that rename moved
        ' the whole tree.
        Assert.Equal("b", IO.File.ReadAllText(r.P("renamed/sub/b.txt")))
        ' "b" in place of "old" shows that overwrite replaced the existing file.
        Assert.Equal("b", IO.File.ReadAllText(r.P("dst/b.txt")))
        Assert.False(IO.Directory.Exists(r.P("copied")))
        Assert.False(IO.Directory.Exists(r.P("src")))
        Assert.True(IO.Directory.Exists(r.P("new/deep")))
    End Sub

    <Fact>
    Public Sub Job09_FileStepsCopyRenameAndDelete()
        Dim r As New ScriptRun
        IO.File.WriteAllText(r.P("a.txt"), "a")
        ' The folder new does not exist yet, so the copy step must create it; the rename then
        ' stays inside new, and the delete removes the source.
        r.Run(<oeminstall>
                  <file>
                      <copy source=<%= r.P("a.txt") %> destination=<%= r.P("new/b.txt") %>/>
                      <rename source=<%= r.P("new/b.txt") %> destination=<%= r.P("new/c.txt") %>/>
                      <delete file=<%= r.P("a.txt") %>/>
                  </file>
              </oeminstall>)
        ' A single .txt file in the whole tree shows that the copy, the rename and the delete each
        ' took effect; no logfile is set, so no log adds to the search.
        Assert.Equal(New String() {r.P("new/c.txt")}, IO.Directory.GetFiles(r.Dir, "*.txt", IO.SearchOption.AllDirectories))
        Assert.Equal("a", IO.File.ReadAllText(r.P("new/c.txt")))
    End Sub

    <Fact>
    Public Sub Job10_StartRunsAProgramWithItsParameterAndWaitsForIt()
        Dim r As New ScriptRun
        ' The shell script sleeps a second before writing out.txt, so the copy that follows finds
        ' the file only if the start step waited for it.
        IO.File.WriteAllText(r.P("p.sh"), "sleep 1; echo ""$1"" > """ & r.P("out.txt") & """")
        ' The parameter holds the script path and the word hello, which the script receives as $1.
        r.Run(<oeminstall>
                  <file>
                      <start file="/bin/sh" parameter=<%= r.P("p.sh") & " hello" %> windowstyle="hidden" wait="true"/>
                      <copy source=<%= r.P("out.txt") %> destination=<%= r.P("after.txt") %>/>
                  </file>
              </oeminstall>)
        Assert.Equal("hello", IO.File.ReadAllText(r.P("after.txt")).Trim)
    End Sub

    <Fact>
    Public Sub Job11_ReplaceInFileReplacesTextAndFillsPlaceholders()
        Dim r As New ScriptRun
        ' The %PCName% placeholder is not part of oldvalue, yet it is expected to be filled too.
        IO.File.WriteAllText(r.P("t.ini"), "Hello NAME on %PCName%" & vbNewLine)
        r.Run(<oeminstall><file><replaceinfile file=<%= r.P("t.ini") %> oldvalue="NAME" newvalue="World"/></file></oeminstall>)
        Assert.Equal("Hello World on " & Environment.MachineName, IO.File.ReadAllText(r.P("t.ini")).Trim)
    End Sub

    <Fact>
    Public Sub Job12_IniFileStepsWriteCopyAndDeleteValues()
        Dim r As New ScriptRun
        ' b.ini has a comment, a section whose name differs in case from the MAIN used below, and
        ' a key with spaces around both name and value.
        IO.File.WriteAllText(r.P("b.ini"), "; kept" & vbLf & "[Main]" & vbLf & " Color = blue " & vbLf)
        ' a.ini does not exist before the first write, and the two copies run in opposite
        ' directions between the two files.
        r.Run(<oeminstall logfile=<%= r.P("log.txt") %>>
                  <inifile>
                      <writevalue file=<%= r.P("a.ini") %> section="Setup" name="Path" value="C:\Prog"/>
                      <writevalue file=<%= r.P("a.ini") %> section="Setup" name="Mode" value="full"/>
                      <copyvalue sfile=<%= r.P("b.ini") %> ssection="MAIN" sname="color" dfile=<%= r.P("a.ini") %> dsection="Colors" dname="Color"/>
                      <copyvalue sfile=<%= r.P("a.ini") %> ssection="Setup" sname="Mode" dfile=<%= r.P("b.ini") %> dsection="Main" dname="Mode"/>
                      <deletevalue file=<%= r.P("a.ini") %> section="Setup" name="Path"/>
                  </inifile>
              </oeminstall>)
        ' No step may log an exception, so each lookup below had to succeed.
        Assert.DoesNotContain("Exception", r.Log)
        ' Path was written first and then deleted, and Colors was appended as a new section. The
        ' value copied from " Color = blue " arrives trimmed, and the lookup by MAIN and color
        ' matched [Main] and Color despite the difference in case.
        Assert.Equal({"[Setup]", "Mode=full", "[Colors]", "Color=blue"}, IO.File.ReadAllLines(r.P("a.ini")))
        ' The source file keeps its comment and spacing line for line; only Mode is added, at the
        ' end of [Main].
        Assert.Equal({"; kept", "[Main]", " Color = blue ", "Mode=full"}, IO.File.ReadAllLines(r.P("b.ini")))
    End Sub

    <Fact>
    Public Sub Job13_ConfigFileStepsWriteAndCopyValues()
        Dim r As New ScriptRun
        ' The second write to Server replaces db1, and the copy creates b.config with the value
        ' under the name Host.
        r.Run(<oeminstall>
                  <configfile>
                      <writevalue file=<%= r.P("a.config") %> name="Server" value="db1"/>
                      <writevalue file=<%= r.P("a.config") %> name="Server" value="db2"/>
                      <copyvalue sfile=<%= r.P("a.config") %> sname="Server" dfile=<%= r.P("b.config") %> dname="Host"/>
                  </configfile>
              </oeminstall>)
        For Each pair In {({"a.config", "Server"}), ({"b.config", "Host"})}
            Dim data As New DataSet
            ' DataSet.ReadXml reads each config file back; the values sit as rows of a
            ' ConfigValues table with OptionName and OptionValue columns.
            data.ReadXml(r.P(pair(0)))
            Dim rows = data.Tables("ConfigValues").Rows
            ' One row per file shows that the second write replaced the value instead of adding a
            ' row.
            Assert.Equal(1, rows.Count)
            Assert.Equal(pair(1) & "=db2", rows(0)("OptionName") & "=" & rows(0)("OptionValue"))
        Next
    End Sub

    <Fact>
    Public Sub Job14_RegistryStepsWriteCopyAndDeleteValues()
        Dim r As New ScriptRun
        ' The GUID in the test folder's name makes the key unique to this run.
        Dim key = "Software\OemInstallTests\" & IO.Path.GetFileName(r.Dir)
        Try
            ' HKCU and HKEY_CURRENT_USER are both used, to show that the short and the long hive
            ' name reach the same key.
            r.Run(<oeminstall>
                      <registry>
                          <writevalue key=<%= "HKCU\" & key %> name="Count" value="42"/>
                          <writevalue key=<%= "HKEY_CURRENT_USER\" & key %> name="Name" value="Setup"/>
                          <copyvalue skey=<%= "HKCU\" & key %> sname="Count" dkey=<%= "HKCU\" & key %> dname="Copy"/>
                          <deletevalue key=<%= "HKCU\" & key %> name="Count"/>
                      </registry>
                  </oeminstall>)
            Using k = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(key)
                ' Copy, taken from Count, which the script wrote as the text 42, is expected as a
                ' DWord holding 42.
                Assert.Equal(Microsoft.Win32.RegistryValueKind.DWord, k.GetValueKind("Copy"))
                Assert.Equal(42, k.GetValue("Copy"))
                Assert.Equal("Setup", k.GetValue("Name"))
                Assert.Null(k.GetValue("Count"))
            End Using
        Finally
            ' Passing False keeps the cleanup from throwing when the run never created the key.
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(key, False)
        End Try
    End Sub

    <Fact>
    Public Sub Job15_FromFileCompilesAVbSourceAndLogsWhatMainReturns()
        Dim r As New ScriptRun
        ' Main calls CreateRandomString from the program's own assembly, so the compiled source
        ' must reference it; a length of 6 makes the return "greeting 6".
        IO.File.WriteAllText(r.P("good.vb"), "Public Class Greeter" & vbLf &
            "    Public Function Main() As String" & vbLf &
            "        Return ""greeting "" & OemInstall.HelperClass.CreateRandomString(6).Length" & vbLf &
            "    End Function" & vbLf & "End Class" & vbLf)
        ' undeclaredName is declared nowhere, so compiling fails with BC30451.
        IO.File.WriteAllText(r.P("bad.vb"), "Public Class Broken" & vbLf & "    Public Function Main() As String" & vbLf &
            "        Return undeclaredName" & vbLf & "    End Function" & vbLf & "End Class" & vbLf)
        r.Run(<oeminstall logfile=<%= r.P("log.txt") %>>
                  <assembly>
                      <fromfile file=<%= r.P("good.vb") %>/>
                      <fromfile file=<%= r.P("bad.vb") %>/>
                  </assembly>
                  <directory><create path=<%= r.P("after") %>/></directory>
              </oeminstall>)
        Assert.Contains("RunAssembly.FromFile Return: greeting 6", r.Log)
        Assert.Matches("Compiler Exception: .*BC30451", r.Log)
        ' The compile error is only logged, and the next category still runs.
        Assert.True(IO.Directory.Exists(r.P("after")))
    End Sub

    <Fact>
    Public Sub Job16_ExecuteFunctionCallsANamedFunctionOfAnAssembly()
        Dim r As New ScriptRun
        ' The namespace attribute takes the full type name, and the file is this test assembly,
        ' whose ScriptTarget.Answer returns "answer 42".
        r.Run(<oeminstall logfile=<%= r.P("log.txt") %>>
                  <assembly>
                      <executefunction file=<%= GetType(ScriptTarget).Assembly.Location %> namespace=<%= GetType(ScriptTarget).FullName %> function="Answer"/>
                  </assembly>
              </oeminstall>)
        Assert.Contains("RunAssembly.ExecuteFunction Return: answer 42", r.Log)
    End Sub

    <Fact>
    Public Sub Job17_AFailedStepIsLoggedAndAnUnhandledErrorEndsInADialog()
        Dim r As New ScriptRun
        ' The source file does not exist, so the copy fails; the directory category after it must
        ' still run.
        r.Run(<oeminstall logfile=<%= r.P("log.txt") %>>
                  <file><copy source=<%= r.P("none.txt") %> destination=<%= r.P("x/none.txt") %>/></file>
                  <directory><create path=<%= r.P("goes-on") %>/></directory>
              </oeminstall>)
        ' The step line is followed, after a line break, by the exception line naming the missing
        ' file.
        Assert.Matches("File.Copy: .*\s+.*: Exception: .*none.txt", r.Log)
        Assert.True(IO.Directory.Exists(r.P("goes-on")))

        ' A resource key given twice is an error no step catches.
        Dim run = r.Start(<oeminstall>
                              <resource_en><Key value="1"/><Key value="2"/></resource_en>
                              <directory><create path=<%= r.P("never") %>/></directory>
                          </oeminstall>)
        ' The unhandled error shows a window titled Error, and Return closes it.
        ScriptRun.Answer("Error", "Return")
        ' Even after the error dialog, the exit code is 0.
        Assert.Equal(0, ScriptRun.Wait(run))
        ' The error stopped the script before its directory category ran.
        Assert.False(IO.Directory.Exists(r.P("never")))
    End Sub
End Class
