' Runs measurement jobs for an HP3562A analyzer lab. Main polls a SQL Server job queue, LoadJob
' claims a job and logs the lab configuration that GetLabConfig builds, and runExperiment hands
' the spec to an ExperimentEngine, which drives the instrument over VISA/GPIB. parseResults turns
' the instrument's carriage-return separated reply into magnitude, phase and frequency lists in
' expEngine.expResult. Those lists are written as an experimentResult XML document and stored with
' qm_FinishJob, or jobError records a failure. RunLocal takes the same route for one
' caller-supplied spec and returns the XML instead of storing it. The methods share module-level
' state (the connection conWebLabLS, the instrument handles and the current job ID), so
' GetCurrentSystemSpecs and then CreateResource must run before a job.
Imports VisaComLib
Imports BASICFORMATTEDIOLib


Public Module ExperimentControl

    ''' <summary>
    ''' Shared connection opened by Main or RunLocal; every query outside GetLabConfig runs on it,
    ''' so the job methods require it to be open.
    ''' </summary>
    Dim conWebLabLS As System.Data.SqlClient.SqlConnection
    ''' <summary>
    ''' ID of the job being run; LoadJob fills it through its ByRef parameter, and runExperiment,
    ''' jobError and Notify read it.
    ''' </summary>
    Private strExpID As String
    Private strWarningMsg As String
    Private listItem As String      'holds individual result data (magnitude, phase, frequency)
    Private listUnits As String     'holds the units
    Private rm As AgilentRMLib.SRMCls
    ''' <summary>
    ''' Session opened by CreateResource; HP3562A wraps it for formatted I/O, and both are handed to
    ''' each new ExperimentEngine.
    ''' </summary>
    Private HP3562A_session As VisaComLib.IMessage
    Private HP3562A As VisaComLib.FormattedIO488
    Private HP3562A_GPIBBusAddr As String
    Private HP3562A_visaName As String
    Private HP3562A_isPresent As Boolean
    ''' <summary>
    ''' Set from exp_eng_is_active by GetCurrentSystemSpecs; Main runs queued jobs only while it is
    ''' True, while RunLocal only logs it.
    ''' </summary>
    Private expEngIsActive As Boolean
    Private xmlExpSpec As System.Xml.XmlDocument
    Private xmlTemp As System.Xml.XmlDocument
    ''' <summary>
    ''' Recreated for every run; parseResults reads and fills its expResult, so it must be assigned
    ''' before parseResults is called.
    ''' </summary>
    Dim expEngine As experiment_engine.ExperimentEngine

    ''' <summary>
    ''' Opens the instrument session named by HP3562A_visaName, so GetCurrentSystemSpecs must run
    ''' first. Any error jumps to EndSubroutine and is only logged, and the caller carries on. If
    ''' Open fails, HP3562A is a fresh object with no IO assigned, and HP3562A_session keeps its
    ''' earlier value, which is Nothing on the first call.
    ''' </summary>
    Private Sub CreateResource()
        On Error GoTo EndSubroutine
        Debug.WriteLine("Creating resources...")
        rm = New AgilentRMLib.SRMCls
        HP3562A = New BASICFORMATTEDIOLib.FmtdIOCls
        Debug.WriteLine("Opening session " & HP3562A_visaName)
        ' The omitted argument takes the library's default access mode, and 2000 is passed as the
        ' open timeout.
        HP3562A_session = rm.Open(HP3562A_visaName, , 2000, "")
        ' Binds the formatted-I/O object to the session, so reads and writes through HP3562A reach
        ' the analyzer.
        HP3562A.IO = HP3562A_session
        Exit Sub

