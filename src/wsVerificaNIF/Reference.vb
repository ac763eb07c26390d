' A SOAP client that sends a batch of taxpayer records, each holding a Nif and a Nombre, to a
' remote verification operation and receives a batch of records that add a Resultado string.
' Callers can call VNifV2, which blocks on Invoke. They can instead call VNifV2Async, whose
' completion passes through OnVNifV2OperationCompleted into the VNifV2Completed event, where
' VNifV2CompletedEventArgs.Result unwraps the same array. The constructor reads the endpoint from
' application settings. The shadowed Url and UseDefaultCredentials properties share the
' useDefaultCredentialsSetExplicitly flag, so default credentials switched on automatically for a
' local endpoint are switched off again when the address moves elsewhere. The entry and result
' types are plain holders mapped to XML by XmlSerializer.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsVerificaNIF
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="VNifV2SoapBinding", [Namespace]:="http://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/es/a"& _ 
        "eat/burt/jdit/ws/VNifV2.wsdl")>  _
    Public Class VNifV2Service
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Cached completion callback, created on the first async call and reused for every later
        ''' one.
        ''' </summary>
        Private VNifV2OperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Becomes True once the caller, or the constructor for a non-local address, has settled
        ''' the credentials choice; while it is False, the Url setter may clear credentials that
        ''' were switched on only because the endpoint was local.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' Goes through the shadowed Url setter, but the base Url is still empty at this point,
            ' so the credential reset check there does nothing.
            Me.Url = Global.AEATCom.My.MySettings.Default.AEATCom_wsVerificaNIF_VNifV2Service
            ' For a local endpoint, such as host localhost on port 8080 (8080 >= 1024), default
            ' credentials are switched on but flagged as not explicit, so a later move to a remote
            ' address can undo them.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local address the base default is kept and marked explicit, so later
                ' Url changes never alter it.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Clears credentials only when moving from a local to a non-local address while
                ' nobody has assigned UseDefaultCredentials since construction; MyBase.Url must be
                ' read here, before it is overwritten below.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Any assignment, even of the current value, marks the choice explicit and stops
                ' the Url setter from resetting it.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event VNifV2Completed As VNifV2CompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function VNifV2(<System.Xml.Serialization.XmlArrayAttribute([Namespace]:="http://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/es/a"& _ 
            "eat/burt/jdit/ws/VNifV2Ent.xsd"), _
         System.Xml.Serialization.XmlArrayItemAttribute("Contribuyente", IsNullable:=false)>  _
        ByVal VNifV2Ent() As VNifV2EntContribuyente) As <System.Xml.Serialization.XmlArrayAttribute("VNifV2Sal", [Namespace]:="http://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones"& _ 
            "/es/aeat/burt/jdit/ws/VNifV2Sal.xsd"), System.Xml.Serialization.XmlArrayItemAttribute("Contribuyente", IsNullable:=false)> VNifV2SalContribuyente()
            ' The whole array goes out in one request, and element 0 of the returned array holds
            ' the deserialized response array; a server fault surfaces as an exception from Invoke
            ' rather than as a return value.
            Dim results() As Object = Me.Invoke("VNifV2", New Object() {VNifV2Ent})
            Return CType(results(0),VNifV2SalContribuyente())
        End Function
        
        '''<remarks/>
        Public Overloads Sub VNifV2Async(ByVal VNifV2Ent() As VNifV2EntContribuyente)
            ' Passes Nothing as userState, and that value comes back unchanged in the completion
            ' event args.
            Me.VNifV2Async(VNifV2Ent, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub VNifV2Async(ByVal VNifV2Ent() As VNifV2EntContribuyente, ByVal userState As Object)
            If (Me.VNifV2OperationCompleted Is Nothing) Then
                Me.VNifV2OperationCompleted = AddressOf Me.OnVNifV2OperationCompleted
            End If
            ' Returns at once, and completion is posted to the cached callback; userState is
            ' forwarded so the event handler and CancelAsync can identify this call.
            Me.InvokeAsync("VNifV2", New Object() {VNifV2Ent}, Me.VNifV2OperationCompleted, userState)
        End Sub
        
        Private Sub OnVNifV2OperationCompleted(ByVal arg As Object)
            ' With no subscribers the outcome, including any error, is dropped silently.
            If (Not (Me.VNifV2CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent VNifV2Completed(Me, New VNifV2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Treats an address as local only when its host is localhost, compared case-insensitively,
        ''' on port 1024 or above, so localhost on port 80 counts as remote. Nothing and the empty
        ''' string return False without parsing, but a non-empty string that is not an absolute URI
        ''' makes the Uri constructor throw UriFormatException.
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
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0")>  _
    Public Delegate Sub VNifV2CompletedEventHandler(ByVal sender As Object, ByVal e As VNifV2CompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9032.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class VNifV2CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw results array from the async invoke; only element 0 is ever read.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As VNifV2SalContribuyente()
            Get
                ' Throws when the call failed or was cancelled, so handlers should check Error and
                ' Cancelled before reading Result.
                Me.RaiseExceptionIfNecessary
                ' Same cast as the synchronous path, so both routes yield the same array type.
                Return CType(Me.results(0),VNifV2SalContribuyente())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/es/a"& _ 
        "eat/burt/jdit/ws/VNifV2Ent.xsd")>  _
    Partial Public Class VNifV2EntContribuyente
        
        ''' <summary>
        ''' Written as the Nif element of each Contribuyente item in the request; no validation or
        ''' trimming happens in this class.
        ''' </summary>
        Private nifField As String
        
        Private nombreField As String
        
        '''<remarks/>
        Public Property Nif() As String
            Get
                Return Me.nifField
            End Get
            Set
                Me.nifField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Nombre() As String
            Get
                Return Me.nombreField
            End Get
            Set
                Me.nombreField = value
            End Set
        End Property
        
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9032.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/es/a"& _ 
        "eat/burt/jdit/ws/VNifV2Sal.xsd")>  _
    Partial Public Class VNifV2SalContribuyente
        
        Private nifField As String
        
        Private nombreField As String
        
        ''' <summary>
        ''' Filled only from the response; the code treats it as an opaque string and defines no set
        ''' of allowed values.
        ''' </summary>
        Private resultadoField As String
        
        '''<remarks/>
        Public Property Nif() As String
            Get
                Return Me.nifField
            End Get
            Set
                Me.nifField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Nombre() As String
            Get
                Return Me.nombreField
            End Get
            Set
                Me.nombreField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Resultado() As String
            Get
                Return Me.resultadoField
            End Get
            Set
                Me.resultadoField = value
            End Set
        End Property
        
    End Class
    
End Namespace
