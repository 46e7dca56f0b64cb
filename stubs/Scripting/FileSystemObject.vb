' Stand-in for the Scripting Runtime's file system object (a COM library that is not to be had
' here): the members the two parts call, working over System.IO. The same source builds as the
' assembly Scripting and as Interop.scrrun; each project's root namespace names it.
Imports System.IO
Imports System.Text

Public Enum IOMode
    ForReading = 1
    ForWriting = 2
    ForAppending = 8
End Enum

Public Enum Tristate
    TristateFalse = 0
End Enum

Public Enum SpecialFolderConst
    TemporaryFolder = 2
End Enum

Public Class FileSystemObject

    ''' <summary>Opens the file as text with no byte-order mark; writing creates it.</summary>
    Public Function OpenTextFile(ByVal FileName As String, Optional ByVal IOMode As IOMode = IOMode.ForReading, Optional ByVal Create As Boolean = False, Optional ByVal Format As Tristate = Tristate.TristateFalse) As TextStream
        Dim oEncoding As New UTF8Encoding(False)
        If IOMode = IOMode.ForReading Then
            Return New TextStream(New StreamReader(FileName, oEncoding))
        End If
        Return New TextStream(New StreamWriter(FileName, IOMode = IOMode.ForAppending, oEncoding))
    End Function

    Public Function FolderExists(ByVal FolderSpec As String) As Boolean
        Return Directory.Exists(FolderSpec)
    End Function

    Public Function FileExists(ByVal FileSpec As String) As Boolean
        Return IO.File.Exists(FileSpec)
    End Function

    Public Function CreateFolder(ByVal Path As String) As Folder
        If Directory.Exists(Path) OrElse IO.File.Exists(Path) Then
            Throw New IOException("File already exists")
        End If
        Directory.CreateDirectory(Path)
        Return New Folder(Path)
    End Function

    Public Function GetFolder(ByVal FolderPath As String) As Folder
        If Not Directory.Exists(FolderPath) Then
            Throw New DirectoryNotFoundException("Path not found")
        End If
        Return New Folder(FolderPath)
    End Function

    Public Function GetFile(ByVal FilePath As String) As File
        If Not IO.File.Exists(FilePath) Then
            Throw New FileNotFoundException("File not found", FilePath)
        End If
        Return New File(FilePath)
    End Function

    Public Function GetSpecialFolder(ByVal SpecialFolder As SpecialFolderConst) As Folder
        Return New Folder(IO.Path.GetTempPath().TrimEnd(IO.Path.DirectorySeparatorChar))
    End Function

End Class

''' <summary>The creatable class, as the interop assembly names it.</summary>
Public Class FileSystemObjectClass
    Inherits FileSystemObject
End Class

Public Class Folder

    Private ReadOnly m_strPath As String

    Friend Sub New(ByVal strPath As String)
        m_strPath = strPath
    End Sub

    Public ReadOnly Property Path() As String
        Get
            Return m_strPath
        End Get
    End Property

    ''' <summary>The files directly in the folder, read afresh on each call.</summary>
    Public ReadOnly Property Files() As ICollection
        Get
            Return Directory.GetFiles(m_strPath)
        End Get
    End Property

End Class

Public Class File

    Private ReadOnly m_strPath As String

    Friend Sub New(ByVal strPath As String)
        m_strPath = strPath
    End Sub

    ''' <summary>The attribute bits; 1 is read-only, as in the file system's own numbering.</summary>
    Public ReadOnly Property Attributes() As Integer
        Get
            Return CInt(IO.File.GetAttributes(m_strPath))
        End Get
    End Property

End Class

Public Class TextStream

    Private ReadOnly m_oReader As StreamReader
    Private ReadOnly m_oWriter As StreamWriter

    Friend Sub New(ByVal oReader As StreamReader)
        m_oReader = oReader
    End Sub

    Friend Sub New(ByVal oWriter As StreamWriter)
        m_oWriter = oWriter
    End Sub

    Public Function ReadLine() As String
        Return m_oReader.ReadLine()
    End Function

    Public Sub WriteLine(Optional ByVal Text As String = "")
        m_oWriter.WriteLine(Text)
    End Sub

    Public Sub Close()
        If m_oReader IsNot Nothing Then m_oReader.Close()
        If m_oWriter IsNot Nothing Then m_oWriter.Close()
    End Sub

End Class
