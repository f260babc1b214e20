Option Strict Off
Option Explicit On

Imports System.Math
Imports System.Threading
Imports VisaComLib

''' <summary>
''' Runs one experiment per call: parses the routine and spec, then drives the analyzer and analog
''' outputs until data is read back.
''' </summary>
Public Class ExperimentEngine
    Public Const SUCCESS As String = "SUCCESS"

    Private HP3562A As FormattedIO488
    Private HP3562A_session As IMessage

    Public expRoutine As New ExperimentRoutine
    Public expSpec As New ExperimentSpecification
    Public expResult As New ExperimentResult

    ''' <summary>
    ''' Initializes a new instance of the <see cref="ExperimentEngine" /> class.
    ''' </summary>
    ''' <param name="refHP3562A">The ref HP3562 A.</param>
    ''' <param name="refHP3562A_session">The ref HP3562 A_session.</param>
    Public Sub New(ByRef refHP3562A As FormattedIO488, ByRef refHP3562A_session As IMessage)
        ' Only the references are kept, so closeSession closes the same session object the caller
        ' passed in.
        HP3562A = refHP3562A
        HP3562A_session = refHP3562A_session


    End Sub

#Region "Setup Methods"
    ''' <summary>
    ''' Parses the experiment.
    ''' </summary>
    ''' <param name="strXMLExpSpec">Takes an XML string containing the experiment specification.</param>
    ''' <param name="strExperimentRoutineURL">A string containing the filename and path of the experiment routine file.</param>
    ''' <returns>A string that returns whether the parse was successful.</returns>
    Private Function parseExperiment(ByRef strXMLExpSpec As String, ByRef strExperimentRoutineURL As String) As String
        'With the experiment routine loaded, we now load the experiment specification. 
        Dim strResult As String = ExperimentRoutine.parseExperimentRoutine(expRoutine, strExperimentRoutineURL)

        If strResult <> SUCCESS Then
            Return strResult
        End If

        ' An empty string skips the spec parse, and strResult stays SUCCESS from the routine
        ' parse. expSpec then keeps whatever it already holds when the routine is completed.
        If strXMLExpSpec <> "" Then

            'strXMLExpSpec should contain the experiment specification
            strResult = ExperimentSpecification.parseExperimentSpec(strXMLExpSpec, expSpec)

            If strResult <> SUCCESS Then
                Return strResult
            End If

        End If

        'Completes the experiment routine with the specification parameters. The result is a 
        'ready to run experiment routine.
        ExperimentRoutine.completeExperimentRoutine(expRoutine, expSpec)

        Return strResult
    End Function
#End Region

#Region "Operation Methods"
    ''' <summary>
    ''' Sends operation commands to the HP3562A based on the currently loaded Experiment routine.
    ''' </summary>
    ''' <param name="strXMLExpSpec">Takes an XML string containing the experiment specification.</param>
    ''' <param name="strExperimentRoutineURL">A string containing the filename and path of the experiment routine file.</param>
    ''' <returns>A string that returns whether or not the experiment was successful.</returns>
    ''' 
    Public Function runExperimentRoutine(ByRef strXMLExpSpec As String, ByRef strExperimentRoutineURL As String, ByRef strExpResult As String) As String

        ' -NOTE- strXMLExpSpec must be "" if no experiment specification is to be used.

        Dim strResult As String = parseExperiment(strXMLExpSpec, strExperimentRoutineURL)

        'If the parse failed, the String strResult contains the error
        'information. 
        If strResult <> SUCCESS Then
            Return strResult
        End If

        ' Any exception restarts the whole routine from the reset step. The loop ends after data is
        ' read, after resetSession reports a failure, or after the third exception, whose message is
        ' then returned.
        Dim keepTrying As Boolean = True
        Dim attempts As Integer = 0
        While (keepTrying = True)
            Try
                strResult = resetSession()
                If strResult <> SUCCESS Then
                    Return strResult
                End If
                initialize()

                prepareMeasurement()

                strExpResult = runMeasurement()
                closeSession()
                keepTrying = False
            Catch exTimeout As Exception
                Try
                    ' Reads any pending reply so the next attempt does not pick up a stale answer.
                    ' If this read also fails, the loop still retries.
                    HP3562A.ReadString()
                    Console.WriteLine("A timeout error occurred: '{0}'", exTimeout)
                    Console.WriteLine("Flushing buffer and restarting experiment routine")
                Catch ue As Exception
                    Console.WriteLine("An unknown error occurred '{0}'", ue)
                End Try

                attempts += 1
                keepTrying = attempts < 3
                strResult = exTimeout.Message
            End Try
        End While

        ' Holds SUCCESS on completion. The measured data goes back through strExpResult.
        Return strResult
    End Function

    ''' <summary>
    ''' Resets the HP3562A and the Visa session.
    ''' </summary>
    ''' <remarks></remarks>
    ''' <returns>SUCCESS if resetSession() was successful. Otherwise, resetSession returns the error status.</returns>
    Private Function resetSession() As String
        ' A 5 s limit applies to every read until runMeasurement raises it, including each
        ' completion poll.
        HP3562A_session.Timeout = 5000

        HP3562A.WriteString("RST")
        HP3562A.WriteString("RDY?")

        Dim strError As String
        strError = HP3562A.ReadString()
        ' The analyzer must answer exactly 1. A non-numeric reply makes CInt throw, which lands in
        ' the retry loop instead of returning here.
        If CInt(strError) <> 1 Then
            Console.WriteLine("Error on HP3562A connect: " & strError)
            ' The raw reply is returned as the error text, which stops the retry loop.
            Return strError
        End If

        HP3562A.WriteString("PRST")
        HP3562A.WriteString("PSCN")

        Return SUCCESS
    End Function

    ''' <summary>
    ''' Initializes the HP3562A in preparation o the measurement.
    ''' </summary>
    ''' <remarks></remarks>
    ''' <returns></returns>
    Private Function initialize()
        HP3562A.WriteString("SMES")
        ' Modes are matched exactly and case-sensitively. An unmatched mode sends only the menu
        ' command and leaves measurementMode at its previous value, 0 (linear) by default.
        If expRoutine.initOpers.selectMeas = "freq resp" Then
            HP3562A.WriteString("FRSP")
        End If

        HP3562A.WriteString("MSMD")
        If expRoutine.initOpers.measMode = "linear res" Then
            HP3562A.WriteString("LNRS")
            expResult.measurementMode = ExperimentResult.MEASMODE_LINEAR
        ElseIf expRoutine.initOpers.measMode = "log res" Then
            HP3562A.WriteString("LGRS")
            expResult.measurementMode = ExperimentResult.MEASMODE_LOG
        ElseIf expRoutine.initOpers.measMode = "swept sine" Then
            HP3562A.WriteString("SSIN")
            expResult.measurementMode = ExperimentResult.MEASMODE_SWEPTSINE
        End If
    End Function

    ''' <summary>
    ''' Reads the experiment routine and changes the HP3562A and/or the analog outputs in accordance with the experiment routine.
    ''' </summary>
    ''' <remarks></remarks>
    ''' <returns></returns>
    Private Function prepareMeasurement()

        'Look at each measurement operation function.
        For Each expFuncParam As ExperimentRoutine.ExperimentFunction In expRoutine.measOpers
            Dim expOptParam As ExperimentRoutine.ExperimentOption
            ' Options run in the routine's order. The source menu command is sent before its
            ' level.
            If expFuncParam.name = "source" Then
                HP3562A.WriteString("SRCE")
                'Look through the options we need to take care of,
                'looking for source level. Extend this approach in a 
                'straightforward way for Shaker mode.
                For Each expOptParam In expFuncParam.options
                    If expOptParam.name = "source level" Then
                        Dim strToHP3562A As String = "SRLV"
                        ' The command is mnemonic + value + units with no separators. For example,
                        ' value 100 with units MV gives SRLV100MV.
                        strToHP3562A = strToHP3562A & expOptParam.defaultValue & expOptParam.units
                        HP3562A.WriteString(strToHP3562A) 'Write the source to LS
                    End If
                Next
            ElseIf (expFuncParam.name = "gain") Then

                'Reset the AO controls. 
                OutputFunctions.ResetAO()

                'WARNING
                'VB Automatically matches VarTypes with the corresponding
                'function calls. If gain output is a hard set value these
                'values should be used to match the corresponding variable type
                'to avoid errors.
                'WARNING
                For Each expOptParam In expFuncParam.options
                    If expOptParam.name = "AO0" Then
                        Dim Value As Single
                        ' CSng throws on a non-numeric value, and that restarts the routine
                        ' through the retry loop.
                        Value = CSng(expOptParam.defaultValue)
                        OutputFunctions.AO0Update(Value) 'If varient variable is naturally a single . Insert Value.
                    ElseIf expOptParam.name = "AO1" Then
                        Dim Value As Single
                        Value = CSng(expOptParam.defaultValue)
                        OutputFunctions.AO1Update(Value)
                    ElseIf expOptParam.name = "AO2" Then
                        Dim Value As Single
                        Value = CSng(expOptParam.defaultValue)
                        OutputFunctions.AO2Update(Value)
                    ElseIf expOptParam.name = "AO3" Then
                        Dim Value As Single
                        Value = CSng(expOptParam.defaultValue)
                        OutputFunctions.AO3Update(Value)
                    End If
                Next
            ElseIf expFuncParam.name = "frequency" Then
                For Each expOptParam In expFuncParam.options
                    If expOptParam.name = "start frequency" Then
                        Dim strToHP3562A As String = "SF"
                        strToHP3562A = strToHP3562A & expOptParam.defaultValue & expOptParam.units
                        HP3562A.WriteString(strToHP3562A) 'Write the option to LS
                    ElseIf expOptParam.name = "stop frequency" Then
                        Dim strToHP3562A As String = "SPF"
                        strToHP3562A = strToHP3562A & expOptParam.defaultValue & expOptParam.units
                        HP3562A.WriteString(strToHP3562A) 'Write the option to LS
                    ElseIf expOptParam.name = "sweep rate" Then
                        Dim strToHP3562A As String = "SWRT"
                        ' An unrecognized unit name sends the value with no unit code.
                        strToHP3562A = strToHP3562A & expOptParam.defaultValue    'Append the sweep rate given, then the unit code.
                        If expOptParam.units = "Sec/Dec" Then
                            strToHP3562A += "S/DC"
                        ElseIf expOptParam.units = "Min/Dec" Then
                            strToHP3562A += "M/DC"
                        ElseIf expOptParam.units = "Sec/Oct" Then
                            strToHP3562A += "S/OC"
                        ElseIf expOptParam.units = "Min/Oct" Then
                            strToHP3562A += "M/OC"
                        End If
                        HP3562A.WriteString(strToHP3562A) 'Write the option to LS
                    End If
                Next
            End If
        Next
    End Function

    ''' <summary>
    ''' Runs the Measurement of the experiment using variables specified by the experiment routine and specification.
    ''' </summary>
    ''' <remarks></remarks>
    ''' <returns>
    ''' A string of the collected data.
    ''' </returns>
    Private Function runMeasurement() As String
        HP3562A.WriteString("SF?")
        Dim strResult As String = HP3562A.ReadString()
        ' Rounded to 4 decimals, so 10.123456 becomes 10.1235. The span is stored unrounded.
        expResult.startFrequency = Round(CDbl(strResult), 4)
        HP3562A.WriteString("FRS?")
        strResult = HP3562A.ReadString()
        expResult.frequencySpan = CDbl(strResult)

        HP3562A.WriteString("STRT")
        ' Polls once a second until the done query answers 1. A reply that is not a number throws
        ' into the retry loop.
        Do
            Thread.Sleep(1000)
            HP3562A.WriteString("SMSD")
            strResult = HP3562A.ReadString() 'MeasurementDone?
            ' Discards anything left in the read buffer so the next poll reads a fresh answer.
            HP3562A.FlushRead()
        Loop While CInt(strResult) <> 1

        ' The data dump read gets 60 s instead of 5 s. This limit stays in effect until the next
        ' resetSession.
        HP3562A_session.Timeout = 60000
        HP3562A.WriteString("DDAS")

        'Adding the response from HP3562A as return value if ExperimentEngine.runExperimentRoutine
        strResult = HP3562A.ReadString()

        ' The dump is returned as raw text. The ExperimentResult lists are not filled here.
        Return strResult
    End Function

#End Region

    ''' <summary>
    ''' Closes the Visa session.
    ''' </summary>
    ''' <remarks></remarks>
    Private Function closeSession()
        HP3562A_session.Close()
    End Function

    ''' <summary>
    ''' Mode constants match the values initialize stores in measurementMode.
    ''' </summary>
    Public Class ExperimentResult
        Public Const MEASMODE_LINEAR As Integer = 0
        Public Const MEASMODE_LOG As Integer = 1
        Public Const MEASMODE_SWEPTSINE As Integer = 2

        Public dataPoints As Integer
        Public measurementMode As Integer
        Public startFrequency As Double
        Public frequencySpan As Double
        Public frequency As ArrayList
        Public phase As ArrayList
        Public magnitude As ArrayList
    End Class

End Class
