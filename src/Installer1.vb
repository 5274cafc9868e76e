Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess
Imports JCS

''' <summary>
''' Runs as a custom installer action that reacts to the install and uninstall events. After install
''' it grants everyone read-and-execute on the target folder. Then the arg2 parameter picks one of
''' two paths. One places two desktop shortcuts and may launch the utility with AUTOFIX. The other
''' swaps in a bundled font, starts a client MSI that matches the OS bitness and places one
''' shortcut. After uninstall, the same parameter decides which shortcuts to remove and whether to
''' offer stopping the database services. Most steps catch their own errors and show a message box,
''' so later steps still run.
''' </summary>
<System.ComponentModel.RunInstaller(True)> Public Class Installer1
    Inherits System.Configuration.Install.Installer

    ''' <summary>
    ''' ANSI entry points of gdi32 that register and unregister a font file with the system font
    ''' table; the code pairs them with copying the file into the fonts folder and deleting it from
    ''' there.
    ''' </summary>
    Private Declare Function AddFontResource Lib "gdi32" Alias "AddFontResourceA" (ByVal lpFileName As String) As Long
    Private Declare Function RemoveFontResource Lib "gdi32" Alias "RemoveFontResourceA" (ByVal lpFileName As String) As Long

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    'Component overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes the base class dispose even if disposing the container throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer.
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer.
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

