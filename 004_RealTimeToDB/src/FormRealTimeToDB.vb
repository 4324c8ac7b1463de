' Main window that drives an rdManager. At load it routes application messages into a log box and
' binds the grid to the manager's table list. It then applies language, help, tray and saved
' window settings, and may start the manager. Menu items and toolbar buttons forward start, pause,
' stop, reload and save to the manager, whose PropertyChanged events come back through
' ManagerStateChanged to enable or disable those same controls, each button copying its menu item.
' Shared helpers build paths next to the running assembly and launch them through the shell.
' Closing stops the manager and saves window state.
Option Explicit On
Option Strict On
Option Infer Off
Imports System.Globalization

Public Class FormRealTimeToDB

    ''' <summary>
    ''' Created in Load, so it is Nothing until then; its PropertyChanged events drive the enabled
    ''' state of the menus and buttons.
    ''' </summary>
    Dim Manager As rdManager
    ''' <summary>
    ''' Read once in Load before InitializeTrayIcon; while False, TrayIcon stays Nothing and the
    ''' Resize handler returns at once.
    ''' </summary>
    Dim MinimizeToTray As Boolean
    Dim TrayIcon As NotifyIcon
    Dim TrayMenu As ContextMenuStrip
    ''' <summary>
    ''' Title prefix of the designer caption plus the shortened version, kept so the instance name
    ''' can be re-appended later.
    ''' </summary>
    Dim InitialText As String
    Dim IsStartAtStartup As Boolean = False
    ''' <summary>
    ''' Text of the most recently logged message, used by InfoMessage to drop an immediate repeat.
    ''' </summary>
    Dim LastMessage As String

    Sub New()

        ' Llamada necesaria para el Diseñador de Windows Forms.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        ' Mono's DataGridView maps its columns' DataPropertyName only when it binds (at handle
        ' creation), not when Load gives BindingSource1 its list: the item type is given here.
        BindingSource1.DataSource = GetType(rdTable)

    End Sub

    ''' <summary>
    ''' Only the first argument after the program path is examined, case-insensitively: "app.exe
    ''' /start" sets the flag, but "app.exe x /start" does not, and unknown values are ignored.
    ''' </summary>
    Private Sub ReadCommandLineArgs()

        Dim ArgsCollection() As String
        ArgsCollection = System.Environment.GetCommandLineArgs

        ' Element 0 is the program itself, so a length above 1 means the user passed at least one
        ' argument.
        If ArgsCollection.Length > 1 Then
            Select Case ArgsCollection(1).ToUpperInvariant
                Case "/START"
                    IsStartAtStartup = True
            End Select
        End If
    End Sub

    Private Sub FormRealTimeToDB_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        DbRegRegistry.ProductAndVersion = "RealTimeToDB\2.0"

        ReadCommandLineArgs()

        ' Subscribed before the manager is built, so any message raised during its construction
        ' still reaches the log.
        AddHandler AppMessage.AppMessageAdded, AddressOf InfoMessage
        Manager = New rdManager(Me)

        ' Enlazar
        BindingSource1.DataSource = Manager.Tables
        ' Subscribed after the grid is bound; the initial enabled state comes from UpdateControls
        ' further down, since this handler only reacts to changes.
        AddHandler Manager.PropertyChanged, AddressOf ManagerStateChanged

        Dim ProductVersion As String = My.Application.Info.Version.ToString
        InitialText = Me.Text & " " & ProductVersion.Substring(0, ProductVersion.IndexOf("."c, 3))
        ' The instance suffix is added only when the name is non-empty.
        Me.Text = InitialText & If(Not String.IsNullOrEmpty(Manager.InstanceName), " - " & Manager.InstanceName, "")

        ' Localización
        LoadLanguage()
        LoadHelp("RealTimeToDB")

        ' Must come before InitializeTrayIcon, which reads it to decide whether to build the tray
        ' icon.
        MinimizeToTray = ConfigurationHelper.GetAppSettingsBoolean("MinimizeToTray", False)

        InitializeTrayIcon()

        ToolStrip1.Renderer = New CustomToolStripProfessionalRenderer

        FormSettings.LoadFormState(Me)

        UpdateControls()

        ' CodeBase is a URI, so LocalPath is used to turn it into a file-system path; the folder
        ' is then used for help and for the DLL check below.
        Dim CodeBase As New Uri(Reflection.Assembly.GetExecutingAssembly.CodeBase)
        Dim Path As String = IO.Path.GetDirectoryName(CodeBase.LocalPath)

        ' Load help
        AppHelp.Load(Path, "realtimetodb", GetAppCulture())

        ' When this DLL is missing beside the executable, both its menu entry and the separator
        ' before it are hidden.
        If Not IO.File.Exists(Path & "\realtimetoexcel.dll") Then
            ToolStripSeparatorRealTimeToExcel.Visible = False
            MenuItemRealTimeToExcel.Visible = False
        End If

        ' Either the /START argument or the AutoStart setting starts the manager; this runs after
        ' the controls are set up so its state changes update the menus.
        If IsStartAtStartup OrElse ConfigurationHelper.GetAppSettingsBoolean("AutoStart", False) Then
            Manager.StartAtStartup()
        End If

        ' The menu entry is shown only when the connection manager executable exists beside this
        ' one.
        If Not IO.File.Exists(GetConnectionManagerFileName) Then
            MenuItemConnectionManager.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Falls back to the current culture when the setting is missing or empty, or names an unknown
    ''' culture: "es-ES" returns Spanish, while an unknown name throws CultureNotFoundException and
    ''' gives the current culture.
    ''' </summary>
    Friend Shared Function GetAppCulture() As CultureInfo
        Dim AppCulture As String = ConfigurationHelper.GetAppSettingsString("appCulture", Nothing)
        If String.IsNullOrEmpty(AppCulture) Then
            Return CultureInfo.CurrentCulture
        End If

        Try
            Return CultureInfo.GetCultureInfo(AppCulture)
        Catch ex As CultureNotFoundException
            Return CultureInfo.CurrentCulture
        End Try
    End Function

    ''' <summary>
    ''' Loads help, then localization resources from the Languages subfolder, using the file prefix
    ''' plus the culture chosen by GetAppCulture.
    ''' </summary>
    Friend Shared Sub LoadLanguage()
        Dim exeName As String = Reflection.Assembly.GetExecutingAssembly.Location
        Dim appPath As String = IO.Path.GetDirectoryName(exeName)

        Dim appCulture As CultureInfo = GetAppCulture()

        AppHelp.Load(appPath, "RealTimeToDB", appCulture)

        LocalizationManager.Path = appPath & "\Languages"
        LocalizationManager.Load("RealTimeToDB-", appCulture)
    End Sub

    Friend Shared Sub LoadHelp(ByVal baseFileName As String)
        Dim exeName As String = Reflection.Assembly.GetExecutingAssembly.Location
        Dim appPath As String = IO.Path.GetDirectoryName(exeName)

        Dim appCulture As CultureInfo = GetAppCulture()

        AppHelp.Load(appPath, baseFileName, appCulture)
    End Sub

    ''' <summary>
    ''' Errors from StopAll are swallowed so closing always goes on and the window state is still
    ''' saved.
    ''' </summary>
    Private Sub FormRealTimeToDB_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        Try
            Manager.StopAll()
        Catch ex As Exception
        End Try

        ' Guardamos estado e la ventana.
        FormSettings.SaveFormState(Me)

    End Sub

    ''' <summary>
    ''' Reload and Save are enabled exactly when Stop is, and each toolbar button copies its menu
    ''' item, so the two sets always agree.
    ''' </summary>
    Private Sub UpdateControls()

        ' Ajustamos los menus
        MenuItemServiceStart.Enabled = Manager.StartEnabled
        MenuItemServicePause.Enabled = Manager.PauseEnabled
        MenuItemServiceStop.Enabled = Manager.StopEnabled
        MenuItemDatabaseReload.Enabled = Manager.StopEnabled
        MenuItemDatabaseSave.Enabled = MenuItemDatabaseReload.Enabled

        ' Ajustamos los botones de la barra de tareas.
        ButtonServiceStart.Enabled = MenuItemServiceStart.Enabled
        ButtonServicePause.Enabled = MenuItemServicePause.Enabled
        ButtonServiceStop.Enabled = MenuItemServiceStop.Enabled
        ButtonDatabaseReload.Enabled = MenuItemDatabaseReload.Enabled
        ButtonDatabaseSave.Enabled = MenuItemDatabaseSave.Enabled

    End Sub

    ''' <summary>
    ''' Called for every AppMessageAdded; any exception while appending is swallowed so logging
    ''' never fails the code that raised the message.
    ''' </summary>
    Private Sub InfoMessage(ByVal sender As Object, ByVal e As AppMessageEventArgs)
        Try
            ' evitar bucles en la misma aplicación
            If String.Equals(LastMessage, e.Message, StringComparison.Ordinal) Then
                Return
            End If
            LastMessage = e.Message

            ' Each line is "HH:mm:ss", a space, the message and a newline.
            Me.TextBoxLog.AppendText(DateTime.Now.ToString("HH:mm:ss", CultureInfo.CurrentCulture))
            Me.TextBoxLog.AppendText(" ")
            Me.TextBoxLog.AppendText(e.Message)
            Me.TextBoxLog.AppendText(vbNewLine)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Events that arrive while the grid is missing or has no columns are ignored. Each known
    ''' property updates only its own menu item and button; any other name refreshes everything
    ''' through UpdateControls.
    ''' </summary>
    Private Sub ManagerStateChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)

        If Me.TableServices Is Nothing OrElse Me.TableServices.ColumnCount = 0 Then
            Return
        End If

        Select Case e.PropertyName

            Case "StartEnabled"
                MenuItemServiceStart.Enabled = Manager.StartEnabled
                ButtonServiceStart.Enabled = MenuItemServiceStart.Enabled

            Case "PauseEnabled"
                MenuItemServicePause.Enabled = Manager.PauseEnabled
                ButtonServicePause.Enabled = MenuItemServicePause.Enabled

            Case "StopEnabled"
                MenuItemServiceStop.Enabled = Manager.StopEnabled
                MenuItemDatabaseReload.Enabled = MenuItemServiceStop.Enabled
                MenuItemDatabaseSave.Enabled = MenuItemServiceStop.Enabled
                ButtonServiceStop.Enabled = MenuItemServiceStop.Enabled
                ButtonDatabaseReload.Enabled = MenuItemDatabaseReload.Enabled
                ButtonDatabaseSave.Enabled = MenuItemDatabaseSave.Enabled
                ' The title and tray tooltip are rebuilt from InitialText whenever StopEnabled
                ' changes; the tooltip is set only when the tray icon exists.
                Me.Text = Me.InitialText & " - " & Manager.InstanceName

                If Me.TrayIcon IsNot Nothing Then
                    Me.TrayIcon.Text = Me.Text
                End If

            Case Else
                UpdateControls()

        End Select

    End Sub

    ''' <summary>
    ''' The grid row index is used directly as an index into Manager.Tables, which holds because the
    ''' grid is bound to that same list in the same order.
    ''' </summary>
    Private Sub TableServices_CellFormatting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellFormattingEventArgs) Handles TableServices.CellFormatting

        If e.ColumnIndex = Me.ColumnStateImage.Index Then
            ' Dibujamos el estado.
            Dim Table As rdTable = Manager.Tables(e.RowIndex)
            If Table.IsOperational Then
                e.Value = My.Resources.bullet_green
            Else
                e.Value = My.Resources.bullet_red
            End If
        End If

    End Sub

    ''' <summary>
    ''' The icon is made visible at once, not only on minimize. Exit calls Close, so FormClosing
    ''' still stops the manager; Show and a plain click both restore the window.
    ''' </summary>
    Private Sub InitializeTrayIcon()

        ' Comprobar si es necesario mostrar el Icono en la bandeja.
        If Not Me.MinimizeToTray Then
            Exit Sub
        End If

        ' Preparar el Menú contextual.
        Me.TrayMenu = New ContextMenuStrip
        Me.TrayMenu.Items.Add("&Exit", My.Resources.app_stop, AddressOf TrayIconExit)
        Me.TrayMenu.Items.Add("-")
        Me.TrayMenu.Items.Add("&Show", My.Resources.app_show, AddressOf TrayIconClick)

        ' Preparar el icono de la bandeja.
        Me.TrayIcon = New NotifyIcon()
        Me.TrayIcon.Text = Me.Text
        Me.TrayIcon.Icon = Me.Icon
        Me.TrayIcon.ContextMenuStrip = Me.TrayMenu
        Me.TrayIcon.Visible = True

        AddHandler Me.TrayIcon.Click, AddressOf TrayIconClick

    End Sub

    ''' <summary>
    ''' Restores the window and its taskbar entry; the tray icon stays visible.
    ''' </summary>
    Private Sub TrayIconClick(ByVal sender As Object, ByVal e As EventArgs)
        Me.WindowState = FormWindowState.Normal
        Me.ShowInTaskbar = True
    End Sub

    Private Sub TrayIconExit(ByVal sender As Object, ByVal e As EventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' TrayIcon is safe to use here because it is created whenever MinimizeToTray is True;
    ''' minimizing hides the taskbar entry and leaves only the tray icon.
    ''' </summary>
    Private Sub FormRealTimeToDB_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

        If Not Me.MinimizeToTray Then
            Exit Sub
        End If

        If Me.WindowState = FormWindowState.Minimized Then
            Me.TrayIcon.Visible = True
            Me.ShowInTaskbar = False
        End If

    End Sub

    Private Sub MenuItemOpenConfig_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemOpenConfig.Click
        ' Opens the .config file with whatever program the shell associates with it.
        Process.Start(GetConfigurationFileName)
    End Sub

    Private Sub MenuItemConnectionManager_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemConnectionManager.Click
        ' The config path is quoted so a path with spaces reaches the other program as one
        ' argument.
        StartProcess(GetConnectionManagerFileName, """" & GetConfigurationFileName() & """")
    End Sub

    Private Sub MenuItemFileExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemFileExit.Click
        ' FormClosing calls StopAll again, there inside a Try.
        Manager.StopAll()
        Me.Close()
    End Sub

    Private Sub MenuItemServiceStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemServiceStart.Click, ButtonServiceStart.Click
        Manager.StartAll()
    End Sub

    Private Sub MenuItemServicePause_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemServicePause.Click, ButtonServicePause.Click
        Manager.PauseAll()
    End Sub

    Private Sub MenuItemServiceStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemServiceStop.Click, ButtonServiceStop.Click
        Manager.StopAll()
    End Sub

    Private Sub MenuItemDatabaseReload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemDatabaseReload.Click, ButtonDatabaseReload.Click
        Manager.ReloadAll()
    End Sub

    Private Sub MenuItemTableSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemDatabaseSave.Click, ButtonDatabaseSave.Click
        Manager.SaveAll()
    End Sub

    Friend Shared Function GetConnectionManagerFileName() As String
        Dim executingAssembly As String = Reflection.Assembly.GetExecutingAssembly.Location
        ' An executable whose name ends in "32.exe" pairs with the connection manager's "32.exe"
        ' build in the same folder; any other name gets the plain ".exe" one.
        Return IO.Path.Combine(IO.Path.GetDirectoryName(executingAssembly), "gConnectionManager" & If(executingAssembly.EndsWith("32.exe", StringComparison.OrdinalIgnoreCase), "32.exe", ".exe"))
    End Function

    Friend Shared Function GetConfigurationFileName() As String
        ' The standard .NET configuration file name, the executable path plus ".config", for
        ' example "app.exe.config".
        Return System.Reflection.Assembly.GetExecutingAssembly.Location & ".config"
    End Function

    Friend Shared Function GetRegisterProductFileName() As String
        Dim executingAssembly As String = Reflection.Assembly.GetExecutingAssembly.Location
        Return IO.Path.Combine(IO.Path.GetDirectoryName(executingAssembly), "RegisterProduct.exe")
    End Function

    ''' <summary>
    ''' Shell execution lets the system resolve the file. Only the three listed exceptions are
    ''' swallowed, so a missing or unlaunchable program does nothing visible, while any other error
    ''' propagates.
    ''' </summary>
    Friend Shared Sub StartProcess(ByVal fileName As String, ByVal arguments As String)

        Dim p As New ProcessStartInfo
        p.UseShellExecute = True
        p.WorkingDirectory = System.Environment.CurrentDirectory
        p.FileName = fileName
        p.Arguments = arguments
        Try
            Process.Start(p)
        Catch e As System.ComponentModel.Win32Exception
        Catch e As ObjectDisposedException
        Catch e As IO.FileNotFoundException
        End Try

    End Sub

    Private Sub MenuItemHelpContents_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemHelpContents.Click
        AppHelp.ShowHelp(Me.Parent, HelpNavigator.TopicId, "1000")
    End Sub

    Private Sub MenuItemRealTimeToExcelHelp_Click(sender As Object, e As EventArgs) Handles MenuItemRealTimeToExcelHelp.Click
        ' Swaps in the other help set just to show it, then reloads this program's help so later
        ' help requests use it again.
        LoadHelp("RealTimeToExcel")
        AppHelp.ShowHelp(Nothing, HelpNavigator.TopicId, "1000")
        LoadHelp("RealTimeToDB")
    End Sub

    Private Sub MenuItemOnlineHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemOnlineHelp.Click
        DbWebPages.OpenWebPage("realtimetodb_help")
    End Sub

    Private Sub MenuItemRealTimeToExcelOnlineHelp_Click(sender As Object, e As EventArgs) Handles MenuItemRealTimeToExcelOnlineHelp.Click
        DbWebPages.OpenWebPage("realtimetoexcel_help")
    End Sub

    Private Sub MenuItemWebsite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemWebsite.Click
        DbWebPages.OpenWebPage("realtimetodb")
    End Sub

    Private Sub MenuItemSupport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemSupport.Click
        DbWebPages.OpenWebPage("realtimetodb_support")
    End Sub

    Private Sub MenuItemHelpRegister_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemHelpRegister.Click
        Dim assemblyVersion As Version = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
        Dim fileName As String = GetRegisterProductFileName()
        Dim arguments As String = "RealTimeToDB " & String.Format(CultureInfo.InvariantCulture, "{0}.{1}", assemblyVersion.Major, assemblyVersion.Minor)
        StartProcess(fileName, arguments)
        assemblyVersion = Nothing
    End Sub

    Private Sub MenuItemRealTimeToExcelRegisterProduct_Click(sender As Object, e As EventArgs) Handles MenuItemRealTimeToExcelRegisterProduct.Click
        Dim assemblyVersion As Version = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
        Dim fileName As String = GetRegisterProductFileName()
        Dim arguments As String = "RealTimeToExcel " & String.Format(CultureInfo.InvariantCulture, "{0}.{1}", assemblyVersion.Major, assemblyVersion.Minor)
        StartProcess(fileName, arguments)
        assemblyVersion = Nothing
    End Sub

    Private Sub MenuItemHelpBuy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemHelpBuy.Click
        DbWebPages.OpenWebPage("realtimetodb_buy")
    End Sub

    Private Sub MenuItemHelpCheckUpdates_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemHelpCheckUpdates.Click
        DbWebPages.OpenWebPage("realtimetodb_updates")
    End Sub

    ' Menu ayuda/acerca de...
    Private Sub MenuItemHelpAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemHelpAbout.Click
        ' Disposed in Finally because a form shown with ShowDialog is not disposed when it closes.
        Dim formAbout As Form = Nothing
        Try
            formAbout = New FormAbout
            formAbout.ShowDialog()
        Finally
            If formAbout IsNot Nothing Then
                formAbout.Dispose()
            End If
        End Try
    End Sub

End Class
