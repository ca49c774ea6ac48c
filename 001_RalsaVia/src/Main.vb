Imports System.Net
Module Main
    <STAThread()> _
    Sub Main()
        ' Quiet mode is detected by a case-insensitive search for " /q" anywhere in the whole
        ' command line, not just the arguments; when it is set, every prompt and message box below
        ' is skipped.
        Dim QuietMode As Boolean = Environment.CommandLine.ToLower.Contains(" /q")
        Try
            ' Both updater executables are expected to sit in the same folder as this program's
            ' own executable.
            Dim WebUpdaterPath As String = System.IO.Path.Combine(IO.Path.GetDirectoryName(Application.ExecutablePath), "TP_WebUpdater.exe")
            Dim UpdateWebUpdater As String = System.IO.Path.Combine(IO.Path.GetDirectoryName(Application.ExecutablePath), "TP_UpdateWebUpdater.exe")
            If Not IO.File.Exists(WebUpdaterPath) Then
                If Not QuietMode Then
                    ' Answering No ends the program without downloading anything or launching the
                    ' updater.
                    If MessageBox.Show("The updater is not installed. Would you like to download it?", "Download Updater", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.No Then Exit Sub
                End If
                Try
                    Dim wcDownloader = New WebClient()
                    ' Default credentials are set on the client and, when a proxy is configured,
                    ' on the proxy as well, so that networks requiring authentication can be
                    ' passed.
                    wcDownloader.UseDefaultCredentials = True
                    If wcDownloader.Proxy IsNot Nothing Then
                        wcDownloader.Proxy.Credentials = CredentialCache.DefaultCredentials
                    End If
                    Dim UpdateSiteAnswered As Boolean = False
                    ' The URL is the configured update site with the file name appended, so the
                    ' setting must already end with a separator; any failure here shows an error
                    ' and exits.
                    IO.File.WriteAllBytes(WebUpdaterPath, wcDownloader.DownloadData(My.Settings.UpdateSite & "TP_WebUpdater.exe"))
                    UpdateSiteAnswered = True
                    ' A failure to fetch the second executable is ignored, and the main updater is
                    ' still launched.
                    Try
                        If UpdateSiteAnswered Then
                            IO.File.WriteAllBytes(UpdateWebUpdater, wcDownloader.DownloadData(My.Settings.UpdateSite & "TP_UpdateWebUpdater.exe"))
                        Else
                            IO.File.WriteAllBytes(UpdateWebUpdater, wcDownloader.DownloadData(My.Settings.BackupUpdateSite & "TP_UpdateWebUpdater.exe"))
                        End If
                    Catch
                    End Try
                Catch wex As Exception
                    If Not QuietMode Then MessageBox.Show("Could not download updater. " & vbCrLf & vbCrLf & wex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End Try
            End If
            ' The file is checked again because the branch above may have just downloaded it.
            If IO.File.Exists(WebUpdaterPath) Then
                Try
                    Dim dirPath As String = System.IO.Path.GetDirectoryName(Application.ExecutablePath)
                    ' A trailing backslash is trimmed because, inside the quoted /fldr argument,
                    ' it would escape the closing quote; for example, "C:\" becomes "C:".
                    If dirPath.EndsWith("\") Then dirPath = dirPath.Substring(0, dirPath.Length - 1)
                    Dim args As String = "/prod""RalsaVia Citrix ICA Server"" /fldr""" & dirPath & """ /proc""Citrix ICA Server"" /exfolders""Addins"" /eps""RalsaVia.Virtualization"""
                    ' Quiet mode is passed through to the updater.
                    If QuietMode Then args += " /q"
                    ' The updater is started without waiting for it, and this program ends right
                    ' after.
                    Process.Start(WebUpdaterPath, args)
                Catch ex As Exception
                    If Not QuietMode Then MessageBox.Show("The web update facility could not be launched." & vbCrLf & _
                                 "Please contact RalsaVia Support (support@vendor.example) for assistance" & vbCr & "The specific error information is: " & vbCrLf & ex.Message, "Update", _
                                     MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit Sub
                End Try
            Else
                If Not QuietMode Then MessageBox.Show("The web update facility could not be launched. The updater is not installed" & vbCrLf & vbCrLf & "Please contact RalsaVia support (support@vendor.example) for assistance.", "Update", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            ' Any other failure is reported unless quiet mode is set, and the program then ends.
            If Not QuietMode Then MessageBox.Show("The web update facility could not be launched." & vbCrLf & vbCrLf & ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Module
