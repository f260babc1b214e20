' Stand-in for the lab server that LabServerAPI calls, a host that can't be had here: a console program
' listening on 127.0.0.1 at the port given on its command line. It answers the proxy's nine SOAP 1.1
' document/literal calls by working on the WebLabServicesLS database that the experiment engine uses,
' reading and writing the SOAP envelope itself.
Option Strict Off
Option Explicit On

Imports System.Xml

Public Module LabServer
    Private Const NS As String = "http://ilab.example"
    Private Const SOAP_NS As String = "http://schemas.xmlsoap.org/soap/envelope/"

    Public Sub Main(ByVal args() As String)
        Dim listener As New System.Net.HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("Lab server stand-in listening on http://127.0.0.1:" & args(0) & "/")
        Do
            Dim context As System.Net.HttpListenerContext = listener.GetContext()
            Dim request As New XmlDocument
            request.Load(context.Request.InputStream)
            Dim method As String = context.Request.Headers("SOAPAction").Trim(""""c).Substring(NS.Length + 1)
            Dim envelope As New System.Text.StringBuilder
            Dim settings As New XmlWriterSettings
            settings.OmitXmlDeclaration = True
            Using writer As XmlWriter = XmlWriter.Create(envelope, settings)
                writer.WriteStartElement("soap", "Envelope", SOAP_NS)
                writer.WriteStartElement("soap", "Body", SOAP_NS)
                Try
                    Dim result As Object
                    Using db As New Npgsql.NpgsqlConnection("Host=/var/run/postgresql;Database=WebLabServicesLS;Username=" & Environment.UserName)
                        db.Open()
                        result = Answer(db, method, request.GetElementsByTagName(method, NS)(0), request.GetElementsByTagName("identifier", NS)(0))
                    End Using
                    writer.WriteStartElement(method & "Response", NS)
                    Dim root As New Serialization.XmlRootAttribute(method & "Result")
                    root.Namespace = NS
                    Dim serializer As New Serialization.XmlSerializer(result.GetType(), root)
                    serializer.Serialize(writer, result)
                Catch e As Exception
                    context.Response.StatusCode = 500
                    writer.WriteStartElement("soap", "Fault", SOAP_NS)
                    writer.WriteElementString("faultcode", "soap:Server")
                    writer.WriteElementString("faultstring", e.Message)
                End Try
            End Using
            Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(envelope.ToString())
            context.Response.ContentType = "text/xml; charset=utf-8"
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub

    Private Function Answer(ByVal db As Npgsql.NpgsqlConnection, ByVal method As String, ByVal message As XmlElement, ByVal identifier As XmlNode) As Object
        Dim experimentID As XmlElement = message("experimentID", NS)
        Dim spec As XmlElement = message("experimentSpecification", NS)
        Select Case method
            Case "GetLabStatus"
                Dim status As New LabStatus
                status.online = Command(db, "SELECT exp_eng_is_active FROM LSSystemConfig WHERE SetupID = '1'").ExecuteScalar()
                status.labStatusMessage = "The experiment engine is " & IIf(status.online, "active", "not active")
                Return status
            Case "GetEffectiveQueueLength"
                Return Estimate(db)
            Case "GetLabInfo"
                Return Command(db, "SELECT rpm_GetDefaultLabName()").ExecuteScalar()
            Case "GetLabConfiguration"
                Return experiment_engine.ExperimentControl.GetLabConfig()
            Case "Validate"
                Return Validation(spec.InnerText)
            Case "Submit"
                Dim report As New SubmissionReport
                report.experimentID = CInt(experimentID.InnerText)
                report.vReport = Validation(spec.InnerText)
                If report.vReport.accepted Then
                    Command(db, "INSERT INTO JobQueue (expID, exp, groups, provider_id) VALUES (@p0, @p1, @p2, COALESCE((SELECT BrokerID FROM Brokers WHERE BrokerName = @p3), 0))",
                            report.experimentID, spec.InnerText, message("userGroup", NS).InnerText, IIf(identifier Is Nothing, "", identifier.InnerText)).ExecuteNonQuery()
                End If
                report.wait = Estimate(db)
                Return report
            Case "Cancel"
                Return Command(db, "UPDATE JobQueue SET status = 5 WHERE expID = @p0 AND status = 1", CInt(experimentID.InnerText)).ExecuteNonQuery() > 0
            Case "GetExperimentStatus"
                Dim status As New LabExperimentStatus
                status.statusCode = Command(db, "SELECT status FROM JobQueue WHERE expID = @p0", CInt(experimentID.InnerText)).ExecuteScalar()
                Return status
            Case "RetrieveResult"
                Dim report As New ResultReport
                Using job As Npgsql.NpgsqlDataReader = Command(db, "SELECT status, expResult, errorMsg FROM JobQueue WHERE expID = @p0", CInt(experimentID.InnerText)).ExecuteReader()
                    If job.Read() Then
                        report.statusCode = job("status")
                        report.experimentResults = IIf(job.IsDBNull(1), Nothing, job("expResult"))
                        report.errorMessage = IIf(job.IsDBNull(2), Nothing, job("errorMsg"))
                    End If
                End Using
                Return report
        End Select
        Throw New NotSupportedException("unknown method " & method)
    End Function

    Private Function Command(ByVal db As Npgsql.NpgsqlConnection, ByVal sql As String, ByVal ParamArray values() As Object) As Npgsql.NpgsqlCommand
        Dim cmd As New Npgsql.NpgsqlCommand(sql, db)
        For index As Integer = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("p" & index, values(index))
        Next
        Return cmd
    End Function

    Private Function Validation(ByVal spec As String) As ValidationReport
        Dim report As New ValidationReport
        Dim result As String = experiment_engine.ExperimentSpecification.parseExperimentSpec(spec, New experiment_engine.ExperimentSpecification)
        report.accepted = result = experiment_engine.ExperimentEngine.SUCCESS
        If Not report.accepted Then report.errorMessage = result
        Return report
    End Function

    ' The waiting jobs, and their wait at the mean run time of the jobs done so far.
    Private Function Estimate(ByVal db As Npgsql.NpgsqlConnection) As WaitEstimate
        Dim wait As New WaitEstimate
        Using queue As Npgsql.NpgsqlDataReader = Command(db, "SELECT count(*) FILTER (WHERE status = 1)::int, count(*) FILTER (WHERE status = 1) * COALESCE(avg(extract(epoch FROM finished - started))::float8, 0) FROM JobQueue").ExecuteReader()
            queue.Read()
            wait.effectiveQueueLength = queue(0)
            wait.estWait = queue(1)
        End Using
        Return wait
    End Function
End Module
