' Stand-in for the COM class Scripting.FileSystemObject, which there is no COM to provide off
' Windows. CreateObject("Scripting.FileSystemObject") finds it by its ProgId in this DLL beside the
' program. It holds only what Module1 calls: GetFile and the file object's Delete.
Imports System.Runtime.InteropServices

<ProgId("Scripting.FileSystemObject")>
Public Class FileSystemObject

    ''' <summary>
    ''' The file at path; a missing file raises an error, as the COM class does.
    ''' </summary>
    Public Function GetFile(ByVal path As String) As File
        If Not IO.File.Exists(path) Then
            Throw New IO.FileNotFoundException("File not found", path)
        End If
        Return New File(path)
    End Function

End Class

Public Class File

    Private ReadOnly path As String

    Friend Sub New(ByVal path As String)
        Me.path = path
    End Sub

    ''' <summary>
    ''' Deletes the file; force also deletes a read-only one.
    ''' </summary>
    Public Sub Delete(Optional ByVal force As Boolean = False)
        If force Then
            IO.File.SetAttributes(path, IO.FileAttributes.Normal)
        End If
        IO.File.Delete(path)
    End Sub

End Class
