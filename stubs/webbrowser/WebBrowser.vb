' Stand-in for Mono's WebKit browser engine: the assembly mono-webkit with its class
' Mono.WebKit.WebBrowser, which Mono's WebBrowser control creates when MONO_BROWSER_ENGINE=webkit
' and uses as a Mono.WebBrowser.IWebBrowser. It renders nothing and runs no script:
' - Load succeeds;
' - Navigation.Go(url) reads the local file that the URL names (about:blank, or what it can't
'   read, gives an empty page) and raises LoadStarted, LoadCommited and LoadFinished;
' - the document's Write adds HTML to the page;
' - the document's InvokeScript writes the script call it was given to standard output;
' - the document element's OuterHTML (WebBrowser.DocumentText) is the page's HTML.
' Visual Basic can't declare IWebBrowser's CreateNewWindow event (its delegate returns a value),
' so the engine answers the interfaces' calls by name as a RealProxy; every other member stays
' empty and returns Nothing, 0 or False.
Imports System.Collections.Generic
Imports System.Reflection
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Activation
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports Mono.WebBrowser
Imports Mono.WebBrowser.DOM

Namespace Mono.WebKit

    ''' <summary>The class Mono creates; its attribute hands back an Engine in its place.</summary>
    <EngineFactory>
    Public Class WebBrowser
        Inherits ContextBoundObject
    End Class

    <AttributeUsage(AttributeTargets.Class)>
    Public Class EngineFactoryAttribute
        Inherits ProxyAttribute

        Public Overrides Function CreateInstance(serverType As Type) As MarshalByRefObject
            Return CType(New Engine(serverType).GetTransparentProxy(), MarshalByRefObject)
        End Function
    End Class

    ''' <summary>Answers IWebBrowser and INavigation calls, and IDocument calls for its page.</summary>
    Public Class Engine
        Inherits RealProxy
        Implements IRemotingTypeInfo

        Private ReadOnly handlers As New Dictionary(Of String, [Delegate])
        Private ReadOnly page As Page
        Private document As Object

        Public Sub New(serverType As Type, Optional page As Page = Nothing)
            MyBase.New(serverType)
            Me.page = page
        End Sub

        Public Property TypeName As String Implements IRemotingTypeInfo.TypeName

        Public Function CanCastTo(fromType As Type, o As Object) As Boolean Implements IRemotingTypeInfo.CanCastTo
            Return fromType.IsInterface
        End Function

        Public Overrides Function Invoke(msg As IMessage) As IMessage
            If TypeOf msg Is IConstructionCallMessage Then
                Return New ConstructionResponse(Nothing, Nothing)
            End If
            Dim c = CType(msg, IMethodCallMessage)
            Dim result As Object = Nothing
            Dim name = c.MethodName
            If name.StartsWith("add_") Then
                Dim eventName = name.Substring(4), before As [Delegate] = Nothing
                handlers.TryGetValue(eventName, before)
                handlers(eventName) = [Delegate].Combine(before, CType(c.Args(0), [Delegate]))
            ElseIf page IsNot Nothing Then
                result = InvokeOnPage(name, c.Args)
            ElseIf name = "Load" Then
                result = True
            ElseIf name = "get_Navigation" Then
                result = GetTransparentProxy()
            ElseIf name = "get_Document" Then
                result = document
            ElseIf name = "Go" AndAlso TypeOf c.Args(0) Is String Then
                Go(CStr(c.Args(0)))
            End If
            Dim returnType = CType(c.MethodBase, MethodInfo).ReturnType
            If result Is Nothing AndAlso returnType.IsValueType AndAlso returnType IsNot GetType(Void) Then
                result = Activator.CreateInstance(returnType)
            End If
            Return New ReturnMessage(result, Nothing, 0, c.LogicalCallContext, c)
        End Function

        Private Sub Go(url As String)
            Dim html = ""
            Dim uri As Uri = Nothing
            If Uri.TryCreate(url, UriKind.Absolute, uri) AndAlso uri.IsFile AndAlso IO.File.Exists(uri.LocalPath) Then
                html = IO.File.ReadAllText(uri.LocalPath)
            End If
            document = New Engine(GetType(IDocument), New Page With {.Url = url, .Html = html}).GetTransparentProxy()
            Raise("LoadStarted", New LoadStartedEventArgs(url, Nothing))
            Raise("LoadCommited", New LoadCommitedEventArgs(url))
            Raise("LoadFinished", New LoadFinishedEventArgs(url))
        End Sub

        Private Sub Raise(name As String, e As EventArgs)
            If handlers.ContainsKey(name) Then handlers(name).DynamicInvoke(GetTransparentProxy(), e)
        End Sub

        Private Function InvokeOnPage(name As String, args As Object()) As Object
            Select Case name
                Case "Write"
                    page.Html &= CStr(args(0))
                Case "InvokeScript"
                    Console.WriteLine(args(0))
                Case "get_Url"
                    Return page.Url
                Case "get_DocumentElement"
                    Return GetTransparentProxy()
                Case "get_OuterHTML"
                    Return page.Html
            End Select
            Return Nothing
        End Function
    End Class

    ''' <summary>The current page: its URL and its HTML.</summary>
    Public Class Page
        Public Url As String
        Public Html As String
    End Class

End Namespace
