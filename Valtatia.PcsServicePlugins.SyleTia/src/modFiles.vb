Module modFiles

    Public Sub MoveFileToComplete(strSourceFilePath As String, strCompletedPath As String)

        'Ensure completed folder exists
        If Not IO.Directory.Exists(strCompletedPath) Then
            ' Created first because GetUnusedFileNames lists this folder and would throw if it
            ' were missing.
            IO.Directory.CreateDirectory(strCompletedPath)
        End If

        'Ensure file name does not exist in completed folder
        'Move file to completed folder
        Dim strNewFileNames As String() = GetUnusedFileNames(strCompletedPath, {IO.Path.GetFileName(strSourceFilePath)})
        IO.File.Move(strSourceFilePath, IO.Path.Combine(strCompletedPath, strNewFileNames(0)))

    End Sub

    Public Sub MoveFileToFailed(strSourceFilePath As String, strErrorLog As String, strFailedPath As String)

        'Ensure failed folder exists
        If Not IO.Directory.Exists(strFailedPath) Then
            IO.Directory.CreateDirectory(strFailedPath)
        End If

        'Ensure file name does not exist in failed folder
        'Move file to failed folder
        Dim strNewFileNames() As String = GetUnusedFileNames(strFailedPath, {IO.Path.GetFileName(strSourceFilePath),
                                                                             IO.Path.GetFileNameWithoutExtension(strSourceFilePath) & ".txt"})
        ' The data file and its .txt log are named as one set so both get the same suffix. If
        ' "Parts.txt" exists, "Parts.xlsx" becomes "Parts (1).xlsx" with log "Parts (1).txt".
        Dim strErrorFile As String = IO.Path.Combine(strFailedPath, strNewFileNames(1))
        IO.File.Move(strSourceFilePath, IO.Path.Combine(strFailedPath, strNewFileNames(0)))
        ' Written only after the move has succeeded.
        IO.File.WriteAllText(strErrorFile, strErrorLog)

    End Sub

    ''' <summary>
    ''' Returns the names in input order, unchanged when none clash with files already in the
    ''' folder.
    ''' </summary>
    Public Function GetUnusedFileNames(strDestPath As String, astrDestFileNames() As String) As String()

        Dim intCounter As Integer
        Dim strNewFileNames(astrDestFileNames.Length - 1) As String
        Dim astrExistingFiles() As String = IO.Directory.GetFiles(strDestPath)
        'Get just the file names here to compare with the new file names
        astrExistingFiles = astrExistingFiles.Select(Function(x) IO.Path.GetFileName(x)).ToArray

        Array.Copy(astrDestFileNames, strNewFileNames, astrDestFileNames.Length)

        'Determine when our modified file names have no conflict
        If DoAnyFilesExist(astrDestFileNames, astrExistingFiles) Then
            ' The suffix is always added to the original names, so the counter climbs until the
            ' whole set is free. With "Parts.xlsx" and "Parts (1).xlsx" taken, the result is
            ' "Parts (2).xlsx".
            Do
                intCounter += 1
                strNewFileNames = AddSuffixToFileNames(astrDestFileNames, $" ({intCounter})")
            Loop Until Not DoAnyFilesExist(strNewFileNames, astrExistingFiles)
        End If

        Return strNewFileNames

    End Function

    Private Function DoAnyFilesExist(astrFileNames() As String, astrExistingFiles() As String) As Boolean

        'Compare 1 file name set against all files for existing file names that will cause a conflict
        For Each strFileName As String In astrFileNames
            ' One clash anywhere in the set is enough to move every name to the next counter.
            If astrExistingFiles.Contains(strFileName, StringComparer.OrdinalIgnoreCase) Then
                Return True
            End If
        Next

        Return False

    End Function

    Private Function AddSuffixToFileNames(astrFileNames() As String, strSuffix As String) As String()

        Dim strCurrentFileName As String
        Dim strExtension As String
        Dim strNewFileNames(astrFileNames.Length - 1) As String

        For n As Integer = 0 To astrFileNames.Length - 1
            strCurrentFileName = IO.Path.GetFileNameWithoutExtension(astrFileNames(n))
            strExtension = IO.Path.GetExtension(astrFileNames(n))
            ' The suffix goes before the last extension only, so "a.tar.gz" becomes "a.tar
            ' (1).gz".
            strNewFileNames(n) = $"{strCurrentFileName}{strSuffix}{strExtension}"
        Next

        Return strNewFileNames

    End Function

End Module
