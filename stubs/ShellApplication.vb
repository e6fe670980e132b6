' Stand-in for the Windows Shell's zip folders (CreateObject("Shell.Application")) on machines
' without Windows, compiled into the program: NameSpace opens a folder or a zip file, Items lists
' it, and CopyHere extracts a zip file's items into a folder with the framework's zip classes.
' Members clsZIP does not call throw NotSupportedException.
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.InteropServices

''' <summary>
''' The class attribute lets CreateObject("Shell.Application") resolve to this stub instead of the
''' Windows Shell.
''' </summary>
<ProgId("Shell.Application")>
Friend Class ShellApplication
    Implements Shell32ZipOnly.IShellDispatch

    Public Function [NameSpace](ByVal vDir As Object) As Shell32.Folder Implements Shell32ZipOnly.IShellDispatch.NameSpace
        Dim FolderPath As String = CStr(vDir)
        If Directory.Exists(FolderPath) OrElse File.Exists(FolderPath) Then Return New ShellFolder(FolderPath)
        Return Nothing
    End Function

    Public ReadOnly Property Application As Object Implements Shell32ZipOnly.IShellDispatch.Application
        Get
            Throw New NotSupportedException()
        End Get
    End Property

    Public ReadOnly Property Parent As Object Implements Shell32ZipOnly.IShellDispatch.Parent
        Get
            Throw New NotSupportedException()
        End Get
    End Property

    Private Class ShellFolder
        Implements Shell32.Folder, Shell32.FolderItems

        Private ReadOnly FolderPath As String

        Friend Sub New(ByVal Path As String)
            FolderPath = Path
        End Sub

        ''' <summary>
        ''' Items returns the folder itself, which serves only as the source passed to CopyHere; its
        ''' Count and Item throw, unlike the Shell's.
        ''' </summary>
        Public Function Items() As Shell32.FolderItems Implements Shell32.Folder.Items
            Return Me
        End Function

        ''' <summary>
        ''' vOptions is ignored and existing files are overwritten without asking. vItem must come
        ''' from this stub's Items, whereas the Shell's CopyHere also takes a path string and,
        ''' without option flags, asks before replacing a file.
        ''' </summary>
        Public Sub CopyHere(ByVal vItem As Object, Optional ByVal vOptions As Object = Nothing) Implements Shell32.Folder.CopyHere
            Using Zip As ZipArchive = ZipFile.OpenRead(CType(vItem, ShellFolder).FolderPath)
                For Each Entry As ZipArchiveEntry In Zip.Entries
                    Dim Target As String = Path.Combine(FolderPath, Entry.FullName)
                    If Entry.Name = String.Empty Then
                        Directory.CreateDirectory(Target)
                    Else
                        Directory.CreateDirectory(Path.GetDirectoryName(Target))
                        Entry.ExtractToFile(Target, True)
                    End If
                Next
            End Using
        End Sub

        Public ReadOnly Property Title As String Implements Shell32.Folder.Title
            Get
                Throw New NotSupportedException()
            End Get
        End Property
        Public ReadOnly Property Application As Shell32.IDispatch Implements Shell32.Folder.Application, Shell32.FolderItems.Application
            Get
                Throw New NotSupportedException()
            End Get
        End Property
        Public ReadOnly Property Parent As Shell32.IDispatch Implements Shell32.Folder.Parent, Shell32.FolderItems.Parent
            Get
                Throw New NotSupportedException()
            End Get
        End Property
        Public ReadOnly Property ParentFolder As Shell32.Folder Implements Shell32.Folder.ParentFolder
            Get
                Throw New NotSupportedException()
            End Get
        End Property
        Public ReadOnly Property Count As Integer Implements Shell32.FolderItems.Count
            Get
                Throw New NotSupportedException()
            End Get
        End Property
        Public Function ParseName(ByVal bName As String) As Shell32.FolderItem Implements Shell32.Folder.ParseName
            Throw New NotSupportedException()
        End Function
        Public Sub NewFolder(ByVal bName As String, Optional ByVal vOptions As Object = Nothing) Implements Shell32.Folder.NewFolder
            Throw New NotSupportedException()
        End Sub
        Public Sub MoveHere(ByVal vItem As Object, Optional ByVal vOptions As Object = Nothing) Implements Shell32.Folder.MoveHere
            Throw New NotSupportedException()
        End Sub
        Public Function GetDetailsOf(ByVal vItem As Object, ByVal iColumn As Integer) As String Implements Shell32.Folder.GetDetailsOf
            Throw New NotSupportedException()
        End Function
        Public Function Item(ByVal index As Object) As Shell32.FolderItem Implements Shell32.FolderItems.Item
            Throw New NotSupportedException()
        End Function
        Public Function _NewEnum() As ComTypes.IEnumVARIANT Implements Shell32.FolderItems._NewEnum
            Throw New NotSupportedException()
        End Function
    End Class

End Class
