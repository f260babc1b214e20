' A SOAP client for a lab server web service, together with the XML types its replies deserialize
' into. Each remote operation appears three times: a blocking method that calls Invoke, and a
' Begin/End pair that starts the same call in the background and later collects its result. All
' three forms of an operation go through the base class under the blocking method's name, so the
' attributes on that blocking method set the SOAP action, namespaces and header for all of them.
' An optional AuthHeader stored on the client object travels with each call. An integer experiment
' ID, passed to Submit and also carried in SubmissionReport, is the same key that Cancel,
' GetExperimentStatus and RetrieveResult take.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

''' <summary>
''' SoapHttpClientProtocol builds request elements and SOAPAction values from these binding
''' attributes, so the name and namespace must match the service description. One instance keeps its
''' Url and AuthHeaderValue across every call made through it.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Web.Services.WebServiceBindingAttribute(Name:="LabServerAPISoap", [Namespace]:="http://ilab.example")>  _
Public Class LabServerAPI
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    
    ''' <summary>
    ''' Found by reflection through the name string in each SoapHeaderAttribute, so renaming the
    ''' field without updating those strings breaks the header mapping. The value in place when
    ''' Invoke or BeginInvoke runs is the one serialized. When it is Nothing, the request goes out
    ''' with no header, which Required:=False permits.
    ''' </summary>
    Public AuthHeaderValue As AuthHeader
    
    ''' <summary>
    ''' Sets the default endpoint. Callers may assign Url afterwards, and each later call uses
    ''' whatever Url holds at that moment.
    ''' </summary>
    Public Sub New()
        MyBase.New
        Me.Url = "http://weblab.example:81/services/WebLabService.asmx"
    End Sub
    
    <System.Web.Services.Protocols.SoapHeaderAttribute("AuthHeaderValue", Required:=False),  _
     System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://ilab.example/GetLabStatus", RequestNamespace:="http://ilab.example", ResponseNamespace:="http://ilab.example", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetLabStatus() As LabStatus
        ' New Object(-1) {} is an empty array, matching an operation with no parameters. Invoke
        ' serializes the request, waits for the reply, and throws a SoapException if the service
        ' returns a fault.
        Dim results() As Object = Me.Invoke("GetLabStatus", New Object(-1) {})
        ' Invoke returns the return value first, followed by any out parameters, so element 0 is
        ' the deserialized LabStatus.
        Return CType(results(0),LabStatus)
    End Function
    
    Public Function BeginGetLabStatus(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' The name passed here must be the blocking method's name, because BeginInvoke reads that
        ' method's SoapDocumentMethod and SoapHeader attributes to shape the request. The callback
        ' runs when the reply arrives, and asyncState is handed back through the IAsyncResult.
        Return Me.BeginInvoke("GetLabStatus", New Object(-1) {}, callback, asyncState)
    End Function
    
    Public Function EndGetLabStatus(ByVal asyncResult As System.IAsyncResult) As LabStatus
        ' EndInvoke blocks until the call started by BeginGetLabStatus finishes. Any fault or
        ' transport error is rethrown here, not in the Begin method. Pass it the IAsyncResult that
        ' the Begin method returned, once.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),LabStatus)
    End Function
    
    <System.Web.Services.Protocols.SoapHeaderAttribute("AuthHeaderValue", Required:=False),  _
     System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://ilab.example/GetEffectiveQueueLength", RequestNamespace:="http://ilab.example", ResponseNamespace:="http://ilab.example", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetEffectiveQueueLength(ByVal userGroup As String, ByVal priorityHint As Integer) As WaitEstimate
        ' Values are matched to the parameters of GetEffectiveQueueLength by position, not by
        ' name. Here userGroup becomes the first element of the wrapped request and priorityHint
        ' the second, so swapping them changes what the service receives.
        Dim results() As Object = Me.Invoke("GetEffectiveQueueLength", New Object() {userGroup, priorityHint})
        Return CType(results(0),WaitEstimate)
    End Function
    
    Public Function BeginGetEffectiveQueueLength(ByVal userGroup As String, ByVal priorityHint As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Uses the same argument order as the blocking call, because both are serialized against
        ' GetEffectiveQueueLength's signature.
        Return Me.BeginInvoke("GetEffectiveQueueLength", New Object() {userGroup, priorityHint}, callback, asyncState)
    End Function
    
    Public Function EndGetEffectiveQueueLength(ByVal asyncResult As System.IAsyncResult) As WaitEstimate
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),WaitEstimate)
    End Function
    
    <System.Web.Services.Protocols.SoapHeaderAttribute("AuthHeaderValue", Required:=False),  _
     System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://ilab.example/GetLabInfo", RequestNamespace:="http://ilab.example", ResponseNamespace:="http://ilab.example", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetLabInfo() As String
        ' The reply string is returned as received, with no parsing on the client.
        Dim results() As Object = Me.Invoke("GetLabInfo", New Object(-1) {})
        Return CType(results(0),String)
    End Function
    
    Public Function BeginGetLabInfo(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("GetLabInfo", New Object(-1) {}, callback, asyncState)
    End Function
    
    Public Function EndGetLabInfo(ByVal asyncResult As System.IAsyncResult) As String
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),String)
    End Function
    
    <System.Web.Services.Protocols.SoapHeaderAttribute("AuthHeaderValue", Required:=False),  _
     System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://ilab.example/GetLabConfiguration", RequestNamespace:="http://ilab.example", ResponseNamespace:="http://ilab.example", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetLabConfiguration(ByVal userGroup As String) As String
        Dim results() As Object = Me.Invoke("GetLabConfiguration", New Object() {userGroup})
        Return CType(results(0),String)
    End Function
    
    Public Function BeginGetLabConfiguration(ByVal userGroup As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("GetLabConfiguration", New Object() {userGroup}, callback, asyncState)
    End Function
    
    Public Function EndGetLabConfiguration(ByVal asyncResult As System.IAsyncResult) As String
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),String)
    End Function
    
    <System.Web.Services.Protocols.SoapHeaderAttribute("AuthHeaderValue", Required:=False),  _
     System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://ilab.example/Validate", RequestNamespace:="http://ilab.example", ResponseNamespace:="http://ilab.example", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function Validate(ByVal experimentSpecification As String, ByVal userGroup As String) As ValidationReport
        ' The specification comes first and userGroup second, the same relative order Submit uses
        ' after its experiment ID.
        Dim results() As Object = Me.Invoke("Validate", New Object() {experimentSpecification, userGroup})
        Return CType(results(0),ValidationReport)
    End Function
    
    Public Function BeginValidate(ByVal experimentSpecification As String, ByVal userGroup As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("Validate", New Object() {experimentSpecification, userGroup}, callback, asyncState)
    End Function
    
    Public Function EndValidate(ByVal asyncResult As System.IAsyncResult) As ValidationReport
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),ValidationReport)
    End Function
    
    <System.Web.Services.Protocols.SoapHeaderAttribute("AuthHeaderValue", Required:=False),  _
     System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://ilab.example/Submit", RequestNamespace:="http://ilab.example", ResponseNamespace:="http://ilab.example", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function Submit(ByVal experimentID As Integer, ByVal experimentSpecification As String, ByVal userGroup As String, ByVal priorityHint As Integer) As SubmissionReport
        ' The four values follow Submit's parameter order. The Integer arguments are boxed into
        ' the Object array and written as XML integers.
        Dim results() As Object = Me.Invoke("Submit", New Object() {experimentID, experimentSpecification, userGroup, priorityHint})
        Return CType(results(0),SubmissionReport)
    End Function
    
    Public Function BeginSubmit(ByVal experimentID As Integer, ByVal experimentSpecification As String, ByVal userGroup As String, ByVal priorityHint As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("Submit", New Object() {experimentID, experimentSpecification, userGroup, priorityHint}, callback, asyncState)
    End Function
    
    Public Function EndSubmit(ByVal asyncResult As System.IAsyncResult) As SubmissionReport
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),SubmissionReport)
    End Function
    
    <System.Web.Services.Protocols.SoapHeaderAttribute("AuthHeaderValue", Required:=False),  _
     System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://ilab.example/Cancel", RequestNamespace:="http://ilab.example", ResponseNamespace:="http://ilab.example", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function Cancel(ByVal experimentID As Integer) As Boolean
        ' The reply comes back boxed in element 0. If that element were Nothing, VB's CType would
        ' yield False rather than throw.
        Dim results() As Object = Me.Invoke("Cancel", New Object() {experimentID})
        Return CType(results(0),Boolean)
    End Function
    
    Public Function BeginCancel(ByVal experimentID As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("Cancel", New Object() {experimentID}, callback, asyncState)
    End Function
    
    Public Function EndCancel(ByVal asyncResult As System.IAsyncResult) As Boolean
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),Boolean)
    End Function
    
    <System.Web.Services.Protocols.SoapHeaderAttribute("AuthHeaderValue", Required:=False),  _
     System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://ilab.example/GetExperimentStatus", RequestNamespace:="http://ilab.example", ResponseNamespace:="http://ilab.example", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetExperimentStatus(ByVal experimentID As Integer) As LabExperimentStatus
        ' GetExperimentStatus, Cancel and RetrieveResult each send only the experiment ID, so the
        ' ID given to Submit is the handle a caller must keep.
        Dim results() As Object = Me.Invoke("GetExperimentStatus", New Object() {experimentID})
        Return CType(results(0),LabExperimentStatus)
    End Function
    
    Public Function BeginGetExperimentStatus(ByVal experimentID As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("GetExperimentStatus", New Object() {experimentID}, callback, asyncState)
    End Function
    
    Public Function EndGetExperimentStatus(ByVal asyncResult As System.IAsyncResult) As LabExperimentStatus
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),LabExperimentStatus)
    End Function
    
    <System.Web.Services.Protocols.SoapHeaderAttribute("AuthHeaderValue", Required:=False),  _
     System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://ilab.example/RetrieveResult", RequestNamespace:="http://ilab.example", ResponseNamespace:="http://ilab.example", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function RetrieveResult(ByVal experimentID As Integer) As ResultReport
        Dim results() As Object = Me.Invoke("RetrieveResult", New Object() {experimentID})
        Return CType(results(0),ResultReport)
    End Function
    
    Public Function BeginRetrieveResult(ByVal experimentID As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("RetrieveResult", New Object() {experimentID}, callback, asyncState)
    End Function
    
    Public Function EndRetrieveResult(ByVal asyncResult As System.IAsyncResult) As ResultReport
        ' As in every End method, the cast assumes the IAsyncResult came from the matching Begin
        ' call. One from a different operation would put another type in element 0, and the cast
        ' would throw InvalidCastException.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),ResultReport)
    End Function
End Class

''' <summary>
''' Derives from SoapHeader so it can be attached through SoapHeaderAttribute. Its public fields
''' become child elements of the header in this namespace, named exactly as the fields, so renaming
''' a field changes the wire format.
''' </summary>
<System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ilab.example"),  _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://ilab.example", IsNullable:=False)>  _
Public Class AuthHeader
    Inherits System.Web.Services.Protocols.SoapHeader
    
    Public identifier As String
    
    Public passKey As String
End Class

''' <summary>
''' XmlSerializer fills these public fields from elements with the same names. An element missing
''' from the reply leaves its field at the default: False for online, Nothing for labStatusMessage.
''' </summary>
<System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ilab.example"),  _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://ilab.example", IsNullable:=False)>  _
Public Class LabStatus
    
    Public online As Boolean
    
    Public labStatusMessage As String
End Class

''' <summary>
''' GetEffectiveQueueLength returns this class on its own, and SubmissionReport nests it as its wait
''' field.
''' </summary>
<System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ilab.example"),  _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://ilab.example", IsNullable:=False)>  _
Public Class WaitEstimate
    
    ''' <summary>
    ''' An Integer field, so an absent element reads as 0.
    ''' </summary>
    Public effectiveQueueLength As Integer
    
    ''' <summary>
    ''' Estimated wait in seconds.
    ''' </summary>
    Public estWait As Double
End Class

''' <summary>
''' Returned by Validate and also nested inside SubmissionReport, so changing its fields alters both
''' replies.
''' </summary>
<System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ilab.example"),  _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://ilab.example", IsNullable:=False)>  _
Public Class ValidationReport
    
    Public accepted As Boolean
    
    Public errorMessage As String
End Class

''' <summary>
''' Returned by Submit. Its nested objects are built only when their elements appear in the reply.
''' </summary>
<System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ilab.example"),  _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://ilab.example", IsNullable:=False)>  _
Public Class SubmissionReport
    
    Public experimentID As Integer
    
    ''' <summary>
    ''' May be Nothing if the reply omits it, so check it before reading accepted or errorMessage.
    ''' </summary>
    Public vReport As ValidationReport
    
    ''' <summary>
    ''' May be Nothing in the same way as vReport.
    ''' </summary>
    Public wait As WaitEstimate
End Class

''' <summary>
''' A class with a single field, so the code arrives as a child element of the result rather than as
''' a bare integer.
''' </summary>
<System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ilab.example"),  _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://ilab.example", IsNullable:=False)>  _
Public Class LabExperimentStatus
    
    ''' <summary>
    ''' 1 waiting, 2 running, 3 done, 4 done with an error, 5 cancelled; 0 for an unknown experiment.
    ''' </summary>
    Public statusCode As Integer
End Class

''' <summary>
''' Returned by RetrieveResult. Its statusCode is a plain Integer, and nothing in this code ties its
''' values to those listed for LabExperimentStatus.
''' </summary>
<System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ilab.example"),  _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://ilab.example", IsNullable:=False)>  _
Public Class ResultReport
    
    Public statusCode As Integer
    
    ''' <summary>
    ''' Arrives as one string that the client does not parse, so any structure inside it is left to
    ''' the caller.
    ''' </summary>
    Public experimentResults As String
    
    Public errorMessage As String
End Class
