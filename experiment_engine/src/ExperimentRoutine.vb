Option Strict Off
Option Explicit On

''' <summary>
''' An experiment routine document: the initialization and measurement operations for the analyzer and
''' analog outputs, with the defaults that an experiment specification may replace.
''' </summary>
Public Class ExperimentRoutine
    Public initOpers As New InitOperations
    Public measOpers As New ArrayList
    Public headerAttributeCollection As System.Xml.XmlAttributeCollection

    Public Class InitOperations
        Public selectMeas As String
        Public measMode As String
    End Class

    Public Class ExperimentFunction
        Public name As String
        Public options As New ArrayList
    End Class

    Public Class ExperimentOption
        Public name As String
        Public defaultValue As String
        Public units As String
        Public userEditable As Boolean
    End Class

    ''' <summary>
    ''' Loads the routine document at strURL into expRoutine.
    ''' </summary>
    ''' <returns>ExperimentEngine.SUCCESS, or the reason the routine could not be read.</returns>
    Public Shared Function parseExperimentRoutine(ByVal expRoutine As ExperimentRoutine, ByVal strURL As String) As String
        Try
            Dim xmlDocument As New System.Xml.XmlDocument
            xmlDocument.Load(strURL)
            Dim root As System.Xml.XmlElement = xmlDocument.DocumentElement
            expRoutine.headerAttributeCollection = root.Attributes
            expRoutine.initOpers.selectMeas = root("initialize")("selectMeas").InnerText
            expRoutine.initOpers.measMode = root("initialize")("measMode").InnerText

            For Each functionNode As System.Xml.XmlElement In root("measurement").ChildNodes
                Dim expFunction As New ExperimentFunction
                expFunction.name = functionNode.GetAttribute("name")
                For Each inputNode As System.Xml.XmlElement In functionNode.ChildNodes
                    Dim expOption As New ExperimentOption
                    expOption.name = inputNode.GetAttribute("name")
                    expOption.units = inputNode.GetAttribute("units")
                    expOption.userEditable = inputNode.GetAttribute("userEditable") = "true"
                    expOption.defaultValue = inputNode("defaultValue").InnerText
                    expFunction.options.Add(expOption)
                Next
                expRoutine.measOpers.Add(expFunction)
            Next
        Catch e As Exception
            Return "experiment routine '" & strURL & "' could not be read: " & e.Message
        End Try
        Return ExperimentEngine.SUCCESS
    End Function

    ''' <summary>
    ''' The specification's values replace the defaults of the userEditable inputs that it names.
    ''' </summary>
    Public Shared Sub completeExperimentRoutine(ByVal expRoutine As ExperimentRoutine, ByVal expSpec As ExperimentSpecification)
        For Each expFunction As ExperimentFunction In expRoutine.measOpers
            For Each expOption As ExperimentOption In expFunction.options
                If expOption.userEditable And expSpec.inputs.ContainsKey(expOption.name) Then
                    expOption.defaultValue = expSpec.inputs(expOption.name)
                End If
            Next
        Next
    End Sub
End Class
