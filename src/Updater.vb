Imports System.IO
Imports System.IO.Compression
Imports System.Threading

''' <summary>
''' Replaces an installed application's files with the contents of a zip archive, then relaunches
''' it. Main runs the steps in order, and CopyDirectory performs the recursive copy.
''' </summary>
Module Updater

    Sub Main(args As String())
        ' The log sits next to the updater's executable and is opened in append mode, so entries
        ' from earlier runs are kept.
        Dim logPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "updater.log")

        Using logWriter As New StreamWriter(logPath, True)
            Try
                logWriter.WriteLine($"{DateTime.Now} - Updater started.")
                logWriter.Flush()

                ' With fewer than three arguments nothing is touched. The run only logs the usage
                ' line and exits.
                If args.Length < 3 Then
                    logWriter.WriteLine($"{DateTime.Now} - Invalid arguments. Usage: Updater.exe <MainAppPath> <ZipFilePath> <ExtractPath>")
                    logWriter.Flush()
                    Return
                End If

                Dim mainAppPath As String = args(0)
                Dim zipFilePath As String = args(1)
                ' Trailing backslashes are trimmed, so "C:\App\" becomes "C:\App". Path.Combine
                ' still joins child names correctly afterwards.
                Dim extractPath As String = args(2).TrimEnd("\"c)

                logWriter.WriteLine($"{DateTime.Now} - Arguments: MainAppPath={mainAppPath}, ZipFilePath={zipFilePath}, ExtractPath={extractPath}")
                logWriter.Flush()

                logWriter.WriteLine($"{DateTime.Now} - Waiting for the main application to exit.")
                logWriter.Flush()
                ' After a fixed five-second pause, it blocks on every running process whose name
                ' matches the main app's file name without extension. For example,
                ' "C:\App\Main.exe" is matched as "Main".
                Thread.Sleep(5000)
                For Each mainApp As Process In Process.GetProcessesByName(Path.GetFileNameWithoutExtension(mainAppPath))
                    mainApp.WaitForExit()
                Next

                Dim tempExtractPath As String = Path.Combine(Path.GetTempPath(), "GrooveUpdate")

                logWriter.WriteLine($"{DateTime.Now} - Extracting update to temporary directory: {tempExtractPath}")
                logWriter.Flush()

                ' A leftover folder from an earlier run is removed first, because
                ' ExtractToDirectory throws if a file it would write already exists.
                If Directory.Exists(tempExtractPath) Then
                    Directory.Delete(tempExtractPath, True)
                End If

                ZipFile.ExtractToDirectory(zipFilePath, tempExtractPath)

                logWriter.WriteLine($"{DateTime.Now} - Extraction complete.")
                logWriter.Flush()

                logWriter.WriteLine($"{DateTime.Now} - Copying files to application directory: {extractPath}")
                logWriter.Flush()

                ' The zip and temp folder are deleted only after the copy finishes. Any exception
                ' jumps to the Catch, which skips the cleanup and the restart.
                CopyDirectory(tempExtractPath, extractPath, logWriter)

                logWriter.WriteLine($"{DateTime.Now} - Deleting zip file: {zipFilePath}")
                File.Delete(zipFilePath)

                logWriter.WriteLine($"{DateTime.Now} - Deleting temporary directory: {tempExtractPath}")
                Directory.Delete(tempExtractPath, True)

                logWriter.WriteLine($"{DateTime.Now} - Restarting main application: {mainAppPath}")
                Process.Start(mainAppPath)

                logWriter.WriteLine($"{DateTime.Now} - Updater process completed.")
                logWriter.Flush()
            Catch ex As Exception
                logWriter.WriteLine($"{DateTime.Now} - Error during update: {ex.Message}")
                If ex.InnerException IsNot Nothing Then
                    logWriter.WriteLine($"{DateTime.Now} - Inner exception: {ex.InnerException.Message}")
                End If
                logWriter.Flush()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Copies every file at this level first, overwriting existing ones, then recurses into each
    ''' subdirectory.
    ''' </summary>
    Private Sub CopyDirectory(sourceDir As String, destDir As String, logWriter As StreamWriter)
        Dim dir As New DirectoryInfo(sourceDir)

        Dim dirs() As DirectoryInfo = dir.GetDirectories()

        If Not Directory.Exists(destDir) Then
            Directory.CreateDirectory(destDir)
        End If

        For Each file As FileInfo In dir.GetFiles()
            Dim destFile As String = Path.Combine(destDir, file.Name)

            ' The names are compared case-insensitively. These two files land beside the originals
            ' under new extensions instead of replacing the running updater's own files.
            If file.Name.Equals("Updater.exe", StringComparison.OrdinalIgnoreCase) Then
                destFile = Path.Combine(destDir, "Updater.newexe")
            ElseIf file.Name.Equals("Updater.dll", StringComparison.OrdinalIgnoreCase) Then
                destFile = Path.Combine(destDir, "Updater.newdll")
            End If

            logWriter.WriteLine($"{DateTime.Now} - Copying file: {file.FullName} to {destFile}")
            file.CopyTo(destFile, True)
            logWriter.Flush()
        Next

        ' Each recursion builds the matching destination path, so the copied tree mirrors the
        ' source's depth.
        For Each subdir As DirectoryInfo In dirs
            Dim destSubDir As String = Path.Combine(destDir, subdir.Name)
            CopyDirectory(subdir.FullName, destSubDir, logWriter)
        Next
    End Sub

End Module
