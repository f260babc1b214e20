Option Strict Off
Option Explicit On

' Calls each method of LabServerAPI once against the lab server at the URL given on the command line,
' as broker "ServiceBroker" of group "Students", and prints what comes back; while the lab is online,
' GetExperimentStatus is asked again until the submitted job is done.
Module Example
    Sub Main(ByVal args() As String)
        Dim lab As New LabServerAPI
        lab.Url = args(0)
        lab.AuthHeaderValue = New AuthHeader
        lab.AuthHeaderValue.identifier = "ServiceBroker"
        lab.AuthHeaderValue.passKey = "example"
        Dim experimentID As Integer = CInt(DateTime.Now.Ticks \ 10000000 Mod 1000000000)
        Dim spec As String = "<experimentSpecification><input name=""start frequency"">100</input><input name=""stop frequency"">10000</input></experimentSpecification>"

        Dim status As LabStatus = lab.GetLabStatus()
        Console.WriteLine("GetLabStatus: online=" & status.online & ", " & status.labStatusMessage)
        Console.WriteLine("GetLabInfo: " & lab.GetLabInfo())
        Console.WriteLine("GetLabConfiguration: " & lab.GetLabConfiguration("Students"))
        Dim validation As ValidationReport = lab.Validate(spec, "Students")
        Console.WriteLine("Validate: accepted=" & validation.accepted & " " & validation.errorMessage)
        Dim submission As SubmissionReport = lab.EndSubmit(lab.BeginSubmit(experimentID, spec, "Students", 0, Nothing, Nothing))
        Console.WriteLine("Submit (Begin/End): experiment " & submission.experimentID & " accepted=" & submission.vReport.accepted & ", queue " & submission.wait.effectiveQueueLength & ", wait " & submission.wait.estWait & " s")
        Dim wait As WaitEstimate = lab.GetEffectiveQueueLength("Students", 0)
        Console.WriteLine("GetEffectiveQueueLength: " & wait.effectiveQueueLength & ", wait " & wait.estWait & " s")
        ' While the lab is online, waits for the engine to finish the job (status 3 or 4), 30 s at most.
        Dim statusCode As Integer = lab.GetExperimentStatus(experimentID).statusCode
        For second As Integer = 1 To 30
            If Not status.online Or statusCode >= 3 Then Exit For
            System.Threading.Thread.Sleep(1000)
            statusCode = lab.GetExperimentStatus(experimentID).statusCode
        Next
        Console.WriteLine("GetExperimentStatus: " & statusCode)
        Dim result As ResultReport = lab.RetrieveResult(experimentID)
        Console.WriteLine("RetrieveResult: status " & result.statusCode & " " & result.errorMessage & vbCrLf & result.experimentResults)
        Console.WriteLine("Cancel: " & lab.Cancel(experimentID))
    End Sub
End Module
