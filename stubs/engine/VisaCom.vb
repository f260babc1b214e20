' Stand-in for the instrument maker's VISA COM libraries (VisaComLib, BASICFORMATTEDIOLib, AgilentRMLib)
' and, behind them, the HP3562A analyzer, which can't be had here. The session that SRMCls.Open returns
' simulates the analyzer: it keeps what is written to it and answers the queries that ExperimentEngine
' sends, computing the data dump from those settings as a first-order low-pass response.
Option Strict Off
Option Explicit On

Namespace Global.VisaComLib

    Public Interface IMessage
        Property Timeout() As Integer
        Sub Close()
    End Interface

    Public Interface FormattedIO488
        Property IO() As IMessage
        Sub WriteString(ByVal data As String)
        Function ReadString() As String
        Sub FlushRead()
    End Interface

End Namespace

Namespace Global.BASICFORMATTEDIOLib

    Public Class FmtdIOCls
        Implements VisaComLib.FormattedIO488

        Private session As AgilentRMLib.AnalyzerSession

        Public Property IO() As VisaComLib.IMessage Implements VisaComLib.FormattedIO488.IO
            Get
                Return session
            End Get
            Set(ByVal value As VisaComLib.IMessage)
                session = value
            End Set
        End Property

        Public Sub WriteString(ByVal data As String) Implements VisaComLib.FormattedIO488.WriteString
            session.Write(data)
        End Sub

        Public Function ReadString() As String Implements VisaComLib.FormattedIO488.ReadString
            Return session.Read()
        End Function

        Public Sub FlushRead() Implements VisaComLib.FormattedIO488.FlushRead
            session.answers.Clear()
        End Sub
    End Class

End Namespace

Namespace Global.AgilentRMLib

    Public Class SRMCls
        ' The one resource this stand-in has: the analyzer at GPIB address 17.
        Private Const ANALYZER_NAME As String = "GPIB0::17::INSTR"

        ''' <summary>
        ''' The VISA resource manager opens whatever instrument is found at the name it is given and
        ''' uses mode, openTimeout and optionString. This stub accepts only GPIB0::17::INSTR, throws
        ''' for any other name and ignores the last three arguments.
        ''' </summary>
        Public Function Open(ByVal resourceName As String, Optional ByVal mode As Integer = 0, Optional ByVal openTimeout As Integer = 2000, Optional ByVal optionString As String = "") As VisaComLib.IMessage
            If resourceName <> ANALYZER_NAME Then
                Throw New System.IO.IOException("VISA: resource not found: " & resourceName)
            End If
            Return New AnalyzerSession
        End Function
    End Class

    Friend Class AnalyzerSession
        Implements VisaComLib.IMessage

        Private Const CORNER_HZ As Double = 1000
        Private Const POINTS As Integer = 101

        Friend answers As New System.Collections.Queue
        Private timeoutMs As Integer = 2000
        Private closed As Boolean
        Private mode As String
        Private startHz, stopHz, level As Double
        Private measured As Boolean

        Public Property Timeout() As Integer Implements VisaComLib.IMessage.Timeout
            Get
                Return timeoutMs
            End Get
            Set(ByVal value As Integer)
                timeoutMs = value
            End Set
        End Property

        Public Sub Close() Implements VisaComLib.IMessage.Close
            closed = True
        End Sub

        Friend Function Read() As String
            ' A VISA read waits up to Timeout milliseconds for the instrument to answer before it
            ' gives up. This stub fails at once when no answer is queued, and the stored timeout
            ' appears only in the message.
            If closed Or answers.Count = 0 Then
                Throw New System.TimeoutException("VISA: timeout expired before the operation completed (" & timeoutMs & " ms)")
            End If
            Return answers.Dequeue()
        End Function

        Friend Sub Write(ByVal command As String)
            If closed Then Throw New System.IO.IOException("VISA: session closed")
            Select Case command
                Case "RST"
                    answers.Clear()
                    mode = "" : startHz = 0 : stopHz = 0 : level = 0 : measured = False
                Case "RDY?"
                    answers.Enqueue("1")
                Case "LNRS", "LGRS", "SSIN"
                    mode = command
                Case "SF?"
                    answers.Enqueue(startHz.ToString())
                Case "FRS?"
                    answers.Enqueue(Span().ToString())
                Case "STRT"
                    measured = True
                Case "SMSD"
                    answers.Enqueue(IIf(measured, "1", "0"))
                Case "DDAS"
                    answers.Enqueue(Dump())
                Case Else
                    Dim setting As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(command, "^(SF|SPF|SRLV)(-?[0-9.]+)([A-Z]*)$")
                    If setting.Success Then
                        Dim value As Double = CDbl(setting.Groups(2).Value) * UnitFactor(setting.Groups(3).Value)
                        Select Case setting.Groups(1).Value
                            Case "SF" : startHz = value
                            Case "SPF" : stopHz = value
                            Case "SRLV" : level = value
                        End Select
                    End If
            End Select
        End Sub

        Private Shared Function UnitFactor(ByVal unit As String) As Double
            Select Case unit
                Case "KHZ" : Return 1000.0
                Case "MHZ" : Return 1000000.0
                Case "MV" : Return 0.001
                Case "UV" : Return 0.000001
                Case Else : Return 1.0
            End Select
        End Function

        ' Decades in swept-sine mode, hertz otherwise.
        Private Function Span() As Double
            If mode = "SSIN" Then Return Math.Log10(stopHz / startHz)
            Return stopHz - startHz
        End Function

        ' Fields split by CR: field 3 the point count, from field 67 on the real/imaginary pairs of
        ' H(f) = level / (1 + j f / CORNER_HZ).
        Private Function Dump() As String
            Dim fields(66 + 2 * POINTS) As String
            For index As Integer = 0 To 66
                fields(index) = "0"
            Next
            fields(3) = POINTS.ToString()
            For index As Integer = 0 To POINTS - 1
                Dim f As Double
                If mode = "SSIN" Then
                    f = startHz * 10 ^ (index * Span() / (POINTS - 1))
                Else
                    f = startHz + index * Span() / (POINTS - 1)
                End If
                Dim x As Double = f / CORNER_HZ
                fields(67 + 2 * index) = (level / (1 + x * x)).ToString("R")
                fields(68 + 2 * index) = (-level * x / (1 + x * x)).ToString("R")
            Next
            Return String.Join(ControlChars.Cr, fields)
        End Function
    End Class

End Namespace
