' Combines several AssessmentHistoryFile objects into one view: it saves them all, tracks when a
' batch of file loads starts and finishes, and exposes a combined Assessments list and a lazily
' built History. Adding a file wires its load events, sets this manager as its Owner and loads it.
' Removing a file unwires it and drops assessments that no file in Files still lists. Removals
' requested on the combined Assessments or History are cancelled there and applied to each file
' instead, and _NoLoop suspends this redirection while the history is rebuilt.
Namespace Classes
Public Class AssessmentHistoryManager

    Public Event SaveBegin()
    Public Event SaveEnd()

    ''' <summary>
    ''' With UI on, the first file whose LastError is set stops the loop and its message is shown,
    ''' so later files stay unsaved. With UI off, every file is saved and errors are ignored.
    ''' SaveEnd is raised in every case.
    ''' </summary>
    Public Sub Save(Optional ByVal UI As Boolean = True)


        RaiseEvent SaveBegin()

        Try

            For Each f As AssessmentHistoryFile In Me.Files

                f.Save()

                If UI AndAlso Not f.LastError Is Nothing Then

                    Throw f.LastError

                End If

            Next

        Catch ex As Exception


            If UI Then

                MessageBox.Show("Errors were encountered while attemping to save the results." & vbNewLine & vbNewLine & ex.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Error)

            End If

        Finally

            RaiseEvent SaveEnd()

        End Try

    End Sub

    Public Event LoadBegin()
    Public Event LoadEnd()

    Private _NoLoop As Boolean = False
    Private _Loading As Boolean = False

    Private WithEvents _Files As New AssessmentHistoryFiles

    Public ReadOnly Property Files() As AssessmentHistoryFiles
        Get

            Return _Files

        End Get
    End Property

    Private WithEvents _Assessments As New AssessmentCollection

    Public ReadOnly Property Assessments() As AssessmentCollection
        Get

            If _Assessments Is Nothing Then

                ' Setting the WithEvents field attaches its Handles methods.
                _Assessments = New AssessmentCollection

            End If

            Return _Assessments

        End Get
    End Property

    ''' <summary>
    ''' Cache of the combined history. It is set to Nothing when files are added or removed or
    ''' history is removed, so the next read of History rebuilds it.
    ''' </summary>
    Private WithEvents _History As Assessment.HistoryCollection = Nothing

    Public ReadOnly Property History() As Assessment.HistoryCollection
        Get

            If _History Is Nothing Then

                ' While this is set, the before-removed handlers let changes through instead of
                ' redirecting them to the files.
                _NoLoop = True

                _History = New Assessment.HistoryCollection

                For Each f As AssessmentHistoryFile In Files

                    _History.AddRange(f.History.ToArray)

                Next

                _NoLoop = False

            End If

            Return _History

        End Get
    End Property

    Private Sub FilesFileAdded(ByVal f As AssessmentHistoryFile) Handles _Files.FileAdded

        ' Removing each handler before adding it keeps a single subscription even if the same file
        ' is added more than once.
        RemoveHandler f.LoadBegin, AddressOf File_LoadBegin
        AddHandler f.LoadBegin, AddressOf File_LoadBegin
        RemoveHandler f.LoadEnd, AddressOf File_LoadEnd
        AddHandler f.LoadEnd, AddressOf File_LoadEnd

        f.Owner = Me

        f.Load()

        _History = Nothing

    End Sub

    Private Sub FileRemoved(ByVal f As AssessmentHistoryFile) Handles _Files.FileRemoved

        RemoveHandler f.LoadBegin, AddressOf File_LoadBegin
        RemoveHandler f.LoadEnd, AddressOf File_LoadEnd


        ' Each assessment of the removed file leaves the combined list only when no file in Files
        ' lists its ID.
        For Each m As AssessmentMetadata In f.Assessments

            Dim HasOne As Boolean = False

            For Each cf As AssessmentHistoryFile In Files

                If Not cf.Assessments.FromGuid(m.ID) Is Nothing Then

                    HasOne = True

                    Exit For

                End If

            Next

            If Not HasOne Then

                Me.Assessments.Remove(Assessments.FromGuid(m.ID))

            End If

        Next

        _History = Nothing

    End Sub

    ''' <summary>
    ''' _Loading makes LoadBegin fire once per batch, however many files begin loading.
    ''' </summary>
    Private Sub File_LoadBegin()

        If Not _Loading Then

            RaiseEvent LoadBegin()

            _Loading = True

        End If

    End Sub

    ''' <summary>
    ''' LoadEnd fires and the batch closes only once every file in Files reports Loaded; with no
    ''' files it fires at once.
    ''' </summary>
    Private Sub File_LoadEnd()

        Dim allLoaded As Boolean = True

        For Each f As AssessmentHistoryFile In Files

            If Not f.Loaded Then

                allLoaded = False

                Exit For

            End If

        Next

        If allLoaded Then

            _Loading = False

            RaiseEvent LoadEnd()

        End If

    End Sub

    Private Sub HistoryBeforeHistoryAdded(ByVal a As Assessment.History, ByRef c As Boolean) Handles _History.BeforeHistoryAdded


    End Sub

    Private Sub HistoryBeforeHistoryRemoved(ByVal a As Assessment.History, ByRef c As Boolean) Handles _History.BeforeHistoryRemoved

        If _NoLoop Then

            Exit Sub

        End If

        ' Cancels the removal from the cached history and removes the entry from each file's
        ' history instead. It then clears the cache so the history is rebuilt from the files.
        c = True

        For Each f As AssessmentHistoryFile In Files

            f.History.Remove(a)

        Next

        _History = Nothing

    End Sub

    Private Sub AssessmentBeforeAssessmentAdded(ByVal a As Assessment, ByRef c As Boolean) Handles _Assessments.BeforeAssessmentAdded

    End Sub

    Private Sub AssessmentBeforeAssessmentRemoved(ByVal a As Assessment, ByRef c As Boolean) Handles _Assessments.BeforeAssessmentRemoved

        If _NoLoop Then

            Exit Sub

        End If

        ' The direct removal is cancelled and applied to every file by ID, then to this list
        ' without raising the event again.
        c = True

        For Each f As AssessmentHistoryFile In Files

            f.Assessments.Remove(f.Assessments.FromGuid(a.ID))

        Next

        _Assessments.Remove(a, False)

    End Sub

End Class
End Namespace
