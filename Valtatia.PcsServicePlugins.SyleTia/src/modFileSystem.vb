Option Strict On
Option Explicit On
Option Infer On

Imports System.IO

Module modFileSystem


    ''' <summary>
    ''' Gets the fully-qualified paths for all files that match
    ''' any of the provided patterns in a given folder. Returned
    ''' paths are normally sorted by last write time/date, 
    ''' ascending.
    ''' </summary>
    ''' <param name="strFolder">The folder to scan for files.</param>
    ''' <param name="astrMatchPatterns">An array of file system match patterns to use when finding files.</param>
    ''' <returns>An array of fully-qualified paths for all files found that match any of the given patterns.</returns>
    Public Function GetFilesForPatterns(ByVal strFolder As String, _
                                        ByVal astrMatchPatterns() As String) As String()

        ' A file matching more than one pattern is added once per pattern. An empty pattern
        ' array gives an empty result. Directory.GetFiles throws if the folder does not exist.
        Dim lstMatchFiles As New List(Of FileInfo)

        'Find all of the files that match any of the supplied patterns.
        For Each strMask As String In astrMatchPatterns
            For Each strFile As String In Directory.GetFiles(strFolder, strMask)
                lstMatchFiles.Add(New FileInfo(strFile))
            Next
        Next

        'Sort the files by last write time, so that older files are returned first.
        lstMatchFiles.Sort(Function(l, r) l.LastWriteTimeUtc.CompareTo(r.LastWriteTimeUtc))

        'Return the full paths of the files found to the caller.
        Return (From r In lstMatchFiles Select r.FullName).ToArray

    End Function


End Module
