Option Explicit On
Option Strict On
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Environment
Imports System.IO
Imports System.IO.Compression

Namespace Tools
''' <summary>
''' This class holds only shared helpers. Its name hides System.IO.File inside the class, so the
''' framework class must be written as IO.File.
''' </summary>
Public Class File

#Region "File I/O bezogene Funktionen"

    Private Declare Function GetWindowsDirectory Lib "kernel32" Alias "GetWindowsDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer
    Private Declare Function GetLongPathName Lib "kernel32" Alias "GetLongPathNameA" (ByVal lpszShortPath As String, ByVal lpszLongPath As String, ByVal cchBuffer As Integer) As Integer 'Retrieves the long path form of a Win95-style short path.
    Private Declare Function GetSystemDirectory Lib "kernel32" Alias "GetSystemDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer 'Retrieves the Windows system directory, e.g. "C:\WINDOWS\SYSTEM".

    <DllImport("coredll.dll", EntryPoint:="SHGetSpecialFolderPath")> _
    Private Shared Function SHGetSpecialFolderPath(ByVal hwndOwner As IntPtr, ByVal lpszPath As StringBuilder, ByVal nFolder As Integer, ByVal fCreate As Integer) As Integer
    End Function

    ' Rückgabe des Windows-Verzeichnis (Microsoft gibt bei GetSpecialFolder nicht WinDir als Kennwort raus!)
    Public Const CSIDL_FAVORITES As Integer = &H6
    Public Const CSIDL_FONTS As Integer = &H14
    Public Const CSIDL_PERSONAL As Integer = &H5
    Public Const CSIDL_PROGRAM_FILES As Integer = &H26
    Public Const CSIDL_PROGRAMS As Integer = &H2
    Public Const CSIDL_STARTUP As Integer = &H7
    Public Const CSIDL_WINDOWS As Integer = &H24

    ' Dateinamen einer Datei ermitteln
    Public Shared Function FileOnly(ByVal strPath As String) As String
        ' Without the flag the extension is kept, e.g. "\Logs\dive.db" gives "dive.db".
        Return FileOnly(strPath, False)
    End Function

    ' Dateinamen einer Datei ermitteln, ohne Pfad und Dateiendung
    Public Shared Function FileOnly(ByVal strPath As String, ByVal WithoutExtension As Boolean) As String
        If WithoutExtension Then
            Return System.IO.Path.GetFileNameWithoutExtension(strPath)
        Else
            Return System.IO.Path.GetFileName(strPath)
        End If
    End Function

    ' Verzeichnis ohne Datei zurückgeben
    Public Shared Function PathOnly(ByVal strPath As String) As String
        ' The last path segment is dropped: "\Logs\dive.db" gives "\Logs", and "\Logs\" also gives
        ' "\Logs".
        Return System.IO.Path.GetDirectoryName(strPath)
    End Function

    ' Dateigröße formatieren (lesbar)
    Public Shared Function FormatFileSize(ByVal Filesize As Double) As String
        Dim i As Integer
        Dim strSize() As String = {"B", "KB", "MB", "GB", "TB", "PB", "EB"}
        i = 0
        ' Divides by 1024 until the value is below 1024, moving up one unit per step. For example,
        ' 1536 gives "1.50 KB", 1048576 gives "1.00 MB", and 500 stays "500.00 B".
        While (Filesize >= 1024)
            Filesize /= 1024
            i = i + 1
        End While
        ' The decimal separator follows the current culture.
        Return Math.Round(Filesize, 2).ToString("0.00") & " " & strSize(i)
    End Function

    ' Dateigröße ermitteln
    Public Shared Function GetFileSize(ByVal Filename As String) As Long
        Dim fi As System.IO.FileInfo
        fi = New System.IO.FileInfo(Filename)
        ' FileInfo.Length throws for a missing file, and nothing is caught here.
        Return fi.Length
    End Function

#End Region

