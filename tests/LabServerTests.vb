Option Strict Off
Option Explicit On

Imports Xunit

''' <summary>
''' Integration tests that run the lab server on port 18081 in a shared background thread and drive
''' it through a client proxy. Before each test, the constructor empties JobQueue and marks the
''' experiment engine inactive, so each test starts with an empty queue and the lab offline. The
''' tests submit, cancel, validate and retrieve jobs by ID, then check the status codes that result.
''' </summary>
Public Class LabServerTests
    ''' <summary>
    ''' Shared, so one server thread serves every test instance and is started only by the first
    ''' constructor that finds it not running.
    ''' </summary>
    Private Shared ReadOnly server As New System.Threading.Thread(Sub() LabServer.Main({"18081"}))
    Private ReadOnly client As New LabServerAPI

    Public Sub New()
        Lab.Sql("DELETE FROM JobQueue; UPDATE LSSystemConfig SET exp_eng_is_active = false")
        If Not server.IsAlive Then
            server.IsBackground = True
            server.Start()
            ' Gives the server time to start listening before the first request is made.
            System.Threading.Thread.Sleep(500)
        End If
        client.Url = "http://127.0.0.1:18081/"
        client.AuthHeaderValue = New AuthHeader
        ' Each call sends this identifier in its auth header.
        client.AuthHeaderValue.identifier = "ServiceBroker"
    End Sub

    <Fact>
    Public Sub SubmittedJobIsRunByTheEngineAndItsResultRetrieved()
        Using window As New Lab.EngineWindow
            Dim report As SubmissionReport = client.Submit(11, Lab.Spec(100, 10000, 200), "Students", 0)
            Assert.True(report.vReport.accepted)
            Assert.True(window.WaitFor("Job 11 completed"))
        End Using
        Assert.Equal(3, client.GetExperimentStatus(11).statusCode)
        Dim result As ResultReport = client.RetrieveResult(11)
        Assert.Equal(3, result.statusCode)
        Assert.Contains("<experimentResult lab=""6.302 Frequency Response""", result.experimentResults)
    End Sub

    <Fact>
    Public Sub JobWaitsWhileEngineIsInactiveUntilCancelled()
        Assert.False(client.GetLabStatus().online)
        ' With the engine inactive, the accepted job stays queued, so the queue length is 1 and
        ' the status is 1.
        Assert.True(client.EndSubmit(client.BeginSubmit(12, Lab.Spec(100, 10000, 200), "Students", 0, Nothing, Nothing)).vReport.accepted)
        Assert.Equal(1, client.GetEffectiveQueueLength("Students", 0).effectiveQueueLength)
        Assert.Equal(1, client.GetExperimentStatus(12).statusCode)
        Assert.True(client.Cancel(12))
        ' Cancelling job 12 again returns False, and the queue drops back to 0.
        Assert.False(client.Cancel(12))
        Assert.Equal(0, client.GetEffectiveQueueLength("Students", 0).effectiveQueueLength)
        ' Setting the engine active is what makes GetLabStatus report online.
        Lab.Sql("UPDATE LSSystemConfig SET exp_eng_is_active = true")
        Assert.True(client.GetLabStatus().online)
    End Sub

    <Fact>
    Public Sub MalformedSpecIsNotAcceptedAndLabIsNamed()
        Dim report As ValidationReport = client.Validate("<experimentSpecification>", "Students")
        Assert.False(report.accepted)
        Assert.StartsWith("experiment specification is not well-formed", report.errorMessage)
        Assert.False(client.Submit(13, "<experimentSpecification>", "Students", 0).vReport.accepted)
        ' A rejected submission leaves job 13 with status 0, not the queued status 1 seen for job
        ' 12.
        Assert.Equal(0, client.GetExperimentStatus(13).statusCode)
        Assert.Equal("6.302 Frequency Response", client.GetLabInfo())
        Assert.Contains("<labConfiguration lab=""6.302 Frequency Response""", client.GetLabConfiguration("Students"))
    End Sub
End Class