#End Region

    Private Sub Installer_AfterInstall(ByVal sender As Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles MyBase.AfterInstall
        ' The installer context returns Nothing for a missing key; arg2 is compared as is, while
        ' B2 is joined with "" so Nothing becomes an empty string and Trim cannot fail.
        Dim targetDirectory As String = Context.Parameters("arg1")
        Dim wResult As String = Context.Parameters("arg2")
        Dim wB2 As String = Context.Parameters("B2") & ""
        'Add to application directory permission
        SetDirectoryAccessControl(targetDirectory)
        ' Only the exact value "S" takes this path; any other value, including a missing arg2,
        ' takes the font and client path.
        If wResult = "S" Then
            'Create short Cut
            Try
                ' CreateShortCut reports failure by returning False instead of throwing, and that
                ' result is not checked here.
                CreateShortCut("Full Customize Address Book Utility", "ALLUSERDESKTOP", targetDirectory & "\FCAddressBookUtility.exe", targetDirectory, targetDirectory & "\FCAddressBookUtility.exe", 0)
                CreateShortCut("Full Customize Address Book LAN Server", "ALLUSERDESKTOP", targetDirectory & "\FCAddressBookLANServer.exe", targetDirectory, targetDirectory & "\FCAddressBookLANServer.exe", 0)
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
            'Get Data
            Try
                ' Process.Start does not wait, so the installer finishes while the utility may
                ' still be running.
                If wB2.Trim = "1" Then
                    Dim wstartinfo As New System.Diagnostics.ProcessStartInfo
                    wstartinfo.WorkingDirectory = targetDirectory
                    wstartinfo.FileName = targetDirectory & "\FCAddressBookUtility.exe"
                    wstartinfo.Arguments = "AUTOFIX"
                    Process.Start(wstartinfo)
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        Else
            ' The version is packed as Major*10+Minor: 5.1 gives 51 and 6.0 gives 60, both below
            ' 61, so the font swap runs; 6.1 gives 61 and 10.0 gives 100, so it is skipped.
            If Environment.OSVersion.Version.Major * 10 + Environment.OSVersion.Version.Minor < 61 Then
                Dim SrcDir As String = Environment.GetEnvironmentVariable("windir") & "\fonts"
                Dim DestDir As String = targetDirectory & "\OldFont"
                ' The swap only happens when the installed files include the font.
                If My.Computer.FileSystem.FileExists(targetDirectory & "\Shruti.ttf") Then
                    Dim wCopy_Err As Boolean = False
                    Try
                        ' An existing system copy is backed up, unregistered and deleted before
                        ' the new one goes in; when there is none, control goes straight to the
                        ' copy step below.
                        If My.Computer.FileSystem.FileExists(SrcDir & "\shruti.ttf") Then
                            Try
                                If Not My.Computer.FileSystem.DirectoryExists(DestDir) Then
                                    My.Computer.FileSystem.CreateDirectory(DestDir)
                                    Threading.Thread.Sleep(200)
                                End If
                                ' The backup is made only once, so a repeat install does not
                                ' overwrite the first saved copy with a file this installer
                                ' already replaced.
                                If Not My.Computer.FileSystem.FileExists(DestDir & "\Shruti.ttf") Then
                                    My.Computer.FileSystem.CopyFile(SrcDir & "\Shruti.ttf", DestDir & "\Shruti.ttf")
                                End If
                            Catch ex As Exception
                                ' Setting the flag blocks the install step below, and the rethrow
                                ' sends the error to the outer Catch, which shows the message.
                                wCopy_Err = True
                                Throw
                            End Try

                            Try
                                Threading.Thread.Sleep(200)

                                RemoveFontResource(SrcDir & "\Shruti.ttf")
                                Threading.Thread.Sleep(200)
                                My.Computer.FileSystem.DeleteFile(SrcDir & "\Shruti.ttf")
                                Threading.Thread.Sleep(200)
                            Catch ex As Exception
                                wCopy_Err = True
                                ' If removal failed partway, the file may still sit in the fonts
                                ' folder unregistered; registering it again restores the earlier
                                ' state.
                                Try
                                    If My.Computer.FileSystem.FileExists(SrcDir & "\Shruti.ttf") Then
                                        AddFontResource(SrcDir & "\Shruti.ttf")
                                    End If
                                Catch ex1 As Exception
                                End Try
                                MsgBox(ex.Message)
                            End Try
                        End If
                    Catch ex As Exception
                        MsgBox(ex.Message)
                    End Try


                    Try
                        ' The copy overwrites any file of that name in the fonts folder and is
                        ' then registered.
                        If Not wCopy_Err Then
                            My.Computer.FileSystem.CopyFile(targetDirectory & "\Shruti.ttf", SrcDir & "\Shruti.ttf", True)
                            Threading.Thread.Sleep(200)
                            AddFontResource(SrcDir & "\Shruti.ttf")
                            Threading.Thread.Sleep(200)
                        End If
                    Catch ex As Exception
                        MsgBox(ex.Message)
                    End Try
                End If
            End If

            'Install SQL Native Client


            Try
                Dim wIs64 As Boolean = Is64Bit()
                Dim wstartinfo As New System.Diagnostics.ProcessStartInfo
                Dim wPathfile As String = ""
                ' Is64Bit picks the x64 package, otherwise the plain one.
                If wIs64 Then
                    wPathfile = targetDirectory & "\SQLClient\sqlncli_x64.msi"
                Else
                    wPathfile = targetDirectory & "\SQLClient\sqlncli.msi"

                End If
                If wB2.Trim = "1" Then
                    wstartinfo.FileName = "msiexec.exe"
                    ' The path is wrapped in quotes so a target folder with spaces still reaches
                    ' msiexec as one argument; /i installs the package.
                    wstartinfo.Arguments = "/passive /qb /i """ & wPathfile & """"
                    Process.Start(wstartinfo)
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

            ' This call sits outside any Try because CreateShortCut catches its own errors.
            CreateShortCut("Full Customize Address Book Node", "ALLUSERDESKTOP", targetDirectory & "\AddressBook.exe", targetDirectory, targetDirectory & "\AddressBook.exe", 0)
            Try
                If Environment.OSVersion.Version.Major = 5 Then
                End If
            Catch ex As Exception

            End Try
        End If

    End Sub

    Private Sub Installer1_AfterRollback(ByVal sender As Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles Me.AfterRollback
        Try
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Starts a program without a window and waits up to Timeout milliseconds. It returns the exit
    ''' code, or -1 if the program is still running; a program that itself exits with -1 looks the
    ''' same.
    ''' </summary>
    Public Shared Function ExecuteCommand(ByVal FileName As String, ByVal Arguments As String, ByVal Timeout As Integer) As Integer
        Dim ExitCode As Integer
        Dim ProcessInfo As ProcessStartInfo
        Dim Process As Process

        ProcessInfo = New ProcessStartInfo(FileName, Arguments)

        ProcessInfo.CreateNoWindow = True
        ' CreateNoWindow only takes effect when UseShellExecute is False.
        ProcessInfo.UseShellExecute = False

        Process = Process.Start(ProcessInfo)
        If Process.WaitForExit(Timeout) Then
            ExitCode = Process.ExitCode
        Else
            ExitCode = -1
        End If
        Process.Close()

        Return ExitCode
    End Function

    ''' <summary>
    ''' Adds an allow rule giving the World SID read-and-execute, inherited by subfolders and files.
    ''' Returns True on success; on any failure it shows the message and returns False.
    ''' </summary>
    Public Shared Function SetDirectoryAccessControl(ByVal path As String) As Boolean
        Try
            Dim directoryInfo As Security.AccessControl.DirectorySecurity = IO.Directory.GetAccessControl(path)
            Dim identifier As New Security.Principal.SecurityIdentifier( _
        Security.Principal.WellKnownSidType.WorldSid, Nothing)
            directoryInfo.AddAccessRule(New Security.AccessControl.FileSystemAccessRule( _
        identifier, Security.AccessControl.FileSystemRights.ReadAndExecute, _
        Security.AccessControl.InheritanceFlags.ContainerInherit Or
        Security.AccessControl.InheritanceFlags.ObjectInherit, _
        Security.AccessControl.PropagationFlags.None, _
        Security.AccessControl.AccessControlType.Allow))
            ' The added rule only takes effect once the security object is written back to the
            ' folder.
            IO.Directory.SetAccessControl(path, directoryInfo)
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Starts the named service if it is stopped or stopping, then waits without a time limit until
    ''' it runs. pStatus gets the status before any change and is refreshed after a start. Only a
    ''' successful start returns True; every other path ends with the default False.
    ''' </summary>
    Private Function SetServiceStatus(ByRef pServiceName As String, ByVal pIsStart As Boolean, ByRef pStatus As String) As Boolean
        Dim mServContrl As ServiceController
        mServContrl = New ServiceController(pServiceName)
        pStatus = mServContrl.Status.ToString()
        If pIsStart Then
            If mServContrl.Status.Equals(ServiceControllerStatus.Stopped) Or mServContrl.Status.Equals(ServiceControllerStatus.StopPending) Then
                Try
                    mServContrl.Start()
                    mServContrl.WaitForStatus(ServiceControllerStatus.Running)
                    pStatus = mServContrl.Status.ToString()
                    Return True
                Catch ex As Exception
                    Return False
                End Try

            Else
            End If
        Else
        End If
    End Function
    Public Function CreateShortCut(ByVal shortcutName As String, ByVal creationDir As String,
         ByVal targetFullpath As String, ByVal workingDir As String, ByVal iconFile As String,
         ByVal iconNumber As Integer) As Boolean
        Try
            ' The token is resolved by major version: 5 uses the all-users profile desktop, 6 uses
            ' the public desktop, and any other version keeps the current user's desktop path.
            If creationDir = "ALLUSERDESKTOP" Then
                creationDir = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
                If Environment.OSVersion.Version.Major = 5 Then
                    creationDir = Environment.ExpandEnvironmentVariables("%ALLUSERSPROFILE%") & "\Desktop"
                End If
                If Environment.OSVersion.Version.Major = 6 Then
                    creationDir = Environment.ExpandEnvironmentVariables("%PUBLIC%") & "\Desktop"
                End If
                'C:\Documents and Settings\All Users\Desktop
            End If
            ' A missing folder is reported as False rather than created.
            If Not IO.Directory.Exists(creationDir) Then

                Return False
            End If

            Try
                ' Any old link is removed first, and errors are ignored so a link that cannot be
                ' deleted does not stop the new one from being written.
                If My.Computer.FileSystem.FileExists(creationDir & "\" & shortcutName & ".lnk") Then
                    My.Computer.FileSystem.DeleteFile(creationDir & "\" & shortcutName & ".lnk")
                End If
            Catch ex As Exception
            End Try

            Dim shortcut As Object
            Dim shell As Object
            ' The WScript.Shell COM object is late bound; CreateShortcut only builds the link
            ' object, and nothing is written until Save.
            shell = CreateObject("WScript.Shell")
            shortcut = shell.CreateShortcut(creationDir & "\" & shortcutName & ".lnk")
            shortcut.TargetPath = targetFullpath 'File thuc thi/ thu muc chia se...
            shortcut.WorkingDirectory = workingDir  'Thu muc lam viec
            shortcut.WindowStyle = 1
            ' Icon location uses the "file, index" form, e.g. "C:\App\Tool.exe, 0" for the first
            ' icon in that file.
            shortcut.IconLocation = iconFile & ", " & iconNumber
            shortcut.Save()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same folder resolution as CreateShortCut. Returns True even when the link was
    ''' absent or could not be deleted, and False only when the folder is missing or resolving it
    ''' throws.
    ''' </summary>
    Public Function DeleteShortCut(ByVal shortcutName As String, ByVal creationDir As String) As Boolean
        Try
            If creationDir = "ALLUSERDESKTOP" Then
                creationDir = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
                If Environment.OSVersion.Version.Major = 5 Then
                    creationDir = Environment.ExpandEnvironmentVariables("%ALLUSERSPROFILE%") & "\Desktop"
                End If
                If Environment.OSVersion.Version.Major = 6 Then
                    creationDir = Environment.ExpandEnvironmentVariables("%PUBLIC%") & "\Desktop"
                End If
                'C:\Documents and Settings\All Users\Desktop
            End If
            If Not IO.Directory.Exists(creationDir) Then
                Return False
            End If

            Try
                If My.Computer.FileSystem.FileExists(creationDir & "\" & shortcutName & ".lnk") Then
                    My.Computer.FileSystem.DeleteFile(creationDir & "\" & shortcutName & ".lnk")
                End If
            Catch ex As Exception
            End Try
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The answer comes from OSVersionInfo.OSBits in the imported JCS library.
    ''' </summary>
    Public Function Is64Bit() As Boolean
        If (OSVersionInfo.OSBits = OSVersionInfo.SoftwareArchitecture.Bit64) Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Sub Installer1_AfterUninstall(ByVal sender As Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles Me.AfterUninstall
        Dim wResult As String = Context.Parameters("arg2")
        ' The same arg2 value must be passed at uninstall as at install; otherwise the other path
        ' runs and the shortcuts that were created stay in place.
        If wResult = "S" Then

            'Delete short Cut
            Try
                DeleteShortCut("Full Customize Address Book Utility", "ALLUSERDESKTOP")
                DeleteShortCut("Full Customize Address Book LAN Server", "ALLUSERDESKTOP")
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
            ' Each net stop has its own Try, so one failing launch does not skip the rest;
            ' Process.Start returns without waiting for the services to stop.
            If MsgBox("Do you want to STOP SQLSERVER Service", MsgBoxStyle.YesNo, "Uninstalling Address Book") = MsgBoxResult.Yes Then
                Try
                    Process.Start("net", "stop MSSQL$SQLEXPRESS")
                Catch ex As Exception
                End Try
                Try
                    Process.Start("net", "stop SQLBrowser")
                Catch ex As Exception
                End Try
                Try
                    Process.Start("net", "stop SQLWriter")
                Catch ex As Exception
                End Try
            End If
        Else
            'delete shortcut
            Try
                DeleteShortCut("Full Customize Address Book Node", "ALLUSERDESKTOP")
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

        End If

    End Sub
End Class
