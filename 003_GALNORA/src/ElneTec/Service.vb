' Client proxy for a SOAP web service in the ObladorTicket.ELNETEC namespace, offering each remote
' operation as a blocking method, a pair of Async overloads and a Completed event. Blocking calls
' go through the base Invoke, which posts a wrapped literal SOAP message to Url and returns the
' response values as an object array; element 0 is cast to the method's return type. Async calls
' go through InvokeAsync with a per-operation callback, created on first use, which turns the
' outcome into a typed event args object and raises the matching event. The endpoint is read from
' application settings. The Url and UseDefaultCredentials wrappers share a private flag so that
' default credentials switched on for a localhost endpoint are dropped when the Url moves to a
' non-local host, unless the caller set them.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace ElneTec
    
    ''' <summary>
    ''' The binding name and namespace here must match the service description, because every
    ''' operation's SOAP action and element namespace below is built on the same namespace string.
    ''' XmlInclude of Object() tells the XML serializer about object arrays, which AccessoAvvenuto0
    ''' returns. DebuggerStepThrough makes the debugger step over these members.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.17929"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ServiceSoap", [Namespace]:="ObladorTicket.ELNETEC"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(Object()))>  _
    Public Class Service
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Holds one completion callback per remote operation. Each one starts as Nothing and is
        ''' created by the matching Async method on its first call, then reused for every later call
        ''' to that operation; concurrent calls are told apart only by their userState.
        ''' </summary>
        Private PingOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LoginOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LogoutOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CheckConnectionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private PrenotazioniGetOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DatiGetOperationCompleted As System.Threading.SendOrPostCallback
        
        Private PrenotazioniGruppiGetOperationCompleted As System.Threading.SendOrPostCallback
        
        Private PrenotazioniGruppiSetOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AccessoAvvenutoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AccessoAvvenuto0OperationCompleted As System.Threading.SendOrPostCallback
        
        Private AccessoAvvenutoTestOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ControlloAccessiOnlineOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Records whether UseDefaultCredentials was chosen by a caller (True) or switched on
        ''' automatically for a local endpoint (False). The Url setter reads it to decide whether
        ''' default credentials may be turned off when the endpoint changes.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' Builds a proxy aimed at the endpoint stored in application settings; nothing is sent
        ''' until an operation is called.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' This goes through the shadowed Url setter. The base Url is still unset, so
            ' IsLocalFileSystemWebService returns False for it and the setter leaves credentials
            ' alone.
            Me.Url = My.MySettings.Default.RENREVO_ElneTec_Service
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' The order of these two lines matters: the shadowed setter marks the flag True,
                ' and the next line resets it to False so that the choice counts as automatic.
                ' Swapping them would stop the Url setter from ever turning these credentials off.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' A non-local endpoint keeps the base default for credentials, and the flag is
                ' marked as explicit so that later Url changes never touch UseDefaultCredentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Hides the base Url so that changing the endpoint can also undo automatic local
        ''' credentials; reading it just returns the base value.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' This writes the base property directly, so the explicit flag stays False;
                    ' going through the shadowed setter would mark it explicit.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The new endpoint is stored after the check, because the check needs the old
                ' value still in MyBase.Url.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Hides the base property so that any assignment from outside, even one that repeats the
        ''' current value, marks the credential choice as explicit and stops Url changes from
        ''' resetting it.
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
        
        ''' <summary>
        ''' Raised on the thread or context that started the matching Async call, through the
        ''' callback passed to InvokeAsync. When no handler is attached, the result of that call is
        ''' discarded.
        ''' </summary>
        Public Event PingCompleted As PingCompletedEventHandler
        
        Public Event LoginCompleted As LoginCompletedEventHandler
        
        Public Event LogoutCompleted As LogoutCompletedEventHandler
        
        Public Event CheckConnectionCompleted As CheckConnectionCompletedEventHandler
        
        Public Event PrenotazioniGetCompleted As PrenotazioniGetCompletedEventHandler
        
        Public Event DatiGetCompleted As DatiGetCompletedEventHandler
        
        Public Event PrenotazioniGruppiGetCompleted As PrenotazioniGruppiGetCompletedEventHandler
        
        Public Event PrenotazioniGruppiSetCompleted As PrenotazioniGruppiSetCompletedEventHandler
        
        Public Event AccessoAvvenutoCompleted As AccessoAvvenutoCompletedEventHandler
        
        Public Event AccessoAvvenuto0Completed As AccessoAvvenuto0CompletedEventHandler
        
        Public Event AccessoAvvenutoTestCompleted As AccessoAvvenutoTestCompletedEventHandler
        
        Public Event ControlloAccessiOnlineCompleted As ControlloAccessiOnlineCompletedEventHandler
        
        ''' <summary>
        ''' Document/literal, wrapped: the request is one element named after the operation in the
        ''' service namespace, with each parameter as a child element, and the SOAPAction header is
        ''' the first string.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("ObladorTicket.ELNETEC/Ping", RequestNamespace:="ObladorTicket.ELNETEC", ResponseNamespace:="ObladorTicket.ELNETEC", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Ping() As String
            ' Invoke finds this method by the name given here in order to read its SOAP attribute,
            ' so the string must stay identical to the method name. New Object(-1) {} is an empty
            ' array, meaning the operation takes no parameters. A SOAP fault or transport failure
            ' surfaces as an exception from this call.
            Dim results() As Object = Me.Invoke("Ping", New Object(-1) {})
            ' The return value is the first element of the results array; any out values would
            ' follow it. A missing or null return value yields Nothing from the cast.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Convenience overload that passes Nothing as the user state, so the call cannot be picked
        ''' out later by CancelAsync with a state object.
        ''' </summary>
        Public Overloads Sub PingAsync()
            Me.PingAsync(Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the call and returns at once; the outcome arrives only through PingCompleted.
        ''' </summary>
        Public Overloads Sub PingAsync(ByVal userState As Object)
            ' Creates the delegate once and keeps it in the field, so repeated calls share the
            ' same callback.
            If (Me.PingOperationCompleted Is Nothing) Then
                Me.PingOperationCompleted = AddressOf Me.OnPingOperationCompleted
            End If
            ' The operation name, argument array and callback must all belong to the same
            ' operation, because the callback decides which event is raised.
            Me.InvokeAsync("Ping", New Object(-1) {}, Me.PingOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the InvokeCompletedEventArgs that InvokeAsync produces and turns them into the
        ''' typed arguments for PingCompleted.
        ''' </summary>
        Private Sub OnPingOperationCompleted(ByVal arg As Object)
            ' PingCompletedEvent is the hidden field Visual Basic creates for the event; it is
            ' Nothing while no handler is subscribed, and the arguments are then not even built.
            If (Not (Me.PingCompletedEvent) Is Nothing) Then
                ' The cast cannot fail here, because InvokeAsync always hands this callback an
                ' InvokeCompletedEventArgs.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are passed on unchanged, so a handler
                ' must check Error and Cancelled itself before using the results.
                RaiseEvent PingCompleted(Me, New PingCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The two strings are sent as plain child elements of the request in the order declared;
        ''' the Boolean reply is whatever the remote side returns for these credentials.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("ObladorTicket.ELNETEC/Login", RequestNamespace:="ObladorTicket.ELNETEC", ResponseNamespace:="ObladorTicket.ELNETEC", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Login(ByVal UserName As String, ByVal Password As String) As Boolean
            ' The array order must match the parameter order in the method signature, because the
            ' serializer pairs the values with the parameters by position.
            Dim results() As Object = Me.Invoke("Login", New Object() {UserName, Password})
            ' The Boolean cast assumes the response carried a value; for Boolean and the other
            ' value types below, a missing value converts to False or zero instead of failing.
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub LoginAsync(ByVal UserName As String, ByVal Password As String)
            Me.LoginAsync(UserName, Password, Nothing)
        End Sub
        
        ''' <summary>
        ''' Follows the same pattern as PingAsync: the callback is created once, then the two
        ''' credential strings are queued with the caller's state.
        ''' </summary>
        Public Overloads Sub LoginAsync(ByVal UserName As String, ByVal Password As String, ByVal userState As Object)
            If (Me.LoginOperationCompleted Is Nothing) Then
                Me.LoginOperationCompleted = AddressOf Me.OnLoginOperationCompleted
            End If
            Me.InvokeAsync("Login", New Object() {UserName, Password}, Me.LoginOperationCompleted, userState)
        End Sub
        
        Private Sub OnLoginOperationCompleted(ByVal arg As Object)
            If (Not (Me.LoginCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LoginCompleted(Me, New LoginCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes no arguments, so whatever session Logout ends is tracked by the remote side or by
        ''' shared state on this proxy, not by anything passed here.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("ObladorTicket.ELNETEC/Logout", RequestNamespace:="ObladorTicket.ELNETEC", ResponseNamespace:="ObladorTicket.ELNETEC", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Logout() As Boolean
            ' The operation name must match the method name, as for every Invoke call in this
            ' class.
            Dim results() As Object = Me.Invoke("Logout", New Object(-1) {})
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub LogoutAsync()
            Me.LogoutAsync(Nothing)
        End Sub
        
        Public Overloads Sub LogoutAsync(ByVal userState As Object)
            If (Me.LogoutOperationCompleted Is Nothing) Then
                Me.LogoutOperationCompleted = AddressOf Me.OnLogoutOperationCompleted
            End If
            Me.InvokeAsync("Logout", New Object(-1) {}, Me.LogoutOperationCompleted, userState)
        End Sub
        
        Private Sub OnLogoutOperationCompleted(ByVal arg As Object)
            If (Not (Me.LogoutCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LogoutCompleted(Me, New LogoutCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Useful as a cheap reachability test: it sends an empty request and expects only a
        ''' Boolean back.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("ObladorTicket.ELNETEC/CheckConnection", RequestNamespace:="ObladorTicket.ELNETEC", ResponseNamespace:="ObladorTicket.ELNETEC", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CheckConnection() As Boolean
            Dim results() As Object = Me.Invoke("CheckConnection", New Object(-1) {})
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub CheckConnectionAsync()
            Me.CheckConnectionAsync(Nothing)
        End Sub
        
        Public Overloads Sub CheckConnectionAsync(ByVal userState As Object)
            If (Me.CheckConnectionOperationCompleted Is Nothing) Then
                Me.CheckConnectionOperationCompleted = AddressOf Me.OnCheckConnectionOperationCompleted
            End If
            Me.InvokeAsync("CheckConnection", New Object(-1) {}, Me.CheckConnectionOperationCompleted, userState)
        End Sub
        
        Private Sub OnCheckConnectionOperationCompleted(ByVal arg As Object)
            If (Not (Me.CheckConnectionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CheckConnectionCompleted(Me, New CheckConnectionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The two Date values are serialized as XML dateTime values; which ends of the range are
        ''' included is decided by the remote side.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("ObladorTicket.ELNETEC/PrenotazioniGet", RequestNamespace:="ObladorTicket.ELNETEC", ResponseNamespace:="ObladorTicket.ELNETEC", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PrenotazioniGet(ByVal DataDa As Date, ByVal DataA As Date) As System.Data.DataSet
            ' The dates are boxed into the object array in the order DataDa, DataA, matching the
            ' method signature.
            Dim results() As Object = Me.Invoke("PrenotazioniGet", New Object() {DataDa, DataA})
            ' The DataSet is rebuilt from the XML schema and data in the response, so its tables
            ' and columns are whatever the remote side sends back.
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub PrenotazioniGetAsync(ByVal DataDa As Date, ByVal DataA As Date)
            Me.PrenotazioniGetAsync(DataDa, DataA, Nothing)
        End Sub
        
        Public Overloads Sub PrenotazioniGetAsync(ByVal DataDa As Date, ByVal DataA As Date, ByVal userState As Object)
            If (Me.PrenotazioniGetOperationCompleted Is Nothing) Then
                Me.PrenotazioniGetOperationCompleted = AddressOf Me.OnPrenotazioniGetOperationCompleted
            End If
            Me.InvokeAsync("PrenotazioniGet", New Object() {DataDa, DataA}, Me.PrenotazioniGetOperationCompleted, userState)
        End Sub
        
        Private Sub OnPrenotazioniGetOperationCompleted(ByVal arg As Object)
            If (Not (Me.PrenotazioniGetCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PrenotazioniGetCompleted(Me, New PrenotazioniGetCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The ComandoSql string is sent as it is, with no checks on this side, and the reply comes
        ''' back as a DataSet.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("ObladorTicket.ELNETEC/DatiGet", RequestNamespace:="ObladorTicket.ELNETEC", ResponseNamespace:="ObladorTicket.ELNETEC", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DatiGet(ByVal ComandoSql As String) As System.Data.DataSet
            ' A Nothing argument is sent as an absent or nil element, depending on how the
            ' serializer treats nulls.
            Dim results() As Object = Me.Invoke("DatiGet", New Object() {ComandoSql})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub DatiGetAsync(ByVal ComandoSql As String)
            Me.DatiGetAsync(ComandoSql, Nothing)
        End Sub
        
        Public Overloads Sub DatiGetAsync(ByVal ComandoSql As String, ByVal userState As Object)
            If (Me.DatiGetOperationCompleted Is Nothing) Then
                Me.DatiGetOperationCompleted = AddressOf Me.OnDatiGetOperationCompleted
            End If
            Me.InvokeAsync("DatiGet", New Object() {ComandoSql}, Me.DatiGetOperationCompleted, userState)
        End Sub
        
        Private Sub OnDatiGetOperationCompleted(ByVal arg As Object)
            If (Not (Me.DatiGetCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DatiGetCompleted(Me, New DatiGetCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Has the same date-range shape as PrenotazioniGet but is a separate remote operation with
        ''' its own SOAP action.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("ObladorTicket.ELNETEC/PrenotazioniGruppiGet", RequestNamespace:="ObladorTicket.ELNETEC", ResponseNamespace:="ObladorTicket.ELNETEC", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PrenotazioniGruppiGet(ByVal DataDa As Date, ByVal DataA As Date) As System.Data.DataSet
            Dim results() As Object = Me.Invoke("PrenotazioniGruppiGet", New Object() {DataDa, DataA})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub PrenotazioniGruppiGetAsync(ByVal DataDa As Date, ByVal DataA As Date)
            Me.PrenotazioniGruppiGetAsync(DataDa, DataA, Nothing)
        End Sub
        
        ''' <summary>
        ''' Each operation has its own callback field, so a pending PrenotazioniGet call and a
        ''' pending PrenotazioniGruppiGet call never trigger each other's event.
        ''' </summary>
        Public Overloads Sub PrenotazioniGruppiGetAsync(ByVal DataDa As Date, ByVal DataA As Date, ByVal userState As Object)
            If (Me.PrenotazioniGruppiGetOperationCompleted Is Nothing) Then
                Me.PrenotazioniGruppiGetOperationCompleted = AddressOf Me.OnPrenotazioniGruppiGetOperationCompleted
            End If
            Me.InvokeAsync("PrenotazioniGruppiGet", New Object() {DataDa, DataA}, Me.PrenotazioniGruppiGetOperationCompleted, userState)
        End Sub
        
        Private Sub OnPrenotazioniGruppiGetOperationCompleted(ByVal arg As Object)
            If (Not (Me.PrenotazioniGruppiGetCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PrenotazioniGruppiGetCompleted(Me, New PrenotazioniGruppiGetCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends five values (an integer ID, two strings, a Decimal and a Date) and receives a
        ''' Boolean reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("ObladorTicket.ELNETEC/PrenotazioniGruppiSet", RequestNamespace:="ObladorTicket.ELNETEC", ResponseNamespace:="ObladorTicket.ELNETEC", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PrenotazioniGruppiSet(ByVal IDPrenotazione As Integer, ByVal Email As String, ByVal Importo As Decimal, ByVal Nome As String, ByVal DataScadenza As Date) As Boolean
            ' The Decimal is serialized as an XML decimal, so no value is lost in transit, unlike
            ' a floating-point type.
            Dim results() As Object = Me.Invoke("PrenotazioniGruppiSet", New Object() {IDPrenotazione, Email, Importo, Nome, DataScadenza})
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub PrenotazioniGruppiSetAsync(ByVal IDPrenotazione As Integer, ByVal Email As String, ByVal Importo As Decimal, ByVal Nome As String, ByVal DataScadenza As Date)
            Me.PrenotazioniGruppiSetAsync(IDPrenotazione, Email, Importo, Nome, DataScadenza, Nothing)
        End Sub
        
        Public Overloads Sub PrenotazioniGruppiSetAsync(ByVal IDPrenotazione As Integer, ByVal Email As String, ByVal Importo As Decimal, ByVal Nome As String, ByVal DataScadenza As Date, ByVal userState As Object)
            If (Me.PrenotazioniGruppiSetOperationCompleted Is Nothing) Then
                Me.PrenotazioniGruppiSetOperationCompleted = AddressOf Me.OnPrenotazioniGruppiSetOperationCompleted
            End If
            Me.InvokeAsync("PrenotazioniGruppiSet", New Object() {IDPrenotazione, Email, Importo, Nome, DataScadenza}, Me.PrenotazioniGruppiSetOperationCompleted, userState)
        End Sub
        
        Private Sub OnPrenotazioniGruppiSetOperationCompleted(ByVal arg As Object)
            If (Not (Me.PrenotazioniGruppiSetCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PrenotazioniGruppiSetCompleted(Me, New PrenotazioniGruppiSetCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The reply to this operation is a single string; AccessoAvvenuto0 takes the same four
        ''' inputs but returns an array instead.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("ObladorTicket.ELNETEC/AccessoAvvenuto", RequestNamespace:="ObladorTicket.ELNETEC", ResponseNamespace:="ObladorTicket.ELNETEC", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AccessoAvvenuto(ByVal IDTitoloAccesso As String, ByVal IDTurno As Integer, ByVal HostName As String, ByVal IDVarco As Integer) As String
            Dim results() As Object = Me.Invoke("AccessoAvvenuto", New Object() {IDTitoloAccesso, IDTurno, HostName, IDVarco})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub AccessoAvvenutoAsync(ByVal IDTitoloAccesso As String, ByVal IDTurno As Integer, ByVal HostName As String, ByVal IDVarco As Integer)
            Me.AccessoAvvenutoAsync(IDTitoloAccesso, IDTurno, HostName, IDVarco, Nothing)
        End Sub
        
        Public Overloads Sub AccessoAvvenutoAsync(ByVal IDTitoloAccesso As String, ByVal IDTurno As Integer, ByVal HostName As String, ByVal IDVarco As Integer, ByVal userState As Object)
            If (Me.AccessoAvvenutoOperationCompleted Is Nothing) Then
                Me.AccessoAvvenutoOperationCompleted = AddressOf Me.OnAccessoAvvenutoOperationCompleted
            End If
            Me.InvokeAsync("AccessoAvvenuto", New Object() {IDTitoloAccesso, IDTurno, HostName, IDVarco}, Me.AccessoAvvenutoOperationCompleted, userState)
        End Sub
        
        Private Sub OnAccessoAvvenutoOperationCompleted(ByVal arg As Object)
            If (Not (Me.AccessoAvvenutoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent AccessoAvvenutoCompleted(Me, New AccessoAvvenutoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This is a separate remote operation with its own SOAP action, even though its parameters
        ''' match AccessoAvvenuto exactly.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("ObladorTicket.ELNETEC/AccessoAvvenuto0", RequestNamespace:="ObladorTicket.ELNETEC", ResponseNamespace:="ObladorTicket.ELNETEC", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AccessoAvvenuto0(ByVal IDTitoloAccesso As String, ByVal IDTurno As Integer, ByVal HostName As String, ByVal IDVarco As Integer) As Object()
            Dim results() As Object = Me.Invoke("AccessoAvvenuto0", New Object() {IDTitoloAccesso, IDTurno, HostName, IDVarco})
            ' The elements of the returned Object() get their runtime types from the type
            ' information in the response; the class-level XmlInclude lets the serializer accept
            ' the array type itself.
            Return CType(results(0),Object())
        End Function
        
        Public Overloads Sub AccessoAvvenuto0Async(ByVal IDTitoloAccesso As String, ByVal IDTurno As Integer, ByVal HostName As String, ByVal IDVarco As Integer)
            Me.AccessoAvvenuto0Async(IDTitoloAccesso, IDTurno, HostName, IDVarco, Nothing)
        End Sub
        
        Public Overloads Sub AccessoAvvenuto0Async(ByVal IDTitoloAccesso As String, ByVal IDTurno As Integer, ByVal HostName As String, ByVal IDVarco As Integer, ByVal userState As Object)
            If (Me.AccessoAvvenuto0OperationCompleted Is Nothing) Then
                Me.AccessoAvvenuto0OperationCompleted = AddressOf Me.OnAccessoAvvenuto0OperationCompleted
            End If
            Me.InvokeAsync("AccessoAvvenuto0", New Object() {IDTitoloAccesso, IDTurno, HostName, IDVarco}, Me.AccessoAvvenuto0OperationCompleted, userState)
        End Sub
        
        Private Sub OnAccessoAvvenuto0OperationCompleted(ByVal arg As Object)
            If (Not (Me.AccessoAvvenuto0CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent AccessoAvvenuto0Completed(Me, New AccessoAvvenuto0CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes a local code, an event date and a minute count in place of the host name and gate
        ''' number that AccessoAvvenuto uses.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("ObladorTicket.ELNETEC/AccessoAvvenutoTest", RequestNamespace:="ObladorTicket.ELNETEC", ResponseNamespace:="ObladorTicket.ELNETEC", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AccessoAvvenutoTest(ByVal IDTitoloAccesso As String, ByVal IDTurno As Integer, ByVal CodiceLocale As String, ByVal DataEvento As Date, ByVal MinutiRientro As Integer) As String
            ' The five values are positional; MinutiRientro must stay last to match the signature.
            Dim results() As Object = Me.Invoke("AccessoAvvenutoTest", New Object() {IDTitoloAccesso, IDTurno, CodiceLocale, DataEvento, MinutiRientro})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub AccessoAvvenutoTestAsync(ByVal IDTitoloAccesso As String, ByVal IDTurno As Integer, ByVal CodiceLocale As String, ByVal DataEvento As Date, ByVal MinutiRientro As Integer)
            Me.AccessoAvvenutoTestAsync(IDTitoloAccesso, IDTurno, CodiceLocale, DataEvento, MinutiRientro, Nothing)
        End Sub
        
        Public Overloads Sub AccessoAvvenutoTestAsync(ByVal IDTitoloAccesso As String, ByVal IDTurno As Integer, ByVal CodiceLocale As String, ByVal DataEvento As Date, ByVal MinutiRientro As Integer, ByVal userState As Object)
            If (Me.AccessoAvvenutoTestOperationCompleted Is Nothing) Then
                Me.AccessoAvvenutoTestOperationCompleted = AddressOf Me.OnAccessoAvvenutoTestOperationCompleted
            End If
            Me.InvokeAsync("AccessoAvvenutoTest", New Object() {IDTitoloAccesso, IDTurno, CodiceLocale, DataEvento, MinutiRientro}, Me.AccessoAvvenutoTestOperationCompleted, userState)
        End Sub
        
        Private Sub OnAccessoAvvenutoTestOperationCompleted(ByVal arg As Object)
            If (Not (Me.AccessoAvvenutoTestCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent AccessoAvvenutoTestCompleted(Me, New AccessoAvvenutoTestCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The parameter name includes a non-ASCII letter; the serializer uses parameter names as
        ''' element names, so renaming this parameter would change the request the server receives.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("ObladorTicket.ELNETEC/ControlloAccessiOnline", RequestNamespace:="ObladorTicket.ELNETEC", ResponseNamespace:="ObladorTicket.ELNETEC", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ControlloAccessiOnline(ByVal DataValidità As Date, ByVal LastDownload As Date) As System.Data.DataSet
            ' Both dates are sent as dateTime values, and the DataSet is rebuilt from the response
            ' in the same way as for the other DataSet operations.
            Dim results() As Object = Me.Invoke("ControlloAccessiOnline", New Object() {DataValidità, LastDownload})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub ControlloAccessiOnlineAsync(ByVal DataValidità As Date, ByVal LastDownload As Date)
            Me.ControlloAccessiOnlineAsync(DataValidità, LastDownload, Nothing)
        End Sub
        
        ''' <summary>
        ''' Follows the same lazy-callback pattern; the operation name string must match
        ''' ControlloAccessiOnline exactly.
        ''' </summary>
        Public Overloads Sub ControlloAccessiOnlineAsync(ByVal DataValidità As Date, ByVal LastDownload As Date, ByVal userState As Object)
            If (Me.ControlloAccessiOnlineOperationCompleted Is Nothing) Then
                Me.ControlloAccessiOnlineOperationCompleted = AddressOf Me.OnControlloAccessiOnlineOperationCompleted
            End If
            Me.InvokeAsync("ControlloAccessiOnline", New Object() {DataValidità, LastDownload}, Me.ControlloAccessiOnlineOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' When the call has been cancelled or has failed, the event is still raised, with
        ''' Cancelled or Error set for the handler to check.
        ''' </summary>
        Private Sub OnControlloAccessiOnlineOperationCompleted(ByVal arg As Object)
            If (Not (Me.ControlloAccessiOnlineCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ControlloAccessiOnlineCompleted(Me, New ControlloAccessiOnlineCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending async call started with this same userState; its Completed event
        ''' then reports Cancelled. Calls started through the overloads without a state object pass
        ''' Nothing, so they cannot be told apart here.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Decides whether an endpoint counts as local for the automatic-credentials rule. The rule
        ''' is: host localhost, in any letter case, and port 1024 or above.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A Nothing URL counts as non-local. The empty-string test compares references, so an
            ' empty string that is a different instance moves on to the Uri constructor.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' The Uri constructor throws UriFormatException for a relative or malformed string, so
            ' a bad URL makes the constructor of this proxy or the Url setter fail instead of
            ' returning False.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            ' Any other host, or localhost on a port below 1024, counts as non-local.
            Return false
        End Function
    End Class
    
End Namespace
