' Provides install actions that each take the attributes of one XML element, read their parameters
' through HelperClass.GetAttribValue, raise NewFunctionCall with a line describing the call, and
' then do the work through HelperClass or reflection. IniFile edits INI values, Registry edits
' values addressed by "HIVE\path" keys, and RunAssembly compiles a VB source file or loads a built
' assembly and invokes a method in it. Every public Sub catches its own exceptions and reports
' them through NewFunctionCall as "Exception: ..." instead of letting them propagate.
Imports System.IO
Imports System.Xml
Namespace OemInstall
    Public Class IniFile
        ''' <summary>
        ''' Log channel for the host: one message per call describing its parameters, plus one for
        ''' each caught exception.
        ''' </summary>
        Public Event NewFunctionCall(ByVal logstr As String)
        Sub WriteValue(ByVal Attributes As XmlAttributeCollection)
            Dim inifile As String, name As String, section As String, value As String

            Try
                ' GetFullPath resolves a relative name against the current directory; the profile
                ' APIs would otherwise look for a bare file name in the Windows directory.
                inifile = Path.GetFullPath(HelperClass.GetAttribValue(Attributes, "file"))
                section = HelperClass.GetAttribValue(Attributes, "section")

                name = HelperClass.GetAttribValue(Attributes, "name")

                value = HelperClass.GetAttribValue(Attributes, "value")

                RaiseEvent NewFunctionCall("IniFile.WriteValue: File=" & inifile & ", Section=" & section & ", Name=" & name & ", Value=" & value)
                HelperClass.WriteIni(inifile, section, name, value)
            Catch e As Exception
                RaiseEvent NewFunctionCall("Exception: " & e.Message)
            End Try
        End Sub

        Sub DeleteValue(ByVal Attributes As XmlAttributeCollection)
            Dim inifile As String, name As String, section As String, value As String
            Try
                inifile = Path.GetFullPath(HelperClass.GetAttribValue(Attributes, "file"))
                section = HelperClass.GetAttribValue(Attributes, "section")

                name = HelperClass.GetAttribValue(Attributes, "name")

                RaiseEvent NewFunctionCall("IniFile.DeleteValue: File=" & inifile & ", Section=" & section & ", Name=" & name)
                ' value is never assigned, so it goes in as Nothing, which makes
                ' WritePrivateProfileString remove the named key.
                HelperClass.WriteIni(inifile, section, name, value)
            Catch e As Exception
                RaiseEvent NewFunctionCall("Exception: " & e.Message)
            End Try
        End Sub

        Sub CopyValue(ByVal Attributes As XmlAttributeCollection)
            Dim dfilename As String, sfilename As String
            Dim dname As String, dsection As String
            Dim sname As String, ssection As String
            Dim value As String

            Try
                sfilename = Path.GetFullPath(HelperClass.GetAttribValue(Attributes, "sfile"))
                ssection = HelperClass.GetAttribValue(Attributes, "ssection")
                sname = HelperClass.GetAttribValue(Attributes, "sname")

                dfilename = Path.GetFullPath(HelperClass.GetAttribValue(Attributes, "dfile"))
                dsection = HelperClass.GetAttribValue(Attributes, "dsection")
                dname = HelperClass.GetAttribValue(Attributes, "dname")

                RaiseEvent NewFunctionCall("IniFile.CopyValue: SourceFile=" & sfilename & ", SourceSection=" & ssection & ", SourceName=" & sname & ", DestFile=" & dfilename & ", DestSection=" & dsection & ", DestName=" & dname)
                ' ReadIni defaults to an empty string, so a missing source key reads as "" and the
                ' check below leaves the destination unchanged. A source value that exists but is
                ' empty is not copied either.
                value = HelperClass.ReadIni(sfilename, ssection, sname)
                If value <> "" Then
                    HelperClass.WriteIni(dfilename, dsection, dname, value)
                End If
            Catch e As Exception
                RaiseEvent NewFunctionCall("Exception: " & e.Message)
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Shares its name with Microsoft.Win32.Registry; the actual registry calls go through
    ''' HelperClass.
    ''' </summary>
    Public Class Registry
        Public Event NewFunctionCall(ByVal logstr As String)

        Sub WriteValue(ByVal Attributes As XmlAttributeCollection)
            Dim key As String, name As String, value As String

            Try
                key = HelperClass.GetAttribValue(Attributes, "key")
                name = HelperClass.GetAttribValue(Attributes, "name")
                value = HelperClass.GetAttribValue(Attributes, "value")

                RaiseEvent NewFunctionCall("Registry.WriteValue: Key=" & key & ", Name=" & name & ", Value=" & value)

                ' The key attribute is split into hive and path, so "HKCU\Software\App" saves name
                ' under Software\App in HKEY_CURRENT_USER. Numeric value strings are stored as
                ' DWORDs.
                HelperClass.SaveSetting(HelperClass.GetRegKey(key), HelperClass.GetSubKey(key), name, value)
            Catch e As Exception
                RaiseEvent NewFunctionCall("Exception: " & e.Message)
            End Try
        End Sub

        Sub CopyValue(ByVal Attributes As XmlAttributeCollection)
            Dim dkey As String, dname As String
            Dim skey As String, sname As String
            Dim value As String

            Try
                skey = HelperClass.GetAttribValue(Attributes, "skey")
                sname = HelperClass.GetAttribValue(Attributes, "sname")

                dkey = HelperClass.GetAttribValue(Attributes, "dkey")
                dname = HelperClass.GetAttribValue(Attributes, "dname")

                RaiseEvent NewFunctionCall("Registry.CopyValue: SourceKey=" & skey & ", SourceName=" & sname & ", DestKey=" & dkey & ", DestName=" & dname)
                ' A missing source key makes ReadSetting throw, and the Catch below logs it. A
                ' missing value name reads as "", and then nothing is written.
                value = HelperClass.ReadSetting(HelperClass.GetRegKey(skey), HelperClass.GetSubKey(skey), sname, "")
                If value <> "" Then
                    HelperClass.SaveSetting(HelperClass.GetRegKey(dkey), HelperClass.GetSubKey(dkey), dname, value)
                End If
            Catch e As Exception
                RaiseEvent NewFunctionCall("Exception: " & e.Message)
            End Try
        End Sub

        Sub DeleteValue(ByVal Attributes As XmlAttributeCollection)
            Dim skey As String, sname As String

            Try
                skey = HelperClass.GetAttribValue(Attributes, "key")
                sname = HelperClass.GetAttribValue(Attributes, "name")

                RaiseEvent NewFunctionCall("Registry.DeleteValue: Key=" & skey & ", Name=" & sname)
                ' A missing key is created empty first. Deleting a value that doesn't exist throws
                ' from RegistryKey.DeleteValue, and that is logged.
                HelperClass.DeleteSetting(HelperClass.GetRegKey(skey), HelperClass.GetSubKey(skey), sname)
            Catch e As Exception
                RaiseEvent NewFunctionCall("Exception: " & e.Message)
            End Try
        End Sub
    End Class

    Public Class RunAssembly
        Public Event NewFunctionCall(ByVal logstr As String)

        ''' <summary>
        ''' Compiles the VB source named by file, creates an instance of the first type GetTypes
        ''' returns, and calls that type's public Main with no arguments.
        ''' </summary>
        Sub FromFile(ByVal Attributes As XmlAttributeCollection)
            Dim filename As String
            Dim MsgBox As Boolean
            Try
                filename = Path.GetFullPath(HelperClass.GetAttribValue(Attributes, "file"))
                ' With ConvertToBool, GetAttribValue yields only "True" or "False", so CBool can't
                ' fail here. A missing msgbox attribute means False.
                MsgBox = CBool(HelperClass.GetAttribValue(Attributes, "msgbox", True))

                RaiseEvent NewFunctionCall("RunAssembly.FromFile: File=" & filename & ", Msgbox=" & MsgBox)

                Dim ASM As System.Reflection.Assembly = CompileAssemblyFromFile(filename)
                If ASM Is Nothing Then
                    RaiseEvent NewFunctionCall("Error: ASM Is Nothing at AssemblyFromFile")
                    Exit Sub
                End If

                ' ToString gives the type's full name, which CallFunction passes to
                ' CreateInstance, so that type needs a public parameterless constructor.
                Dim objAssemblyReturn As Object = CallFunction(ASM, "Main", ASM.GetTypes()(0).ToString)

                If MsgBox Then
                    Microsoft.VisualBasic.MsgBox(objAssemblyReturn.ToString, MsgBoxStyle.Information)
                End If

                ' A result whose text contains "error:" in any case is thrown so the Catch logs it
                ' as a failure. A Nothing result, from a method not found or one returning
                ' nothing, makes ToString throw and is logged the same way.
                If objAssemblyReturn.ToString.ToLower.IndexOf("error:") > -1 Then
                    Throw New Exception(objAssemblyReturn)
                Else
                    RaiseEvent NewFunctionCall("RunAssembly.FromFile Return: " & objAssemblyReturn.ToString)
                End If
            Catch e As Exception
                RaiseEvent NewFunctionCall("Exception: " & e.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Loads an already built assembly from file and invokes the public method named by
        ''' function on a new instance of the type named by namespace. That attribute must therefore
        ''' be a full type name such as "MyNs.MyClass".
        ''' </summary>
        Sub ExecuteFunction(ByVal Attributes As XmlAttributeCollection)
            Dim filename As String, Msgbox As Boolean
            Dim [function] As String, [namespace] As String
            Try
                filename = Path.GetFullPath(HelperClass.GetAttribValue(Attributes, "file"))
                Msgbox = CBool(HelperClass.GetAttribValue(Attributes, "msgbox", True))
                [function] = HelperClass.GetAttribValue(Attributes, "function")
                [namespace] = HelperClass.GetAttribValue(Attributes, "namespace")

                RaiseEvent NewFunctionCall("RunAssembly.ExecuteFunction: File=" & filename & ", Namespace=" & [namespace] & ", Function=" & [function] & ", Msgbox=" & Msgbox)

                Dim ASM As System.Reflection.Assembly = System.Reflection.Assembly.LoadFile(filename)
                If ASM Is Nothing Then
                    RaiseEvent NewFunctionCall("Error: ASM Is Nothing at AssemblyExecuteFunction")
                    Exit Sub
                End If

                Dim objAssemblyReturn As Object = CallFunction(ASM, [function], [namespace])

                If Msgbox Then
                    Microsoft.VisualBasic.MsgBox(objAssemblyReturn.ToString, MsgBoxStyle.Information)
                End If

                If objAssemblyReturn.ToString.ToLower.IndexOf("error:") > -1 Then
                    Throw New Exception(objAssemblyReturn)
                Else
                    RaiseEvent NewFunctionCall("RunAssembly.ExecuteFunction Return: " & objAssemblyReturn.ToString)
                End If
            Catch e As Exception
                RaiseEvent NewFunctionCall("Exception: " & e.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Instantiates strNamespace from ASM and invokes its public method strFunction with no
        ''' arguments, returning the method's result. An unknown type makes CreateInstance return
        ''' Nothing, so Instance.GetType throws. An overloaded name makes GetMethod throw, and an
        ''' unknown one is logged and yields Nothing.
        ''' </summary>
        Private Function CallFunction(ByVal ASM As System.Reflection.Assembly, ByVal strFunction As String, ByVal strNamespace As String) As Object
            Dim ExportedTypes As Type() = ASM.GetExportedTypes()
            Dim Instance As Object = ASM.CreateInstance(strNamespace)
            Dim TypeInfo As Type = Instance.GetType
            Dim metInfo As System.Reflection.MethodInfo = TypeInfo.GetMethod(strFunction)

            If metInfo Is Nothing Then
                RaiseEvent NewFunctionCall("Error: MI Is Nothing at AssemblyFromFile")
                Exit Function
            Else
                Return metInfo.Invoke(Instance, Nothing)
            End If
        End Function
        ''' <summary>
        ''' Compiles one VB source file in memory with the VB CodeDom provider and returns the
        ''' assembly, or Nothing after logging each compiler message. Referencing
        ''' Application.ExecutablePath lets the compiled code use the host program's own types.
        ''' </summary>
        Private Function CompileAssemblyFromFile(ByVal Filename As String) As System.Reflection.Assembly
            Dim provider As CodeDom.Compiler.CodeDomProvider
            Dim compiler As CodeDom.Compiler.ICodeCompiler
            Dim compilerparams As CodeDom.Compiler.CompilerParameters
            Dim results As CodeDom.Compiler.CompilerResults
            Dim i As Integer

            provider = New Microsoft.VisualBasic.VBCodeProvider
            compiler = provider.CreateCompiler
            compilerparams = New CodeDom.Compiler.CompilerParameters
            compilerparams.GenerateInMemory = True

            ' Assembly "using" declarations
            compilerparams.ReferencedAssemblies.Add("System.Windows.Forms.dll")
            compilerparams.ReferencedAssemblies.Add("System.dll")
            compilerparams.ReferencedAssemblies.Add("System.Drawing.dll")
            compilerparams.ReferencedAssemblies.Add(Application.ExecutablePath)

            ' Compile action
            results = compiler.CompileAssemblyFromFile(compilerparams, Filename)

            ' CompilerResults.Errors holds warnings as well as errors, so any diagnostic at all
            ' makes this return Nothing.
            If results.Errors.Count <> 0 Then
                For i = 0 To results.Errors.Count - 1
                    RaiseEvent NewFunctionCall("Compiler Exception: " & results.Errors(i).ErrorNumber & ": " & results.Errors(i).ErrorText & vbNewLine & "Datei: " & Filename)
                Next
                Return Nothing
            Else
                Return results.CompiledAssembly
            End If
        End Function
    End Class
End Namespace