EndSubroutine:
        'something failed 
        Debug.WriteLine("failed")
    End Sub


    'Servlet entry point
    Sub RunLocal(ByVal strXMLExpSpec As String, ByVal expRoutineURI As String, ByRef strXMLExpResult As String)

        ' Single-spec entry: the routine runs whether or not exp_eng_is_active is set, and the
        ' result XML comes back through strXMLExpResult without touching the job queue.
        conWebLabLS = New System.Data.SqlClient.SqlConnection("data source=localhost;database=WebLabServicesLS;Integrated Security=SSPI")
        conWebLabLS.Open()
        GetCurrentSystemSpecs()

        ' The configuration is loaded first because CreateResource opens the session by the VISA
        ' name just read.
        CreateResource()
        Debug.WriteLine("System vars loaded: HP3562A=" & HP3562A_GPIBBusAddr & ", ExpEng is active? " & expEngIsActive)

        ' A routine failure surfaces as an exception here, after the connection is closed. Nothing
        ' is written to the job queue on this path.
        Try
            runLocalExperiment(strXMLExpSpec, expRoutineURI, strXMLExpResult)
        Finally
            conWebLabLS.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Redirects Console output, which Main uses for its job messages, to the caller's writer.
    ''' Main's loop ends only through an exception, so this call blocks the calling thread.
    ''' </summary>
    Public Sub GUIEntry(ByRef uiTextWriter As System.IO.TextWriter)
        System.Console.SetOut(uiTextWriter)
        Main()
    End Sub

    ''' <summary>
    ''' Opens the shared connection and runs qm_RecoverJobs once, then polls the queue. For each
    ''' waiting job it reloads the configuration and the instrument session, then loads and runs the
    ''' job if the engine is marked active. It waits 1000 ms after each empty or inactive check.
    ''' </summary>
    Sub Main()

        Dim blnRun As Boolean
        Dim objThisPieceOfEssTeeEll As System.Data.SqlClient.SqlCommand
        Dim strQuery As String
        Dim strExpSpec As String
        Dim strIsJobInQueue As String

        conWebLabLS = New System.Data.SqlClient.SqlConnection("data source=localhost;database=WebLabServicesLS;Integrated Security=SSPI")
        conWebLabLS.Open()
        Debug.AutoFlush = True


        'Starting msgs
        Dim timeStarted As Date = TimeOfDay

        System.Console.WriteLine("********************************************************************")
        System.Console.WriteLine("  Experiment engine started on " & DateString() & " at " & TimeOfDay())
        System.Console.WriteLine("********************************************************************" & vbCrLf)


        strQuery = "EXEC qm_RecoverJobs;"
        objThisPieceOfEssTeeEll = New System.Data.SqlClient.SqlCommand(strQuery, conWebLabLS)
        objThisPieceOfEssTeeEll.ExecuteNonQuery()


        blnRun = True
        While blnRun


            Debug.WriteLine("InitExecLoop Entered")

            strQuery = "SELECT dbo.qm_CheckQueue();"
            objThisPieceOfEssTeeEll = New System.Data.SqlClient.SqlCommand(strQuery, conWebLabLS)
            ' The scalar is converted to a string, and only the exact text TRUE counts as a
            ' waiting job.
            strIsJobInQueue = objThisPieceOfEssTeeEll.ExecuteScalar()

            Debug.WriteLine("queue checked: result=" & strIsJobInQueue)


            If strIsJobInQueue = "TRUE" Then

                ' Reread for every job, so changes in LSSystemConfig, such as the active flag or
                ' VISA name, apply from the next job on without a restart.
                GetCurrentSystemSpecs()

                CreateResource()
                Debug.WriteLine("System vars loaded: HP3562A=" & HP3562A_GPIBBusAddr & ", ExpEng is active? " & expEngIsActive)

                'Check whether it is active and which experiments to run.
                If expEngIsActive = True Then

                    ' Main passes the module field strExpID ByRef, so LoadJob sets the ID that
                    ' runExperiment, jobError and Notify use afterwards.
                    LoadJob(strExpID, strExpSpec)
                    System.Console.WriteLine("Job Loaded: ID=" & strExpID & " on " & DateString & " at " & TimeOfDay)

                    strWarningMsg = ""
                    ' runExperiment stores the outcome itself, through qm_FinishJob or jobError,
                    ' so nothing more is written here.
                    runExperiment(strExpSpec)
                    System.Console.WriteLine("Job " & strExpID & " completed on " & DateString & " at " & TimeOfDay & vbCrLf)
                Else
                    ' If engine is not active, wait a second
                    System.Console.WriteLine("Experiment Engine is not currently set to active on the database")
                    ' While the engine is inactive, the waiting job is left in the queue and found
                    ' again on a later pass once the flag is set.
                    Debug.WriteLine("preparing to sleep for 1 sec." & System.DateTime.Now)

                    System.Threading.Thread.Sleep(1000) 'wait w/o taking CPU cycles. 
                    Debug.WriteLine("waking..." & System.DateTime.Now)
                End If

            Else
                ' No job in the queue, wait before checking again
                Debug.WriteLine("preparing to sleep for 5 sec." & System.DateTime.Now)

                System.Threading.Thread.Sleep(1000) 'wait w/o taking CPU cycles. 
                Debug.WriteLine("waking..." & System.DateTime.Now)

            End If

        End While

    End Sub

    ''' <summary>
    ''' Reads the row for SetupID 1 from LSSystemConfig into the module fields. If no row comes
    ''' back, the fields keep their earlier values, so a missing row does not switch the engine off.
    ''' </summary>
    Private Sub GetCurrentSystemSpecs()

        Debug.WriteLine("Getting current system specs...")

        Dim strQuery As String
        Dim objThisPieceOfEssTeeEll As System.Data.SqlClient.SqlCommand
        Dim objCurrentConfig As System.Data.SqlClient.SqlDataReader

        strQuery = "SELECT HP3562A_BusAddr, VISA_Name, HP3562A_present, exp_eng_is_active FROM LSSystemConfig WHERE SetupID = '1';"

        objThisPieceOfEssTeeEll = New System.Data.SqlClient.SqlCommand(strQuery, conWebLabLS)
        objCurrentConfig = objThisPieceOfEssTeeEll.ExecuteReader(System.Data.CommandBehavior.SingleRow)

        If objCurrentConfig.Read Then
            HP3562A_GPIBBusAddr = objCurrentConfig("HP3562A_BusAddr")
            HP3562A_visaName = objCurrentConfig("VISA_Name")
            HP3562A_isPresent = objCurrentConfig("HP3562A_present")

            ' The column value is compared as text; only a value whose string form is True, as a
            ' bit column's true value is, makes the engine active.
            If objCurrentConfig("exp_eng_is_active") = "True" Then
                expEngIsActive = True
            Else
                expEngIsActive = False
            End If
        End If
        objCurrentConfig.Close()
        Debug.WriteLine("Retrieved " & HP3562A_visaName & " at bus address " & HP3562A_GPIBBusAddr)

    End Sub


    ''' <summary>
    ''' Same steps as runExperiment, with three differences: the routine URL comes from the caller,
    ''' a failed routine throws instead of calling jobError, and the XML is returned through
    ''' strXMLExpResult rather than written to the database.
    ''' </summary>
    Sub runLocalExperiment(ByRef strExpSpec As String, ByRef strExperimentRoutineURL As String, ByRef strXMLExpResult As String)

        expEngine = New ExperimentEngine(HP3562A, HP3562A_session)
        Dim strError As String
        Dim expRoutineResult As String
        ' expRoutineResult receives the instrument's raw reply; any returned text other than
        ' SUCCESS is treated as an error message.
        strError = expEngine.runExperimentRoutine(strExpSpec, strExperimentRoutineURL, expRoutineResult)
        If strError <> "SUCCESS" Then
            Throw New Exception("expEngine.runExperimentRoutine failed: " & strError)
        End If


        'parse results
        parseResults(expRoutineResult)

        'Formatting the result string
        Dim dataCollection As System.Xml.XmlAttributeCollection
        strXMLExpResult = "<?xml version=""1.0"" encoding=""utf-8"" ?>" & vbCrLf
        strXMLExpResult &= "<experimentResult"
        ' The result root copies each attribute of the routine's root, with experimentRoutine
        ' replaced by experimentResult in its value; for example, a value ending in
        ' experimentRoutine.xsd becomes experimentResult.xsd.
        dataCollection = expEngine.expRoutine.headerAttributeCollection

        Dim headerAttr As System.Xml.XmlAttribute
        Dim headerAttrValue As String
        For Each headerAttr In dataCollection
            headerAttrValue = headerAttr.InnerXml

            headerAttrValue = headerAttrValue.Replace("experimentRoutine", "experimentResult")
            strXMLExpResult = strXMLExpResult & " " & headerAttr.Name & "=""" & headerAttrValue & """"

        Next

        strXMLExpResult &= ">" & vbCrLf


        'Convert to XML
        Dim freqEnum As System.Collections.IEnumerator
        Dim magEnum As System.Collections.IEnumerator
        Dim phaseEnum As System.Collections.IEnumerator
        Dim freqItem As Double
        Dim magItem As Double
        Dim phaseItem As Double

        ' Each vector is written as one comma-separated list. The enumerator reads one item ahead:
        ' after Current is taken, MoveNext decides whether a comma follows, so 10, 20, 30 becomes
        ' 10,20,30 with no trailing comma. The loop assumes at least one item, because on an empty
        ' list the first MoveNext fails and Current throws. Numbers are converted by & in the
        ' current culture's format.
        strXMLExpResult &= "<datavector name=""frequency"" units=""Hz"">"
        freqEnum = expEngine.expResult.frequency.GetEnumerator
        freqEnum.MoveNext()
        Do
            freqItem = freqEnum.Current
            If freqEnum.MoveNext() Then
                strXMLExpResult &= freqItem & ","
            Else
                strXMLExpResult &= freqItem
                Exit Do
            End If
        Loop
        strXMLExpResult &= "</datavector>" & vbCrLf

        ' Same look-ahead pattern as the frequency vector, applied to the dB magnitudes.
        strXMLExpResult &= "<datavector name=""magnitude"" units=""dB"">"
        magEnum = expEngine.expResult.magnitude.GetEnumerator
        magEnum.MoveNext()
        Do
            magItem = magEnum.Current
            If magEnum.MoveNext() Then
                strXMLExpResult &= magItem & ","
            Else
                strXMLExpResult &= magItem
                Exit Do
            End If
        Loop
        strXMLExpResult &= "</datavector>" & vbCrLf

        ' Same pattern again, applied to the phases in degrees.
        strXMLExpResult &= "<datavector name=""phase"" units=""deg"">"
        phaseEnum = expEngine.expResult.phase.GetEnumerator
        phaseEnum.MoveNext()
        Do
            phaseItem = phaseEnum.Current
            If phaseEnum.MoveNext() Then
                strXMLExpResult &= phaseItem & ","
            Else
                strXMLExpResult &= phaseItem
                Exit Do
            End If
        Loop
        strXMLExpResult &= "</datavector>" & vbCrLf

        strXMLExpResult &= "</experimentResult>"


    End Sub

    ''' <summary>
    ''' Runs one loaded job and records it through qm_FinishJob with errorBit 1 on routine failure
    ''' or an unreadable reply, or 0 on success.
    ''' </summary>
    Private Sub runExperiment(ByRef strExpSpec As String)

        Dim dataCollection As System.Xml.XmlAttributeCollection

        Dim objThisPieceOfEssTeeEll As System.Data.SqlClient.SqlCommand
        Dim strQuery As String

        ' The routine URL is looked up from the default lab's name on every run, so a change in
        ' the database applies to the next job.
        strQuery = "SELECT dbo.rpm_GetDefaultLabName();"
        objThisPieceOfEssTeeEll = New System.Data.SqlClient.SqlCommand(strQuery, conWebLabLS)
        Dim strLabName As String = objThisPieceOfEssTeeEll.ExecuteScalar()

        strQuery = "SELECT dbo.rpm_GetLabURL(@LabName);"
        objThisPieceOfEssTeeEll = New System.Data.SqlClient.SqlCommand(strQuery, conWebLabLS)
        objThisPieceOfEssTeeEll.Parameters.Add("@LabName", strLabName)
        Dim strExperimentRoutineURL As String = objThisPieceOfEssTeeEll.ExecuteScalar
        ' A fresh engine for each job, built on the handles CreateResource just opened.
        expEngine = New ExperimentEngine(HP3562A, HP3562A_session)
        Dim strError As String
        Dim expRoutineResult As String
        strError = expEngine.runExperimentRoutine(strExpSpec, strExperimentRoutineURL, expRoutineResult)
        If strError <> "SUCCESS" Then
            ' jobError records the job as failed with errorBit 1 and closes the instrument
            ' session; no result XML is built.
            jobError("expEngine.runExperimentRoutine failed: " & strError)
            Exit Sub
        End If


        'parse results and save to database, FinishJob w/o Error
        Try
            ' A malformed reply, such as a non-numeric sample count or too few fields, makes
            ' parseResults throw. That is recorded here as a job error instead of escaping to
            ' Main.
            parseResults(expRoutineResult)
        Catch ex As Exception
            jobError("parseResults failed: " & ex.Message)
            Exit Sub
        End Try

        'Formatting the result string
        Dim strXMLResult As String
        ' Builds the same document as runLocalExperiment, except that it ends with a line break.
        strXMLResult = "<?xml version=""1.0"" encoding=""utf-8"" ?>" & vbCrLf
        strXMLResult &= "<experimentResult"
        dataCollection = expEngine.expRoutine.headerAttributeCollection

        Dim headerAttr As System.Xml.XmlAttribute
        Dim headerAttrValue As String
        For Each headerAttr In dataCollection
            headerAttrValue = headerAttr.InnerXml

            headerAttrValue = headerAttrValue.Replace("experimentRoutine", "experimentResult")
            strXMLResult = strXMLResult & " " & headerAttr.Name & "=""" & headerAttrValue & """"

        Next

        strXMLResult &= ">" & vbCrLf


        'Convert to XML
        Dim freqEnum As System.Collections.IEnumerator
        Dim magEnum As System.Collections.IEnumerator
        Dim phaseEnum As System.Collections.IEnumerator
        Dim freqItem As Double
        Dim magItem As Double
        Dim phaseItem As Double

        strXMLResult &= "<datavector name=""frequency"" units=""Hz"">"
        freqEnum = expEngine.expResult.frequency.GetEnumerator
        freqEnum.MoveNext()
        Do
            freqItem = freqEnum.Current
            If freqEnum.MoveNext() Then
                strXMLResult &= freqItem & ","
            Else
                strXMLResult &= freqItem
                Exit Do
            End If
        Loop
        strXMLResult &= "</datavector>" & vbCrLf

        strXMLResult &= "<datavector name=""magnitude"" units=""dB"">"
        magEnum = expEngine.expResult.magnitude.GetEnumerator
        magEnum.MoveNext()
        Do
            magItem = magEnum.Current
            If magEnum.MoveNext() Then
                strXMLResult &= magItem & ","
            Else
                strXMLResult &= magItem
                Exit Do
            End If
        Loop
        strXMLResult &= "</datavector>" & vbCrLf

        strXMLResult &= "<datavector name=""phase"" units=""deg"">"
        phaseEnum = expEngine.expResult.phase.GetEnumerator
        phaseEnum.MoveNext()
        Do
            phaseItem = phaseEnum.Current
            If phaseEnum.MoveNext() Then
                strXMLResult &= phaseItem & ","
            Else
                strXMLResult &= phaseItem
                Exit Do
            End If
        Loop
        strXMLResult &= "</datavector>" & vbCrLf

        strXMLResult &= "</experimentResult>" & vbCrLf

        Debug.WriteLine(strXMLResult)


        'Write results to DB
        strQuery = "EXEC qm_FinishJob @expID, @expResult, @errorMsg, @errorBit"
        ' Stores the XML under the current strExpID with errorBit 0, the success marker, where
        ' jobError sends 1.
        objThisPieceOfEssTeeEll = New System.Data.SqlClient.SqlCommand(strQuery, conWebLabLS)
        objThisPieceOfEssTeeEll.Parameters.Add("@expID", strExpID)
        objThisPieceOfEssTeeEll.Parameters.Add("@expResult", strXMLResult)
        objThisPieceOfEssTeeEll.Parameters.Add("@errorMsg", strWarningMsg)
        objThisPieceOfEssTeeEll.Parameters.Add("@errorBit", "0")
        objThisPieceOfEssTeeEll.ExecuteNonQuery()

        ' Reached only after the result row has been written.
        Notify()

    End Sub

    ''' <summary>
    ''' Tells the engine's console that the current job's result is stored.
    ''' </summary>
    Private Sub Notify()
        System.Console.WriteLine("Job " & strExpID & ": result stored")
    End Sub


    'This subroutine parses the results from the experiment 
    'and convert everything to dB
    Private Function parseResults(ByRef strResult As String) As Object

        Dim strResultArray() As String
        Dim numSamplesPerSweep As Integer       'convert integer string into integer
        Dim index As Integer                    'for iterators
        Dim sampleCountIndex As Integer         'field that holds the number of data points
        Dim point As Integer                    'X coordinates 
        Dim endOfSamples As Integer             'location of string when samples end
        Dim beginningOfSamples As Integer       'location of string when samples begin
        Dim returnVal As Object

        Dim point_val As Double
        Dim real_val As Double
        Dim imag_val As Double
        Dim mag_val As Double
        Dim mag_db As Double
        Dim phase_val As Double
        Dim resolution As Double
        Dim numPointsPerSwp As Integer
        ' Indexes into the split reply. The sample count sits at field 3.
        sampleCountIndex = 3
        endOfSamples = 66
        beginningOfSamples = 56
        point_val = 0               'default value
        endOfSamples = 44
        ' beginningOfSamples is 67 from here on, so the pair for index i is read from fields 67 +
        ' 2i and 68 + 2i; index 1, for example, uses fields 69 and 70.
        beginningOfSamples = 67

        ' Splits only on carriage returns; field k of the reply is strResultArray(k), counting
        ' from 0.
        strResultArray = strResult.Split(ControlChars.Cr)
        ' Field 3 holds the sample count per sweep.
        numSamplesPerSweep = CInt(strResultArray(sampleCountIndex))
        ' The Select blocks below read measurementMode, frequencySpan and startFrequency from
        ' expEngine.expResult, so runExperimentRoutine must already have filled them on this same
        ' expEngine. The new lists replace any earlier contents, with capacity set to the sample
        ' count.
        expEngine.expResult.dataPoints = numSamplesPerSweep
        expEngine.expResult.frequency = New System.Collections.ArrayList(numSamplesPerSweep)
        expEngine.expResult.magnitude = New System.Collections.ArrayList(numSamplesPerSweep)
        expEngine.expResult.phase = New System.Collections.ArrayList(numSamplesPerSweep)

        ' set the resolution according to the measurement mode
        Select Case expEngine.expResult.measurementMode
            ' Only Swept sets resolution = (N - 1) / frequencySpan. Example: N = 401 and span
            ' 4 give resolution 100.
            Case ExperimentEngine.ExperimentResult.MEASMODE_LINEAR
                ' FFT
            Case ExperimentEngine.ExperimentResult.MEASMODE_LOG
                ' Band
            Case ExperimentEngine.ExperimentResult.MEASMODE_SWEPTSINE
                ' Swept
                resolution = (numSamplesPerSweep - 1) / expEngine.expResult.frequencySpan
        End Select

        ' A reply needs at least 2N + 67 fields. With N = 401 that is 869, and fewer make the
        ' array index throw; N = 0 skips the loop and leaves all three lists empty.
        For index = 0 To numSamplesPerSweep - 1
            'loop to add all values to the arraylist
            real_val = CDbl(strResultArray(beginningOfSamples + index * 2))
            imag_val = CDbl(strResultArray(beginningOfSamples + index * 2 + 1))
            ' Example: real 3 and imaginary 4 give magnitude 5, and 20 × log10(5) is about 13.98
            ' dB. A zero pair gives Log10(0), which is negative infinity rather than an error.
            mag_val = Math.Sqrt(Math.Pow(real_val, 2) + Math.Pow(imag_val, 2))
            mag_db = 20 * Math.Log10(mag_val) 'from dBV to dB
            expEngine.expResult.magnitude.Add(mag_db)

            ' Atan2 keeps the quadrant, so the degrees fall between −180 and 180; real 3 and
            ' imaginary 4 give about 53.13 degrees.
            phase_val = Math.Atan2(imag_val, real_val) ' results returned in radians
            phase_val = phase_val * 180 / Math.PI ' convert to deg
            expEngine.expResult.phase.Add(phase_val)

            ' In swept mode the exponent grows by 1 every resolution points, and the last index N
            ' − 1 reaches startFrequency × 10^frequencySpan, so the span counts decades. With
            ' start 10, N = 401 and span 4, index 0 gives 10, index 100 gives 100 and index 400
            ' gives 100000.
            Select Case expEngine.expResult.measurementMode
                Case ExperimentEngine.ExperimentResult.MEASMODE_LINEAR
                    ' FFT
                Case ExperimentEngine.ExperimentResult.MEASMODE_LOG
                    ' Band
                Case ExperimentEngine.ExperimentResult.MEASMODE_SWEPTSINE
                    ' Swept
                    point_val = expEngine.expResult.startFrequency * 10 ^ (index / resolution)
            End Select

            expEngine.expResult.frequency.Add(point_val)

        Next

        ' Callers ignore the return value; the parsed data lives in expEngine.expResult.
        Return returnVal
    End Function

    'This subroutine loads the job specification details from the database,
    'marking it as loaded so that another experiment engine running on a 
    'a different machine won't pick it up
    Private Sub LoadJob(ByRef strExpID As String, ByRef strExpSpec As String)

        Dim strQuery As String


        Dim objThisPieceOfEssTeeEll As System.Data.SqlClient.SqlCommand
        Dim objExpSpecification As System.Data.SqlClient.SqlDataReader
        ' Only the first row of qm_LoadJob's result is read; it supplies expID, exp, groups and
        ' provider_id.
        strQuery = "EXEC qm_LoadJob;"
        objThisPieceOfEssTeeEll = New System.Data.SqlClient.SqlCommand(strQuery, conWebLabLS)
        objExpSpecification = objThisPieceOfEssTeeEll.ExecuteReader(System.Data.CommandBehavior.SingleRow)

        Dim strGroupName As String
        Dim intProviderID As Integer
        Dim rpmClassID As Integer
        Dim rpmGroupID As Integer

        ' With no row, strExpID and strExpSpec keep the values the caller passed in, while
        ' strGroupName stays Nothing and intProviderID 0 for the lookups below.
        If objExpSpecification.Read Then
            ' Because Main passes the module field, this assignment updates the ID that
            ' runExperiment and jobError use later.
            strExpID = objExpSpecification.Item("expID")
            strExpSpec = objExpSpecification.Item("exp")

            ' now get the class and group in a case it needs to log configuration at execution
            strGroupName = objExpSpecification.Item("groups")
            intProviderID = objExpSpecification.Item("provider_id")
        End If

        objExpSpecification.Close()


        ' Before we log the configuration, we need to get the appropriate class id
        ' We need to check which of the two following cases this falls into:
        ' Case 1: the instance is accesses as a function of the group to which a user belongs (within given broker)
        ' Case 2: The instance is accessed as a function of the broker for which a user with a broker ID is authenticated with

        ' Get the group id 
        strQuery = "SELECT dbo.rpm_GetGroupID(@BrokerID, @GroupName);"
        objThisPieceOfEssTeeEll = New System.Data.SqlClient.SqlCommand(strQuery, conWebLabLS)
        objThisPieceOfEssTeeEll.Parameters.Add("@BrokerID", intProviderID)
        objThisPieceOfEssTeeEll.Parameters.Add("@GroupName", strGroupName)

        ' ExecuteScalar returns the first column of the first row; a value of 0 or below selects
        ' the broker-based lookup.
        rpmGroupID = objThisPieceOfEssTeeEll.ExecuteScalar()

        If rpmGroupID > 0 Then              ' if this is a real group
            ' Case 1 applies
            strQuery = "SELECT ClassID FROM dbo.rpm_GroupIsMemberOf(@groupID);"

            objThisPieceOfEssTeeEll = New System.Data.SqlClient.SqlCommand(strQuery, conWebLabLS)
            objThisPieceOfEssTeeEll.Parameters.Add("@groupID", rpmGroupID)
            ' ExecuteScalar keeps only the first ClassID when the group belongs to several
            ' classes; the broker branch behaves the same way.
            rpmClassID = objThisPieceOfEssTeeEll.ExecuteScalar()
        Else
            ' Case 2 applies
            strQuery = "SELECT ClassID FROM dbo.rpm_BrokerIsMemberOf(@brokerID);"

            objThisPieceOfEssTeeEll = New System.Data.SqlClient.SqlCommand(strQuery, conWebLabLS)
            objThisPieceOfEssTeeEll.Parameters.Add("@brokerID", intProviderID)
            rpmClassID = objThisPieceOfEssTeeEll.ExecuteScalar()

        End If

        strQuery = "SELECT dbo.rpm_GetDefaultLabName();"
        objThisPieceOfEssTeeEll = New System.Data.SqlClient.SqlCommand(strQuery, conWebLabLS)
        Dim strLabName As String = objThisPieceOfEssTeeEll.ExecuteScalar()

        ' Store a snapshot of the className and groupLabel in case that information
        ' is removed from the system later
        strQuery = "EXEC qm_LogConfigAtExec @expID, @labConfiguration;"
        objThisPieceOfEssTeeEll = New System.Data.SqlClient.SqlCommand(strQuery, conWebLabLS)
        objThisPieceOfEssTeeEll.Parameters.Add("@expID", strExpID)
        ' GetLabConfig fetches the routine spec from the lab URL while this job is being loaded;
        ' if the spec cannot be loaded it returns Nothing.
        Dim strCurrentLabConfig = GetLabConfig()
        objThisPieceOfEssTeeEll.Parameters.Add("@labConfiguration", strCurrentLabConfig)
        objThisPieceOfEssTeeEll.ExecuteNonQuery()



    End Sub

    ''' <summary>
    ''' Records the current strExpID as failed, with an empty result, errorBit 1 and the given
    ''' message, then tries to close the instrument session. It needs strExpID and an open
    ''' conWebLabLS.
    ''' </summary>
    Public Sub jobError(ByVal strErrMsg As String)

        Dim objThisPieceOfEssTeeEll As System.Data.SqlClient.SqlCommand
        Dim strQuery As String

        strQuery = "EXEC qm_FinishJob @expID, @expResults, @errorMsg, @errorBit"
        objThisPieceOfEssTeeEll = New System.Data.SqlClient.SqlCommand(strQuery, conWebLabLS)
        objThisPieceOfEssTeeEll.Parameters.Add("@expID", strExpID)
        objThisPieceOfEssTeeEll.Parameters.Add("@expResults", "")
        objThisPieceOfEssTeeEll.Parameters.Add("@errorMsg", strErrMsg)
        objThisPieceOfEssTeeEll.Parameters.Add("@errorBit", "1")
        objThisPieceOfEssTeeEll.ExecuteNonQuery()

        Debug.WriteLine("Job Error: " & strErrMsg)

        Try
            ' Any exception, for example from a session that never opened, is swallowed, so
            ' jobError never fails on the close.
            HP3562A_session.Close()
            Debug.WriteLine("HP3562A already initialized")

        Catch

        End Try

    End Sub

    ' Function for creating the XML representation of the applet
    Public Function GetLabConfig() As String

        ' We are constructing the xml string
        ' Only get the the xml for each measurement that points at a GPIB instrument
        Dim conLabConfig As New System.Data.SqlClient.SqlConnection("data source=localhost;database=WebLabServicesLS;Integrated Security=SSPI")
        ' Uses its own connection, closed again before the HTTP fetch, so it works whether or not
        ' conWebLabLS is open.
        conLabConfig.Open()


        Dim strQuery As String
        Dim objThisPieceOfEssTeeEll As System.Data.SqlClient.SqlCommand
        strQuery = "SELECT dbo.rpm_GetDefaultLabName();"
        objThisPieceOfEssTeeEll = New System.Data.SqlClient.SqlCommand(strQuery, conLabConfig)
        Dim strLabName As String = objThisPieceOfEssTeeEll.ExecuteScalar()

        strQuery = "SELECT dbo.rpm_GetLabURL(@LabName);"
        objThisPieceOfEssTeeEll = New System.Data.SqlClient.SqlCommand(strQuery, conLabConfig)
        objThisPieceOfEssTeeEll.Parameters.Add("@LabName", strLabName)
        Dim strExperimentRoutineURL As String = objThisPieceOfEssTeeEll.ExecuteScalar

        conLabConfig.Close()

        ' Using the URL we can fetch the experimentRoutine Spec and extract the interesting
        ' parts

        Dim objHTTPRequest As System.Net.HttpWebRequest
        Dim objHTTPResponse As System.Net.HttpWebResponse
        Dim xmlReader As System.Xml.XmlTextReader
        Dim xmlValReader As System.Xml.XmlValidatingReader
        Dim xmlDocument As New System.Xml.XmlDocument
        Dim xmlNode As System.Xml.XmlNode
        Dim strExperimentRoutine As String
        Dim e As System.Exception
        Dim sr As System.IO.StreamReader

        ' read the document
        xmlReader = New System.Xml.XmlTextReader(strExperimentRoutineURL)
        xmlValReader = New System.Xml.XmlValidatingReader(xmlReader)
        Try
            ' A load or validation failure jumps to EndSub, which closes the reader. GetLabConfig
            ' is never assigned on that path, so the function returns Nothing.
            xmlDocument.Load(xmlValReader)
        Catch e
            GoTo EndSub
        End Try


        ' Takes the document's first child node and treats it as the experimentRoutine root; its
        ' attributes and children drive everything below.
        xmlNode = xmlDocument.SelectSingleNode("child::node()")


        ' start the header
        Dim headerString As String
        headerString = "<?xml version=""1.0"" encoding=""utf-8"" ?>" & vbCrLf
        headerString &= "<labConfiguration"

        ' copy the header of the experimentRoutine
        ' to the labConfiguration but change the name
        Dim dataCollection As System.Xml.XmlAttributeCollection
        dataCollection = xmlNode.Attributes
        Dim headerAttr As System.Xml.XmlAttribute
        Dim headerAttrValue As String
        ' Copies each root attribute with experimentRoutine replaced by labConfiguration in its
        ' value, the same renaming the result document uses.
        For Each headerAttr In dataCollection
            headerAttrValue = headerAttr.InnerXml

            headerAttrValue = headerAttrValue.Replace("experimentRoutine", "labConfiguration")
            headerString &= " " & headerAttr.Name & "=""" & headerAttrValue & """"

        Next

        headerString &= ">" & vbCrLf


        'Convert to XML
        Dim node As System.Xml.XmlNode
        Dim labAttrib As System.Xml.XmlAttribute
        Dim specVersionAttrib As System.Xml.XmlAttribute
        Dim offlineLab As String

        labAttrib = xmlNode.Attributes("lab")
        specVersionAttrib = xmlNode.Attributes("specversion")

        ' get all of the children
        For Each node In xmlNode.ChildNodes
            ' description and imageURL are copied with their inner markup unchanged. Root children
            ' with names other than the four checked here are dropped.
            If node.Name = "description" Then
                headerString &= "<description>" & node.InnerXml & "</description>" & vbCrLf
            ElseIf node.Name = "imageURL" Then
                headerString &= "<imageURL>" & node.InnerXml & "</imageURL>" & vbCrLf
            ElseIf node.Name = "offlineData" Then

                Dim offLabel As String
                Dim offLabUrl As String

                ' Rebuilds offlineData from its lab attribute and its label and resultsURL
                ' children only; any other child is left out, and a missing one makes the access
                ' throw.
                offlineLab = node.Attributes("lab").InnerXml
                offLabel = node("label").InnerXml
                offLabUrl = node("resultsURL").InnerXml         ' change here if element

                headerString &= "<offlineData lab=""" & offlineLab & """>" & vbCrLf
                headerString &= "<label>" & offLabel & "</label>" & vbCrLf
                headerString &= "<resultsURL>" & offLabUrl & "</resultsURL>" & vbCrLf

                headerString &= "</offlineData>" & vbCrLf

            ElseIf node.Name = "measurement" Then
                Dim measurementAttrib As System.Xml.XmlAttribute
                Dim measurementChildNode As System.Xml.XmlNode
                Dim inputNode As System.Xml.XmlNode
                Dim userEdit As System.Xml.XmlAttribute
                Dim userEditInput As System.Xml.XmlAttribute
                Dim userEditUnits As System.Xml.XmlAttribute
                ' Measurement element - recurse through each measurement element
                ' For each child element, get the measurement type and save it
                For Each measurementChildNode In node.ChildNodes
                    measurementAttrib = measurementChildNode.Attributes("name")

                    ' Find the children that are userEditable and generate those
                    For Each inputNode In measurementChildNode.ChildNodes
                        ' Every node at this level must carry userEditable, and the editable ones
                        ' must also carry name and units, because a missing attribute is Nothing
                        ' and reading InnerXml from it throws. Only the exact lowercase text true
                        ' counts as editable.
                        userEdit = inputNode.Attributes("userEditable")
                        If userEdit.InnerXml = "true" Then
                            userEditInput = inputNode.Attributes("name")
                            headerString &= "<input name=""" & userEditInput.InnerXml & """ "
                            userEditUnits = inputNode.Attributes("units")
                            headerString &= "units=""" & userEditUnits.InnerXml & """>" & vbCrLf

                            ' loop to get the children
                            Dim nextNode As System.Xml.XmlElement
                            ' Copies each child as a flat element with its inner markup; a child
                            ' named value holding 5, for example, is written as <value>5</value>.
                            ' Children are cast to XmlElement, so a comment or text node here
                            ' throws.
                            For Each nextNode In inputNode.ChildNodes
                                headerString &= "<" & nextNode.Name & ">" & nextNode.InnerXml & "</" & nextNode.Name & ">" & vbCrLf
                            Next

                            headerString &= "</input>" & vbCrLf
                        End If
                    Next
                Next

            End If
        Next

        headerString &= "</labConfiguration>" & vbCrLf


        ' Assigned only here, so a string is returned only after every node has been processed.
        GetLabConfig = headerString

EndSub:
        ' Reached on both the success and the load-failure path, closing the underlying reader in
        ' each case.
        xmlReader.Close()

    End Function


End Module
