' Stand-in helper shared by the mail server's stand-ins: they keep their data as files under one
' folder, the "Application Directory" of the registry, mostly as plain "Name=Value" files.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Text.RegularExpressions

Friend Module DataFolder

    Friend Function Root() As String
        Return CylaTia.Administration.RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory", "", "")
    End Function

    ' A path under the data folder; the callers' backslashes become "/", and an empty part adds nothing.
    Friend Function PathOf(ByVal ParamArray Parts() As String) As String
        Dim Result As String = Replace(Root(), "\", "/")
        For Each Part As String In Parts
            Result = Path.Combine(Result, If(Part, "").Replace("\", "/").Trim("/"c))
        Next
        Return Result
    End Function

    ' A mailbox's own folder is <data>/<postoffice>/<mailbox>; names match without regard to case.
    Friend Function MailboxPath(ByVal Postoffice As String, ByVal Mailbox As String, ByVal ParamArray Parts() As String) As String
        Return PathOf({LCase(Postoffice), LCase(Mailbox)}.Concat(Parts).ToArray())
    End Function

    ' Reads a "Name=Value" file (names without regard to case); a missing file reads as empty.
    Friend Function Load(ByVal FileName As String) As Dictionary(Of String, String)
        Dim Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If File.Exists(FileName) Then
            For Each Line As String In File.ReadAllLines(FileName, Encoding.UTF8)
                Dim Pos As Integer = Line.IndexOf("="c)
                If Pos > 0 Then Values(Line.Substring(0, Pos)) = Regex.Replace(Line.Substring(Pos + 1), "\\([\\rn])", Function(m) If(m.Groups(1).Value = "n", vbLf, If(m.Groups(1).Value = "r", vbCr, "\")))
            Next
        End If
        Return Values
    End Function

    ' Writes a "Name=Value" file; backslashes and line breaks in values are escaped.
    Friend Sub Save(ByVal FileName As String, ByVal Values As Dictionary(Of String, String))
        Directory.CreateDirectory(Path.GetDirectoryName(FileName))
        File.WriteAllLines(FileName, Values.Select(Function(v) v.Key & "=" & If(v.Value, "").Replace("\", "\\").Replace(vbCr, "\r").Replace(vbLf, "\n")), New UTF8Encoding(False))
    End Sub

    ' How the stand-ins write a date: "yyyy-MM-dd HH:mm:ss".
    Friend Function DateText(ByVal Value As Date) As String
        Return Value.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function

    ' A value of a loaded file, or DefaultValue when it has none.
    <Extension()>
    Friend Function ValueOf(ByVal Values As Dictionary(Of String, String), ByVal Name As String, Optional ByVal DefaultValue As String = "") As String
        Dim Value As String = Nothing
        If Name IsNot Nothing AndAlso Values.TryGetValue(Name, Value) Then Return Value
        Return DefaultValue
    End Function

    Friend Sub SetValue(ByVal FileName As String, ByVal Name As String, ByVal Value As String)
        Dim Values As Dictionary(Of String, String) = Load(FileName)
        Values(Name) = Value
        Save(FileName, Values)
    End Sub

End Module
