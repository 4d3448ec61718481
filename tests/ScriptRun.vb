<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the built OemInstall.exe under Mono, as the README starts it, on a script written into a
''' folder of the test's own.
''' </summary>
Public Class ScriptRun
    Public Shared ReadOnly ExePath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OemInstall.exe")
    Public ReadOnly Dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "oeminstall-" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        IO.Directory.CreateDirectory(Dir)
    End Sub

    ''' <summary>A path in the test's folder.</summary>
    Public Function P(ByVal name As String) As String
        Return IO.Path.Combine(Dir, name)
    End Function

    Public ReadOnly Property Log As String
        Get
            Return If(IO.File.Exists(P("log.txt")), IO.File.ReadAllText(P("log.txt")), "")
        End Get
    End Property

    ''' <summary>The log's lines that are not blank.</summary>
    Public ReadOnly Property LogLines As String()
        Get
            Return Log.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        End Get
    End Property

    ''' <summary>
    ''' Writes the script to script.xml and starts the program on it, or with Args in place of its
    ''' path where they are given.
    ''' </summary>
    Public Function Start(ByVal script As XElement, Optional ByVal args As String = Nothing, Optional ByVal lang As String = Nothing) As Process
        If script IsNot Nothing Then IO.File.WriteAllText(P("script.xml"), script.ToString)
        Dim info As New ProcessStartInfo("mono", """" & ExePath & """ " & If(args, """" & P("script.xml") & """"))
        info.UseShellExecute = False
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        If lang IsNot Nothing Then info.EnvironmentVariables("LANG") = lang
        Return Process.Start(info)
    End Function

    ''' <summary>The exit code; a program that does not end by itself fails the test.</summary>
    Public Shared Function Wait(ByVal program As Process) As Integer
        If Not program.WaitForExit(60000) Then
            program.Kill()
            Throw New TimeoutException("OemInstall did not end by itself")
        End If
        Return program.ExitCode
    End Function

    Public Function Run(ByVal script As XElement, Optional ByVal args As String = Nothing, Optional ByVal lang As String = Nothing) As Integer
        Return Wait(Start(script, args, lang))
    End Function

    ''' <summary>
    ''' Waits for a window with this title, focuses it and types the keys. The keys go to the
    ''' focused window in a call of their own, so a window that closes on a key leaves no key down.
    ''' </summary>
    Public Shared Sub Answer(ByVal title As String, ByVal keys As String)
        For Each args In {"search --sync --onlyvisible --name ""^" & title & "$"" sleep 1 windowfocus --sync", "key " & keys}
            Dim info As New ProcessStartInfo("xdotool", args)
            info.UseShellExecute = False
            Assert.Equal(0, Wait(Process.Start(info)))
        Next
    End Sub
End Class

''' <summary>A public type that the executefunction step loads from this assembly.</summary>
Public Class ScriptTarget
    Public Function Answer() As String
        Return "answer " & (6 * 7)
    End Function

    Public Function Fails() As String
        Return "Error: it failed"
    End Function
End Class
