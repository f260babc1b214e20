Option Strict Off
Option Explicit On

Imports Xunit

Public Class EngineTests
    Public Sub New()
        ' xUnit builds a new instance for each test, so every test starts with an empty JobQueue,
        ' the engine flag cleared and VISA_Name set to the one resource that SRMCls.Open accepts.
        Lab.Sql("DELETE FROM JobQueue; UPDATE LSSystemConfig SET exp_eng_is_active = false, VISA_Name = 'GPIB0::17::INSTR'")
    End Sub

    <Fact>
    Public Sub WindowRunsQueuedJobsInTurnAndStoresResults()
        ' Creating the window clicks Run, and disposing it clicks Exit. Once the window is gone,
        ' the test expects exp_eng_is_active to be false again.
        Using window As New Lab.EngineWindow
            Assert.True(window.WaitFor("Experiment engine started"))
            ' Lab.Sql returns the first column of the first row, so this reads the single flag,
            ' which starting the engine is expected to set.
            Assert.True(Lab.Sql("SELECT exp_eng_is_active FROM LSSystemConfig"))
            Lab.Queue(1, Lab.Spec(100, 10000, 200))
            ' The spec is an unclosed element, so parsing it fails. Job 2 is expected to end with
            ' errorBit 1 rather than stop the queue.
            Lab.Queue(2, "<experimentSpecification>")
            Assert.True(window.WaitFor("Job 2 completed"))
            ' Address 18 makes SRMCls.Open throw, so job 5 is expected to fail on the instrument,
            ' with errorBit 1, yet still be reported as completed.
            Lab.Sql("UPDATE LSSystemConfig SET VISA_Name = 'GPIB0::18::INSTR'")
            Lab.Queue(5, Lab.Spec(100, 10000, 200))
            Assert.True(window.WaitFor("Job 5 completed"))
            ' (?s) lets .* span lines. The pattern requires that job 1's result was stored before
            ' job 2 was loaded, which means the jobs run one at a time in queue order.
            Assert.Matches("(?s)Job Loaded: ID=1 .*Job 1: result stored.*Job Loaded: ID=2 ", window.Text)
        End Using
        Assert.False(Lab.Sql("SELECT exp_eng_is_active FROM LSSystemConfig"))
        Assert.Equal(0, Lab.Sql("SELECT errorBit FROM JobQueue WHERE expID = 1"))
        Assert.StartsWith("<?xml version=""1.0"" encoding=""utf-8"" ?>" & vbCrLf & "<experimentResult lab=""6.302 Frequency Response""", Lab.Sql("SELECT expResult FROM JobQueue WHERE expID = 1"))
        Assert.Contains("<input name=""start frequency"" units=""HZ"">", Lab.Sql("SELECT labConfiguration FROM JobQueue WHERE expID = 1"))
        Assert.Equal(1, Lab.Sql("SELECT errorBit FROM JobQueue WHERE expID = 2"))
        Assert.StartsWith("expEngine.runExperimentRoutine failed: experiment specification is not well-formed", Lab.Sql("SELECT errorMsg FROM JobQueue WHERE expID = 2"))
        Assert.Equal(1, Lab.Sql("SELECT errorBit FROM JobQueue WHERE expID = 5"))
    End Sub

    <Fact>
    Public Sub InactiveEngineLeavesJobsWaiting()
        Using window As New Lab.EngineWindow
            Assert.True(window.WaitFor("Experiment engine started"))
            ' The flag is cleared after the engine has started. The engine is expected to notice
            ' on its next poll and leave job 3 waiting at status 1.
            Lab.Sql("UPDATE LSSystemConfig SET exp_eng_is_active = false")
            Lab.Queue(3, Lab.Spec(100, 10000, 200))
            Assert.True(window.WaitFor("Experiment Engine is not currently set to active on the database"))
        End Using
        Assert.Equal(1, Lab.Sql("SELECT status FROM JobQueue WHERE expID = 3"))
    End Sub

    <Fact>
    Public Sub JobLeftLoadedRunsAfterRestart()
        Lab.Queue(4, Lab.Spec(100, 10000, 200))
        ' Status 2 marks job 4 as already loaded before any engine runs. A freshly started engine
        ' is expected to pick it up and finish it with status 3.
        Lab.Sql("UPDATE JobQueue SET status = 2")
        Using window As New Lab.EngineWindow
            Assert.True(window.WaitFor("Job 4 completed"))
        End Using
        Assert.Equal(3, Lab.Sql("SELECT status FROM JobQueue WHERE expID = 4"))
    End Sub

    <Fact>
    Public Sub RunLocalComputesResultFromSpecAndRoutine()
        Dim console As New System.IO.StringWriter
        ' The console is captured because the spec's AO2 input of 2.5 is expected to reach
        ' DaqBoard.AnalogOutputs.Write, which prints one line per update.
        System.Console.SetOut(console)
        Dim quiet As String = Nothing, loud As String = Nothing
        experiment_engine.ExperimentControl.RunLocal(Lab.Spec(20, 2000, 100), Lab.RoutineURL, quiet)
        experiment_engine.ExperimentControl.RunLocal(Lab.Spec(20, 2000, 400), Lab.RoutineURL, loud)

        Dim result As New System.Xml.XmlDocument
        result.LoadXml(quiet)
        Assert.Equal("experimentResult.xsd", result.DocumentElement.GetAttribute("schema"))
        Dim frequency() As String = result.SelectSingleNode("//datavector[@name='frequency']").InnerText.Split(","c)
        Assert.Equal(20, CDbl(frequency(0)))
        ' This is compared to 6 decimal places because the last sweep point is computed, not
        ' copied, and may carry rounding.
        Assert.Equal(2000, CDbl(frequency(frequency.Length - 1)), 6)
        ' Source levels 100 and 400 differ by a factor of 4, and the response is proportional to
        ' the level. So the first magnitude in dB should rise by 20·log10(4), about 12.04.
        Assert.Equal(Magnitudes(quiet)(0) + 20 * Math.Log10(4), Magnitudes(loud)(0), 6)
        Assert.Contains("AO2 = 2.5 V", console.ToString())
    End Sub

    Private Function Magnitudes(ByVal xmlResult As String) As Double()
        Dim result As New System.Xml.XmlDocument
        result.LoadXml(xmlResult)
        Return Array.ConvertAll(result.SelectSingleNode("//datavector[@name='magnitude']").InnerText.Split(","c), AddressOf Double.Parse)
    End Function

    <Theory>
    <InlineData("<experimentSpecification>", "", "experiment specification is not well-formed")>
    <InlineData("", "/nowhere/routine.xml", "experiment routine '/nowhere/routine.xml' could not be read")>
    Public Sub RunLocalReportsWhatFailed(ByVal spec As String, ByVal routineURL As String, ByVal reason As String)
        Dim result As String = Nothing
        ' The second case also has an empty spec and still expects the routine error, so the
        ' routine must be read, and fail, before the spec is parsed.
        Dim failure As Exception = Assert.ThrowsAny(Of Exception)(Sub() experiment_engine.ExperimentControl.RunLocal(spec, IIf(routineURL = "", Lab.RoutineURL, routineURL), result))
        Assert.StartsWith("expEngine.runExperimentRoutine failed: " & reason, failure.Message)
    End Sub

    <Fact>
    Public Sub SpecReplacesOnlyUserEditableDefaults()
        Dim routine As New experiment_engine.ExperimentRoutine
        Dim spec As New experiment_engine.ExperimentSpecification
        ' ExperimentEngine.SUCCESS is expected to be the literal "SUCCESS".
        Assert.Equal("SUCCESS", experiment_engine.ExperimentRoutine.parseExperimentRoutine(routine, Lab.RoutineURL))
        Assert.Equal("SUCCESS", experiment_engine.ExperimentSpecification.parseExperimentSpec("<experimentSpecification><input name=""sweep rate"">9</input><input name=""start frequency"">50</input></experimentSpecification>", spec))
        experiment_engine.ExperimentRoutine.completeExperimentRoutine(routine, spec)

        ' Values are keyed by option name alone, so if two functions share an option name, the
        ' later function's value wins.
        Dim values As New Hashtable
        For Each expFunction As experiment_engine.ExperimentRoutine.ExperimentFunction In routine.measOpers
            For Each expOption As experiment_engine.ExperimentRoutine.ExperimentOption In expFunction.options
                values(expOption.name) = expOption.defaultValue
            Next
        Next
        ' The spec names "sweep rate" = 9, yet it keeps "1", so that option must not be
        ' userEditable. "start frequency" becomes 50, and "stop frequency", which the spec does
        ' not name, keeps its default of 100000.
        Assert.Equal("1", values("sweep rate"))
        Assert.Equal("50", values("start frequency"))
        Assert.Equal("100000", values("stop frequency"))
    End Sub
End Class
