' Performs file steps for an install script: copying, moving, deleting, launching a program and
' replacing text in a file. Each method reads its parameters from an XML attribute collection and
' makes file paths absolute. It then logs the call through NewFunctionCall and catches every
' exception, reporting the message through the same event so a failing step does not stop the
' caller. Start can block while keeping the Windows Forms message loop running.
Imports System.xml
Imports System.Windows.Forms

Namespace OemInstall
Public Class File
    Event NewFunctionCall(ByVal logstr As String)

    Public Sub Copy(ByVal Attributes As XmlAttributeCollection)
        Try
            Dim Source As String = System.IO.Path.GetFullPath(GetAttribValue(Attributes, "source", False))
            Dim Destination As String = System.IO.Path.GetFullPath(GetAttribValue(Attributes, "destination", False))
            Dim Overwrite As Boolean = GetAttribValue(Attributes, "overwrite", True)

            RaiseEvent NewFunctionCall("File.Copy: Source=" & Source & ", Destination=" & Destination & ", Overwrite=" & Overwrite)

            ' Builds the destination's folder chain first, because File.Copy fails when the target
            ' directory is missing.
            If Not System.IO.Directory.Exists(IO.Path.GetDirectoryName(Destination)) Then
                System.IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Destination))
            End If
            ' With overwrite off and an existing target, the copy is skipped silently. With
            ' overwrite on, File.Copy replaces the target.
            If (Not System.IO.File.Exists(Destination)) Or (Overwrite) Then
                System.IO.File.Copy(Source, Destination, Overwrite)
            End If

        Catch e As Exception
            RaiseEvent NewFunctionCall("Exception: " & e.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Moves by copying and then deleting the source, so the source is removed only after the copy
    ''' succeeded. Unlike Copy, this needs the destination folder to already exist.
    ''' </summary>
    Public Sub Rename(ByVal Attributes As XmlAttributeCollection)
        Try
            Dim Source As String = System.IO.Path.GetFullPath(GetAttribValue(Attributes, "source", False))
            Dim Destination As String = System.IO.Path.GetFullPath(GetAttribValue(Attributes, "destination", False))
            Dim Overwrite As Boolean = GetAttribValue(Attributes, "overwrite", True)

            RaiseEvent NewFunctionCall("File.Rename: Source=" & Source & ", Destination=" & Destination & ", Overwrite=" & Overwrite)

            If (Not System.IO.File.Exists(Destination)) Or (Overwrite) Then
                System.IO.File.Copy(Source, Destination, Overwrite)
                System.IO.File.Delete(Source)
            End If
        Catch e As Exception
            RaiseEvent NewFunctionCall("Exception: " & e.Message)
        End Try
    End Sub

    Public Sub Delete(ByVal Attributes As XmlAttributeCollection)
        Try
            Dim filename As String = System.IO.Path.GetFullPath(GetAttribValue(Attributes, "file", False))

            RaiseEvent NewFunctionCall("File.Delete: File=" & filename)
            ' File.Delete does nothing when the file is absent, so a missing file produces no
            ' exception line.
            System.IO.File.Delete(filename)
        Catch e As Exception
            RaiseEvent NewFunctionCall("Exception: " & e.Message)
        End Try
    End Sub

    Public Sub Start(ByVal Attributes As XmlAttributeCollection)
        Try
            Dim filename As String = System.IO.Path.GetFullPath(GetAttribValue(Attributes, "file", False))
            Dim parameter As String = GetAttribValue(Attributes, "parameter", False)
            Dim Windowstyle As String = GetAttribValue(Attributes, "windowstyle", False)
            Dim Wait As Boolean = GetAttribValue(Attributes, "wait", True)

            RaiseEvent NewFunctionCall("File.Start: File=" & filename & ", Parameter=" & parameter & ", Wait=" & Wait)

            If IO.File.Exists(filename) Then
                Dim myProcess As System.Diagnostics.Process
                Dim StartInfo As New System.Diagnostics.ProcessStartInfo

                StartInfo.Arguments = parameter
                StartInfo.FileName = filename
                ' Matching is case-sensitive. Any value other than these four lowercase words,
                ' including an empty attribute, gives a normal window.
                Select Case Windowstyle
                    Case "normal"
                        StartInfo.WindowStyle = ProcessWindowStyle.Normal
                    Case "maximized"
                        StartInfo.WindowStyle = ProcessWindowStyle.Maximized
                    Case "minimized"
                        StartInfo.WindowStyle = ProcessWindowStyle.Minimized
                    Case "hidden"
                        StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                    Case Else
                        StartInfo.WindowStyle = ProcessWindowStyle.Normal
                End Select
                myProcess = Diagnostics.Process.Start(StartInfo)
                ' Polls every 500 ms and calls DoEvents so the calling form keeps repainting while
                ' the child runs. Completion can therefore be noticed up to half a second late.
                If Wait Then
                    Do
                        System.Threading.Thread.Sleep(500)
                        Application.DoEvents()
                    Loop While Not myProcess.HasExited
                End If
                ' Disposing releases only this process object. The started program keeps running
                ' when Wait is off.
                If myProcess IsNot Nothing Then myProcess.Dispose()
            End If

        Catch e As Exception
            RaiseEvent NewFunctionCall("Exception: " & e.Message)

        End Try
    End Sub

    Public Sub ReplaceInFile(ByVal attributes As XmlAttributeCollection)
        Dim errmsg As String

        Try
            Dim filename As String = System.IO.Path.GetFullPath(GetAttribValue(attributes, "file", False))
            Dim oldvalue As String = GetAttribValue(attributes, "oldvalue", False)
            Dim newvalue As String = GetAttribValue(attributes, "newvalue", False)

            RaiseEvent NewFunctionCall("File.ReplaceInFile: File=" & filename & ", OldValue=" & oldvalue & ", NewValue=" & newvalue)

            errmsg = HelperClass.ReplaceInFile(filename, oldvalue, newvalue)
            ' The helper reports problems in its returned text. Any result containing "error:" in
            ' any letter case is thrown here so it reaches the Catch and is logged like other
            ' failures.
            If errmsg.ToLower.IndexOf("error:") > -1 Then
                Throw New Exception(errmsg)
            End If

        Catch e As Exception
            RaiseEvent NewFunctionCall("Exception: " & e.Message)

        End Try
    End Sub
End Class
End Namespace
