Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Public Enum FileRepositorySubFolder
    Translation
End Enum

''' <summary>
''' The user's own files and settings. They live in the folder named by the environment variable
''' VELVATIX_USERDATA, else in "Lanletec" under the user's application-data folder. Repository
''' entries are one file per key; "encrypt" stores the text compressed.
''' </summary>
Public Class FileRepository

    Public Function LoadFromRepository(key As String, Optional decrypt As Boolean = False) As String
        Dim f As String = EntryFile(key)
        If Not File.Exists(f) Then Return ""
        Dim text As String = File.ReadAllText(f, Encoding.UTF8)
        Return If(decrypt AndAlso Compressor.IsCompressedString(text), Compressor.Decompress(text), text)
    End Function

    Public Sub SaveToRepository(key As String, value As String, Optional encrypt As Boolean = False)
        File.WriteAllText(EntryFile(key), If(encrypt, Compressor.Compress(value), If(value, "")), Encoding.UTF8)
    End Sub

    Public Sub DeleteRepositoryEntry(key As String)
        Dim f As String = EntryFile(key)
        If File.Exists(f) Then File.Delete(f)
    End Sub

    Private Shared Function EntryFile(key As String) As String
        Dim name As String = Regex.Replace(If(key, ""), "[^A-Za-z0-9_.-]", Function(m) "%" & AscW(m.Value(0)).ToString("X4"))
        Return Path.Combine(Folder("Repository"), name & ".txt")
    End Function

    ''' <summary>The user-data folder (created when missing).</summary>
    Public Shared ReadOnly Property RootFolder As String
        Get
            Dim root As String = Path.Combine(GetAppFolder(), "Lanletec")
            Directory.CreateDirectory(root)
            Return root
        End Get
    End Property

    ''' <summary>A sub folder of the user-data folder (created when missing).</summary>
    Private Shared Function Folder(name As String) As String
        Dim f As String = Path.Combine(RootFolder, name)
        Directory.CreateDirectory(f)
        Return f
    End Function

    ''' <summary>The per-user application data folder (VELVATIX_USERDATA, else ApplicationData); the Lanletec folder sits in it.</summary>
    Public Shared Function GetAppFolder() As String
        Dim app As String = Environment.GetEnvironmentVariable("VELVATIX_USERDATA")
        If String.IsNullOrEmpty(app) Then app = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        Directory.CreateDirectory(app)
        Return app
    End Function

    Public Shared ReadOnly Property UserFolder As String
        Get
            Return RootFolder
        End Get
    End Property

    Public Shared Function GetMailFolder() As String
        Return Folder("Mail")
    End Function

    Public Shared Function GetBackupFolder() As String
        Return Folder("Backup")
    End Function

    Public Shared Function GetTemplateFolder(name As String) As String
        Return Folder(name)
    End Function

    ''' <summary>File of a saved grid layout.</summary>
    Public Shared Function FullLayoutFileName(viewCode As String) As String
        Return Path.Combine(Folder("Layouts"), viewCode & ".layout")
    End Function

    Public Shared Function GetFullFileName(fileName As String, subFolder As FileRepositorySubFolder) As String
        Return Path.Combine(Folder(subFolder.ToString), fileName)
    End Function

End Class
