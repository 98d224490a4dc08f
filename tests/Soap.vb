Imports System.Net.Http
Imports System.Text
Imports <xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/">
Imports <xmlns="http://www.tempuri.org/Service1.asmx">

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Calls the running service as its users do: SOAP 1.1 over HTTP, at SERVICE_URL.
''' </summary>
Public Module Soap
    Public ReadOnly Site As String = If(Environment.GetEnvironmentVariable("SERVICE_URL"), "http://127.0.0.1:8080")
    Public ReadOnly Client As New HttpClient()

    ''' <summary>
    ''' The caller's user: the sample user unless named, with the company of its empEjercicio.
    ''' </summary>
    Public Function Usuario(Optional emp As Integer = 1, Optional user As String = "demo", Optional psw As String = "demo") As XElement
        Return <usuario><usuario><%= user %></usuario><contrasenya><%= psw %></contrasenya><empEjercicio><%= emp %></empEjercicio></usuario>
    End Function

    ''' <summary>
    ''' The raw HTTP response to a call.
    ''' </summary>
    Public Function Post(method As String, ParamArray args As XElement()) As HttpResponseMessage
        Dim envelope = <?xml version="1.0" encoding="utf-8"?>
                       <soap:Envelope><soap:Body><%= New XElement(GetXmlNamespace() + method, args) %></soap:Body></soap:Envelope>
        Dim request As New HttpRequestMessage(HttpMethod.Post, Site & "/Service1.asmx")
        request.Content = New StringContent(envelope.Declaration.ToString() & envelope.ToString(), Encoding.UTF8, "text/xml")
        request.Headers.Add("SOAPAction", """http://www.tempuri.org/Service1.asmx/" & method & """")
        Return Client.Send(request)
    End Function

    ''' <summary>
    ''' Calls a web method and returns its response element; a SOAP fault throws SoapFault.
    ''' </summary>
    Public Function [Call](method As String, ParamArray args As XElement()) As XElement
        Using response = Post(method, args)
            Dim text = response.Content.ReadAsStringAsync().Result
            Dim body = XDocument.Parse(text).Root.<soap:Body>.Elements().First()
            If body.Name = GetXmlNamespace(soap) + "Fault" Then Throw New SoapFault(body.Element("faultstring").Value)
            Return body
        End Using
    End Function

    ''' <summary>
    ''' The fault text of a call that must fail.
    ''' </summary>
    Public Function Fault(method As String, ParamArray args As XElement()) As String
        Return Assert.Throws(Of SoapFault)(Sub() [Call](method, args)).Message
    End Function

    ''' <summary>
    ''' The text of the call's result element.
    ''' </summary>
    Public Function Result(method As String, ParamArray args As XElement()) As String
        Return [Call](method, args).Element(GetXmlNamespace() + (method & "Result")).Value
    End Function

    Public Function Arg(name As String, value As Object) As XElement
        Return New XElement(GetXmlNamespace() + name, value)
    End Function
End Module

Public Class SoapFault
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
