' Stand-in for Redemption's RDO session, stores and folders, a commercial COM library that is not
' to be had here. A store is kept in memory, and its personal folder file is a plain-text record
' (not the PST format): a line for the store, one for each folder added and one block for each
' item saved.
Namespace Redemption

    Public Class RDOSession
        Private ReadOnly storeList As New RDOStores()
        Private loggedOn As Boolean

        ''' <summary>
        ''' Redemption's Logon opens a MAPI profile, but this stub only sets the flag that Stores
        ''' checks before handing out the store list.
        ''' </summary>
        Public Sub Logon()
            loggedOn = True
        End Sub

        Public ReadOnly Property Stores As RDOStores
            Get
                If Not loggedOn Then Throw New InvalidOperationException("The session is not logged on.")
                Return storeList
            End Get
        End Property

        ' Path is "\\Store Name\Folder\Subfolder"; "\\Store Name" alone is the store's top folder.
        Public Function GetFolderFromPath(Path As String) As RDOFolder
            Dim names = Path.TrimStart("\"c).Split("\"c)
            Dim folder = Stores.TopFolder(names(0))
            For i = 1 To names.Length - 1
                If folder IsNot Nothing Then folder = folder.Folders.Find(names(i))
            Next
            If folder Is Nothing Then Throw New ArgumentException("There is no folder at " & Path)
            Return folder
        End Function
    End Class

    Public Class RDOStores
        Private ReadOnly list As New List(Of RDOStore)

        Public Function AddPSTStore(Path As String, Format As Integer, DisplayName As String) As RDOStore
            File.WriteAllText(Path, "Store: " & DisplayName & " (format " & Format & ")" & Environment.NewLine)
            Dim store As New RDOStore(Path, DisplayName)
            list.Add(store)
            Return store
        End Function

        Friend Function TopFolder(DisplayName As String) As RDOFolder
            Return list.Select(Function(s) s.RootFolder).FirstOrDefault(Function(f) f.IsNamed(DisplayName))
        End Function
    End Class

    Public Class RDOStore
        Friend ReadOnly FilePath As String
        Friend ReadOnly RootFolder As RDOFolder

        Friend Sub New(FilePath As String, DisplayName As String)
            Me.FilePath = FilePath
            RootFolder = New RDOFolder(Me, "\\" & DisplayName, DisplayName)
        End Sub

        Friend Sub Record(Lines As IEnumerable(Of String))
            File.AppendAllLines(FilePath, Lines)
        End Sub
    End Class

    Public Class RDOFolder
        Friend ReadOnly Store As RDOStore
        Friend ReadOnly Path As String
        Private ReadOnly Name As String

        Public ReadOnly Property Folders As RDOFolders
        Public ReadOnly Property Items As RDOItems

        Friend Sub New(Store As RDOStore, Path As String, Name As String)
            Me.Store = Store
            Me.Path = Path
            Me.Name = Name
            Folders = New RDOFolders(Me)
            Items = New RDOItems(Me)
        End Sub

        Friend Function IsNamed(Other As String) As Boolean
            Return String.Equals(Name, Other, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Public Class RDOFolders
        Private ReadOnly parent As RDOFolder
        Private ReadOnly list As New List(Of RDOFolder)

        Friend Sub New(Parent As RDOFolder)
            Me.parent = Parent
        End Sub

        Public Function Add(Name As String, Type As Integer) As RDOFolder
            If Find(Name) IsNot Nothing Then Throw New InvalidOperationException("A folder named " & Name & " exists already.")
            Dim folder As New RDOFolder(parent.Store, parent.Path & "\" & Name, Name)
            list.Add(folder)
            parent.Store.Record({"Folder: " & folder.Path & " (type " & Type & ")"})
            Return folder
        End Function

        Friend Function Find(Name As String) As RDOFolder
            Return list.Find(Function(f) f.IsNamed(Name))
        End Function
    End Class

    Public Class RDOItems
        Private ReadOnly folder As RDOFolder

        Friend Sub New(Folder As RDOFolder)
            Me.folder = Folder
        End Sub

        ' Type is an item kind (0 mail, 1 appointment, 3 task, 4 journal, 5 note) or a message class.
        Public Function Add(Type As Object) As RDOMail
            If "IPM.Contact".Equals(Type) Then Return New RDOContactItem(folder)
            ' Any message class other than "IPM.Contact" fails here in CInt with an
            ' InvalidCastException, whereas Redemption's Items.Add accepts any message class
            ' string, such as "IPM.Note".
            Select Case CInt(Type)
                Case 0 : Return New RDOMail(folder, "mail")
                Case 1 : Return New RDOAppointmentItem(folder)
                Case 3 : Return New RDOTaskItem(folder)
                Case 4 : Return New RDOMail(folder, "journal")
                Case 5 : Return New RDOMail(folder, "note")
            End Select
            Throw New ArgumentException("Items of type " & Type & " are not supported.")
        End Function
    End Class

End Namespace
