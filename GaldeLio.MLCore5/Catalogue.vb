Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Text

''' <summary>
''' Class encapsulating the a Catalogue file, which is used to
''' load references to Logs located in different databases.
''' </summary>
''' <remarks></remarks>
Public Class Catalogue

    ''' <summary>
    ''' Catalogue files use this extension; Read and Write accept any path and never check it.
    ''' </summary>
    Public Const FileExtension As String = ".cat"

    ''' <summary>
    ''' Class used for each Catalogue entry
    ''' </summary>
    ''' <remarks></remarks>
    Public Class CatalogueEntry

        Public Property ID As Integer
        Public Property Name As String
        Public Property ConnectionStr As String
        ''' <summary>
        ''' A folder the clients read the log's audio from instead of its root directory ("" for
        ''' none). Written after the three keys, only when set.
        ''' </summary>
        Public Property ClientOverridePath As String = ""

        ''' <summary>
        ''' Standard instance: Set properties afterwards
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            ' Nothing for an Integer is 0. Read skips IDs of 0 or less, so an entry left at this
            ' default is not read back after Write.
            ID = Nothing
            Name = ""
            ConnectionStr = ""
        End Sub

        ''' <summary>
        ''' Specialised instance: Set properties at creation
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New(ByRef iID As Integer, ByRef sName As String, ByRef sConnectionStr As String)
            ID = iID
            Name = sName
            ConnectionStr = sConnectionStr
        End Sub

        ''' <summary>
        ''' A summary of the Catalogue entry
        ''' </summary>
        ''' <returns>A string, containing the object properties</returns>
        ''' <remarks></remarks>
        Public Overrides Function ToString() As String
            EnterMethod()
            ' Placeholders start at {1} because {0} is the line break used between fields.
            Dim sResult As String = String.Format("ID: {1}{0}Name: {2}{0}Connection: {3}{0}", Environment.NewLine, ID, Name, ConnectionStr)
            ExitMethod()
            Return sResult
        End Function

        ''' <summary>
        ''' Gives the server and the authentication kind, e.g. "SRV01\LOGS {Windows Auth}". Gives ""
        ''' when the connection string cannot be parsed, so callers never see an exception.
        ''' </summary>
        Public ReadOnly Property ConnectionStrShort As String
            Get
                EnterMethod()
                Dim sResult As String
                Try
                    Dim sqlConnBuilder As New SqlClient.SqlConnectionStringBuilder(ConnectionStr)
                    sResult = sqlConnBuilder.DataSource & " {" & IIf(sqlConnBuilder.IntegratedSecurity, "Windows Auth", "SQL Server Auth") & "}"
                Catch ex As Exception
                    sResult = ""
                End Try
                ExitMethod()
                Return sResult
            End Get
        End Property

    End Class

    Private mFilename As String = ""
    Private mEdited As Boolean = False
    Private WithEvents mItems As New ObservableCollection(Of CatalogueEntry)

    ''' <summary>
    ''' Moves the Item at Index to NewIndex
    ''' </summary>
    ''' <param name="Index">The current index</param>
    ''' <param name="NewIndex">Move the Item to this new position</param>
    ''' <remarks></remarks>
    Public Sub MoveItem(ByRef Index As Integer, ByRef NewIndex As Integer)


        ' NewIndex is a position in the list as it stands after the item is removed. Both indexes
        ' must therefore lie in 0..Count-1.
        If Index >= mItems.Count Then Throw New IndexOutOfRangeException("Index")
        If NewIndex >= mItems.Count Then Throw New IndexOutOfRangeException("NewIndex")
        If Index < 0 Then Throw New IndexOutOfRangeException("Index")
        If NewIndex < 0 Then Throw New IndexOutOfRangeException("NewIndex")

        ' When the indexes are equal nothing changes, and the Catalogue is not marked as edited.
        If Index <> NewIndex Then
            Dim item = mItems(Index)
            mItems.RemoveAt(Index)
            mItems.Insert(NewIndex, item)
        End If

    End Sub

    ''' <summary>
    ''' Event class, used to detect if the the Catalogue has an associated file, which has changed on disk.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class CatalogueFileChangedEventArgs
        Inherits EventArgs

        Property Handled As Boolean
        Property Catalogue As Catalogue

    End Class

    Public ReadOnly Property Filename As String
        Get
            Return mFilename
        End Get
    End Property

    Public Property BeenEdited As Boolean
        Get
            Return mEdited
        End Get
        Set(value As Boolean)
            mEdited = value
        End Set
    End Property

    Public Property Items As ObservableCollection(Of CatalogueEntry)
        Get
            Return mItems
        End Get
        Set(ByVal Value As ObservableCollection(Of CatalogueEntry))
            ' Because mItems is declared WithEvents, the CollectionChanged handler moves to the
            ' new collection. Assigning the collection does not itself set BeenEdited.
            mItems = Value
        End Set
    End Property

    ''' <summary>
    ''' Standard instance: Set the filename property afterwards
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        mFilename = ""
    End Sub

    ''' <summary>
    ''' Specialised instance in which the catalogue FIlename is set during creation.
    ''' </summary>
    Public Sub New(ByRef Filename As String)
        Me.New()
        mFilename = Filename
    End Sub

    ''' <summary>
    ''' Method to filter out those Catalogue items where the connection
    ''' has not been made
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Filter()
        'Try each item and build
        Dim colBadConnections As New Lazy(Of List(Of CatalogueEntry))
        ' An entry is good only if its database opens and its [Log] table holds a row with the
        ' entry's ID.
        Dim sSQL As String = "SELECT ID FROM [Log] WHERE ID = "

        For Each item In mItems
            Try
                Using sqlCn As New SqlClient.SqlConnection(item.ConnectionStr)
                    If QuickOpen(sqlCn, 3000, "") Then
                        Using sqlCmd As New SqlClient.SqlCommand(sSQL & item.ID, sqlCn)
                            ' A missing row makes ExecuteScalar return Nothing. Nothing & "" is
                            ' "", and Val("") is 0, so the entry counts as bad.
                            If (Val(sqlCmd.ExecuteScalar() & "") <> item.ID) Then colBadConnections.Value.Add(item)
                        End Using
                    Else
                        'If the connection cannot be made (QuickOpen asserts this), then ... bad connection
                        colBadConnections.Value.Add(item)
                    End If

                End Using
            Catch ex As Exception
                'Again, any connection failure, then bad connection
                colBadConnections.Value.Add(item)
            End Try
        Next

        'If we have any bad connections, then ...
        If colBadConnections.IsValueCreated Then
            Dim sMessage As String = "Connections to the following logs could not be made:" & StrDup(2, Environment.NewLine)
            Dim sqlConnB As SqlClient.SqlConnectionStringBuilder
            ' Bad entries are removed in this second loop, not in the loop above. Removing from
            ' mItems while enumerating it with For Each would throw.
            For Each badID In colBadConnections.Value
                Try
                    sqlConnB = New SqlClient.SqlConnectionStringBuilder(badID.ConnectionStr)
                    sMessage &= badID.Name & " (" & sqlConnB.DataSource & ")" & Environment.NewLine
                Catch ex As Exception
                    sMessage &= badID.Name & Environment.NewLine
                End Try
                ' Each removal raises CollectionChanged, so filtering out any entry sets
                ' BeenEdited.
                mItems.Remove(badID)
            Next
            'Now build the summary of the bad connections
            If mItems.Count = 0 Then
                sMessage &= Environment.NewLine & "No Logs in the Catalogue file '" & mFilename & " could be opened."
            Else
                sMessage &= Environment.NewLine & "The following Logs are available:" & StrDup(2, Environment.NewLine)
                'Function for alphabetical sorting
                Dim lstGood As List(Of CatalogueEntry) = mItems.ToList
                lstGood.Sort(Function(a, b) String.Compare(a.Name, b.Name))
                For Each good In lstGood
                    sMessage &= good.Name & Environment.NewLine
                Next
            End If
        End If


    End Sub
    ''' <summary>
    ''' Reads the contents of the Catalogue into the private item collection
    ''' based on the filename provided.
    ''' </summary>
    ''' <param name="sFilename">The pathname of the Catalogue file</param>
    ''' <returns>True if the file was read successfully</returns>
    ''' <remarks></remarks>
    Public Function Read(ByRef sFilename As String) As Boolean
        EnterMethod()
        If Not CheckFileExists(sFilename) Then
            ExitMethod("File " & sFilename & " not found")
            Return False
        End If

        Dim iniFile As cINIFile
        Try
            iniFile = New cINIFile(sFilename)
            Dim iID As Integer = Nothing
            Dim sName As String = ""
            Dim sConn As String = ""

            Append("Reading entries...", DebugMode.Normal, DebugIndent.None)
            ' Clear and each Add raise CollectionChanged; BeenEdited is reset once the loop
            ' finishes.
            mItems.Clear()
            Dim newEntry As CatalogueEntry

            ' Sections are named "01", "02" and so on. D2 only pads to two digits, so row 100
            ' reads section "100". The limit of 1000 matches the cap in Write.
            For row As Integer = 1 To 1000
                Dim sSection() As String = iniFile.ReadSectionAsStringArray(row.ToString("D2"))
                ' Each section is taken as ID, Name and Connection, in that order. The value is
                ' everything after the first "=", which keeps the "=" signs inside a connection
                ' string. A line without "=" gives its whole text.
                iID = Val(sSection(0).Substring(sSection(0).IndexOf("=") + 1))
                If iID > 0 Then
                    sName = sSection(1).Substring(sSection(1).IndexOf("=") + 1)
                    sConn = sSection(2).Substring(sSection(2).IndexOf("=") + 1)
                    ' Entries with a blank name or blank connection are skipped silently, as are
                    ' IDs of 0 or less.
                    If Not String.IsNullOrWhiteSpace(sName) AndAlso
                       Not String.IsNullOrWhiteSpace(sConn) Then
                        newEntry = New CatalogueEntry(iID, sName, sConn)
                        Dim overrideLine As String = sSection.Skip(3).FirstOrDefault(Function(l) l.StartsWith("ClientOverridePath=", StringComparison.OrdinalIgnoreCase))
                        If overrideLine IsNot Nothing Then newEntry.ClientOverridePath = overrideLine.Substring(overrideLine.IndexOf("=") + 1)
                        mItems.Add(newEntry)
                        Append("Read " & newEntry.ToString(), DebugMode.Normal, DebugIndent.None)
                    End If
                End If
            Next row
            mFilename = sFilename
            Read = True
            BeenEdited = False
        Catch ex As Exception
            ' Any exception stops reading at that row. Entries read so far stay in mItems, but
            ' Read returns False and the filename is cleared.
            Append("Error reading catalogue: " & ex.Message, DebugMode.Normal, DebugIndent.None)
            Read = False
            mFilename = ""
            'Do not rethrow
        End Try
        ExitMethod()
    End Function

    ''' <summary>
    ''' Function to write out the object collection to the file provided.
    ''' </summary>
    ''' <param name="sFilename">Path to the Catalogue file to be written</param>
    ''' <returns>True if the file was written succesfully</returns>
    ''' <remarks></remarks>
    Public Function Write(Optional ByRef sFilename As String = "") As Boolean
        EnterMethod()

        ' A filename passed in becomes the Catalogue's filename for later calls to Write with no
        ' argument.
        If Not String.IsNullOrWhiteSpace(sFilename) Then
            mFilename = sFilename
        End If

        If String.IsNullOrWhiteSpace(mFilename) Then
            ExitMethod("No Filename Specified")
            Return False
        End If

        Dim iItem As Integer = 1
        Dim sb As New StringBuilder("")

        Try
            Dim sqlBuilder As SqlClient.SqlConnectionStringBuilder
            'Build the Catalogue Entries into a buffer
            Append("Writing items...", DebugMode.Normal, DebugIndent.None)
            For Each item In mItems
                Append("Writing item: " & item.ToString, DebugMode.Normal, DebugIndent.None)
                With sb
                    ' Sections are numbered from 01 in the current collection order. This is how
                    ' an order set with MoveItem survives a Write and Read round trip.
                    .Append("[").Append(iItem.ToString("D2")).Append("]").Append(Environment.NewLine)
                    .Append("ID=").Append(item.ID).Append(Environment.NewLine)
                    .Append("Name=").Append(item.Name).Append(Environment.NewLine)
                    Try
                        ' Passing the string through the builder writes it in normalised form. If
                        ' it cannot be parsed, the raw text is written instead.
                        sqlBuilder = New SqlClient.SqlConnectionStringBuilder(item.ConnectionStr)
                        .Append("Connection=").Append(sqlBuilder.ConnectionString).Append(Environment.NewLine).Append(Environment.NewLine)
                    Catch ex As Exception
                        .Append("Connection=").Append(item.ConnectionStr).Append(Environment.NewLine).Append(Environment.NewLine)
                    End Try
                    ' After the three keys that Read takes by position.
                    If Not String.IsNullOrWhiteSpace(item.ClientOverridePath) Then
                        .Append("ClientOverridePath=").Append(item.ClientOverridePath).Append(Environment.NewLine)
                    End If

                End With
                iItem += 1
                ' At most 1000 entries are written, the same number Read scans.
                If iItem > 1000 Then
                    Exit For
                End If
            Next
            'Then write out the buffer
            Try
                ' The file is written in one call only after the whole buffer is built. An error
                ' while building therefore leaves the existing file untouched.
                File.WriteAllText(mFilename, sb.ToString)
                Write = True
            Catch ex As Exception
                Write = False
                Throw
            End Try

            Append("Written " & CType(iItem - 1, String) & " items", DebugMode.Normal, DebugIndent.None)
            BeenEdited = False
        Catch ex As Exception
            Append("Error writing catalogue: " & ex.Message, DebugMode.Normal, DebugIndent.None)
            Write = False
        End Try
    End Function

    ''' <summary>
    ''' Event handler to detect if the collection has been edited
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub mItems_CollectionChanged(ByVal sender As Object, ByVal e As Specialized.NotifyCollectionChangedEventArgs) Handles mItems.CollectionChanged
        ' Any add, remove, move or clear marks the Catalogue as edited. Read and Write reset the
        ' flag afterwards.
        mEdited = True
    End Sub

End Class
