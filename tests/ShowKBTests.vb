''' <summary>Runs the start script once and reads showKB.aspx over HTTP, as a browser does.</summary>
Public Class Site
    Implements IDisposable

    ''' <summary>
    ''' Four levels up from the test output folder, where start.sh and src live; every file path
    ''' below is built from this root.
    ''' </summary>
    Public ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))
    Private ReadOnly Server As Process
    Private ReadOnly Client As New HttpClient()

    Public Sub New()
        Server = Process.Start(Path.Combine(Root, "start.sh"))
        ' Polls the page every half second for up to two minutes, and fails early if the script
        ' exits, since the server cannot answer after that.
        Dim deadline As Date = Date.Now.AddMinutes(2)
        Do
            If Server.HasExited Then Throw New Exception("start.sh stopped")
            Try
                ' A refused connection surfaces from .Result as an AggregateException and is
                ' swallowed, so polling goes on; a non-success status also just retries.
                If Client.GetAsync("http://127.0.0.1:8080/showKB.aspx").Result.IsSuccessStatusCode Then Exit Do
            Catch ex As AggregateException
            End Try
            If Date.Now > deadline Then Throw New TimeoutException("the page did not answer")
            Threading.Thread.Sleep(500)
        Loop
    End Sub

    Public Function Page(ByVal query As String) As String
        Return Client.GetStringAsync("http://127.0.0.1:8080/showKB.aspx?" & query).Result
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill(True) ends the whole process tree, so a server started as a child of start.sh stops
        ' too.
        Server.Kill(True)
        Server.WaitForExit()
    End Sub
End Class

''' <summary>
''' The class fixture shares one Site across these tests, so the server starts once and every test
''' reads from the same Bin folder.
''' </summary>
Public Class ShowKBTests
    Implements IClassFixture(Of Site)

    Private ReadOnly Site As Site

    Public Sub New(ByVal site As Site)
        Me.Site = site
    End Sub

    <Fact>
    Public Sub ShowsTheArticleWithItsQuestionAndAnswer()
        Dim html As String = Site.Page("category=Email&type=Account&id=2")
        Assert.Contains("<b>Q. Why are my mails not sent?</b></font><br><br>Check the outgoing server name and port in Settings.", html)
    End Sub

    <Fact>
    Public Sub SaysNotAvailableForAnUnknownId()
        Assert.Contains("The requested knowledge base is not available!", Site.Page("category=Email&type=Account&id=9"))
    End Sub

    <Fact>
    Public Sub SaysCouldNotBeReadForAnArticleWithoutItsAnswer()
        Dim broken As String = Path.Combine(Site.Root, "src", "Bin", "Data_Broken.xml")
        ' A problemtype with no answer inside; the request below names category Broken to reach
        ' this Data_Broken.xml file.
        File.WriteAllText(broken, "<ProblemsData><problemtype type=""Account"" id=""1"" /></ProblemsData>")
        Try
            Assert.Contains("The requested knowledge base could not be read!", Site.Page("category=Broken&type=Account&id=1"))
        Finally
            File.Delete(broken)
        End Try
    End Sub

    <Fact>
    Public Sub ShowsNothingForACategoryWithNoFile()
        ' The test treats the absence of spanKB as nothing being shown.
        Assert.DoesNotContain("spanKB", Site.Page("category=None&type=Account&id=1"))
    End Sub

    <Fact>
    Public Sub ShowsNothingForACategoryThatClimbsOutOfBin()
        Dim outside As String = Path.Combine(Site.Root, "src", "Data_Outside.xml")
        File.Copy(Path.Combine(Site.Root, "src", "Bin", "Data_Email.xml"), outside, True)
        Try
            ' The category climbs out of Bin to src/Data_Outside.xml, a copy of the Email data
            ' that holds id 2.
            Assert.DoesNotContain("spanKB", Site.Page("category=/../../Data_Outside&type=Account&id=2"))
        Finally
            File.Delete(outside)
        End Try
    End Sub

    <Fact>
    Public Sub FindsATypeWithAnApostrophe()
        ' The apostrophe is sent raw and the space as %20.
        Assert.Contains("Q. How do I add a second mailbox?", Site.Page("category=Email&type=Owner's%20mailbox&id=1"))
    End Sub
End Class
