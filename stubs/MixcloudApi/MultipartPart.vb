' Part of the stand-in for Mixcloud's web API (see MixcloudServer.vb): reads the parts of an upload.
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' One part of a multipart/form-data body: its name, its file name (Nothing for a text field) and its bytes.
''' </summary>
Friend Class MultipartPart

    Public Property Name As String
    Public Property FileName As String
    Public Property Data As Byte()

    Public Shared Function Read(body As Byte(), boundary As String) As List(Of MultipartPart)
        Dim parts As New List(Of MultipartPart)
        Dim delimiter = Encoding.ASCII.GetBytes(vbCrLf & "--" & boundary)
        ' The first delimiter may open the body without the line break before it.
        Dim start = IndexOf(body, Encoding.ASCII.GetBytes("--" & boundary), 0)
        If start < 0 Then Return parts
        start += delimiter.Length - 2
        Do
            ' "--" after a delimiter closes the body.
            If start + 2 <= body.Length AndAlso body(start) = AscW("-"c) AndAlso body(start + 1) = AscW("-"c) Then Exit Do
            Dim headerEnd = IndexOf(body, Encoding.ASCII.GetBytes(vbCrLf & vbCrLf), start)
            Dim nextDelimiter = IndexOf(body, delimiter, start)
            If headerEnd < 0 OrElse nextDelimiter < 0 OrElse headerEnd > nextDelimiter Then Exit Do
            Dim headers = Encoding.UTF8.GetString(body, start, headerEnd - start)
            Dim disposition = Regex.Match(headers, "^Content-Disposition:\s*form-data(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
            Dim part As New MultipartPart With {
                .Name = Parameter(disposition.Groups(1).Value, "name"),
                .FileName = Parameter(disposition.Groups(1).Value, "filename"),
                .Data = New Byte(nextDelimiter - headerEnd - 5) {}}
            Array.Copy(body, headerEnd + 4, part.Data, 0, part.Data.Length)
            If part.Name IsNot Nothing Then parts.Add(part)
            start = nextDelimiter + delimiter.Length
        Loop
        Return parts
    End Function

    Private Shared Function Parameter(parameters As String, key As String) As String
        Dim m = Regex.Match(parameters, ";\s*" & key & "=(""([^""]*)""|[^;\r\n]*)", RegexOptions.IgnoreCase)
        If Not m.Success Then Return Nothing
        Return If(m.Groups(2).Success, m.Groups(2).Value, m.Groups(1).Value.Trim())
    End Function

    Private Shared Function IndexOf(data As Byte(), pattern As Byte(), start As Integer) As Integer
        For i = start To data.Length - pattern.Length
            Dim j = 0
            While j < pattern.Length AndAlso data(i + j) = pattern(j)
                j += 1
            End While
            If j = pattern.Length Then Return i
        Next
        Return -1
    End Function

End Class
