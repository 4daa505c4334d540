Imports System.IO

''' <summary>
''' xUnit builds a new instance for each test, so every test gets its own temporary folder, which
''' the constructor creates and Dispose deletes with its contents.
''' </summary>
Public Class CatalogueTests
    Implements IDisposable

    Private ReadOnly _Folder As String = Path.Combine(Path.GetTempPath(), "GaldeLioTests-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(_Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_Folder, True)
    End Sub

    <Fact>
    Public Sub WrittenCatalogueReadsBackInOrder()
        Dim file = Path.Combine(_Folder, "logs" & Catalogue.FileExtension)
        Dim cat As New Catalogue()
        cat.Items.Add(New Catalogue.CatalogueEntry(7, "Studio A", "Data Source=db1;Initial Catalog=logs;User ID=u;Password=a=b"))
        cat.Items.Add(New Catalogue.CatalogueEntry(3, "Studio B", "Data Source=db2;Integrated Security=True") With {.ClientOverridePath = "/mnt/audio/b/"})
        Assert.True(cat.Write(file))

        Dim back As New Catalogue()
        Assert.True(back.Read(file))
        Assert.Equal(2, back.Items.Count)
        ' IDs come back as 7 then 3: entries keep the order they were written in and are not
        ' sorted by ID.
        Assert.Equal({7, 3}, back.Items.Select(Function(e) e.ID).ToArray())
        Assert.Equal("Studio A", back.Items(0).Name)
        Assert.Equal("a=b", New SqlClient.SqlConnectionStringBuilder(back.Items(0).ConnectionStr).Password)
        ' An entry written with no ClientOverridePath reads back as an empty string.
        Assert.Equal("", back.Items(0).ClientOverridePath)
        Assert.Equal("/mnt/audio/b/", back.Items(1).ClientOverridePath)
        Assert.Equal(file, back.Filename)
    End Sub

    <Fact>
    Public Sub HandWrittenCatalogueSkipsIncompleteEntries()
        Dim file = Path.Combine(_Folder, "hand.cat")
        ' The file has a ";" comment, spaces around "=", a blank line and no [03] section; entry
        ' [02] has an empty Name and must be skipped.
        IO.File.WriteAllText(file, "; logs" & vbCrLf &
                             "[01]" & vbCrLf & "ID = 5" & vbCrLf & "Name = Main" & vbCrLf & "Connection = Data Source=db" & vbCrLf & vbCrLf &
                             "[02]" & vbCrLf & "ID=6" & vbCrLf & "Name=" & vbCrLf & "Connection=Data Source=db" & vbCrLf &
                             "[04]" & vbCrLf & "ID=8" & vbCrLf & "Name=Late" & vbCrLf & "Connection=Data Source=db8" & vbCrLf)
        Dim cat As New Catalogue()
        Assert.True(cat.Read(file))
        Assert.Equal({"Main", "Late"}, cat.Items.Select(Function(e) e.Name).ToArray())
        ' Only the first "=" splits key from value, and the space after it is dropped: "Connection
        ' = Data Source=db" gives "Data Source=db".
        Assert.Equal("Data Source=db", cat.Items(0).ConnectionStr)
        ' A missing file makes Read return False rather than throw.
        Assert.False(cat.Read(Path.Combine(_Folder, "missing.cat")))
    End Sub

End Class
