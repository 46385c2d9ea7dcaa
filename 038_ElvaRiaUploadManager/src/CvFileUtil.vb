Imports System.Text.RegularExpressions
Imports System.IO

''' <summary>
''' Class containing CV File IO utility functions.
''' </summary>
''' <remarks></remarks>
Friend Class CvFileUtil

    ''' <summary>
    ''' Removes all files from a target directory that match a .Net syntax regular expression for 
    ''' the filename.
    ''' </summary>
    ''' <param name="targetDirPath">Absolute directory path where input file resides.</param>
    ''' <param name="fileNamePattern">Input file name that allows .Net Regular Expressions.</param>
    ''' <remarks></remarks>
    Public Shared Sub RemoveFiles(ByVal targetDirPath As String, ByVal fileNamePattern As String)
        ' A null, empty or missing directory returns quietly without deleting anything or
        ' raising an error.
        If String.IsNullOrEmpty(targetDirPath) OrElse Not Directory.Exists(targetDirPath) = True Then
            Exit Sub
        End If

        Dim targetDirInfo As New DirectoryInfo(targetDirPath)
        ' The pattern is tested against the file name only, not the path, and is not anchored.
        ' For example "log" matches "app.log" and "catalog.txt".
        Dim matchFileRegex As New Regex(fileNamePattern)
        Dim filesToRemove As IEnumerable(Of FileInfo) = _
            (From targetFileInfo As FileInfo In targetDirInfo.GetFiles() _
             Where matchFileRegex.IsMatch(targetFileInfo.Name) _
             Select targetFileInfo)
        ' Only files directly in the directory are listed. Subdirectories are not searched.
        For Each targetFile As FileInfo In filesToRemove
            Try
                targetFile.Delete()
            Catch
                ' Try again in the next run when the file can be deleted (or not).
            End Try
        Next
    End Sub

End Class
