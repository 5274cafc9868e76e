' Stand-in for Windows Script Host's WScript.Shell: CreateShortcut hands back a shortcut whose Save
' writes the members that Installer1 sets as plain name=value lines to the shortcut's path.
<Runtime.InteropServices.ProgId("WScript.Shell")> Public Class WScriptShell
    Public Function CreateShortcut(ByVal path As String) As WshShortcut
        Return New WshShortcut(path)
    End Function
End Class

Public Class WshShortcut
    Private ReadOnly fullName As String
    Public Property TargetPath As String
    Public Property WorkingDirectory As String
    Public Property WindowStyle As Integer
    Public Property IconLocation As String

    Public Sub New(ByVal path As String)
        fullName = path
    End Sub

    Public Sub Save()
        IO.File.WriteAllLines(fullName, {"TargetPath=" & TargetPath, "WorkingDirectory=" & WorkingDirectory,
                                         "WindowStyle=" & WindowStyle, "IconLocation=" & IconLocation})
    End Sub
End Class
