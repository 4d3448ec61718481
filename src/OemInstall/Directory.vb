' Performs directory operations for an install script, each taking its parameters from an XML
' attribute collection. Each operation logs a description through NewFunctionCall and reports any
' exception through the same event instead of throwing. Paths go through GetFullPath, so relative
' paths resolve against the process's current directory. Copy and Rename hand the tree copying to
' CopyDir.
Imports System.xml

Namespace OemInstall
Public Class Directory
    Event NewFunctionCall(ByVal logstr As String)

    Public Sub Copy(ByVal Attributes As XmlAttributeCollection)
        Try
            Dim Source As String = System.IO.Path.GetFullPath(GetAttribValue(Attributes, "source", False))
            Dim Destination As String = System.IO.Path.GetFullPath(GetAttribValue(Attributes, "destination", False))
            Dim Overwrite As Boolean = GetAttribValue(Attributes, "overwrite", True)
            Dim IncludeSubDirs As Boolean = GetAttribValue(Attributes, "includesubdirs", True)

            RaiseEvent NewFunctionCall("Directory.Copy: Source=" & Source & ", Destination=" & Destination & ", Overwrite=" & Overwrite & ", InludeSubDirs=" & IncludeSubDirs)

            ' Copies when the destination folder does not exist yet or overwriting is requested.
            ' An existing destination with overwrite off is left alone without any further log
            ' line.
            If (Not System.IO.Directory.Exists(Destination)) Or (Overwrite) Then
                CopyDir(Source, Destination, Overwrite, IncludeSubDirs)
            End If

        Catch e As Exception
            RaiseEvent NewFunctionCall("Exception: " & e.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Moves by a full copy including subfolders, followed by a recursive delete of the source. If
    ''' CopyDir throws, the delete is skipped and the source stays.
    ''' </summary>
    Public Sub Rename(ByVal Attributes As XmlAttributeCollection)
        Try
            Dim Source As String = System.IO.Path.GetFullPath(GetAttribValue(Attributes, "source", False))
            Dim Destination As String = System.IO.Path.GetFullPath(GetAttribValue(Attributes, "destination", False))
            Dim Overwrite As Boolean = GetAttribValue(Attributes, "overwrite", True)

            RaiseEvent NewFunctionCall("Directory.Rename: Source=" & Source & ", Destination=" & Destination & ", Overwrite=" & Overwrite)

            If (Not System.IO.Directory.Exists(Destination)) Or (Overwrite) Then
                CopyDir(Source, Destination, Overwrite, True)
                System.IO.Directory.Delete(Source, True)
            End If
        Catch e As Exception
            RaiseEvent NewFunctionCall("Exception: " & e.Message)
        End Try
    End Sub

    Public Sub Delete(ByVal Attributes As XmlAttributeCollection)
        Try
            Dim path As String = IO.Path.GetFullPath(GetAttribValue(Attributes, "path", False))

            RaiseEvent NewFunctionCall("Directory.Delete: Path=" & path)
            ' Removes the folder with all its contents. A missing path throws and is logged.
            System.IO.Directory.Delete(path, True)
        Catch e As Exception
            RaiseEvent NewFunctionCall("Exception: " & e.Message)
        End Try
    End Sub

    Public Sub Create(ByVal Attributes As XmlAttributeCollection)
        Try
            Dim path As String = IO.Path.GetFullPath(GetAttribValue(Attributes, "path", False))

            RaiseEvent NewFunctionCall("Directory.Create: Path=" & path)
            If Not System.IO.Directory.Exists(path) Then
                ' CreateDirectory also creates any missing parent folders.
                System.IO.Directory.CreateDirectory(path)
            End If
        Catch e As Exception
            RaiseEvent NewFunctionCall("Exception: " & e.Message)
        End Try
    End Sub
End Class
End Namespace
