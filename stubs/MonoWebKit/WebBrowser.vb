' Stand-in for the browser engine (a renderer), which Debian's Mono lacks. Mono's WebBrowser loads
' this assembly when MONO_BROWSER_ENGINE=webkit and casts a new Mono.WebKit.WebBrowser to
' IWebBrowser. Visual Basic can't declare IWebBrowser's CreateNewWindow event (its delegate returns
' a value), so the class is created as a proxy that answers the interface's calls: it reports each
' navigation as started and finished, so that ReadyState becomes Complete, and draws nothing.
' Every other member does nothing and returns its type's default.
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Activation
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports Mono.WebBrowser

<EngineProxy>
Public Class WebBrowser
    Inherits ContextBoundObject
End Class

<AttributeUsage(AttributeTargets.Class)>
Public Class EngineProxyAttribute
    Inherits ProxyAttribute

    Public Overrides Function CreateInstance(ByVal serverType As Type) As MarshalByRefObject
        Return CType(New Engine().GetTransparentProxy(), MarshalByRefObject)
    End Function
End Class

Friend Class Engine
    Inherits RealProxy
    Implements IRemotingTypeInfo

    Private ReadOnly Handlers As New Dictionary(Of String, [Delegate])

    Public Sub New()
        MyBase.New(GetType(WebBrowser))
    End Sub

    Public Property TypeName As String = GetType(WebBrowser).AssemblyQualifiedName Implements IRemotingTypeInfo.TypeName

    Public Function CanCastTo(ByVal fromType As Type, ByVal o As Object) As Boolean Implements IRemotingTypeInfo.CanCastTo
        Return fromType.IsAssignableFrom(GetType(WebBrowser)) OrElse fromType Is GetType(IWebBrowser) _
            OrElse fromType Is GetType(DOM.INavigation)
    End Function

    Private Sub Raise(ByVal name As String, ByVal e As EventArgs)
        Dim handler As [Delegate] = Nothing
        If Handlers.TryGetValue(name, handler) AndAlso handler IsNot Nothing Then handler.DynamicInvoke(GetTransparentProxy(), e)
    End Sub

    Public Overrides Function Invoke(ByVal msg As IMessage) As IMessage
        If TypeOf msg Is IConstructionCallMessage Then
            Return Services.EnterpriseServicesHelper.CreateConstructionReturnMessage(msg, GetTransparentProxy())
        End If
        Dim callMsg As IMethodCallMessage = CType(msg, IMethodCallMessage)
        Dim method As Reflection.MethodInfo = CType(callMsg.MethodBase, Reflection.MethodInfo)
        Dim result As Object = Nothing
        If method.ReturnType.IsValueType AndAlso method.ReturnType IsNot GetType(Void) Then
            result = Activator.CreateInstance(method.ReturnType)
        End If
        Select Case method.Name
            Case "Load", "get_Initialized"
                result = True
            Case "get_Navigation"
                result = GetTransparentProxy()
            Case "Go"
                Dim url As String = TryCast(callMsg.Args(0), String)
                If url IsNot Nothing Then
                    Dim started As New LoadStartedEventArgs(url, "")
                    Raise("LoadStarted", started)
                    If Not started.Cancel Then Raise("LoadFinished", New LoadFinishedEventArgs(url))
                End If
            Case Else
                Dim name As String = method.Name.Substring(method.Name.IndexOf("_") + 1)
                Dim handler As [Delegate] = Nothing
                Handlers.TryGetValue(name, handler)
                If method.Name.StartsWith("add_") Then
                    Handlers(name) = [Delegate].Combine(handler, CType(callMsg.Args(0), [Delegate]))
                ElseIf method.Name.StartsWith("remove_") Then
                    Handlers(name) = [Delegate].Remove(handler, CType(callMsg.Args(0), [Delegate]))
                End If
        End Select
        Return New ReturnMessage(result, Nothing, 0, callMsg.LogicalCallContext, callMsg)
    End Function
End Class