#Region "Spezifische Windows-Ordner"

    ' Standard-Ordner ermitteln, wenn keine Konstante aus Windows übergeben wird kann nahezu kein Pfad ermittelt werden!
    ' gibt bei CSIDL_FAVORITES auch Favoriten für den IE und bei CSIDL_PERSONAL auch EIGENE DATEIEN bzw. MEINE EIGENEN DOKUMENTE zurück
    Public Shared Function GetSpecialFolder(ByVal mFolder As Environment.SpecialFolder) As String
        ' Takes the managed enum. The Integer overload below takes CSIDL constants, and passing
        ' one of those Integer constants selects that overload.
        GetSpecialFolder = Environment.GetFolderPath(mFolder)
    End Function

    ' Windows-Ordner ermitteln, falls Windows-Ordner nicht über Special-Folder ermittelbar (für alte CE Plattformen >=2003SE bzw. PPC2000, PPC2002)
    ' benutzt die API-Funktion, da GetSpecialFolder auf alten Plattformen nur alle Konstanten außer CSIDL_WINDOWS liefert
    Public Shared Function GetWindowsFolder(Optional ByVal LongPath As Boolean = False) As String
        Dim mPath As String
        mPath = New String(" "c, 200) 'low-level functions deal with ASCII data, they are not Unicode aware, therefore Unicode.ToString no worky
        ' The ANSI function writes into the space-filled buffer, and its return value is ignored.
        ' StripTerminator cuts the padding after the written path.
        GetWindowsDirectory(mPath, mPath.Length)
        If LongPath Then
            ' A trailing backslash is always removed, so a root "\" comes back as an empty string.
            Return RemoveBackSlash(GetLongPath(StripTerminator(mPath)))
        Else
            Return RemoveBackSlash(StripTerminator(mPath))
        End If
    End Function

    ' System-Pfad ermitteln, für alte CE Plattformen >=2003SE bzw. PPC2000, PPC2002
    Public Shared Function GetSystemFolder(Optional ByVal LongPath As Boolean = False) As String
        Dim mPath As String
        mPath = New String(" "c, 200)
        GetSystemDirectory(mPath, mPath.Length)
        If LongPath Then
            Return RemoveBackSlash(GetLongPath(StripTerminator(mPath)))
        Else
            Return RemoveBackSlash(StripTerminator(mPath))
        End If
    End Function

#End Region

