' Collects the files of a folder into one array, and with includeSubdirectories also those of
' every nested folder by recursing on each; each folder's own files come before those of its
' subfolders.
Imports System.IO
Public Class FileHelper

    Function GetAllFilesOnTheDirectory(ByVal folderPath As String, ByVal includeSubdirectories As Boolean) As FileInfo()
        Dim AllFiles As New List(Of FileInfo)
        Dim DirList As DirectoryInfo = New DirectoryInfo(folderPath)

        AllFiles.AddRange(DirList.GetFiles)

        If includeSubdirectories Then
            For Each iFolder As DirectoryInfo In DirList.GetDirectories
                AllFiles.AddRange(GetAllFilesOnTheDirectory(iFolder.FullName, includeSubdirectories))
            Next
        End If

        Return AllFiles.ToArray

    End Function

End Class
