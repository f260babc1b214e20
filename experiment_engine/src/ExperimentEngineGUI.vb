' A Windows Forms window that runs the experiment on a background thread and shows that thread's
' text output in a text box. Pressing Run creates a synchronized writer over a string buffer and
' starts two threads. The experiment thread sets exp_eng_is_active to 1 in LSSystemConfig, then
' passes the writer to ExperimentControl.GUIEntry. The UI thread copies the buffer into the text
' box once a second. Closing the form sets the flag back to 0 and aborts both threads.
Option Strict Off
Option Explicit On

Imports System.Threading
Public Class ExperimentEngineGUI

    <STAThread()> _
    Shared Sub Main()
        Application.Run(New ExperimentEngineGUI)
    End Sub

    Private uiTextWriter As IO.TextWriter
    Private uiText As IO.StringWriter
    Dim closeRequested As Boolean = False

    ''' <summary>
    ''' Each thread object is created once with the form, and a Thread can be started only once, so
    ''' Run must not start them again.
    ''' </summary>
    Private experimentThread As New System.Threading.Thread(AddressOf ExperimentProcedure)
    Private updateUIThread As New System.Threading.Thread(AddressOf UpdateUIProcedure)

    Private Sub btnRun_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRun.Click
        ' Disabling the button keeps a second click from calling Start on threads that are already
        ' started, which would throw.
        btnRun.Enabled = False
        ' The writer is created before either thread starts because both threads use it. Each of its
        ' writes holds its own lock, which the UI thread takes to read the text.
        uiText = New IO.StringWriter
        uiTextWriter = IO.TextWriter.Synchronized(uiText)
        experimentThread.Start()
        updateUIThread.Start()
    End Sub

    Private Sub UpdateUIProcedure()
        While True
            ' The text box is set on the UI thread.
            txtOut.Invoke(New MethodInvoker(Sub()
                                                SyncLock uiTextWriter
                                                    txtOut.Text = uiText.ToString
                                                End SyncLock
                                            End Sub))
            ' The text box refreshes about once a second, and the loop has no exit of its own, so
            ' it ends only when the form aborts this thread.
            System.Threading.Thread.Sleep(1000)
        End While
    End Sub

    Private Sub ExperimentProcedure()
        'Mark the experiment engine active.
        Dim scDB As New System.Data.SqlClient.SqlConnection("data source=localhost;database=WebLabServicesLS;Integrated Security=SSPI")
        scDB.Open()
        Dim strCmd As String = "UPDATE LSSystemConfig SET exp_eng_is_active = '1';"
        Dim dbCmd As New System.Data.SqlClient.SqlCommand(strCmd, scDB)
        Dim dbReader As System.Data.SqlClient.SqlDataReader
        ' ExecuteScalar runs the UPDATE, and its returned value is not used.
        dbCmd.ExecuteScalar()
        scDB.Close()

        ExperimentControl.GUIEntry(uiTextWriter)

    End Sub

    Private Sub ExperimentEngineGUI_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        'Mark the experiment engine inactive.
        Dim scDB As New System.Data.SqlClient.SqlConnection("data source=localhost;database=WebLabServicesLS;Integrated Security=SSPI")
        scDB.Open()
        Dim strCmd As String = "UPDATE LSSystemConfig SET exp_eng_is_active = '0';"
        Dim dbCmd As New System.Data.SqlClient.SqlCommand(strCmd, scDB)
        Dim dbReader As System.Data.SqlClient.SqlDataReader
        dbCmd.ExecuteScalar()
        scDB.Close()

        experimentThread.Abort()
        updateUIThread.Abort()
    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub
End Class
