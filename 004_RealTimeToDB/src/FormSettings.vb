Imports System.Globalization
Imports Microsoft.Win32

''' <summary>
''' Keeps a form's normal bounds and window state in the current user's registry, under
''' Software\&lt;product name&gt;\&lt;form name&gt;, values Bounds ("left,top,width,height") and WindowState.
''' </summary>
Friend NotInheritable Class FormSettings
    Private Sub New()
    End Sub

    Private Shared Function KeyName(ByVal form As Form) As String
        Return "Software\" & My.Application.Info.ProductName & "\" & form.Name
    End Function

    ''' <summary>
    ''' A minimized form is saved as normal, so it does not start minimized.
    ''' </summary>
    Friend Shared Sub SaveFormState(ByVal form As Form)
        Dim bounds As Rectangle = If(form.WindowState = FormWindowState.Normal, form.Bounds, form.RestoreBounds)
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(KeyName(form))
            key.SetValue("Bounds", String.Format(CultureInfo.InvariantCulture, "{0},{1},{2},{3}", bounds.Left, bounds.Top, bounds.Width, bounds.Height))
            key.SetValue("WindowState", If(form.WindowState = FormWindowState.Maximized, FormWindowState.Maximized, FormWindowState.Normal).ToString())
        End Using
    End Sub

    ''' <summary>
    ''' Nothing is changed when no state was saved for the form.
    ''' </summary>
    Friend Shared Sub LoadFormState(ByVal form As Form)
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(KeyName(form))
            If key Is Nothing Then Return
            Dim values() As Integer = Array.ConvertAll(CStr(key.GetValue("Bounds", "")).Split(","c), Function(s) Integer.Parse(s, CultureInfo.InvariantCulture))
            form.StartPosition = FormStartPosition.Manual
            form.Bounds = New Rectangle(values(0), values(1), values(2), values(3))
            form.WindowState = CType([Enum].Parse(GetType(FormWindowState), CStr(key.GetValue("WindowState", "Normal"))), FormWindowState)
        End Using
    End Sub
End Class