#Region "Private Routinen für Pfade bearbeiten"

    ' Backslash am ende entfernen falls vorhanden
    Private Shared Function RemoveBackSlash(ByVal mPath As String) As String
        If mPath.EndsWith("\") Then
            ' Removes at most one backslash: "\Windows\\" gives "\Windows\".
            Return mPath.Remove(mPath.Length - 1, 1)
        Else
            Return mPath
        End If
    End Function

    ' führende Abschlusszeichen entfernen (ab Index des Terminator) also allen String abschneiden dessen Index größer als Terminator
    Private Shared Function StripTerminator(ByVal mString As String) As String
        Dim mTerminator As Integer
        ' Everything from the first NUL onward is cut: "\Windows" & Chr(0) & "  " gives
        ' "\Windows". Without a NUL the string is returned unchanged, padding spaces included.
        mTerminator = mString.IndexOf(Chr(0)) ' gibt den Index eines bestimmten Zeichen zurück
        If mTerminator > -1 Then
            Return mString.Remove(mTerminator, mString.Length - mTerminator)
        Else
            Return mString
        End If
    End Function

    ' kurzen Path in Langen umwandeln
    Private Shared Function GetLongPath(ByVal sShortFilename As String) As String
        Dim sLongFilename As String
        sLongFilename = New String(" "c, 1024)
        ' The buffer length is passed as the capacity. The returned count is not used, so the
        ' path is read from the buffer up to the first NUL.
        GetLongPathName(sShortFilename, sLongFilename, sLongFilename.Length)
        Return StripTerminator(sLongFilename)
    End Function

    ' Backslash ans Ende des Path falls nicht vorhanden anfügen
    Public Shared Function AddBackSlash(ByVal mPath As String) As String
        If mPath.EndsWith("\") Then
            Return mPath
        Else
            Return mPath & "\"
        End If
    End Function

#End Region

#Region "Dateiverwaltung"
    Public Shared Sub OpenFile(ByVal FileName As String)
        Dim info As New ProcessStartInfo
        ' The framework class is qualified here because this class is itself named File.
        If IO.File.Exists(FileName) Then
            Try
                info.UseShellExecute = True
                info.FileName = FileName
                Process.Start(info)
            Catch ex As Exception

            End Try
        End If

    End Sub
    Public Shared Sub OpenFolder(ByVal PathName As String)
        Dim info As New ProcessStartInfo
        ' Only the directory part is kept. A file path therefore opens its folder, and a folder
        ' path without a trailing backslash opens its parent.
        PathName = PathOnly(PathName)
        If IO.Directory.Exists(PathName) Then
            Try
                info.UseShellExecute = True
                info.Arguments = PathName
                ' Errors when starting Explorer are swallowed, and a missing folder does nothing.
                info.FileName = "Explorer.exe"
                Process.Start(info)
            Catch ex As Exception

            End Try
        End If
    End Sub
#End Region

    Public Shared Function Decompress(ByVal srcFile As String, ByVal dstFile As String) As Boolean

        Dim sourceFile As FileStream = Nothing
        Dim destinationFile As FileStream = Nothing
        Dim CompStream As GZipStream = Nothing

        'Since reads depend on previous success due to length byte, we cant use a large read blocksize to read
        'the compressed stream.  This is due to the fact that the length marker bytes are in the stream, unlike
        'some other decompression libraries.  You may wish to take this into consideration and add some sort
        'of length field to this routine and return it to the calling method.  This way we can keep disk reads
        'using 4kb blocks and read the cached data from memory.
        Dim ByteBuffer(4095) As Byte
        Dim BytesRead As Integer = 0

        Try
            sourceFile = New FileStream(srcFile, FileMode.Open, FileAccess.Read, FileShare.Read)
            destinationFile = New FileStream(dstFile, FileMode.Create, FileAccess.Write, FileShare.None)
            ' leaveOpen True keeps sourceFile open after the GZipStream closes. The Finally block
            ' therefore closes each stream itself, starting with the GZipStream.
            CompStream = New GZipStream(sourceFile, CompressionMode.Decompress, True)
            BytesRead = CompStream.Read(ByteBuffer, 0, ByteBuffer.Length)

            ' Read returns 0 only at the end of the decompressed data.
            Do Until BytesRead = 0
                destinationFile.Write(ByteBuffer, 0, BytesRead)
                BytesRead = CompStream.Read(ByteBuffer, 0, ByteBuffer.Length)
            Loop

            Return True

        Catch ex As Exception
            ' FileMode.Create has already created or truncated dstFile, so a failure can leave a
            ' partial or empty output file.
            Return False
        Finally
            If Not CompStream Is Nothing Then
                CompStream.Close()
                CompStream = Nothing
            End If
            If Not destinationFile Is Nothing Then
                destinationFile.Close()
                destinationFile = Nothing
            End If
            If Not sourceFile Is Nothing Then
                sourceFile.Close()
                sourceFile = Nothing
            End If

        End Try

    End Function

    Public Shared Function Compress(ByVal srcFile As String, ByVal dstFile As String) As Boolean
        Try
            ' Using closes both files also when reading or writing fails.
            Using sourceFile As New FileStream(srcFile, FileMode.Open, FileAccess.Read, FileShare.Read),
                  destinationFile As New FileStream(dstFile, FileMode.Create, FileAccess.Write, FileShare.None)
                Dim reader As New BinaryReader(sourceFile, System.Text.Encoding.Default)
                Dim writer As New GZipStream(destinationFile, CompressionMode.Compress)
                ' The whole source is read into memory in one call. For a file longer than
                ' Integer.MaxValue bytes, CInt throws and the function returns False.
                writer.Write(reader.ReadBytes(CInt(sourceFile.Length)), 0, CInt(sourceFile.Length))
                ' Closing the GZipStream writes the gzip footer and, without leaveOpen, also closes
                ' destinationFile. It must therefore come before that close.
                writer.Close()
                sourceFile.Close()
                destinationFile.Close()
                Return True
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function


    Public Shared Function GetSpecialFolder(ByVal folderCSIDL As Integer) As String

        Dim pathBuilder As New System.Text.StringBuilder(255)

        ' fCreate 0 does not create a missing folder, and the return value is not checked. The
        ' path is read from the 255-character buffer.
        SHGetSpecialFolderPath(IntPtr.Zero, pathBuilder, folderCSIDL, 0)

        Return pathBuilder.ToString()

    End Function


End Class
End Namespace
