' Stand-in for the DotNetBrowser browser engine: a plain browser that fetches each page over HTTP and
' raises the load events; there is no script engine, so only the window object keeps what the code sets on it.
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports DotNetBrowser.Events

Namespace DotNetBrowser

    Public Class BrowserPreferences
        Private Shared switches As New List(Of String)
        Public Shared Sub SetChromiumSwitches(ByVal args As String())
            ' The switches are only kept in this list and never reach an engine, while
            ' DotNetBrowser passes them to Chromium.
            switches.AddRange(args)
        End Sub
    End Class

    Public Class ProxyConfig
    End Class

    Public Class AutoDetectProxyConfig
        Inherits ProxyConfig
    End Class

    Public Class BrowserContextParams
        Public ReadOnly DataDir As String
        Public Property ProxyConfig As ProxyConfig
        Public Sub New(ByVal dataDir As String)
            Me.DataDir = dataDir
        End Sub
    End Class

    Public Class BrowserContext
        Public ReadOnly Params As BrowserContextParams
        Public Sub New(ByVal params As BrowserContextParams)
            Me.Params = params
        End Sub
    End Class

    Public Class BrowserFactory
        Public Shared Function Create(ByVal context As BrowserContext) As Browser
            Return New Browser(context)
        End Function
    End Class

    ''' <summary>The cache is the context's data folder: clearing it empties that folder.</summary>
    Public Class CacheStorage
        Private ReadOnly folder As String
        Friend Sub New(ByVal folder As String)
            Me.folder = folder
        End Sub
        Public Sub ClearCache(Optional ByVal callback As Action = Nothing)
            If folder > "" AndAlso Directory.Exists(folder) Then
                For Each f In Directory.GetFiles(folder)
                    File.Delete(f)
                Next
                For Each d In Directory.GetDirectories(folder)
                    Directory.Delete(d, True)
                Next
            End If
            If callback IsNot Nothing Then callback()
        End Sub
    End Class

    Public Delegate Sub FinishLoadingFrameHandler(ByVal sender As Object, ByVal e As FinishLoadingEventArgs)

    Public Class Browser
        Implements IDisposable

        Private ReadOnly context As BrowserContext
        Private ReadOnly window As New JSObject
        ''' <summary>
        ''' ZoomLevel is only stored, and the view draws the page text the same at any value, unlike
        ''' DotNetBrowser, which zooms the page.
        ''' </summary>
        Public Property ZoomLevel As Double
        Public Property URL As String = ""
        Public Property HTML As String = ""
        Public ReadOnly Property CacheStorage As CacheStorage
        Public Event FinishLoadingFrameEvent As FinishLoadingFrameHandler
        Public Event PageLoaded As EventHandler
        ''' <summary>The view showing this browser's pages.</summary>
        Friend View As Control

        Friend Sub New(ByVal context As BrowserContext)
            Me.context = context
            Dim dir As String = ""
            If context IsNot Nothing AndAlso context.Params IsNot Nothing Then dir = context.Params.DataDir
            _CacheStorage = New CacheStorage(dir)
        End Sub

        ''' <summary>
        ''' Starts the load and returns, as a browser engine does: the page is fetched on the engine's own thread, which
        ''' raises the load events once the page has been shown in its view (its window made). A failed fetch shows an
        ''' error page, as a browser does, and the load still finishes.
        ''' </summary>
        Public Sub LoadURL(ByVal url As String)
            Me.URL = url
            Dim load As New Threading.Thread(
                Sub()
                    Try
                        Using wc As New WebClient
                            HTML = wc.DownloadString(url)
                        End Using
                    Catch ex As Exception
                        HTML = "<html><body>" & url & ": " & ex.Message & "</body></html>"
                    End Try
                    For i As Integer = 1 To 200
                        If View Is Nothing OrElse View.IsHandleCreated OrElse View.IsDisposed Then Exit For
                        Threading.Thread.Sleep(50)
                    Next
                    RaiseEvent PageLoaded(Me, EventArgs.Empty)
                    RaiseEvent FinishLoadingFrameEvent(Me, New FinishLoadingEventArgs(Me, url, True))
                End Sub) With {.IsBackground = True}
            load.Start()
        End Sub

        ''' <summary>"window" gives the window object; any other script has no engine to run it and gives null.</summary>
        Public Function ExecuteJavaScriptAndReturnValue(ByVal script As String) As JSValue
            If script.Trim() = "window" Then Return window
            Return New JSValue(Nothing)
        End Function

        Public Function GetRemoteDebuggingURL() As String
            ' Always empty in this stub, while DotNetBrowser gives the DevTools address when
            ' remote debugging is on.
            Return ""
        End Function

        ''' <summary>
        ''' Does nothing here, while DotNetBrowser's Dispose shuts the browser instance down. A load
        ''' thread that has already started still runs and raises its events.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class JSValue
        Protected ReadOnly value As Object
        Public Sub New(ByVal value As Object)
            Me.value = value
        End Sub
        Public Function IsFunction() As Boolean
            Return TypeOf Me Is JSFunction
        End Function
        Public Function IsString() As Boolean
            Return TypeOf value Is String
        End Function
        Public Function IsNull() As Boolean
            Return value Is Nothing AndAlso Not TypeOf Me Is JSObject
        End Function
        Public Function AsObject() As JSObject
            Return TryCast(Me, JSObject)
        End Function
        Public Function AsFunction() As JSFunction
            Return TryCast(Me, JSFunction)
        End Function
        Public Overrides Function ToString() As String
            If value Is Nothing Then Return "null"
            Return value.ToString()
        End Function
    End Class

    Public Class JSObject
        Inherits JSValue
        Private ReadOnly props As New Dictionary(Of String, Object)
        Public Sub New()
            MyBase.New(Nothing)
        End Sub
        Public Function SetProperty(ByVal name As String, ByVal value As Object) As Boolean
            props(name) = value
            Return True
        End Function
        Public Function GetProperty(ByVal name As String) As Object
            Dim v As Object = Nothing
            props.TryGetValue(name, v)
            Return v
        End Function
        Public Overrides Function ToString() As String
            Return "[object Window]"
        End Function
    End Class

    Public Class JSFunction
        Inherits JSValue
        Private ReadOnly fn As Func(Of Object(), Object)
        Public Sub New(ByVal fn As Func(Of Object(), Object))
            MyBase.New(Nothing)
            Me.fn = fn
        End Sub
        Public Function InvokeAndReturnValue(ByVal thisObject As JSObject, ParamArray args As Object()) As JSValue
            Return New JSValue(fn(args))
        End Function
    End Class

End Namespace

Namespace DotNetBrowser.Events
    Public Class FinishLoadingEventArgs
        Inherits EventArgs
        Public ReadOnly Property Browser As Browser
        Public ReadOnly Property ValidatedURL As String
        Public ReadOnly Property IsMainFrame As Boolean
        Public Sub New(ByVal browser As Browser, ByVal url As String, ByVal isMainFrame As Boolean)
            _Browser = browser
            _ValidatedURL = url
            _IsMainFrame = isMainFrame
        End Sub
    End Class
End Namespace

Namespace DotNetBrowser.WinForms
    ''' <summary>Shows the address and the text of the loaded page.</summary>
    Public Class WinFormsBrowserView
        Inherits Control
        Public ReadOnly Property Browser As Browser
        Public Sub New(ByVal browser As Browser)
            _Browser = browser
            BackColor = Color.White
            browser.View = Me
            AddHandler browser.PageLoaded, Sub() If IsHandleCreated Then BeginInvoke(New MethodInvoker(AddressOf Invalidate)) Else Invalidate()
        End Sub
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim page As String = Regex.Replace(Browser.HTML, "<(script|style)[^>]*>.*?</\1>", "", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            page = Browser.URL & vbCrLf & vbCrLf & Regex.Replace(page, "<[^>]+>", " ")
            e.Graphics.DrawString(page, Font, Brushes.Black, New RectangleF(8, 8, Width - 16, Height - 16))
        End Sub
    End Class
End Namespace
