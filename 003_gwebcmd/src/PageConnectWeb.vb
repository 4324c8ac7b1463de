' Drives the wizard page where the user enters a web data URL, chooses an OAuth provider, scope
' and Accept type, and tests the connection. Editing the URL runs discovery, normally on a
' BackgroundWorker, through WebAuthClient, and the results are cached per URL in TestedUrls.
' UpdateFormByTestedData copies a cached result into ConnectionData.Connection and recomputes
' StepComplete and HasNextStep. The test button runs a synchronous request and writes its outcome
' back into the same cache. Edits to the service URL, provider or scope are compared against the
' cached entry, so a changed setting marks the step incomplete until it is tested again.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Net
Imports System.Text
Partial Public Class PageConnectWeb
    Inherits PageBase
    Implements INotifyPropertyChanged

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Friend Overrides Sub AutoResize()
    End Sub
    ''' <summary>
    ''' Runs when the page is accepted: it stores the auth data WebAuthClient holds for the current
    ''' service URL and copies the page URL into ConnectionData; it never rejects.
    ''' </summary>
    Friend Overrides Function Confirm() As Boolean
        With ConnectionData
            .Connection.AuthData = WebAuthClient.GetServiceAuthData(.Connection.ServiceUrl)
            .Url = Me.Url
        End With
        Return True
    End Function
    ''' <summary>
    ''' The first call finds no URL binding yet, so it loads the URL history and providers, binds
    ''' the controls and pulls the saved URL in. Later calls only refresh the Accept choice,
    ''' discovery and step state.
    ''' </summary>
    Friend Overrides Sub Reload()
        If Me.ComboBoxUrl.DataBindings.Count = 0 Then
            LoadUrls()
            LoadProviders()
            BindControls()
            ' Runs after BindControls so the URL binding pushes the saved value into ComboBoxUrl.
            Me.Url = Me.ConnectionData.Url
        End If
        Me.LabelDiscovering.Visible = False
        ' Recomputes the Accept name from the bound MIME text, e.g. "application/xml" selects
        ' "XML" and an empty text selects "Auto".
        Me.ComboBoxAccept.SelectedItem = GetAcceptNameByText(Me.ComboBoxAcceptText.Text)
        DiscoverOnUrlChange()
        UpdateStepComplete()
    End Sub

    ''' <summary>
    ''' Each time the page is shown, the host form shrinks back to its minimum size.
    ''' </summary>
    Private Sub PageConnectWeb_VisibleChanged(sender As Object, e As System.EventArgs) Handles Me.VisibleChanged
        If Me.Visible Then
            ParentForm.Size = ParentForm.MinimumSize
        End If
    End Sub

    ''' <summary>
    ''' Runs once from Reload, after LoadProviders, so the provider combo has its list when
    ''' SelectedValue is bound.
    ''' </summary>
    Private Sub BindControls()
        ComboBoxUrl.DataBindings.Add("Text", Me, "Url")
        ComboBoxOAuthProvider.DataSource = OAuthProviders
        ComboBoxOAuthProvider.DisplayMember = "FriendlyName"
        ComboBoxOAuthProvider.ValueMember = "ProviderName"
        ' SelectedValue maps through ValueMember, so Connection.AuthProvider receives the
        ' ProviderName, which is an empty string for the leading no-provider entry.
        ComboBoxOAuthProvider.DataBindings.Add("SelectedValue", ConnectionData.Connection, "AuthProvider")
        ComboBoxServiceUrl.DataBindings.Add("Text", ConnectionData.Connection, "ServiceUrl")
        ComboBoxScope.DataBindings.Add("Text", ConnectionData.Connection, "Scope")
        ComboBoxAcceptText.DataBindings.Add("Text", ConnectionData.Connection, "Accept")
        ' Enabled follows TestConnectionEnabled, which the Url setter announces through both
        ' PropertyChanged and TestConnectionEnabledChanged.
        ButtonTestWebConnection.DataBindings.Add("Enabled", Me, "TestConnectionEnabled", True, DataSourceUpdateMode.OnPropertyChanged)

        ' These bindings use OAuthProviders, the same list the provider combo uses as its
        ' DataSource, so they share its currency position and follow whichever provider is
        ' selected.
        LabelClientId.DataBindings.Add("Text", OAuthProviders, "ClientIdText")
        LabelClientSecret.DataBindings.Add("Text", OAuthProviders, "ClientSecretText")

        LabelClientId.DataBindings.Add("Visible", OAuthProviders, "IsOAuthProviderConfigurable")
        LabelClientSecret.DataBindings.Add("Visible", OAuthProviders, "IsOAuthProviderConfigurable")
        LabelRedirectUrl.DataBindings.Add("Visible", OAuthProviders, "IsRedirectUrlRequired")

        TextBoxClientId.DataBindings.Add("Visible", OAuthProviders, "IsOAuthProviderConfigurable")
        TextBoxClientSecret.DataBindings.Add("Visible", OAuthProviders, "IsOAuthProviderConfigurable")
        TextBoxRedirectUrl.DataBindings.Add("Visible", OAuthProviders, "IsRedirectUrlRequired")

        TextBoxClientId.DataBindings.Add("Text", OAuthProviders, "ClientId")
        TextBoxClientSecret.DataBindings.Add("Text", OAuthProviders, "ClientSecret")
        TextBoxRedirectUrl.DataBindings.Add("Text", OAuthProviders, "RedirectUrl")
    End Sub
    ''' <summary>
    ''' Fills the URL history once; a Nothing list from the helper leaves the combo empty.
    ''' </summary>
    Private Sub LoadUrls()
        If ComboBoxUrl.Items.Count > 0 Then Exit Sub
        Dim list As String() = ConnectionData.Helper.GetUrlList()
        If list Is Nothing Then Exit Sub
        ' An ArgumentException from AddRange is swallowed so the page still loads.
        Try
            ComboBoxUrl.Items.AddRange(list)
        Catch ex As ArgumentException
        End Try
    End Sub
    Private Sub LoadProviders()
        ' The first entry has no Provider and stands for "no authentication"; its name and
        ' captions fall back to empty or Consumer text.
        OAuthProviders.Add(New OAuthProviderInfo())
        For Each Provider As OAuthProvider In WebAuthClient.GetOAuthProviders()
            OAuthProviders.Add(New OAuthProviderInfo() With {.Provider = Provider})
        Next
    End Sub
    ''' <summary>
    ''' When set, HasNextStep stays False even if the service exposes metadata.
    ''' </summary>
    Friend Property NextStepDisabled As Boolean
    Private Sub UpdateStepComplete()
        If Not IsUrlValid(Url) Then
            Me.StepComplete = False
        ElseIf Me.StatusCode <> 200 Then
            Me.StepComplete = False
        Else
            Me.StepComplete = True
            If NextStepDisabled Then
                Me.HasNextStep = False
            ElseIf Me.ConnectionData.Connection.HasMetadata Then
                Me.HasNextStep = True
            Else
                Me.HasNextStep = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Raised for Url and TestConnectionEnabled so that data binding refreshes the bound controls.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Protected Sub NotifyPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Property Url As String
        Get
            Return _Url
        End Get
        Set(ByVal value As String)
            ' Setting an equal value returns early, which stops the ComboBoxUrl binding from
            ' re-entering the setter.
            If _Url = value Then Exit Property
            _Url = value
            Me.NotifyPropertyChanged("Url")
            RaiseEvent UrlChanged(Me, EventArgs.Empty)
            ' TestConnectionEnabled is derived from the URL, so it is announced whenever the URL
            ' changes.
            Me.NotifyPropertyChanged("TestConnectionEnabled")
            RaiseEvent TestConnectionEnabledChanged(Me, EventArgs.Empty)
            ' While the page is hidden, discovery waits; Reload runs it when the page is shown.
            If Me.Visible Then
                DiscoverOnUrlChange()
            End If
        End Set
    End Property
    Private _Url As String
    ' Binding under Mono listens to XxxChanged events only, not to PropertyChanged.
    Public Event UrlChanged As EventHandler
    Public Event TestConnectionEnabledChanged As EventHandler
    ''' <summary>
    ''' True only for a URL that IsUrlValid accepts.
    ''' </summary>
    Public ReadOnly Property TestConnectionEnabled As Boolean
        Get
            Return IsUrlValid(_Url)
        End Get
    End Property
    ''' <summary>
    ''' Holds the HTTP status of the last discovery or test; 200 is treated as success, and
    ''' TestUrlConnect may store a WebExceptionStatus value here instead.
    ''' </summary>
    Private Property StatusCode As Integer
        Get
            Return _StatusCode
        End Get
        Set(ByVal value As Integer)
            _StatusCode = value
        End Set
    End Property
    Private _StatusCode As Integer


    ''' <summary>
    ''' Serves as the DataSource of the provider combo and as the source of the client id, secret
    ''' and redirect URL bindings.
    ''' </summary>
    Friend Property OAuthProviders As New BindingList(Of OAuthProviderInfo)
    ''' <summary>
    ''' Wraps one OAuthProvider for binding. Every member checks Provider for Nothing first, so the
    ''' empty first entry binds without errors and its setters do nothing.
    ''' </summary>
    Friend Class OAuthProviderInfo
        Friend Property Provider As OAuthProvider
        Public ReadOnly Property ProviderName As String
            Get
                If Me.Provider IsNot Nothing Then
                    Return Me.Provider.ProviderName
                Else
                    Return String.Empty
                End If
            End Get
        End Property
        Public ReadOnly Property FriendlyName As String
            Get
                If Me.Provider IsNot Nothing Then
                    Return LocalizationManager.GetString(Provider.ProviderName)
                Else
                    Return String.Empty
                End If
            End Get
        End Property
        Public ReadOnly Property IsScopeSupported As Boolean
            Get
                If Me.Provider Is Nothing Then
                    Return False
                ElseIf Me.Provider.Version = OAuthVersion.V1 Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property
        ''' <summary>
        ''' Client credentials can be edited only for a provider flagged IsUserKey.
        ''' </summary>
        Public ReadOnly Property IsOAuthProviderConfigurable As Boolean
            Get
                If Me.Provider Is Nothing Then
                    Return False
                ElseIf Not Me.Provider.IsUserKey Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property
        ''' <summary>
        ''' True only for configurable providers, except a Yahoo provider with no authorization URL.
        ''' </summary>
        Public ReadOnly Property IsRedirectUrlRequired As Boolean
            Get
                If Not IsOAuthProviderConfigurable Then
                    Return False
                ElseIf String.IsNullOrEmpty(Provider.AuthorizationUrl) AndAlso Provider.ProviderType = OAuthProviderType.Yahoo Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property
        ''' <summary>
        ''' OAuth 1 providers and the empty entry show Consumer Key wording; only V2 shows Client
        ''' Id.
        ''' </summary>
        Public ReadOnly Property ClientIdText As String
            Get
                If Me.Provider Is Nothing OrElse Me.Provider.Version <> OAuthVersion.V2 Then
                    Return "Consumer Key:"
                Else
                    Return "Client Id:"
                End If
            End Get
        End Property
        Public ReadOnly Property ClientSecretText As String
            Get
                If Me.Provider Is Nothing OrElse Me.Provider.Version <> OAuthVersion.V2 Then
                    Return "Consumer Secret:"
                Else
                    Return "Client Secret:"
                End If
            End Get
        End Property
        Public Property ClientId As String
            Get
                If Me.Provider Is Nothing Then Return Nothing
                Return Me.Provider.ClientId
            End Get
            Set(value As String)
                If Me.Provider Is Nothing Then Exit Property
                Me.Provider.ClientId = value
            End Set
        End Property
        ''' <summary>
        ''' Reads and writes the decrypted form of the user's client secret on the wrapped provider.
        ''' </summary>
        Public Property ClientSecret As String
            Get
                If Me.Provider Is Nothing Then Return Nothing
                Return Me.Provider.UserClientSecretDecrypted
            End Get
            Set(value As String)
                If Me.Provider Is Nothing Then Exit Property
                Me.Provider.UserClientSecretDecrypted = value
            End Set
        End Property
        Public Property RedirectUrl As String
            Get
                If Me.Provider Is Nothing Then Return Nothing
                Return Me.Provider.RedirectUrl
            End Get
            Set(value As String)
                If Me.Provider Is Nothing Then Exit Property
                Me.Provider.RedirectUrl = value
            End Set
        End Property
    End Class

    Friend Property Scopes As New BindingList(Of String)

    ''' <summary>
    ''' Cached discovery result for one entered URL; Url is the key text and ReadyUrl is the form
    ''' actually requested after GetUrlForTest.
    ''' </summary>
    Private Class TestedUrlData
        Friend Url As String
        Friend ReadyUrl As String
        Friend StatusCode As Integer
        Friend ServiceUrl As String
        Friend HasMetadata As Boolean
        Friend AuthProvider As String
        Friend AuthProviders As String()
        Friend Scope As String
        Friend Scopes As String()
        Friend ScopeRequired As Boolean
        Friend Accept As String
        Friend Sub New(ByVal url As String, ByVal readyUrl As String)
            Me.Url = url
            Me.ReadyUrl = readyUrl
        End Sub
        ''' <summary>
        ''' Runs on a worker thread when discovery is async. It probes the URL, then derives the
        ''' service URL and checks it for metadata and OAuth providers.
        ''' </summary>
        Friend Sub DiscoverUrlData()
            Dim ResponseText As String = Nothing
            Me.StatusCode = WebAuthClient.GetUrlResponseText(Me.ReadyUrl, Me.Accept, Nothing, 0, ResponseText, False)
            Me.ServiceUrl = WebAuthClient.DiscoverServiceUrl(Me.ReadyUrl)
            Me.HasMetadata = WebAuthClient.DiscoverHasMetadata(Me.ServiceUrl, False)
            Me.AuthProviders = WebAuthClient.DiscoverOAuthProviders(Me.ServiceUrl)
            ' A provider is chosen automatically only when exactly one is advertised; with zero or
            ' several, AuthProvider is Nothing and scopes are cleared.
            If Me.AuthProviders IsNot Nothing AndAlso Me.AuthProviders.Length = 1 Then
                Me.AuthProvider = Me.AuthProviders(0)
            Else
                Me.AuthProvider = Nothing
            End If
            DiscoverScopes()
        End Sub
        ''' <summary>
        ''' Without a provider, scope data is reset. Otherwise the first discovered scope becomes
        ''' the default, and an empty or Nothing result leaves Scope as it was.
        ''' </summary>
        Friend Sub DiscoverScopes()
            If String.IsNullOrEmpty(Me.AuthProvider) Then
                Me.Scope = Nothing
                Me.Scopes = Nothing
                Me.ScopeRequired = False
                Exit Sub
            End If
            Me.Scopes = WebAuthClient.DiscoverScopes(Me.ServiceUrl, Me.AuthProvider, Me.ScopeRequired)
            If Me.Scopes IsNot Nothing AndAlso Me.Scopes.Length > 0 Then Me.Scope = Me.Scopes(0)
        End Sub
    End Class
    Private TestedUrls As New Dictionary(Of String, TestedUrlData)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Starts discovery for a new valid URL, or applies the cached result at once when the URL was
    ''' seen before.
    ''' </summary>
    Private Sub DiscoverOnUrlChange()
        If Not IsUrlValid(Url) Then Exit Sub
        Dim t As TestedUrlData = Nothing
        If Not TestedUrls.TryGetValue(Url, t) Then
            t = New TestedUrlData(Me.Url, GetUrlForTest(Url))
            t.Accept = ConnectionData.Connection.Accept
            ' The entry is added before discovery finishes, so returning to this URL later reuses
            ' it and sends no second request.
            TestedUrls.Add(Url, t)
            If IsDiscoverAsync Then
                DiscoverUrlDataAsync(t)
            Else
                DiscoverUrlData(t)
            End If
        Else
            ' A cached entry may come from TestUrlConnect as well as from discovery.
            UpdateFormByTestedData(t)
        End If
    End Sub
    ''' <summary>
    ''' Re-reads scopes for the newly chosen provider from the current service URL, synchronously on
    ''' the UI thread.
    ''' </summary>
    Private Sub DiscoverOnProviderChange()
        Dim AuthProvider = If(Me.ComboBoxOAuthProvider.SelectedValue Is Nothing, Nothing, Me.ComboBoxOAuthProvider.SelectedValue.ToString())
        If String.IsNullOrEmpty(AuthProvider) Then
            Me.ComboBoxScope.Text = Nothing
            Exit Sub
        End If
        Dim ScopeRequired As Boolean
        Dim DiscoveredScopes As String() = WebAuthClient.DiscoverScopes(ConnectionData.Connection.ServiceUrl, AuthProvider, ScopeRequired)
        Me.Scopes.Clear()
        Me.ComboBoxScope.Items.Clear()
        If DiscoveredScopes IsNot Nothing AndAlso DiscoveredScopes.Length > 0 Then
            For Each Scope As String In DiscoveredScopes
                Me.Scopes.Add(Scope)
                If Not String.IsNullOrEmpty(Scope) Then Me.ComboBoxScope.Items.Add(Scope)
            Next
            ' The first discovered scope becomes the text even when it is empty, since empty
            ' entries are kept in Scopes but not in the combo items.
            Me.ComboBoxScope.Text = Me.Scopes.Item(0)
        Else
            Me.ComboBoxScope.Text = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Applies a discovery result to the connection and step state.
    ''' </summary>
    Private Sub UpdateFormByTestedData(ByVal t As TestedUrlData)
        ' Compares ordinally against the current combo text, so a late async result for a URL the
        ' user has since changed is dropped.
        If Not String.Equals(t.Url, ComboBoxUrl.Text) Then Exit Sub
        Scopes.Clear()
        If t.Scopes IsNot Nothing AndAlso t.Scopes.Length > 0 Then
            For Each Scope As String In t.Scopes
                Scopes.Add(Scope)
                ' Combo items are only added here, never cleared, and duplicates and empty scopes
                ' are skipped.
                If Not String.IsNullOrEmpty(Scope) AndAlso Me.ComboBoxScope.Items.IndexOf(Scope) < 0 Then
                    Me.ComboBoxScope.Items.Add(Scope)
                End If
            Next
        End If
        With ConnectionData
            .Connection.ServiceUrl = t.ServiceUrl
            .Connection.HasMetadata = t.HasMetadata
            .Connection.AuthProvider = t.AuthProvider
            .Connection.Scope = t.Scope
            .Connection.Accept = t.Accept
        End With
        Me.StatusCode = t.StatusCode
        UpdateStepComplete()
    End Sub
    Private Sub DiscoverUrlData(ByVal t As TestedUrlData)
        t.DiscoverUrlData()
        UpdateFormByTestedData(t)
    End Sub

    ''' <summary>
    ''' Each discovery runs on its own worker, tracked in BackgroundWorkerList so that the
    ''' Discovering label stays visible until the last one completes.
    ''' </summary>
    Private Sub DiscoverUrlDataAsync(ByVal t As TestedUrlData)
        bw = New BackgroundWorker()
        AddHandler bw.DoWork, AddressOf BackgroundWorkerDiscoverer_DoWork
        AddHandler bw.RunWorkerCompleted, AddressOf BackgroundWorkerDiscoverer_RunWorkerCompleted
        BackgroundWorkerList.Add(bw)
        Me.LabelDiscovering.Visible = True
        bw.RunWorkerAsync(t)
        ' The field is cleared right after starting, so the list holds the only reference to each
        ' running worker.
        bw = Nothing
    End Sub
    ''' <summary>
    ''' When False, DiscoverOnUrlChange discovers synchronously on the UI thread.
    ''' </summary>
    Private IsDiscoverAsync As Boolean = True
    Private bw As BackgroundWorker = Nothing
    Private BackgroundWorkerList As New List(Of BackgroundWorker)

    Private Sub BackgroundWorkerDiscoverer_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim inputData As TestedUrlData = DirectCast(e.Argument, TestedUrlData)
        inputData.DiscoverUrlData()
        e.Result = inputData
    End Sub

    ''' <summary>
    ''' BackgroundWorker raises this on the thread that started it, here the UI thread, so the form
    ''' may be updated directly. Failed or cancelled runs leave the cached entry as discovery left
    ''' it and do not touch the form.
    ''' </summary>
    Private Sub BackgroundWorkerDiscoverer_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If e.Error Is Nothing AndAlso Not e.Cancelled Then
            Dim data As TestedUrlData = DirectCast(e.Result, TestedUrlData)
            UpdateFormByTestedData(data)
        End If
        Dim bw As BackgroundWorker = DirectCast(sender, BackgroundWorker)
        If bw IsNot Nothing Then
            If BackgroundWorkerList IsNot Nothing Then BackgroundWorkerList.Remove(bw)
            bw.Dispose()
        End If
        ' The label hides only once no worker remains; e.g. with two URLs typed quickly, the first
        ' completion leaves it shown.
        If BackgroundWorkerList IsNot Nothing AndAlso BackgroundWorkerList.Count = 0 Then
            Me.LabelDiscovering.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Turns a status into a readable name: 404 gives "NotFound", a WebExceptionStatus value below
    ''' 100 such as ConnectFailure gives its own name, and an unknown number like 999 gives "999".
    ''' </summary>
    Private Shared Function GetHttpErrorMessage(ByVal statusCode As Integer) As String
        If [Enum].IsDefined(GetType(HttpStatusCode), statusCode) Then Return CType(statusCode, HttpStatusCode).ToString()
        If [Enum].IsDefined(GetType(WebExceptionStatus), statusCode) Then Return CType(statusCode, WebExceptionStatus).ToString()
        Return statusCode.ToString(CultureInfo.InvariantCulture)
    End Function
    ''' <summary>
    ''' The test runs on the UI thread, so the form waits until the request returns before the
    ''' message box appears.
    ''' </summary>
    Private Sub ButtonTestWebConnection_Click(sender As Object, e As System.EventArgs) Handles ButtonTestWebConnection.Click
        TestUrlConnect()
        UpdateStepComplete()

        If Me.StatusCode = 200 Then
            MsgBox(LocalizationManager.GetString("Test connection succeded."), MsgBoxStyle.Information, Me.ParentForm.Text)
        Else
            MsgBox(GetHttpErrorMessage(Me.StatusCode), MsgBoxStyle.Critical, Me.ParentForm.Text)
        End If
    End Sub

    ''' <summary>
    ''' Callback that can rewrite the entered URL before it is requested; GetUrlForTest always
    ''' passes Nothing for values.
    ''' </summary>
    Friend Delegate Function UrlPreparer(ByVal url As String, ByVal values As IDictionary(Of String, Object)) As String
    Friend Property Preparer As UrlPreparer
    ''' <summary>
    ''' Without a Preparer the URL is requested as entered.
    ''' </summary>
    Friend Function GetUrlForTest(ByVal url As String) As String
        If _Preparer Is Nothing Then
            Return url
        Else
            Return Preparer.Invoke(url, Nothing)
        End If
    End Function
    ''' <summary>
    ''' Performs a full test with the connection's user agent and timeout and refreshes the auth
    ''' data; unlike discovery, it runs synchronously and lets WebAuthClient interact with the user.
    ''' </summary>
    Private Sub TestUrlConnect()
        If Not IsUrlValid(Url) Then
            ' 400 marks an invalid URL, so the error message shows "BadRequest".
            Me.StatusCode = 400
            Exit Sub
        End If
        ' Registers the service URL with its provider and scope before the request so that
        ' WebAuthClient can authenticate it.
        WebAuthClient.AddServiceUrl(Me.ConnectionData.Connection.ServiceUrl, Me.ConnectionData.Connection.AuthProvider, Me.ConnectionData.Connection.Scope)
        Dim ResponseText As String = Nothing
        Dim ReadyUrl As String = GetUrlForTest(Me.Url)
        Try
            'Test URL
            Me.StatusCode = WebAuthClient.GetUrlResponseText(ReadyUrl, Me.ConnectionData.Connection.Accept, Me.ConnectionData.Connection.UserAgent, Me.ConnectionData.Connection.Timeout, ResponseText, True)
        Catch ex As WebException
            ' A transport failure stores the WebExceptionStatus number, which GetHttpErrorMessage
            ' names.
            Me.StatusCode = CInt(ex.Status)
        End Try
        ' Metadata, scope and auth data are fetched only after success; a metadata WebException
        ' counts as having no metadata rather than as a failed test.
        If Me.StatusCode = 200 Then
            'Get metadata, scope and auth data
            With Me.ConnectionData.Connection
                Try
                    .HasMetadata = WebAuthClient.DiscoverHasMetadata(.ServiceUrl, True)
                Catch ex As WebException
                    .HasMetadata = False
                End Try
                .Scope = WebAuthClient.GetServiceAuthScope(.ServiceUrl)
                .AuthData = WebAuthClient.GetServiceAuthData(.ServiceUrl)
            End With
        Else
            ' After a failed test, the auth data cached for the service URL is cleared.
            WebAuthClient.ClearServiceAuthData(Me.ConnectionData.Connection.ServiceUrl)
        End If

        'Update test data
        Dim t As TestedUrlData = Nothing
        ' Stores the tested settings so that UpdateTestedConnection treats them as tested until
        ' one of them changes.
        If Not TestedUrls.TryGetValue(Url, t) Then
            t = New TestedUrlData(Me.Url, GetUrlForTest(Url))
            TestedUrls.Add(Url, t)
        End If
        With ConnectionData
            t.ServiceUrl = .Connection.ServiceUrl
            t.HasMetadata = .Connection.HasMetadata
            t.AuthProvider = .Connection.AuthProvider
            t.Scope = .Connection.Scope
            t.StatusCode = Me.StatusCode
            t.Accept = .Connection.Accept
        End With
    End Sub
    Private Shared Function IsUrlValid(url As String) As Boolean
        If String.IsNullOrEmpty(url) Then Return False
        If Not (url.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse url.StartsWith("https://", StringComparison.OrdinalIgnoreCase)) Then Return False
        Try
            If New Uri(url) Is Nothing Then Return False
            Return True
        Catch ex As ArgumentNullException
        Catch ex As UriFormatException
        End Try
        Return False
    End Function

    ''' <summary>
    ''' A URL picked from the list goes through the Url setter, which triggers discovery.
    ''' </summary>
    Private Sub ComboBoxUrl_SelectionChangeCommitted(sender As Object, e As System.EventArgs) Handles ComboBoxUrl.SelectionChangeCommitted
        Me.Url = Me.ComboBoxUrl.SelectedItem.ToString()
    End Sub
    ''' <summary>
    ''' Typed URL text is checked against the cache at once, before the binding updates Url.
    ''' </summary>
    Private Sub ComboBoxUrl_TextChanged(sender As Object, e As System.EventArgs) Handles ComboBoxUrl.TextChanged
        With ConnectionData.Connection
            UpdateTestedConnection(Me.ComboBoxUrl.Text, .ServiceUrl, .AuthProvider, .Scope)
        End With
    End Sub

    Private Sub ComboBoxServiceUrl_TextChanged(sender As Object, e As System.EventArgs) Handles ComboBoxServiceUrl.TextChanged
        With ConnectionData.Connection
            UpdateTestedConnection(Me.Url, ComboBoxServiceUrl.Text, .AuthProvider, .Scope)
        End With
    End Sub
    ''' <summary>
    ''' Rechecks the tested state with the new provider, then reloads its scopes.
    ''' </summary>
    Private Sub ComboBoxOAuthProvider_SelectionChangeCommitted(sender As Object, e As System.EventArgs) Handles ComboBoxOAuthProvider.SelectionChangeCommitted
        Dim AuthProvider = If(Me.ComboBoxOAuthProvider.SelectedValue Is Nothing, Nothing, Me.ComboBoxOAuthProvider.SelectedValue.ToString())
        With ConnectionData.Connection
            UpdateTestedConnection(Me.Url, .ServiceUrl, AuthProvider, .Scope)
        End With
        DiscoverOnProviderChange()
    End Sub
    Private Sub ComboBoxScope_TextChanged(sender As Object, e As System.EventArgs) Handles ComboBoxScope.TextChanged
        With ConnectionData.Connection
            UpdateTestedConnection(Me.Url, .ServiceUrl, .AuthProvider, ComboBoxScope.Text)
        End With
    End Sub
    ''' <summary>
    ''' "Custom" leaves the MIME text for the user to edit; any other name writes its MIME type.
    ''' </summary>
    Private Sub ComboBoxAccept_SelectionChangeCommitted(sender As Object, e As System.EventArgs) Handles ComboBoxAccept.SelectionChangeCommitted
        If String.Equals(Me.ComboBoxAccept.Text, "CUSTOM", StringComparison.OrdinalIgnoreCase) Then
        Else
            Me.ComboBoxAcceptText.Text = GetAcceptTextByName(Me.ComboBoxAccept.Text)
        End If
    End Sub
    ''' <summary>
    ''' Setting SelectedItem from code does not raise SelectionChangeCommitted, so the two Accept
    ''' combos do not update each other in a loop.
    ''' </summary>
    Private Sub ComboBoxAcceptText_TextChanged(sender As Object, e As System.EventArgs) Handles ComboBoxAcceptText.TextChanged
        Me.ComboBoxAccept.SelectedItem = GetAcceptNameByText(Me.ComboBoxAcceptText.Text)
    End Sub
    ''' <summary>
    ''' Called as the user edits; hidden pages are skipped. The step counts as complete only when
    ''' the cached test for this URL had status 200 with the same settings.
    ''' </summary>
    Private Sub UpdateTestedConnection(url As String, serviceUrl As String, provider As String, scope As String)
        If Not Me.Visible Then Exit Sub
        If Not IsUrlValid(url) Then
            Me.ButtonTestWebConnection.Enabled = False
            Me.StepComplete = False
        Else
            Me.ButtonTestWebConnection.Enabled = True
            Dim t As TestedUrlData = Nothing
            If Me.TestedUrls.TryGetValue(url, t) Then
                With Me.ConnectionData
                    ' The service URL compares case-insensitively; provider and scope compare
                    ' ordinally, with Nothing and empty treated as equal. Example: a cached scope
                    ' "read" and a typed "write" mark the step incomplete until the next test.
                    Me.StepComplete = Not (Not String.Equals(t.ServiceUrl, serviceUrl, StringComparison.OrdinalIgnoreCase) _
                                           OrElse Not String.Equals(t.AuthProvider, provider, StringComparison.Ordinal) AndAlso Not (String.IsNullOrEmpty(t.AuthProvider) AndAlso String.IsNullOrEmpty(provider)) _
                                           OrElse Not String.Equals(t.Scope, scope) AndAlso Not (String.IsNullOrEmpty(t.Scope) AndAlso String.IsNullOrEmpty(scope)) _
                                           OrElse t.StatusCode <> 200)
                End With
                ' The next step follows cached metadata here, ignoring NextStepDisabled.
                Me.HasNextStep = t.HasMetadata
            Else
                Me.StepComplete = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Maps an Accept name, in any case, to its MIME text; Auto, Custom and unknown names give
    ''' Nothing, so no fixed Accept value is set.
    ''' </summary>
    Private Shared Function GetAcceptTextByName(ByVal name As String) As String
        If String.IsNullOrEmpty(name) Then Return Nothing
        Select Case name.ToUpperInvariant()
            Case "AUTO"
                Return Nothing
            Case "ODATA"
                Return "application/json;odata=verbose,application/atom+xml"
            Case "ATOM"
                Return "application/atom+xml"
            Case "JSON"
                Return "application/json;odata=verbose"
            Case "XML"
                Return "application/xml"
            Case "HTML"
                Return "text/html"
            Case "CSV"
                Return "text/plain"
            Case "CUSTOM"
                Return Nothing
            Case Else
                Return Nothing
        End Select
    End Function
    ''' <summary>
    ''' Inverse of GetAcceptTextByName, compared in lower case: empty text gives "Auto", any
    ''' unlisted text gives "Custom", e.g. "application/json;odata=verbose" gives "JSON".
    ''' </summary>
    Private Shared Function GetAcceptNameByText(ByVal text As String) As String
        If String.IsNullOrEmpty(text) Then Return "Auto"
        Select Case text.ToLowerInvariant()
            Case "application/json;odata=verbose,application/atom+xml"
                Return "OData"
            Case "application/atom+xml"
                Return "ATOM"
            Case "application/json;odata=verbose"
                Return "JSON"
            Case "application/xml"
                Return "XML"
            Case "text/html"
                Return "HTML"
            Case "text/plain"
                Return "CSV"
            Case Else
                Return "Custom"
        End Select
    End Function

End Class
