' Collects shared helpers for the install actions: reading XML attributes, generating random
' strings, expanding placeholders in text files, INI access through the Kernel32 profile APIs,
' registry access by hive name, and recursive directory copying. Registry paths are split by
' GetRegKey and GetSubKey from a "HIVE\path" string, and the parts then go to ReadSetting,
' SaveSetting or DeleteSetting. All members are Shared, and the class keeps no state between
' calls.
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Xml

Public Class HelperClass

    ' Bug #1108495
    ' http://www.codeproject.com/internet/writeiniread.asp
    ' Odd Design/Explanation: From MSDN: Does not specifically work only with Windows Ini files.
    ' lpString is Nothing when a key is deleted, so it goes in as a plain string: a null string
    ' can't be copied back as Declare's other strings are.
    Private Declare Auto Function WritePrivateProfileString Lib "Kernel32" Alias "WritePrivateProfileString" (ByVal lpAppName As String, _
        ByVal lpKeyName As String, <MarshalAs(UnmanagedType.LPTStr)> ByVal lpString As String, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Receives the value in lpReturnedString, a String passed ByVal; with Declare the marshaler
    ''' copies that buffer back, which is why ReadIni fills it with spaces first to give it a size.
    ''' The return value is the number of characters copied.
    ''' </summary>
    Private Declare Auto Function GetPrivateProfileString Lib "Kernel32" Alias "GetPrivateProfileString" (ByVal lpApplicationName As String, _
        ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, _
        ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Hive selector produced by GetRegKey and switched on by the registry methods; each member
    ''' maps to one Microsoft.Win32.Registry root.
    ''' </summary>
    Public Enum RegKeys
        HKEY_CLASSES_ROOT
        HKEY_CURRENT_USER
        HKEY_LOCAL_MACHINE
        HKEY_USERS
        HKEY_CURRENT_CONFIG
    End Enum

    ''' <summary>
    ''' Returns the value of the first attribute whose name matches Name, ignoring case. With
    ''' ConvertToBool the result is "True" or "False" instead: a value CBool can't parse, such as
    ''' "yes", gives "False", and so does a missing attribute. Without ConvertToBool a missing
    ''' attribute gives an empty string.
    ''' </summary>
    Public Shared Function GetAttribValue(ByVal Attributes As XmlAttributeCollection, ByVal Name As String, Optional ByVal ConvertToBool As Boolean = False) As String
        Dim myEnumerator As System.Collections.IEnumerator = Attributes.GetEnumerator()
        Dim strRet As String = ""

        While myEnumerator.MoveNext
            ' Lower-casing both sides makes "File" match "file". The loop returns on the first
            ' match, so any later attribute whose name differs only in case is ignored.
            If CType(myEnumerator.Current, System.Xml.XmlAttribute).Name.ToLower = Name.ToLower Then
                If ConvertToBool = True Then
                    Try
                        Return CStr(CBool(myEnumerator.Current.value))
                    Catch ex As Exception
                        Return CStr(False)
                    End Try
                Else
                    strRet = myEnumerator.Current.value
                    ' Reverses the "&amp;" escaping that ReplaceInFile applies, so values from
                    ' processed files come back with plain ampersands.
                    strRet = strRet.Replace("&amp;", "&")
                    Return strRet
                End If
            End If
        End While

        If ConvertToBool = True Then
            Return CStr(False)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Builds Length characters, each picked from a 59-character alphabet (digits, A–Z, a–w) by a
    ''' cryptographic random 32-bit number taken modulo 59. For example, bytes giving the value 100
    ''' select index 100 mod 59 = 41, which is "f". A Length of zero or less skips the loop and
    ''' returns an empty string.
    ''' </summary>
    Overloads Shared Function CreateRandomString(ByVal Length As Integer) As String

        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder()
        Dim chars As String

        chars = "1234567890" & "ABCDEFGHIJKLMNOPQRSTUVWXYZ" & "abcdefghijklmnopqrstuvw"
        Dim rng As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()
        ' Four bytes (indices 0 to 3) is exactly what ToUInt32 reads. The same buffer is refilled
        ' on each pass.
        Dim buffer(3) As Byte
        For i As Integer = 0 To Length - 1

            rng.GetBytes(buffer)
            sb.Append(chars.Chars(CInt(BitConverter.ToUInt32(buffer, 0) Mod CUInt(chars.Length))))

        Next

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Rewrites FileName line by line, applying the caller's OldValue/NewValue replacement and then
    ''' the fixed %...% placeholders. It returns "True" on success, "False" when the file doesn't
    ''' exist, or "Error: " followed by the exception text. The three passwords are generated once
    ''' per call, so every %PWD8% in the file gets the same value.
    ''' </summary>
    Shared Function ReplaceInFile(ByVal FileName As String, ByVal OldValue As String, ByVal NewValue As String) As String
        Dim BakupFile As String
        Dim file_stream_in As System.IO.StreamReader
        Dim file_stream_out As System.IO.StreamWriter
        ' Set only after the last line is written. Finally copies the output over the original
        ' only when this is True, so a failure part way leaves the original file as it was.
        Dim bDone As Boolean = False

        Try
            If File.Exists(FileName) Then
                ' The output is written to a ".bak" file next to the input, then copied back
                ' over the original in Finally and deleted; after an error it is only deleted.
                BakupFile = FileName & ".bak"
                file_stream_in = New System.IO.StreamReader(FileName)
                file_stream_out = New System.IO.StreamWriter(BakupFile, False)
                Dim sLine As String
                Dim Pwd8 As String = HelperClass.CreateRandomString(8)
                Dim Pwd16 As String = HelperClass.CreateRandomString(16)
                Dim Pwd32 As String = HelperClass.CreateRandomString(32)

                sLine = file_stream_in.ReadLine
                Do While Not sLine Is Nothing

                    ' An empty OldValue is skipped because String.Replace throws on an empty
                    ' search string.
                    If OldValue <> "" Then sLine = sLine.Replace(OldValue, NewValue) ' $Bla$ = ...

                    sLine = sLine.Replace("%PWD8%", Pwd8)
                    sLine = sLine.Replace("%PWD16%", Pwd16)
                    sLine = sLine.Replace("%PWD32%", Pwd32)

                    sLine = sLine.Replace("%StartupPath%", System.Windows.Forms.Application.StartupPath)
                    sLine = sLine.Replace("%PCName%", System.Environment.MachineName)
                    sLine = sLine.Replace("%Lang%", System.Threading.Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName)
                    sLine = sLine.Replace("%SystemPath%", System.Environment.GetFolderPath(System.Environment.SpecialFolder.System))
                    sLine = sLine.Replace("%ProgramFilesPath%", System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles))
                    sLine = sLine.Replace("%LocalAppPath%", System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData))
                    sLine = sLine.Replace("%AppPath%", System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData))
                    sLine = sLine.Replace("%StartMenuPath%", System.Environment.GetFolderPath(System.Environment.SpecialFolder.StartMenu))
                    sLine = sLine.Replace("%DesktopPath%", System.Environment.GetFolderPath(System.Environment.SpecialFolder.Desktop))

                    ' Escaping runs last, so ampersands coming from NewValue and the substituted
                    ' paths are escaped too. A line already holding "&amp;" ends up with
                    ' "&amp;amp;".
                    sLine = sLine.Replace("&", "&amp;")

                    file_stream_out.WriteLine(sLine)
                    sLine = file_stream_in.ReadLine
                Loop

                bDone = True
                Return "True"
            Else
                Return "False"
            End If
        Catch e As Exception
            Return "Error: " & e.ToString
        Finally
            ' Both streams are closed before the copy below, since the files stay open until then.
            If Not (file_stream_in Is Nothing) Then
                file_stream_in.Close()
                file_stream_in = Nothing
            End If

            If Not (file_stream_out Is Nothing) Then
                file_stream_out.Flush()
                file_stream_out.Close()
                file_stream_out = Nothing
            End If

            ' BakupFile is still Nothing when the input file didn't exist, and File.Exists returns
            ' False for Nothing, so this step is skipped in that case.
            If File.Exists(BakupFile) AndAlso File.Exists(FileName) Then
                If bDone Then File.Copy(BakupFile, FileName, True)
                File.Delete(BakupFile)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads one INI value into a 512-space buffer and keeps only the iRet characters the API
    ''' reports as copied. A missing key yields DefaultValue, and a value longer than the buffer
    ''' comes back truncated.
    ''' </summary>
    Shared Function ReadIni(ByVal file As String, ByVal section As String, ByVal Key As String, Optional ByVal DefaultValue As String = "") As String
        Dim strTemp As String, iRet As Integer
        strTemp = Space(512)

        iRet = GetPrivateProfileString(section, Key, DefaultValue, strTemp, Len(strTemp), file)

        Return strTemp.Substring(0, iRet)
    End Function

    ''' <summary>
    ''' Passing Nothing as Value deletes the key, which is how IniFile.DeleteValue removes entries.
    ''' </summary>
    Shared Sub WriteIni(ByVal file As String, ByVal section As String, ByVal Key As String, ByVal Value As String)
        WritePrivateProfileString(section, Key, Value, file)
    End Sub

    ''' <summary>
    ''' Maps the text before the first backslash to a hive and accepts short or long names in any
    ''' case, so "hklm\Software\X" gives HKEY_LOCAL_MACHINE. An unrecognised prefix falls back to
    ''' HKEY_CLASSES_ROOT. A key with no backslash makes Substring throw, because IndexOf then
    ''' returns -1.
    ''' </summary>
    Shared Function GetRegKey(ByVal key As String) As RegKeys
        key = key.Substring(0, key.IndexOf("\"))

        Select Case key.ToUpper
            Case "HKCR", "HKEY_CLASSES_ROOT"
                Return RegKeys.HKEY_CLASSES_ROOT
            Case "HKCU", "HKEY_CURRENT_USER"
                Return RegKeys.HKEY_CURRENT_USER
            Case "HKLM", "HKEY_LOCAL_MACHINE"
                Return RegKeys.HKEY_LOCAL_MACHINE
            Case "HKU", "HKEY_USERS"
                Return RegKeys.HKEY_USERS
            Case "HKCC", "HKEY_CURRENT_CONFIG"
                Return RegKeys.HKEY_CURRENT_CONFIG
            Case Else
                Return RegKeys.HKEY_CLASSES_ROOT
        End Select
    End Function

    ''' <summary>
    ''' Returns everything after the first backslash, so "HKLM\Software\X" gives "Software\X". With
    ''' no backslash, IndexOf gives -1, nothing is removed, and the whole string comes back.
    ''' </summary>
    Shared Function GetSubKey(ByVal key As String) As String
        Return key.Remove(0, key.IndexOf("\") + 1)
    End Function

    ''' <summary>
    ''' Opens the key read-only and returns the named value, or DefaultValue when the value is
    ''' absent. When the key itself is missing, OpenSubKey returns Nothing and GetValue throws.
    ''' Finally only closes the key, so that exception reaches the caller.
    ''' </summary>
    Shared Function ReadSetting(ByVal Type As RegKeys, ByVal KeyName As String, ByVal SubKeyRef As String, ByVal DefaultValue As String) As String
        Dim Ret As String
        Dim regkey As RegistryKey

        Try
            Select Case Type
                Case RegKeys.HKEY_CLASSES_ROOT
                    regkey = Registry.ClassesRoot.OpenSubKey(KeyName)
                Case RegKeys.HKEY_CURRENT_USER
                    regkey = Registry.CurrentUser.OpenSubKey(KeyName)
                Case RegKeys.HKEY_LOCAL_MACHINE
                    regkey = Registry.LocalMachine.OpenSubKey(KeyName)
                Case RegKeys.HKEY_USERS
                    regkey = Registry.Users.OpenSubKey(KeyName)
                Case RegKeys.HKEY_CURRENT_CONFIG
                    regkey = Registry.CurrentConfig.OpenSubKey(KeyName)
            End Select

            ' GetValue returns an Object, and assigning it to a String converts it, so a DWORD
            ' comes back as its decimal text.
            Ret = regkey.GetValue(SubKeyRef, DefaultValue)
        Finally
            If Not regkey Is Nothing Then
                regkey.Close()
            End If
        End Try

        Return Ret
    End Function

    ''' <summary>
    ''' Opens the key writable through CreateSubKey, creating it if needed, and stores the value. A
    ''' string that IsNumeric accepts is stored as an Integer: "42" becomes DWORD 42 while "abc"
    ''' stays a string. "1.5" is rounded by CInt to 2, and a number beyond Integer range throws
    ''' OverflowException.
    ''' </summary>
    Shared Sub SaveSetting(ByVal Type As RegKeys, ByVal KeyName As String, ByVal SubKeyRef As String, ByVal Value As String)
        Dim regkey As RegistryKey

        Try
            Select Case Type
                Case RegKeys.HKEY_CLASSES_ROOT
                    regkey = Registry.ClassesRoot.CreateSubKey(KeyName)
                Case RegKeys.HKEY_CURRENT_USER
                    regkey = Registry.CurrentUser.CreateSubKey(KeyName)
                Case RegKeys.HKEY_LOCAL_MACHINE
                    regkey = Registry.LocalMachine.CreateSubKey(KeyName)
                Case RegKeys.HKEY_USERS
                    regkey = Registry.Users.CreateSubKey(KeyName)
                Case RegKeys.HKEY_CURRENT_CONFIG
                    regkey = Registry.CurrentConfig.CreateSubKey(KeyName)
            End Select

            If IsNumeric(Value) Then
                regkey.SetValue(SubKeyRef, CInt(Value))
            Else
                regkey.SetValue(SubKeyRef, Value)
            End If
        Finally
            If Not regkey Is Nothing Then
                regkey.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Opens the key with CreateSubKey, so a missing key is created before the value is removed.
    ''' DeleteValue throws when the named value doesn't exist, and that exception passes to the
    ''' caller after the key is closed.
    ''' </summary>
    Shared Sub DeleteSetting(ByVal Type As RegKeys, ByVal KeyName As String, ByVal SubKeyRef As String)
        Dim regkey As RegistryKey

        Try
            Select Case Type
                Case RegKeys.HKEY_CLASSES_ROOT
                    regkey = Registry.ClassesRoot.CreateSubKey(KeyName)
                Case RegKeys.HKEY_CURRENT_USER
                    regkey = Registry.CurrentUser.CreateSubKey(KeyName)
                Case RegKeys.HKEY_LOCAL_MACHINE
                    regkey = Registry.LocalMachine.CreateSubKey(KeyName)
                Case RegKeys.HKEY_USERS
                    regkey = Registry.Users.CreateSubKey(KeyName)
                Case RegKeys.HKEY_CURRENT_CONFIG
                    regkey = Registry.CurrentConfig.CreateSubKey(KeyName)
            End Select

            regkey.DeleteValue(SubKeyRef)
        Finally
            If Not regkey Is Nothing Then
                regkey.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Copies each file of sourcePath into destPath, creating destPath first. When IncludeSubDirs
    ''' is set it recurses into each subdirectory, building the target as destPath plus the child's
    ''' name.
    ''' </summary>
    Shared Sub CopyDir(ByVal sourcePath As String, ByVal destPath As String, ByVal Overwrite As Boolean, ByVal IncludeSubDirs As Boolean)
        If Not Directory.Exists(destPath) Then
            Directory.CreateDirectory(destPath)
        End If

        Dim ofi As FileInfo, dfi As DirectoryInfo
        Dim dfn As String
        Dim sdi As New DirectoryInfo(sourcePath)
        dfn = ""

        For Each ofi In sdi.GetFiles
            ' Lets the Windows Forms message loop run between files, so the UI keeps responding
            ' during long copies.
            Application.DoEvents()
            dfn = destPath & "\" & ofi.Name
            ' With Overwrite False an existing target is skipped here, so CopyTo is never asked to
            ' replace a file it would refuse to overwrite.
            If Overwrite Or Not File.Exists(dfn) Then
                ofi.CopyTo(dfn, Overwrite)
            End If
        Next

        If IncludeSubDirs Then
            For Each dfi In sdi.GetDirectories
                CopyDir(dfi.FullName, destPath & "\" & dfi.Name, Overwrite, IncludeSubDirs)
            Next
        End If
    End Sub
End Class
