Option Strict Off
Option Explicit On

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

' The lab's database, and the engine's window driven as a user would.
Friend Module Lab
    Public Function Sql(ByVal statement As String, ByVal ParamArray values() As Object) As Object
        Using db As New Npgsql.NpgsqlConnection("Host=/var/run/postgresql;Database=WebLabServicesLS;Username=" & Environment.UserName)
            db.Open()
            Dim command As New Npgsql.NpgsqlCommand(statement, db)
            For index As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("p" & index, values(index))
            Next
            Return command.ExecuteScalar()
        End Using
    End Function

    Public Function RoutineURL() As String
        ' If several labs are flagged IsDefault, the first row returned is used.
        Return Sql("SELECT LabURL FROM Labs WHERE IsDefault")
    End Function

    Public Sub Queue(ByVal expID As Integer, ByVal spec As String)
        ' No status is given, so the table's default applies. The tests expect a newly queued job
        ' to wait at status 1.
        Sql("INSERT INTO JobQueue (expID, exp, groups, provider_id) VALUES (@p0, @p1, 'Students', 1)", expID, spec)
    End Sub

    Public Function Spec(ByVal startHz As Integer, ByVal stopHz As Integer, ByVal levelMV As Integer) As String
        ' levelMV fills "source level", and AO2 is always 2.5, which the console check in
        ' RunLocalComputesResultFromSpecAndRoutine relies on.
        Return "<experimentSpecification><input name=""start frequency"">" & startHz & "</input><input name=""stop frequency"">" & stopHz & "</input><input name=""source level"">" & levelMV & "</input><input name=""AO2"">2.5</input></experimentSpecification>"
    End Function

    Public Class EngineWindow
        Implements IDisposable
        Public ReadOnly form As New experiment_engine.ExperimentEngineGUI

        Public Sub New()
            form.Show()
            ' Looking a control up by its key searches only the form's direct children, so btnRun,
            ' txtOut and btnExit must sit directly on the form.
            CType(form.Controls("btnRun"), System.Windows.Forms.Button).PerformClick()
        End Sub

        Public ReadOnly Property Text() As String
            Get
                Return form.Controls("txtOut").Text
            End Get
        End Property

        ' Lets the window run until its text holds what is awaited, 30 s at most.
        Public Function WaitFor(ByVal awaited As String) As Boolean
            Dim deadline As Date = Now.AddSeconds(30)
            ' The form runs on this same thread, so DoEvents must pump its messages for txtOut to
            ' change. The final check after the loop still counts text that arrives right at the
            ' deadline.
            While Not Text.Contains(awaited) And Now < deadline
                System.Windows.Forms.Application.DoEvents()
                System.Threading.Thread.Sleep(100)
            End While
            Return Text.Contains(awaited)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Clicking Exit, as a user would, is expected to stop the engine and clear
            ' exp_eng_is_active.
            CType(form.Controls("btnExit"), System.Windows.Forms.Button).PerformClick()
        End Sub
    End Class
End Module
