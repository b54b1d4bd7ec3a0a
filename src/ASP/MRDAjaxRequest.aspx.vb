' Sets up a session-enabled page over the MRDAjaxRequest base class, recording its own markup and
' code files as dependencies and enabling request input validation. Construction fills the shared
' dependency list on first use; FrameworkInitialize then registers it with each instance.
Namespace ASP
<System.Runtime.CompilerServices.CompilerGlobalScope>
Public Class mrd_mrdajaxrequest_aspx
Inherits Global.MRDAjaxRequest
Implements System.Web.SessionState.IRequiresSessionState

    Private Shared __initialized As Boolean
    Private Shared __fileDependencies As Object

    <System.Diagnostics.DebuggerNonUserCode>
    Public Sub New()
        Me.AppRelativeVirtualPath = "~/MRD/MRDAjaxRequest.aspx"
        If Not __initialized Then
            Dim dependencies(1) As String
            dependencies(0) = "~/MRD/MRDAjaxRequest.aspx"
            dependencies(1) = "~/MRD/MRDAjaxRequest.aspx.vb"
            ' The shared dependency list is built only once, guarded by __initialized, and reused
            ' by every later instance.
            __fileDependencies = GetWrappedFileDependencies(dependencies)
            __initialized = True
        End If
        ' ScriptTimeout is in seconds, so 30000000 allows roughly 347 days per request.
        Server.ScriptTimeout = 30000000
    End Sub

    Protected Overrides ReadOnly Property SupportAutoEvents() As Boolean
        Get
            ' Returning False stops handlers such as Page_Load from being wired up automatically
            ' by name.
            Return False
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCode>
    Private Sub __BuildControlTree(ByVal __ctrl As mrd_mrdajaxrequest_aspx)
        InitializeCulture()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode>
    Protected Overrides Sub FrameworkInitialize()
        MyBase.FrameworkInitialize()
        __BuildControlTree(Me)
        AddWrappedFileDependencies(__fileDependencies)
        ' ValidateInput flags the request collections so they are checked when first read.
        Request.ValidateInput()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode>
    Public Overrides Function GetTypeHashCode() As Integer
        Return 5381
    End Function

    <System.Diagnostics.DebuggerNonUserCode>
    Public Overrides Sub ProcessRequest(ByVal context As System.Web.HttpContext)
        MyBase.ProcessRequest(context)
    End Sub
End Class
End Namespace
