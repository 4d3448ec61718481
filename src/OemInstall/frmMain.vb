' Runs an install script kept as XML, either beside the executable or named on the command line,
' and closes when it is done. Load reads the root's log and progress settings and the string table
' for the user's language, and shows or hides the form. It then rewrites the script with %name%
' placeholders replaced by those strings and reads the result back. Each category element of the
' rewritten script is sent by name to one of six handler objects, whose NewFunctionCall events
' feed WriteLog to move the progress bar and append to the log file. ReadSettings and
' ReadResources must run before ReplaceResStrings, because the log path and string table they fill
' are used there.
Imports System.Xml
Imports System.Windows.Forms
Imports OemInstall.OemInstall

Namespace OemInstall
Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Visual styles are turned on before InitializeComponent so the controls it creates get the
    ''' themed look; on systems without theme support that step is skipped.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        If OSFeature.Feature.IsPresent(OSFeature.Themes) Then
            Application.EnableVisualStyles()
            Application.DoEvents()
        End If
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#Region " Main Program "

    ''' <summary>
    ''' Default script path is the executable's name with an .xml extension in its startup folder,
    ''' so Setup.exe looks for Setup.xml next to itself. Load may replace it from the command line.
    ''' </summary>
    Private XmlFileName As String = Application.StartupPath & "\" & System.IO.Path.GetFileNameWithoutExtension(Application.ExecutablePath) & ".xml"
    ''' <summary>
    ''' Two-letter UI language code, for example "de" for a German UI, which selects the resource_de
    ''' section in ReadResources.
    ''' </summary>
    Private strLang As String = System.Threading.Thread.CurrentThread.CurrentUICulture.TwoLetterISOLanguageName

    ''' <summary>
    ''' Handler objects that carry out script elements; WithEvents lets WriteLog handle the
    ''' NewFunctionCall event of each one.
    ''' </summary>
    Private WithEvents myFile As New File
    Private WithEvents myDirectory As New Directory
    Private WithEvents myIniFile As New IniFile
    Private WithEvents myConfigFile As New ConfigFile
    Private WithEvents myRegistry As New Registry
    Private WithEvents myAssembly As New RunAssembly

    <STAThread()> _
    Protected Shared Sub Main()
        ' Any unhandled exception on the UI thread is shown in full and then ends the program.
        AddHandler Application.ThreadException, AddressOf ThreadExceptionHandler
        Application.Run(New frmMain())
    End Sub

    Private Shared Sub ThreadExceptionHandler(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
        MsgBox(e.Exception.ToString, MsgBoxStyle.Critical, "Error")
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Filled by ReadSettings from the root element; while it is empty, WriteLogToFile writes
    ''' nothing.
    ''' </summary>
    Private strLogFile As String = ""
    Private bShowProgressbar As Boolean = False
    ''' <summary>
    ''' Sum of child-node counts across all root children, used as the progress bar maximum.
    ''' </summary>
    Private intMaxProg As Integer = 0
    ''' <summary>
    ''' Maps resource name to string value; ReadResources fills it and ReplaceResources applies it.
    ''' </summary>
    Private resTable As New Hashtable

    Private bLoading As Boolean = False

    Private Sub OemInstall_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' ShowInTaskbar below recreates the window, which raises Load again before this one ends.
        If bLoading Then Exit Sub
        bLoading = True

        ' Check commandline
        Dim CmdArgs() As String = Environment.GetCommandLineArgs
        ' Argument 0 is the executable, so this accepts exactly one argument, and only if its
        ' extension is .xml in any letter case; anything else keeps the default path.
        If CmdArgs.Length = 2 Then
            If System.IO.Path.GetExtension(CmdArgs(1)).ToLower = ".xml" Then
                XmlFileName = CmdArgs(1)
            End If
        End If

        ' Read XML-file
        If System.IO.File.Exists(XmlFileName) = True Then
            ' Clears read-only and other attributes so that ReplaceResStrings can later copy the
            ' rewritten file over the script.
            System.IO.File.SetAttributes(XmlFileName, System.IO.FileAttributes.Normal)
            ReadSettings(XmlFileName)
            ReadResources(XmlFileName)
        Else
            Me.Close()
            ' Nothing else may touch the form once it is closed, or a new handle keeps it open.
            Exit Sub
        End If

        ' Progressbar
        If bShowProgressbar = True Then
            Me.ShowInTaskbar = True
            ' Load runs inside Show with the form already marked visible, so it is hidden first
            ' and then shown, which maps the window.
            Me.Visible = False
            Me.Visible = True
            Me.Opacity = 100
            pBar.Maximum = intMaxProg
        Else
            ' Hidden mode: the form stays out of the taskbar and invisible while the script runs.
            Me.ShowInTaskbar = False
            Me.Visible = False
            Me.Opacity = 0
        End If
        ' Lets pending paint and show messages run before the long, synchronous script work
        ' begins.
        Application.DoEvents()

        ' Replace Resource-strings in XML and read changed Xml-file
        If HelperClass.ReplaceInFile(XmlFileName, "", "") = True Then
            ' The rewrite happens only when the helper call returns True, and the script is
            ' executed only when the rewrite succeeded, so a failed substitution runs nothing.
            If ReplaceResStrings(XmlFileName) = True Then
                ReadXml(XmlFileName)
            End If
        End If

        ' Ready
        Me.Close()
    End Sub

    ''' <summary>
    ''' Writes each script line, with placeholders replaced, to FileName.bak, then copies that file
    ''' over the original in Finally. Returns True on a full rewrite. Returns False if the file is
    ''' missing, or if any read or write throws, in which case the exception is logged.
    ''' </summary>
    Private Function ReplaceResStrings(ByVal FileName As String) As Boolean
        Dim BakFile As String
        Dim SReader As System.IO.StreamReader
        Dim SWriter As System.IO.StreamWriter
        Dim bDone As Boolean = False
        Try
            If System.IO.File.Exists(FileName) = True Then
                BakFile = FileName & ".bak"
                SReader = New System.IO.StreamReader(FileName)
                SWriter = New System.IO.StreamWriter(BakFile, False)
                Dim line As String = SReader.ReadLine
                Do Until line Is Nothing
                    line = ReplaceResources(line)
                    SWriter.WriteLine(line)
                    line = SReader.ReadLine
                Loop
                ' Set before Return so the Finally block knows the whole file was written; Return
                ' does not skip Finally.
                bDone = True
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            WriteLogToFile(ex.ToString)
            Return False
        Finally
            ' Both streams are closed before the copy, because an open handle would make File.Copy
            ' fail. A script whose rewrite failed partway is kept as it was.
            If SReader IsNot Nothing Then : SReader.Close() : SReader = Nothing : End If
            If SWriter IsNot Nothing Then : SWriter.Flush() : SWriter.Close() : SWriter = Nothing : End If
            If System.IO.File.Exists(BakFile) = True AndAlso System.IO.File.Exists(FileName) = True Then
                If bDone Then System.IO.File.Copy(BakFile, FileName, True)
                System.IO.File.Delete(BakFile)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Replaces every %key% in the line with its resource value, one key at a time in hashtable
    ''' order. For example, key AppDir with value C:\A&amp;B turns "%AppDir%\x" into
    ''' "C:\A&amp;amp;B\x". Key matching is case-sensitive. A value that itself contains %other% may
    ''' or may not be replaced, depending on the enumeration order.
    ''' </summary>
    Private Function ReplaceResources(ByVal line As String) As String
        Dim tmpLine As String = line
        Dim ResEnum As IEnumerator = resTable.GetEnumerator
        While ResEnum.MoveNext
            ' The value is escaped again, as the parser unescaped it, so the rewritten script stays
            ' well-formed.
            tmpLine = tmpLine.Replace("%" & ResEnum.Current.key & "%", System.Security.SecurityElement.Escape(ResEnum.Current.value))
        End While
        Return tmpLine
    End Function

    ''' <summary>
    ''' Loads the script again and walks the root's children in document order. Each category is
    ''' first confirmed through ShowMsgBox, and a declined category is skipped as a whole. Category
    ''' and element names match regardless of case. Unknown names, including the resource sections,
    ''' are ignored. Each known element's attribute collection is passed to the matching handler
    ''' method.
    ''' </summary>
    Private Sub ReadXml(ByVal Filename As String)
        Dim XmlDoc As New XmlDocument
        Dim CategoryEnum As IEnumerator

        XmlDoc.Load(Filename)

        CategoryEnum = XmlDoc.DocumentElement.ChildNodes.GetEnumerator
        While CategoryEnum.MoveNext
            Dim ElementEnum As IEnumerator = CType(CategoryEnum.Current, XmlNode).ChildNodes.GetEnumerator
            If ShowMsgBox(CType(CategoryEnum.Current, XmlNode).Attributes) Then
                Select Case CType(CategoryEnum.Current, XmlNode).Name.ToLower
                    Case "directory"
                        While ElementEnum.MoveNext
                            Select Case CType(ElementEnum.Current, XmlNode).Name.ToLower
                                Case "copy" : myDirectory.Copy(CType(ElementEnum.Current, XmlNode).Attributes)
                                Case "rename" : myDirectory.Rename(CType(ElementEnum.Current, XmlNode).Attributes)
                                Case "delete" : myDirectory.Delete(CType(ElementEnum.Current, XmlNode).Attributes)
                                Case "create" : myDirectory.Create(CType(ElementEnum.Current, XmlNode).Attributes)
                            End Select
                        End While
                    Case "file"
                        While ElementEnum.MoveNext
                            Select Case CType(ElementEnum.Current, XmlNode).Name.ToLower
                                Case "copy" : myFile.Copy(CType(ElementEnum.Current, XmlNode).Attributes)
                                Case "rename" : myFile.Rename(CType(ElementEnum.Current, XmlNode).Attributes)
                                Case "delete" : myFile.Delete(CType(ElementEnum.Current, XmlNode).Attributes)
                                Case "start" : myFile.Start(CType(ElementEnum.Current, XmlNode).Attributes)
                                Case "replaceinfile" : myFile.ReplaceInFile(CType(ElementEnum.Current, XmlNode).Attributes)
                            End Select
                        End While
                    Case "inifile"
                        While ElementEnum.MoveNext
                            Select Case CType(ElementEnum.Current, XmlNode).Name.ToLower
                                Case "writevalue" : myIniFile.WriteValue(CType(ElementEnum.Current, XmlNode).Attributes)
                                Case "copyvalue" : myIniFile.CopyValue(CType(ElementEnum.Current, XmlNode).Attributes)
                                Case "deletevalue" : myIniFile.DeleteValue(CType(ElementEnum.Current, XmlNode).Attributes)
                            End Select
                        End While
                    Case "configfile"
                        While ElementEnum.MoveNext
                            Select Case CType(ElementEnum.Current, XmlNode).Name.ToLower
                                Case "writevalue" : myConfigFile.WriteValue(CType(ElementEnum.Current, XmlNode).Attributes)
                                Case "copyvalue" : myConfigFile.CopyValue(CType(ElementEnum.Current, XmlNode).Attributes)
                            End Select
                        End While
                    Case "registry"
                        While ElementEnum.MoveNext
                            Select Case CType(ElementEnum.Current, XmlNode).Name.ToLower
                                Case "writevalue" : myRegistry.WriteValue(CType(ElementEnum.Current, XmlNode).Attributes)
                                Case "copyvalue" : myRegistry.CopyValue(CType(ElementEnum.Current, XmlNode).Attributes)
                                Case "deletevalue" : myRegistry.DeleteValue(CType(ElementEnum.Current, XmlNode).Attributes)
                            End Select
                        End While
                    Case "assembly"
                        While ElementEnum.MoveNext
                            Select Case CType(ElementEnum.Current, XmlNode).Name.ToLower
                                Case "fromfile" : myAssembly.FromFile(CType(ElementEnum.Current, XmlNode).Attributes)
                                Case "executefunction" : myAssembly.ExecuteFunction(CType(ElementEnum.Current, XmlNode).Attributes)
                            End Select
                        End While
                End Select
            End If
        End While
        XmlDoc = Nothing
    End Sub

    ''' <summary>
    ''' Returns True without asking when the MsgBox attribute is missing or empty. Otherwise it asks
    ''' a Yes/No question titled with MsgBoxTitle, or "Question" when that is empty, and returns
    ''' True only on Yes.
    ''' </summary>
    Private Function ShowMsgBox(ByVal Attributes As XmlAttributeCollection) As Boolean
        Dim strMsgBox As String = HelperClass.GetAttribValue(Attributes, "MsgBox", False)
        Dim strMsgBoxTitle As String = HelperClass.GetAttribValue(Attributes, "MsgBoxTitle", False)
        If strMsgBoxTitle = "" Then strMsgBoxTitle = "Question"
        If strMsgBox = "" Then
            ShowMsgBox = True
        Else
            If MsgBox(strMsgBox, MsgBoxStyle.YesNo, strMsgBoxTitle) = MsgBoxResult.Yes Then
                ShowMsgBox = True
            Else
                ShowMsgBox = False
            End If
        End If
    End Function

    ''' <summary>
    ''' Reads the root-level settings and adds up the number of children in each category, so a
    ''' script with categories of three and four elements gives a maximum of seven. Because the
    ''' count uses +=, calling this twice would double it.
    ''' </summary>
    Private Sub ReadSettings(ByVal Filename)
        Dim XmlDoc As New XmlDocument
        Dim XmlAttribs As XmlAttributeCollection
        Dim CategoryEnum As IEnumerator

        XmlDoc.Load(Filename)
        XmlAttribs = XmlDoc.DocumentElement.Attributes
        strLogFile = HelperClass.GetAttribValue(XmlAttribs, "logfile", False)
        bShowProgressbar = HelperClass.GetAttribValue(XmlAttribs, "progressbar", True)

        CategoryEnum = XmlDoc.DocumentElement.ChildNodes.GetEnumerator
        While CategoryEnum.MoveNext
            intMaxProg += CType(CategoryEnum.Current, XmlElement).ChildNodes.Count
        End While
        XmlDoc = Nothing
    End Sub

    ''' <summary>
    ''' Loads only the first root child named after the chosen section into resTable, keyed by each
    ''' child element's name with its value attribute. Hashtable.Add throws on a repeated element
    ''' name.
    ''' </summary>
    Private Sub ReadResources(ByVal Filename)
        Dim XmlDoc As New XmlDocument : Dim strResSection As String = "resource_" & strLang.ToLower
        Dim CategoryEnum As IEnumerator
        XmlDoc.Load(Filename)
        CategoryEnum = XmlDoc.DocumentElement.ChildNodes.GetEnumerator
        ' Uses resource_en when the language section is not found. The search covers the whole
        ' inner XML text, so the section name appearing in any attribute or text also counts as
        ' present.
        If XmlDoc.DocumentElement.InnerXml.ToLower.IndexOf(strResSection) < 0 Then strResSection = "resource_en"
        While CategoryEnum.MoveNext
            If CType(CategoryEnum.Current, XmlNode).Name.ToLower = strResSection Then
                Dim ElementEnum As IEnumerator = CType(CategoryEnum.Current, XmlNode).ChildNodes.GetEnumerator
                While ElementEnum.MoveNext
                    resTable.Add(ElementEnum.Current.name, HelperClass.GetAttribValue(ElementEnum.Current.attributes, "value", False))
                End While
                Exit While
            End If
        End While
        XmlDoc = Nothing
    End Sub

    ''' <summary>
    ''' Handles NewFunctionCall from all six handlers. When the progress bar is shown, messages that
    ''' do not contain "exception" update the label and advance the bar by one, capped at its
    ''' maximum. Every message is logged.
    ''' </summary>
    Private Sub WriteLog(ByVal strLog As String) Handles myFile.NewFunctionCall, myDirectory.NewFunctionCall, myIniFile.NewFunctionCall, myConfigFile.NewFunctionCall, myRegistry.NewFunctionCall, myAssembly.NewFunctionCall
        If bShowProgressbar = True And strLog.ToLower.IndexOf("exception") < 0 Then
            lblLog.Text = strLog
            If pBar.Value < pBar.Maximum Then pBar.Value += 1
        End If
        ' Lets the label and bar repaint while the script runs on the UI thread.
        Application.DoEvents()
        WriteLogToFile(strLog)
    End Sub

    ''' <summary>
    ''' Appends a timestamped entry to the log file, followed by an extra empty line because NewLine
    ''' is added before WriteLine's own line break. The file is opened and closed for each message.
    ''' </summary>
    Private Sub WriteLogToFile(ByVal Message As String)
        If strLogFile <> "" Then
            Dim LogStream As System.IO.StreamWriter
            LogStream = New System.IO.StreamWriter(strLogFile, True)
            LogStream.WriteLine(Date.Now & ": " & Message & LogStream.NewLine)
            LogStream.Flush()
            LogStream.Close()
            LogStream = Nothing
        End If
    End Sub

#End Region
End Class
End Namespace
