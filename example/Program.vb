' The installer host's part: creates Installer1, fills Context.Parameters from /name=value arguments as typed,
' and raises the after-install event, or the after-uninstall event when /u is given.
Imports System.Configuration.Install
Imports System.Reflection

Public Module Program
    Public Sub Main(ByVal args() As String)
        Dim installer As New ClsCustomInstall.Installer1()
        installer.Context = New InstallContext()
        Dim eventName As String = "OnAfterInstall"
        For Each arg As String In args
            If arg = "/u" Then
                eventName = "OnAfterUninstall"
            Else
                Dim pair() As String = arg.TrimStart("/"c).Split(New Char() {"="c}, 2)
                installer.Context.Parameters(pair(0)) = If(pair.Length > 1, pair(1), "")
            End If
        Next
        Dim raise As MethodInfo = GetType(Installer).GetMethod(eventName, BindingFlags.Instance Or BindingFlags.NonPublic)
        raise.Invoke(installer, New Object() {New Hashtable()})
    End Sub
End Module
