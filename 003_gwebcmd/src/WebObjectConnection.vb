''' <summary>
''' The web connection the wizard page binds and writes. Bound properties raise XxxChanged,
''' the change notice Windows Forms binding listens to (Mono ignores INotifyPropertyChanged).
''' </summary>
Public Class WebObjectConnection
    ''' <summary>
    ''' ServiceUrl, AuthProvider, Scope and Accept are the only properties here that notify; each
    ''' setter stores the value before raising its event, so a handler reading the property sees the
    ''' new value, and it raises on every assignment, even when the value is unchanged.
    ''' </summary>
    Public Event ServiceUrlChanged As EventHandler
    Public Property ServiceUrl As String
        Get
            Return _ServiceUrl
        End Get
        Set(value As String)
            _ServiceUrl = value
            RaiseEvent ServiceUrlChanged(Me, EventArgs.Empty)
        End Set
    End Property
    Private _ServiceUrl As String
    Public Event AuthProviderChanged As EventHandler
    Public Property AuthProvider As String
        Get
            Return _AuthProvider
        End Get
        Set(value As String)
            _AuthProvider = value
            RaiseEvent AuthProviderChanged(Me, EventArgs.Empty)
        End Set
    End Property
    Private _AuthProvider As String
    Public Event ScopeChanged As EventHandler
    Public Property Scope As String
        Get
            Return _Scope
        End Get
        Set(value As String)
            _Scope = value
            RaiseEvent ScopeChanged(Me, EventArgs.Empty)
        End Set
    End Property
    Private _Scope As String
    Public Event AcceptChanged As EventHandler
    Public Property Accept As String
        Get
            Return _Accept
        End Get
        Set(value As String)
            _Accept = value
            RaiseEvent AcceptChanged(Me, EventArgs.Empty)
        End Set
    End Property
    Private _Accept As String
    ''' <summary>
    ''' HasMetadata, AuthData, UserAgent and Timeout have no change event, so a bound control is not
    ''' refreshed when code sets them.
    ''' </summary>
    Public Property HasMetadata As Boolean
    Public Property AuthData As String
    Public Property UserAgent As String
    Public Property Timeout As Integer
End Class
