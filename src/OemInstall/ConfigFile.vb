' Keeps name/value settings as rows of a ConfigValues table in an XML file, driven by attribute
' collections from an install script. WriteValue and CopyValue set the shared mConfigFileName just
' before calling GetOption or SetOption, because those helpers act on whatever file that field
' names. Each helper reloads the whole DataSet from disk through Initialize, and SetOption saves
' it back at once through Store. The public methods catch every exception and report it through
' the NewFunctionCall event instead of throwing.
Imports System.xml

Namespace OemInstall
Public Class ConfigFile
    Event NewFunctionCall(ByVal logstr As String)

    ''' <summary>
    ''' Rebuilt by every Initialize call. It holds either the file's tables or a new ConfigValues
    ''' table with string OptionName and OptionValue columns.
    ''' </summary>
    Private DSoptions As DataSet
    Private mConfigFileName As String

    Public Sub WriteValue(ByVal Attributes As XmlAttributeCollection)
        Try
            Dim configfile As String = System.IO.Path.GetFullPath(GetAttribValue(Attributes, "file", False))
            Dim key As String = GetAttribValue(Attributes, "name", False)
            Dim Value As String = GetAttribValue(Attributes, "value", False)

            RaiseEvent NewFunctionCall("ConfigFile.WriteValue: File=" & configfile & ", Name=" & key & ", Value=" & Value)

            mConfigFileName = configfile
            SetOption(key, Value)
        Catch e As Exception
            RaiseEvent NewFunctionCall("Exception: " & e.Message)
        End Try

    End Sub

    Public Sub CopyValue(ByVal Attributes As XmlAttributeCollection)
        Dim Value As String

        Try
            Dim sourceconfigfile As String = System.IO.Path.GetFullPath(GetAttribValue(Attributes, "sfile", False))
            Dim sourcekey As String = GetAttribValue(Attributes, "sname", False)

            Dim destconfigfile As String = System.IO.Path.GetFullPath(GetAttribValue(Attributes, "dfile", False))
            Dim destkey As String = GetAttribValue(Attributes, "dname", False)

            RaiseEvent NewFunctionCall("ConfigFile.CopyValue: SourceFile=" & sourceconfigfile & ", SourceName=" & sourcekey & ", DestFile=" & destconfigfile & ", DestName=" & destkey)

            mConfigFileName = sourceconfigfile
            Value = GetOption(sourcekey)

            ' The destination is switched to and written only when a non-empty value was found. A
            ' missing or empty source value leaves the destination file untouched.
            If Value <> "" Then
                mConfigFileName = destconfigfile
                SetOption(destkey, Value)
            End If

        Catch e As Exception
            RaiseEvent NewFunctionCall("Exception: " & e.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the OptionValue of the first matching row. It returns an empty string when there is
    ''' no match, when the value is DBNull or when reading fails, so an empty setting looks the same
    ''' as an absent one.
    ''' </summary>
    Private Function GetOption(ByVal OptionName As String) As String
        Dim Optionvalue As String
        Dim DView As DataView

        Call Initialize()

        Try
            DView = DSoptions.Tables("ConfigValues").DefaultView
            ' Single quotes are doubled for the filter syntax, so the name a'b becomes
            ' OptionName='a''b'.
            DView.RowFilter = "OptionName='" & Replace(OptionName, "'", "''") & "'"

            If DView.Count > 0 Then
                If Not IsDBNull(DView(0).Item("OptionValue")) Then
                    Optionvalue = DView(0).Item("OptionValue")
                Else
                    Optionvalue = ""
                End If
            Else
                Optionvalue = ""
            End If

        Catch ex As Exception
            Optionvalue = ""
        End Try

        Return Optionvalue

    End Function

    ''' <summary>
    ''' Updates the first matching row or appends a new one, then rewrites the file. It has no
    ''' handler of its own, so errors reach the caller's Catch.
    ''' </summary>
    Private Sub SetOption(ByVal OptionName As String, ByVal OptionValue As Object)
        Dim DView As DataView
        Dim DRow As DataRow

        Call Initialize()

        DView = DSoptions.Tables("ConfigValues").DefaultView
        DView.RowFilter = "OptionName='" & Replace(OptionName, "'", "''") & "'"

        If DView.Count > 0 Then
            '   update 'option value' field
            DView(0).Item("OptionValue") = OptionValue
        Else
            '   create new record
            DRow = DSoptions.Tables("ConfigValues").NewRow
            DRow.Item("OptionName") = OptionName
            DRow.Item("OptionValue") = OptionValue
            DSoptions.Tables("ConfigValues").Rows.Add(DRow)
        End If
        Call Store()
    End Sub

    Private Sub Initialize()
        Dim fileexists As Boolean
        Dim DStmp As Object
        Dim Table As DataTable

        DSoptions = New DataSet("ConfigOpt")

        Try
            fileexists = False

            ' The file is first read into a throwaway DataSet. Only a file that yields at least
            ' one table is then loaded into DSoptions; otherwise an empty ConfigValues table is
            ' built.
            If System.IO.File.Exists(mConfigFileName) Then
                DStmp = New DataSet("ConfigOpt")
                DStmp.ReadXml(mConfigFileName)
                If DStmp.Tables.Count > 0 Then
                    fileexists = True
                End If
                DStmp = Nothing
            End If

            If fileexists Then
                DSoptions.ReadXml(mConfigFileName)
            Else
                Table = New DataTable("ConfigValues")
                Table.Columns.Add("OptionName", Type.GetType("System.String"))
                Table.Columns.Add("OptionValue", Type.GetType("System.String"))
                DSoptions.Tables.Add(Table)
            End If

        Catch ex As Exception
            ' Any read failure, such as malformed XML, falls back to adding the same empty table.
            Table = New DataTable("ConfigValues")
            Table.Columns.Add("OptionName", Type.GetType("System.String"))
            Table.Columns.Add("OptionValue", Type.GetType("System.String"))
            DSoptions.Tables.Add(Table)
        End Try
    End Sub

    Private Sub Store()
        DSoptions.WriteXml(mConfigFileName)
    End Sub
End Class
End Namespace
