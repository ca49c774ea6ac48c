' Installs the resources embedded in this executable into every Java runtime found under one Java
' folder, then writes a log and can undo the install. The main routine settles the Java folder
' from the arguments or a folder dialog and treats each subfolder of it as a runtime. For each
' runtime it copies accessibility.properties into the lib folder, DLLs into System32 and every
' other resource into lib\ext. Each target path passes through Keep before it is opened, so the
' rollback can restore or delete exactly what was written.
Imports System.IO
Imports System.Reflection
Imports System.Text

Module modMain

    ' The content each written path held before the install (Nothing where there was no file).
    Private originals As New Dictionary(Of String, Byte())

    ''' <summary>
    ''' FolderBrowserDialog needs a single-threaded apartment, so the entry point is marked STA.
    ''' </summary>
    <STAThread>
    Public Sub main(ByVal args() As String)
        ' Everything is inside one Try with an empty Catch, so any unexpected exception ends the
        ' program silently.
        Try
            Application.EnableVisualStyles()
            Dim quietMode As Boolean = False
            ' This default is replaced by any argument that names an existing directory; if
            ' several do, the last one wins.
            Dim javaFolder As String = "C:\Program Files\Java"
            If args.Length > 0 Then
                For Each arg As String In args
                    ' The quiet switch is matched case-insensitively against "\q" with a
                    ' backslash; quiet mode shows no dialogs at all.
                    If arg.ToLower = "\q" Then
                        quietMode = True
                    Else
                        Try
                            If Directory.Exists(arg) Then
                                javaFolder = arg
                            End If
                        Catch
                        End Try
                    End If
                Next
            End If
            ' The dialog is offered only when the folder is still missing and the run is
            ' interactive; cancelling leaves the missing path, and the install then does nothing.
            If Not Directory.Exists(javaFolder) AndAlso quietMode = False Then
                Dim fbd As New FolderBrowserDialog
                fbd.Description = "Please locate the 'Java' installation folder. (Usually located in 'Program Files\Java')"
                If fbd.ShowDialog = Windows.Forms.DialogResult.OK Then
                    javaFolder = fbd.SelectedPath
                End If
                fbd.Dispose()
            End If

            Dim writtenFiles As New List(Of String)
            Dim log As New StringBuilder
            log.AppendLine("**** Commencing Installtion " & Now.ToString & " ****")
            log.AppendLine("Java Folder: " & javaFolder)
            If Directory.Exists(javaFolder) Then
                Dim successful As Integer = 0
                Dim errors As Integer = 0
                ' Only direct subfolders count as runtimes, so a folder such as jdk-x and another
                ' such as jre-x are each installed into.
                For Each jreFolder In Directory.GetDirectories(javaFolder, "*.*", IO.SearchOption.TopDirectoryOnly)
                    log.AppendLine("")
                    log.AppendLine(">>Installing into Runtime Folder")
                    log.AppendLine("JRE Folder: " & jreFolder)
                    Dim libFolder As String = Path.Combine(jreFolder, "lib")
                    Try
                        ' A JDK keeps its runtime under jre\lib; when that exists it is used,
                        ' otherwise plain lib.
                        If Directory.Exists(Path.Combine(jreFolder, "jre\lib")) Then
                            libFolder = Path.Combine(jreFolder, "jre\lib")
                        End If
                    Catch
                    End Try
                    log.AppendLine("lib Folder: " & libFolder)
                    If Directory.Exists(libFolder) Then
                        For Each res In [Assembly].GetExecutingAssembly().GetManifestResourceNames
                            ' This is the compiled resource set read by My.Resources under the
                            ' base name "RalsaVia.Resources". It is not a file to install.
                            If res.ToLower = "ralsavia.resources.resources" Then
                                Continue For
                            End If
                            Try
                                Dim stm As IO.Stream = [Assembly].GetExecutingAssembly().GetManifestResourceStream(res)
                                ' The upper bound is Length - 1, so the array holds Length bytes;
                                ' a zero-length resource gives an empty array.
                                Dim rawFile(CInt(stm.Length - 1)) As Byte
                                stm.Read(rawFile, 0, CInt(stm.Length))
                                Dim fileOutput As IO.FileStream = Nothing
                                ' This match is case-sensitive, unlike the DLL test below; this
                                ' file goes straight into lib, not lib\ext.
                                If res.EndsWith("accessibility.properties") Then
                                    log.Append("Writing file " & res.Replace("RalsaVia.", "") & " to location " & libFolder & "...")
                                    ' Keep must run before the FileStream opens, because
                                    ' FileMode.Create truncates the file and its old content would
                                    ' be lost.
                                    fileOutput = New FileStream(Keep(Path.Combine(libFolder, "accessibility.properties")), FileMode.Create)
                                    Try
                                        fileOutput.Write(rawFile, 0, rawFile.Length)
                                    Catch ex As Exception
                                        log.AppendLine(" ERROR:")
                                        log.AppendLine(ex.Message)
                                        errors += 1
                                        Continue For
                                    Finally
                                        fileOutput.Close()
                                        ' The path is recorded in Finally, so a failed write is
                                        ' still undone by a rollback.
                                        writtenFiles.Add(fileOutput.Name)
                                    End Try
                                    log.AppendLine(" SUCCESS")
                                    successful += 1
                                    Continue For
                                End If
                                If res.ToLower.EndsWith("dll") Then
                                    ' DLLs go to %SystemRoot%\System32 with the "RalsaVia." prefix
                                    ' stripped, so "RalsaVia.a.dll" becomes "a.dll". They are
                                    ' rewritten once per runtime, so writtenFiles may hold the
                                    ' same path several times.
                                    fileOutput = New FileStream(Keep(Path.Combine(Environment.GetEnvironmentVariable("SystemRoot") & "\System32", res.Replace("RalsaVia.", ""))), FileMode.Create)
                                    log.Append("Writing file " & res.Replace("RalsaVia.", "") & " to location " & Environment.GetEnvironmentVariable("SystemRoot") & "\System32...")
                                Else
                                    Dim extFolder = Path.Combine(libFolder, "ext")
                                    log.Append("Writing file " & res.Replace("RalsaVia.", "") & " to location " & extFolder & "...")
                                    ' In an interactive run a missing ext folder ends the whole
                                    ' program with no log and no rollback offer; in quiet mode the
                                    ' FileStream below throws instead, and the resource is counted
                                    ' as an error.
                                    If Not Directory.Exists(extFolder) AndAlso quietMode = False Then
                                        MessageBox.Show("The folder " & extFolder & " could not be found. Installation exiting.", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                        Exit Sub
                                    End If
                                    fileOutput = New FileStream(Keep(Path.Combine(extFolder, res.Replace("RalsaVia.", ""))), FileMode.Create)
                                End If
                                ' Resources other than accessibility.properties share this write;
                                ' any failure from opening to closing lands in the Catch below as
                                ' one error.
                                fileOutput.Write(rawFile, 0, rawFile.Length)
                                fileOutput.Close()
                                stm.Close()
                                writtenFiles.Add(fileOutput.Name)
                                log.AppendLine(" SUCCESS")
                                successful += 1
                            Catch ex As Exception
                                log.AppendLine(" ERROR:")
                                log.AppendLine(ex.Message)
                                errors += 1
                            End Try
                        Next
                    Else
                        ' An interactive run stops entirely when a lib folder is missing; a quiet
                        ' run just skips that runtime.
                        If quietMode = False Then
                            MessageBox.Show("The folder " & libFolder & " could not be found. Installation exiting.", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Exit Sub
                        End If
                        Continue For
                    End If
                Next
                log.AppendLine("")
                log.AppendLine("**** Installtion complete, " & successful.ToString & " files installed, " & errors.ToString & " errors. ****")
                Try
                    ' The log sits next to the executable; a failure to write it is ignored.
                    File.WriteAllText(Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "JAB_Installation_Log.txt"), log.ToString())
                Catch
                End Try
                If quietMode = False Then
                    If MessageBox.Show(successful.ToString & " files installed. " & errors.ToString & " errors." & vbCrLf & " Would you like to view the installtion log?", "View Log", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = Windows.Forms.DialogResult.Yes Then
                        Try
                            Process.Start(Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "JAB_Installation_Log.txt"))
                        Catch
                            MessageBox.Show("The log could not be launched.", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If
                End If
                If errors > 0 Then
                    ' Rollback is offered only interactively, so a quiet run never undoes
                    ' anything, even with errors.
                    If quietMode = False AndAlso MessageBox.Show("Errors were encountered during the installation would you like to rollback the installation?", "Rollback", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                        ' The counters are reused so they count the files put back: a file that was
                        ' there before gets its old content back, a new one is deleted. Putting back
                        ' a duplicate path again does not throw and counts as a success.
                        errors = 0
                        successful = 0
                        log.AppendLine("")
                        log.AppendLine("**** Commencing Rollback " & Now.ToString & " ****")
                        For Each fil In writtenFiles
                            Try
                                ' Keep stored an entry under the full path of every recorded file,
                                ' so this lookup finds one.
                                Dim original As Byte() = originals(Path.GetFullPath(fil))
                                ' Nothing means no file existed before the install, so the file is
                                ' removed; otherwise the saved bytes are written back.
                                If original Is Nothing Then File.Delete(fil) Else File.WriteAllBytes(fil, original)
                                successful += 1
                            Catch
                                errors += 1
                            End Try
                        Next
                        log.AppendLine("**** Rollback complete, " & successful.ToString & " files uninstalled, " & errors.ToString & " errors. ****")
                        Try
                            ' The log is rewritten so it holds both the install and the rollback
                            ' sections.
                            File.WriteAllText(Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "JAB_Installation_Log.txt"), log.ToString())
                        Catch
                        End Try
                        MessageBox.Show("Rolback complete. " & successful.ToString & " files uninstalled. " & errors.ToString & " errors.", "Rollback", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Keeps what the path holds before its first overwrite, for the rollback, and returns the path.
    ''' </summary>
    Private Function Keep(ByVal fileName As String) As String
        ' Entries are keyed by full path so the same file reached by different spellings shares
        ' one entry.
        Dim fullName As String = Path.GetFullPath(fileName)
        ' Only the first call for a path saves anything, so later runtimes rewriting the same DLL
        ' keep the pre-install content; e.g. a.dll absent at the start stores Nothing on the first
        ' runtime, is skipped on the second, and is deleted on rollback.
        If Not originals.ContainsKey(fullName) Then originals(fullName) = If(File.Exists(fileName), File.ReadAllBytes(fileName), Nothing)
        Return fileName
    End Function

End Module
