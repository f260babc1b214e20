Option Strict Off
Option Explicit On

' Calls each method of LabServerAPI once against the lab server at the URL given on the command line,
' as broker "ServiceBroker" of group "Students", and prints what comes back.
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
        Console.WriteLine("GetExperimentStatus: " & lab.GetExperimentStatus(experimentID).statusCode)
        Dim result As ResultReport = lab.RetrieveResult(experimentID)
        Console.WriteLine("RetrieveResult: status " & result.statusCode & " " & result.errorMessage & vbCrLf & result.experimentResults)
        Console.WriteLine("Cancel: " & lab.Cancel(experimentID))
    End Sub
End Module
