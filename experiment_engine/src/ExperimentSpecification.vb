Option Strict Off
Option Explicit On

''' <summary>
''' An experiment specification: the values a user gives for the routine's inputs, by name, as in
''' &lt;experimentSpecification&gt;&lt;input name="start frequency"&gt;100&lt;/input&gt;&lt;/experimentSpecification&gt;.
''' </summary>
Public Class ExperimentSpecification
    Public inputs As New Hashtable

    ''' <returns>ExperimentEngine.SUCCESS, or why the specification is not well-formed.</returns>
    Public Shared Function parseExperimentSpec(ByVal strXMLExpSpec As String, ByVal expSpec As ExperimentSpecification) As String
        Dim xmlDocument As New System.Xml.XmlDocument
        Try
            xmlDocument.LoadXml(strXMLExpSpec)
        Catch e As System.Xml.XmlException
            Return "experiment specification is not well-formed: " & e.Message
        End Try
        For Each inputNode As System.Xml.XmlElement In xmlDocument.DocumentElement.SelectNodes("input")
            expSpec.inputs(inputNode.GetAttribute("name")) = inputNode.InnerText
        Next
        Return ExperimentEngine.SUCCESS
    End Function
End Class
