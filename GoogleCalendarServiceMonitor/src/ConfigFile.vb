' Wraps a Windows INI file through the kernel32 private-profile API, reading, writing and removing
' keys and whole sections. The constructor makes sure the file exists and sets Path, which every
' other method uses. Each read, write or removal first checks that Path is set and the file still
' exists, and returns Nothing or False if not. Save can point Path at a copy, so later calls act
' on that copy. After Delete, those checks fail until the file exists again.
Imports System.IO
Imports System.Runtime.InteropServices

Public Class ConfigFile

    Protected Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpSchlüsselName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Int32, ByVal lpFileName As String) As Int32

    ' lpString goes as a plain ANSI pointer, so that Nothing (RemoveKey) reaches the API as NULL under Mono too.
    Protected Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpString As String, ByVal lpFileName As String) As Int32

    ''' <summary>
    ''' Aliasing WritePrivateProfileStringA with zero for both key and value passes NULL pointers,
    ''' which makes the API remove the whole section.
    ''' </summary>
    Protected Declare Function DeletePrivateProfileSection Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal Section As String, ByVal NoKey As Int32, ByVal NoSetting As Int32, ByVal FileName As String) As Int32

    Public Property Path As String

    Public Sub New(ByVal FilePath As String)
        If FilePath = "" Then
            Throw New Exception("Dateipfad ist leer")
        End If
        ' A missing file is created empty, so the existence checks in the other methods pass
        ' afterwards.
        If Not File.Exists(FilePath) Then
            File.CreateText(FilePath).Close()
        End If
        Me.Path = FilePath
    End Sub

    Public Function ReadValue(ByVal Section As String,
                              ByVal Key As String,
                              Optional ByVal DefaultValue As String = "",
                              Optional ByVal BufferSize As Integer = 1024) As String

        If Me.Path = "" Or Not File.Exists(Me.Path) Then
            Return Nothing
        End If

        ' The API fills the space-padded buffer and returns the number of characters copied,
        ' without the terminator. Left cuts the buffer to that count: with a stored value of abc,
        ' Size is 3 and the result is abc. Longer values are truncated to fit the buffer.
        Dim Buffer As String = Space(BufferSize)
        Dim Size As Integer = GetPrivateProfileString(Section, Key, DefaultValue, Buffer, BufferSize, Me.Path)

        Return Left(Buffer, Size)
    End Function

    Public Function WriteValue(ByVal Section As String, ByVal Key As String, ByVal Value As String) As Boolean
        If Me.Path = "" Or Not File.Exists(Me.Path) Then
            Return False
        End If

        Return WritePrivateProfileString(Section, Key, Value, Me.Path) <> 0
    End Function

    Public Function RemoveKey(ByVal Section As String, ByVal Key As String) As Boolean
        If Me.Path = "" Or Not File.Exists(Me.Path) Then
            Return False
        End If

        Return WritePrivateProfileString(Section, Key, Nothing, Me.Path) <> 0
    End Function

    Public Function RemoveSection(ByVal Section As String) As Boolean
        If Me.Path = "" Or Not File.Exists(Me.Path) Then
            Return False
        End If

        Return DeletePrivateProfileSection(Section, 0, 0, Me.Path) <> 0
    End Function

    Public Function Save(ByVal TargetPath As String, Optional ByVal JustCopy As Boolean = False) As Boolean
        If Me.Path = "" Or Not Directory.Exists(System.IO.Path.GetDirectoryName(Me.Path)) Then
            Return False
        End If

        ' File.Copy here does not overwrite, so an existing TargetPath throws instead of returning
        ' False.
        File.Copy(Me.Path, TargetPath)
        If File.Exists(TargetPath) Then
            If Not JustCopy Then
                Me.Path = TargetPath
            End If

            Return True
        End If

        Return False
    End Function

    Public Function Delete() As Boolean
        If Me.Path = "" Then
            Return False
        End If
        If File.Exists(Me.Path) Then
            File.Delete(Me.Path)
        End If

        ' Also returns True when the file was already absent.
        Return Not File.Exists(Me.Path)
    End Function

End Class
