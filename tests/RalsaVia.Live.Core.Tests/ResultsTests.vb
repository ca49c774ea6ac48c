Imports System.IO
Imports RalsaVia.Classes

''' <summary>Results files (AssessmentHistoryFile, AssessmentHistoryManager) against the results server stand-in.</summary>
Public Class ResultsTests
    Implements IDisposable

    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "results-" & Guid.NewGuid.ToString)
    Private ReadOnly Server As ResultsServer.Server
    Private ReadOnly Url As String

    Public Sub New()
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        Server = New ResultsServer.Server(Root, port)
        Server.Start()
        Url = "http://127.0.0.1:" & port & "/"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Stop()
        Directory.Delete(Root, True)
    End Sub

    ''' <summary>A results document holding the given assessments and histories.</summary>
    Private Shared Function Results(ParamArray items As Object()) As String
        Return "<LiveContentResults><Assessments>" & String.Concat(items.OfType(Of Assessment).Select(Function(a) a.ToXML)) & "</Assessments><History>" &
            String.Concat(items.OfType(Of Assessment.History).Select(Function(h) h.ToXML)) & "</History></LiveContentResults>"
    End Function

    ''' <summary>
    ''' Directory mode on the server: sets/&lt;set&gt;/&lt;set&gt;.tlc and one results file each.
    ''' Without lessons the .tlc holds no assessment. Returns each set's history.
    ''' </summary>
    Private Function MakeSets(Optional ByVal lessons As Boolean = True) As Assessment.History()
        Dim r As New List(Of Assessment.History)
        For Each s In {"Math", "Art"}
            Directory.CreateDirectory(Path.Combine(Root, "sets", s))
            Dim a As New Assessment With {.Name = s}
            If lessons Then a.Save(Path.Combine(Root, "sets", s, s & ".tlc")) Else File.WriteAllText(Path.Combine(Root, "sets", s, s & ".tlc"), Results())
            r.Add(New Assessment.History(a.ID))
            File.WriteAllText(Path.Combine(Root, "sets", s, "one.xml"), Results(r.Last))
        Next
        Return r.ToArray
    End Function

    Private Shared Function Loaded(ByVal f As String) As AssessmentHistoryFile
        Dim r As New AssessmentHistoryFile(f)
        r.Load()
        Return r
    End Function

    <Fact>
    Public Sub LoadsLocallyAndOverHttpInEachMode()
        Dim a As New Assessment
        Dim h As New Assessment.History(a.ID)
        File.WriteAllText(Path.Combine(Root, "r.xml"), Results(a, h))
        For Each f In {Path.Combine(Root, "r.xml"), Url & "r.xml", Url & "r.php", Url & "r.wml", Url & "r.asp"}
            Dim r = Loaded(f)
            Assert.Equal(a.ID, r.Assessments.Single.ID)
            Assert.Equal(h.ID, r.History.Single.ID)
        Next
        ' Metadata is removed by its ID, whichever instance names it.
        Dim byID = Loaded(Path.Combine(Root, "r.xml"))
        byID.Assessments.Remove(New AssessmentMetadata(a.ID, 0))
        Assert.Empty(byID.Assessments)
        MakeSets()
        Dim d As New AssessmentHistoryFile(Url & "sets.asp")
        AddHandler d.ChooseHistory, Sub(sender As Object, ByRef choices As Dictionary(Of String, List(Of String))) choices.Remove("Art")
        d.Load()
        Assert.Equal("Math", d.Assessments.Single.ToAssessment.Name)
        Assert.Equal(d.Assessments.Single.ID, d.History.Single.Assessment)
    End Sub

    <Fact>
    Public Sub SavesLocallyAndUploadsInPartsWithCommitAndRetries()
        Dim a As New Assessment With {.Overview = New String("o"c, 200000)}
        Dim f As New AssessmentHistoryFile(Path.Combine(Root, "local.xml"))
        f.Assessments.Add(a)
        f.History.Add(New Assessment.History(a.ID))
        f.Save()
        ' A plain .xml refuses the POST; the .asp, .php and .wml scripts are tried in turn.
        f.SaveAs(Url & "retry.xml")
        Assert.True(Threading.SpinWait.SpinUntil(Function() Server.Requests.Contains("POST /retry.wml Update"), 60000))
        Assert.Equal("POST /retry.xml Update", Server.Requests(0))
        Assert.True(Server.Requests.Where(Function(r) r = "POST /retry.asp Part&Type").Count >= 2)
        Assert.Contains("POST /retry.asp Update&Code", Server.Requests)
        For Each n In {"local.xml", "retry.xml"}
            Dim r = Loaded(Path.Combine(Root, n))
            Assert.Equal(200000, r.Assessments.Single.ToAssessment.Overview.Length)
            Assert.Equal(a.ID, r.History.Single.Assessment)
        Next
        ' After a directory load each source goes back to its own URL; an emptied one is deleted.
        ' A loaded lesson cannot be stamped again without the key, so these sets hold history only.
        Dim sets = MakeSets(False)
        Dim d = Loaded(Url & "sets.asp")
        ' Saved to a local file, every set's items go into that one file; Save returns after the last upload.
        d.SaveAs(Path.Combine(Root, "all.xml"))
        Assert.Equal(2, Loaded(Path.Combine(Root, "all.xml")).History.Count)
        d.History.Remove(d.History.Single(Function(h) h.ID = sets(1).ID))
        d.Save()
        Assert.Null(d.LastError)
        Assert.False(File.Exists(Path.Combine(Root, "sets", "Art", "one.xml")))
        Assert.Single(Loaded(Path.Combine(Root, "sets", "Math", "one.xml")).History)
        ' An upload the server refuses is reported, until a save succeeds. An .xml upload is refused
        ' once its .asp, .php and .wml retries are all refused too (a folder stands in the way).
        d.SaveAs(Url & "refused.htm")
        Assert.IsType(Of Net.WebException)(d.LastError)
        d.SaveAs(d.Filename)
        Assert.Null(d.LastError)
        Directory.CreateDirectory(Path.Combine(Root, "refused.xml"))
        f = New AssessmentHistoryFile(Url & "refused.xml")
        f.Save()
        Assert.IsType(Of Net.WebException)(f.LastError)
        Assert.Contains("POST /refused.wml Update", Server.Requests)
    End Sub

    <Fact>
    Public Sub ManagerMergesFilesRemovesAndSaves()
        Dim a1 As New Assessment, a2 As New Assessment, a3 As New Assessment, a4 As New Assessment
        File.WriteAllText(Path.Combine(Root, "one.xml"), Results(a1, a4, New Assessment.History(a1.ID)))
        File.WriteAllText(Path.Combine(Root, "two.xml"), Results(a2, a3, New Assessment.History(a2.ID)))
        Dim m As New AssessmentHistoryManager, events As New List(Of String)
        AddHandler m.LoadBegin, Sub() events.Add("LoadBegin")
        AddHandler m.LoadEnd, Sub() events.Add("LoadEnd")
        AddHandler m.SaveBegin, Sub() events.Add("SaveBegin")
        AddHandler m.SaveEnd, Sub() events.Add("SaveEnd")
        m.Files.Add(New AssessmentHistoryFile(Path.Combine(Root, "one.xml")))
        m.Files.Add(New AssessmentHistoryFile(Path.Combine(Root, "two.xml")))
        Assert.Equal(4, m.Assessments.Count)
        Assert.Equal(2, m.History.Count)
        m.Files.Remove(m.Files(1))
        Assert.Equal({a1.ID, a4.ID}, m.Assessments.Select(Function(a) a.ID))
        m.Assessments.Remove(m.Assessments.FromGuid(a4.ID))
        Assert.Equal(a1.ID, m.Assessments.Single.ID)
        ' A loaded lesson's licence reads "Invalid" and cannot be stamped without the key: the save is
        ' refused, the file records the error and holds no complete document.
        m.Save(False)
        Assert.NotNull(m.Files(0).LastError)
        Assert.DoesNotContain("</LiveContentResults>", File.ReadAllText(Path.Combine(Root, "one.xml")))
        Assert.Equal("LoadBegin LoadEnd LoadBegin LoadEnd SaveBegin SaveEnd", String.Join(" ", events))
    End Sub
End Class
