' Stand-in for the maker's library dordaTo.Common: plug-in discovery, XML settings, and the file
' helpers (delete, extension check, move, zip, clipboard, print). The printer is a stand-in:
' a printed file lands in a folder named after the printer under the temp folder.
Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Xml.Serialization

Namespace dordaTo.Common.Enums
    Public Enum BeforeOrAfter
        Before
        After
    End Enum
End Namespace

Namespace dordaTo.Common.Settings
    <Serializable()>
    Public Class SettingsBase
        Public Shared Function DeserializeFromXML(Of T)(path As String) As T
            Using r As New StreamReader(path)
                Return CType(New XmlSerializer(GetType(T)).Deserialize(r), T)
            End Using
        End Function

        Public Shared Sub SerializeToXML(Of T)(obj As T, path As String)
            Using w As New StreamWriter(path)
                Call New XmlSerializer(GetType(T)).Serialize(w, obj)
            End Using
        End Sub
    End Class

    ''' <summary>A file extension without the dot, such as "pdf".</summary>
    <Serializable()>
    Public Class Extension
        Public Property Extension As String
    End Class
End Namespace

Namespace dordaTo.Common
    Public Class PlugInManager
        ''' <summary>New instances of the classes in the folder's assemblies that implement the named interface.</summary>
        Public Shared Function GetPlugIns(folder As String, interfaceName As String, interfaceNamespace As String) As List(Of Object)
            Dim plugIns As New List(Of Object)
            For Each dll In Directory.GetFiles(folder, "*.dll")
                Dim types As Type()
                Try
                    types = Assembly.LoadFrom(dll).GetTypes
                Catch ex As ReflectionTypeLoadException
                    types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray
                Catch ex As BadImageFormatException
                    Continue For
                End Try
                For Each t In types.Where(Function(x) x.IsClass AndAlso Not x.IsAbstract)
                    If t.GetInterfaces.Any(Function(i) i.Name = interfaceName AndAlso i.Namespace = interfaceNamespace) Then plugIns.Add(Activator.CreateInstance(t))
                Next
            Next
            Return plugIns
        End Function

        ''' <summary>Activates each plug-in of the folder that implements the interface with the host.</summary>
        Friend Shared Sub ActivatePlugIns(folder As String, plugInInterface As Type, host As Object)
            For Each plugIn In GetPlugIns(folder, plugInInterface.Name, plugInInterface.Namespace)
                plugInInterface.GetMethod("Activate").Invoke(plugIn, {host})
            Next
        End Sub
    End Class

    Public Class Misc
        Public Shared Sub DeleteFile(path As String)
            If Not File.Exists(path) Then Exit Sub
            File.SetAttributes(path, FileAttributes.Normal)
            File.Delete(path)
        End Sub

        ''' <summary>True when the path's extension is one of the list's, ignoring case, or the list is empty.</summary>
        Public Shared Function ValidateExtentionCondition(extensions As List(Of Settings.Extension), path As String) As Boolean
            Dim ext = IO.Path.GetExtension(path).TrimStart("."c)
            Return Not extensions.Any OrElse extensions.Any(Function(e) String.Equals(e.Extension, ext, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Moves the file to the target path, creating its folder and replacing a file there.</summary>
        Public Shared Sub MoveFileToTargetFolder(source As String, target As String)
            If IO.Path.GetFullPath(source) = IO.Path.GetFullPath(target) Then Exit Sub
            Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(target)))
            DeleteFile(target)
            File.Move(source, target)
        End Sub

        Public Shared Sub ZipFiles(files As List(Of String), zipPath As String, overwrite As Boolean)
            If overwrite Then DeleteFile(zipPath)
            Using zip As New ZipArchive(File.Open(zipPath, FileMode.CreateNew), ZipArchiveMode.Create)
                For Each f In files
                    Using entry = zip.CreateEntry(IO.Path.GetFileName(f)).Open, source = File.OpenRead(f)
                        source.CopyTo(entry)
                    End Using
                Next
            End Using
        End Sub

        Public Shared Sub AddFilesToClipboard(files As String())
            If Not files.Any Then Exit Sub
            Dim list As New Specialized.StringCollection
            list.AddRange(files)
            Clipboard.SetFileDropList(list)
        End Sub

        Public Shared Sub PrintPDF(path As String, printer As String)
            Dim printerFolder = IO.Path.Combine(IO.Path.GetTempPath, "Printers", printer)
            Directory.CreateDirectory(printerFolder)
            File.Copy(path, IO.Path.Combine(printerFolder, IO.Path.GetFileName(path)), True)
        End Sub
    End Class
End Namespace
