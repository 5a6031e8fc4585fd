' A SOAP client for one remote operation, GetBuyerWaitingList, which sends an ARTCode and a Type
' string and gets back a DataSet. The blocking call goes through Invoke. The async overloads go
' through InvokeAsync with a cached callback, which wraps the outcome in
' GetBuyerWaitingListCompletedEventArgs and raises GetBuyerWaitingListCompleted. The constructor
' reads the endpoint from application settings and turns on default credentials when that endpoint
' is localhost on a port of 1024 or higher. The useDefaultCredentialsSetExplicitly flag records
' whether the credential choice came from a caller, so that the Url setter can undo only the
' automatic choice.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace ArtService

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ServiceSoap", [Namespace]:="http://tempuri.org/"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class Service
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' Built on the first async call and reused afterwards, so every async call shares one
        ''' delegate instance.
        ''' </summary>
        Private GetBuyerWaitingListOperationCompleted As System.Threading.SendOrPostCallback

        ''' <summary>
        ''' False only while UseDefaultCredentials still holds the value the constructor picked for
        ''' a local endpoint; set true by the constructor's non-local branch and by any caller
        ''' assignment through the shadowing property.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean

        Public Sub New()
            MyBase.New
            ' Assigning through Me.Url runs the shadowing setter below, which inspects the
            ' previous base Url before storing this one.
            Me.Url = Global.EvvaVio.Amazon.My.MySettings.Default.EvvaVio_Amazon_Helper_ArtService_Service
            ' For example, a localhost URL with port 8080 counts as local, while the same host on
            ' the default port 80 does not.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub

        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Default credentials are switched off only when moving from a local endpoint to a
                ' non-local one while the setting is still the automatic one; a value a caller
                ' chose is left as it is.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property

        ''' <summary>
        ''' Writing through this property, rather than MyBase, is what marks the credential choice
        ''' as explicit for later Url changes.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property

        Public Event GetBuyerWaitingListCompleted As GetBuyerWaitingListCompletedEventHandler

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetBuyerWaitingList", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetBuyerWaitingList(ByVal ARTCode As String, ByVal Type As String) As System.Data.DataSet
            ' Invoke returns the response values as an array; the first element must be a DataSet
            ' or the CType below throws InvalidCastException.
            Dim results() As Object = Me.Invoke("GetBuyerWaitingList", New Object() {ARTCode, Type})
            Return CType(results(0),System.Data.DataSet)
        End Function

        Public Overloads Sub GetBuyerWaitingListAsync(ByVal ARTCode As String, ByVal Type As String)
            Me.GetBuyerWaitingListAsync(ARTCode, Type, Nothing)
        End Sub

        Public Overloads Sub GetBuyerWaitingListAsync(ByVal ARTCode As String, ByVal Type As String, ByVal userState As Object)
            ' Lazy creation means no delegate is allocated for callers that only use the blocking
            ' call.
            If (Me.GetBuyerWaitingListOperationCompleted Is Nothing) Then
                Me.GetBuyerWaitingListOperationCompleted = AddressOf Me.OnGetBuyerWaitingListOperationCompleted
            End If
            Me.InvokeAsync("GetBuyerWaitingList", New Object() {ARTCode, Type}, Me.GetBuyerWaitingListOperationCompleted, userState)
        End Sub

        Private Sub OnGetBuyerWaitingListOperationCompleted(ByVal arg As Object)
            ' GetBuyerWaitingListCompletedEvent is the backing field Visual Basic creates for the
            ' event; it is Nothing when no handler is attached, and then no event args are built.
            If (Not (Me.GetBuyerWaitingListCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetBuyerWaitingListCompleted(Me, New GetBuyerWaitingListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' To cancel a pending call, pass the same userState object that was given to
        ''' GetBuyerWaitingListAsync.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub

        ''' <summary>
        ''' Nothing or an empty string counts as not local. A relative or malformed URL makes the
        ''' Uri constructor throw UriFormatException.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetBuyerWaitingListCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Holds the response values passed in by the completion callback; only the first element
        ''' is read.
        ''' </summary>
        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                ' RaiseExceptionIfNecessary throws if the call failed or was cancelled, so reading
                ' Result never returns a partial value silently.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")>  _
    Public Delegate Sub GetBuyerWaitingListCompletedEventHandler(ByVal sender As Object, ByVal e As GetBuyerWaitingListCompletedEventArgs)

End Namespace
