'Client proxy of the certifier's SOAP 1.1 service, as a web reference has it: the RequestTransaction
'call that Form1 makes and the result classes that XmlSerializer fills from the answer.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace com.g4sdocumenta.pruebasfel

    <WebServiceBinding(Name:="FactWSFrontSoap", [Namespace]:="http://tempuri.org/")>
    Partial Public Class FactWSFront
        Inherits SoapHttpClientProtocol

        ''' <summary>
        ''' SoapAction and both namespaces must match the service's description. Wrapped literal
        ''' style sends the nine strings as child elements of a single RequestTransaction element,
        ''' in this order, and reads the answer from
        ''' RequestTransactionResponse/RequestTransactionResult.
        ''' </summary>
        <SoapDocumentMethod("http://tempuri.org/RequestTransaction", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function RequestTransaction(ByVal Requestor As String, ByVal Transaction As String, ByVal Country As String, ByVal Entity As String, ByVal User As String, ByVal UserName As String, ByVal Data1 As String, ByVal Data2 As String, ByVal Data3 As String) As RequestTransactionResult
            ' Invoke serializes the arguments, posts them to the proxy's Url and deserializes the
            ' reply; results(0) is the return value. A SOAP fault throws SoapException and a
            ' transport failure throws WebException, so callers see no result object in those
            ' cases.
            Dim results() As Object = Me.Invoke("RequestTransaction", New Object() {Requestor, Transaction, Country, Entity, User, UserName, Data1, Data2, Data3})
            Return CType(results(0), RequestTransactionResult)
        End Function
    End Class

    ''' <summary>
    ''' Each XmlType namespace makes XmlSerializer match child elements by these property names in
    ''' that namespace; an element missing from the answer leaves its property Nothing, or False for
    ''' Result.
    ''' </summary>
    <XmlType([Namespace]:="http://tempuri.org/")>
    Public Class RequestTransactionResult
        Public Property Response As TransactionResponse
        Public Property ResponseData As TransactionResponseData
    End Class

    <XmlType([Namespace]:="http://tempuri.org/")>
    Public Class TransactionResponse
        Public Property Result As Boolean
        Public Property Code As String
        Public Property Description As String
    End Class

    <XmlType([Namespace]:="http://tempuri.org/")>
    Public Class TransactionResponseData
        Public Property ResponseData1 As String
    End Class

End Namespace
