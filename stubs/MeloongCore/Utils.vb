' Stand-in for the MeloongCore library (FileUtils, DirectoryUtils, RegistryUtils, WindowsUtils, StringUtils, MathUtils),
' written for this project. RegistryUtils and WindowsUtils work on Windows only; the rest is plain .NET.
Imports System.IO.Compression
Imports System.Security.Principal
Imports Microsoft.Win32

Namespace MeloongCore

    Public NotInheritable Class FileUtils

        Private Sub New()
        End Sub

        Public Shared Function Exists(FilePath As String) As Boolean
            Return File.Exists(FilePath)
        End Function

        Public Shared Function GetInfo(FilePath As String) As FileInfo
            Return New FileInfo(FilePath)
        End Function

        ''' <summary>Opens a zip archive for reading. The caller disposes it.</summary>
        Public Shared Function OpenZip(FilePath As String, Optional EntryEncoding As Encoding = Nothing) As ZipArchive
            Dim Stream As New FileStream(FilePath, FileMode.Open, FileAccess.Read, FileShare.Read)
            Try
                Return New ZipArchive(Stream, ZipArchiveMode.Read, False, EntryEncoding)
            Catch
                Stream.Dispose()
                Throw
            End Try
        End Function

        ''' <summary>Reads the whole file as text (UTF-8 unless given); returns DefaultValue when it is missing or unreadable.</summary>
        Public Shared Function TryReadAsString(FilePath As String, Optional TextEncoding As Encoding = Nothing, Optional DefaultValue As String = Nothing) As String
            Try
                If Not File.Exists(FilePath) Then Return DefaultValue
                Return File.ReadAllText(FilePath, If(TextEncoding, Encoding.UTF8))
            Catch ex As Exception
                Logger.Warn(ex, $"读取文件失败：{FilePath}")
                Return DefaultValue
            End Try
        End Function

        ''' <summary>Writes the text to the file (UTF-8 without BOM unless given), creating its folder.</summary>
        Public Shared Sub Write(FilePath As String, Text As String, Optional TextEncoding As Encoding = Nothing)
            Dim Folder = Path.GetDirectoryName(Path.GetFullPath(FilePath))
            If Not String.IsNullOrEmpty(Folder) Then Directory.CreateDirectory(Folder)
            File.WriteAllText(FilePath, If(Text, ""), If(TextEncoding, New UTF8Encoding(False)))
        End Sub

    End Class

    Public NotInheritable Class DirectoryUtils

        Private Sub New()
        End Sub

        Public Shared Function GetInfo(FolderPath As String) As DirectoryInfo
            Return New DirectoryInfo(FolderPath)
        End Function

    End Class

    ''' <summary>Registry access by full key path, e.g. "HKEY_CURRENT_USER\Software\X". Windows only.</summary>
    Public NotInheritable Class RegistryUtils

        Private Sub New()
        End Sub

        Public Shared Sub Write(KeyPath As String, Name As String, Value As Object)
            Registry.SetValue(KeyPath, Name, Value)
        End Sub

        ''' <summary>Returns the value, or DefaultValue when the key or value is missing or cannot be read.</summary>
        Public Shared Function TryRead(KeyPath As String, Name As String, Optional DefaultValue As Object = Nothing) As Object
            Try
                Return If(Registry.GetValue(KeyPath, Name, DefaultValue), DefaultValue)
            Catch ex As Exception
                Logger.Warn(ex, $"读取注册表失败：{KeyPath}\{Name}")
                Return DefaultValue
            End Try
        End Function

    End Class

    Public NotInheritable Class WindowsUtils

        Private Sub New()
        End Sub

        ''' <summary>Whether the current process runs with administrator rights. Windows only.</summary>
        Public Shared Function HasAdminRole() As Boolean
            Using Identity = WindowsIdentity.GetCurrent()
                Return New WindowsPrincipal(Identity).IsInRole(WindowsBuiltInRole.Administrator)
            End Using
        End Function

    End Class

    Public NotInheritable Class StringUtils

        Private Sub New()
        End Sub

        ''' <summary>Escapes the five XML special characters.</summary>
        Public Shared Function XmlEscape(Text As String) As String
            If String.IsNullOrEmpty(Text) Then Return If(Text, "")
            Return Text.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;").Replace("'", "&apos;")
        End Function

    End Class

    Public NotInheritable Class MathUtils

        Private Sub New()
        End Sub

        Public Shared Function Clamp(Value As Double, Min As Double, Max As Double) As Double
            Return Math.Max(Min, Math.Min(Max, Value))
        End Function

    End Class

End Namespace
