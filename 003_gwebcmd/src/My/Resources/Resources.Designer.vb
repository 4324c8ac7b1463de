Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("gwebcmd.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property cmd() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("cmd", resourceCulture)
                Return CType(obj, System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property Help() As String
            Get
                Return ResourceManager.GetString("Help", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property HelpShort() As String
            Get
                Return ResourceManager.GetString("HelpShort", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property IconAzure() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("IconAzure", resourceCulture)
                Return CType(obj, System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property IeIsNothing() As String
            Get
                Return ResourceManager.GetString("IeIsNothing", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NotEnoughParameters() As String
            Get
                Return ResourceManager.GetString("NotEnoughParameters", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property NotFound() As String
            Get
                Return ResourceManager.GetString("NotFound", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ParameterIsNotAllowed() As String
            Get
                Return ResourceManager.GetString("ParameterIsNotAllowed", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TaskFileMustHaveFileName() As String
            Get
                Return ResourceManager.GetString("TaskFileMustHaveFileName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TaskFileMustHaveURL() As String
            Get
                Return ResourceManager.GetString("TaskFileMustHaveURL", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property UnknownMode() As String
            Get
                Return ResourceManager.GetString("UnknownMode", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property UnknownOption() As String
            Get
                Return ResourceManager.GetString("UnknownOption", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
