' Stand-in for the ServiceStack self-host (not served by the package registry here), with the members
' that Form1 uses: an HttpListener host that finds the request types by their Route in the given
' assemblies, binds the {path} variables, the query string and the JSON body (Newtonsoft.Json),
' calls the Service method named after the verb (else Any) and writes the answer as JSON.
Imports System.Net
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Funq
    Public Class Container
    End Class
End Namespace

Namespace ServiceStack
    <AttributeUsage(AttributeTargets.Class, AllowMultiple:=True)>
    Public Class RouteAttribute
        Inherits Attribute
        Public ReadOnly Property Path As String
        Public ReadOnly Property Verbs As String
        Public Sub New(path As String, verbs As String)
            Me.Path = path
            Me.Verbs = verbs
        End Sub

        ' The {variables} of the path when it fits this route, else Nothing.
        Friend Function PathVariables(verb As String, requestPath As String) As Dictionary(Of String, String)
            If Verbs <> "" AndAlso Not Verbs.ToUpperInvariant.Split(","c).Select(Function(v) v.Trim).Contains(verb) Then Return Nothing
            Dim pattern = "^" & Regex.Replace(Regex.Escape(Path.TrimEnd("/"c)), "\\\{(\w+)}", "(?<$1>[^/]+)") & "/?$"
            Dim re As New Regex(pattern, RegexOptions.IgnoreCase)
            Dim m = re.Match(requestPath)
            If Not m.Success Then Return Nothing
            Dim vars As New Dictionary(Of String, String)
            For Each name In re.GetGroupNames.Where(Function(n) Not Char.IsDigit(n(0)))
                vars(name) = Uri.UnescapeDataString(m.Groups(name).Value)
            Next
            Return vars
        End Function
    End Class

    ' The base of the services: a public method Get, Post, ... or Any takes the request object.
    Public Class Service
    End Class

    ' Adds the CORS headers to each answer and answers OPTIONS; a page may read the answer only when its Origin is in the whitelist.
    Public Class CorsFeature
        Private ReadOnly whitelist As ICollection(Of String)

        Public Sub New(allowOriginWhitelist As ICollection(Of String))
            whitelist = allowOriginWhitelist
        End Sub

        Friend Sub Apply(request As HttpListenerRequest, response As HttpListenerResponse)
            If whitelist.Contains(request.Headers("Origin")) Then
                response.AddHeader("Access-Control-Allow-Origin", request.Headers("Origin"))
                response.AddHeader("Vary", "Origin")
            End If
            response.AddHeader("Access-Control-Allow-Methods", "GET, POST, PUT, DELETE, OPTIONS")
            response.AddHeader("Access-Control-Allow-Headers", "Content-Type")
        End Sub
    End Class

    Public MustInherit Class AppSelfHostBase
        Public ReadOnly Property Plugins As New List(Of Object)
        Private ReadOnly assemblies As Assembly()
        ' The host serving each URL of this process: a host started again on a URL takes over its listener.
        Private Shared ReadOnly hosts As New Dictionary(Of String, AppSelfHostBase)

        Public Sub New(serviceName As String, ParamArray assembliesWithServices As Assembly())
            assemblies = assembliesWithServices
        End Sub

        Public Overridable Sub Configure(container As Funq.Container)
        End Sub

        Public Function Init() As AppSelfHostBase
            Configure(New Funq.Container())
            Return Me
        End Function

        ' Listens on the URL; requests are served one after another on one background thread.
        Public Function Start(url As String) As AppSelfHostBase
            SyncLock hosts
                If Not hosts.ContainsKey(url) Then
                    Dim listener As New HttpListener()
                    listener.Prefixes.Add(url)
                    listener.Start()
                    Dim worker As New Thread(Sub() Serve(url, listener)) With {.IsBackground = True, .Name = "AppSelfHost"}
                    worker.Start()
                End If
                hosts(url) = Me
            End SyncLock
            Return Me
        End Function

        Private Shared Sub Serve(url As String, listener As HttpListener)
            Do
                Dim context = listener.GetContext()
                Try
                    hosts(url).Handle(context)
                Catch ex As Exception
                    Write(context.Response, 500, JsonConvert.SerializeObject(New With {.message = If(ex.InnerException, ex).Message}))
                End Try
            Loop
        End Sub

        Private Sub Handle(context As HttpListenerContext)
            Dim request = context.Request
            Dim verb = request.HttpMethod.ToUpperInvariant
            For Each cors In Plugins.OfType(Of CorsFeature)
                cors.Apply(request, context.Response)
                If verb = "OPTIONS" Then
                    Write(context.Response, 200, "")
                    Return
                End If
            Next
            For Each requestType In assemblies.SelectMany(Function(a) a.GetTypes)
                For Each route In requestType.GetCustomAttributes(Of RouteAttribute)()
                    Dim vars = route.PathVariables(verb, request.Url.AbsolutePath)
                    If vars IsNot Nothing Then
                        Dim answer = Invoke(requestType, verb, Bind(requestType, request, vars))
                        Write(context.Response, If(answer Is Nothing, 204, 200), If(answer Is Nothing, "", JsonConvert.SerializeObject(answer)))
                        Return
                    End If
                Next
            Next
            Write(context.Response, 404, JsonConvert.SerializeObject(New With {.message = "No route for " & verb & " " & request.Url.AbsolutePath}))
        End Sub

        ' The request object from the JSON body, the query string and the {path} variables.
        Private Shared Function Bind(requestType As Type, request As HttpListenerRequest, vars As Dictionary(Of String, String)) As Object
            Dim body As String
            Using reader As New StreamReader(request.InputStream, Encoding.UTF8)
                body = reader.ReadToEnd
            End Using
            Dim fields = If(body.Trim = "", New JObject(), JObject.Parse(body))
            For Each key As String In request.QueryString.Keys
                If key IsNot Nothing Then fields(key) = request.QueryString(key)
            Next
            For Each pair In vars
                fields(pair.Key) = pair.Value
            Next
            Return fields.ToObject(requestType)
        End Function

        ' Calls the method named after the verb, else Any, of the Service that takes this request type.
        Private Function Invoke(requestType As Type, verb As String, dto As Object) As Object
            For Each name In {verb, "Any"}
                For Each serviceType In assemblies.SelectMany(Function(a) a.GetTypes).Where(Function(t) GetType(Service).IsAssignableFrom(t))
                    Dim method = serviceType.GetMethods.FirstOrDefault(Function(m) String.Equals(m.Name, name, StringComparison.OrdinalIgnoreCase) AndAlso
                        m.GetParameters.Length = 1 AndAlso m.GetParameters(0).ParameterType Is requestType)
                    If method IsNot Nothing Then Return method.Invoke(Activator.CreateInstance(serviceType), {dto})
                Next
            Next
            Throw New MissingMethodException("No service takes " & requestType.Name)
        End Function

        Private Shared Sub Write(response As HttpListenerResponse, statusCode As Integer, json As String)
            Dim bytes = Encoding.UTF8.GetBytes(json)
            response.StatusCode = statusCode
            response.ContentType = "application/json; charset=utf-8"
            response.ContentLength64 = bytes.Length
            response.OutputStream.Write(bytes, 0, bytes.Length)
            response.OutputStream.Close()
        End Sub
    End Class
End Namespace
