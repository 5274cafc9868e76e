Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

' Runs the installer as its host does, through the example's Main, in a folder of its own that holds Desktop/
' (PUBLIC and ALLUSERSPROFILE point at it) and the install folder inst/ with the utility stand-in in it.
Public Class InstallerTests
    Implements IDisposable

    ''' <summary>
    ''' Drives the installer end to end through the example host's Main and checks what it leaves
    ''' behind: shortcut files in Desktop and lines in stubs.log recording the commands it started.
    ''' Each test instance gets its own GUID-named temp root, which the constructor builds and
    ''' Dispose deletes, so runs don't share files. Host runs Main on the test thread while a
    ''' background thread keeps answering any open forms, so message boxes never block. LogLines
    ''' polls because logged commands may land after Main returns.
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), "installer-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly desktop As String = Path.Combine(root, "Desktop")
    Private ReadOnly inst As String = Path.Combine(root, "inst")
    ''' <summary>
    ''' GetFullPath collapses the ".." segments, so this only finds the executable while the build
    ''' output sits four levels below the folder holding stubs.
    ''' </summary>
    Private ReadOnly stubBin As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/bin"))

    Private Const Utility As String = "Full Customize Address Book Utility"
    Private Const LanServer As String = "Full Customize Address Book LAN Server"
    Private Const Node As String = "Full Customize Address Book Node"

    Public Sub New()
        Directory.CreateDirectory(desktop)
        Directory.CreateDirectory(inst)
        File.Copy(Path.Combine(stubBin, "FCAddressBookUtility.exe"), Path.Combine(inst, "FCAddressBookUtility.exe"))
        ' These are set for the whole process before Main runs; the Shortcut paths assume the
        ' installer puts its shortcuts under root's Desktop.
        Environment.SetEnvironmentVariable("PUBLIC", root)
        Environment.SetEnvironmentVariable("ALLUSERSPROFILE", root)
        ' The SQL client and net stop tests read stubs.log from root, so they depend on this
        ' current directory.
        Environment.CurrentDirectory = root
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Moves out of root first, because Windows can refuse to delete a folder that is a
        ' process's current directory.
        Environment.CurrentDirectory = Path.GetTempPath()
        Directory.Delete(root, True)
    End Sub

    ' Starts the example host with these arguments and answers each message box that it shows.
    Private Sub Host(ByVal answer As DialogResult, ByVal ParamArray args() As String)
        Dim done As Boolean = False
        ' Snapshots OpenForms with ToArray because the collection changes as boxes open and close.
        ' Setting DialogResult closes a modal box and makes it return that answer. Exceptions are
        ' swallowed because a box may close between the snapshot and BeginInvoke.
        Dim answering As New Thread(Sub()
                                        While Not done
                                            Try
                                                For Each box As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                                    box.BeginInvoke(Sub() box.DialogResult = answer)
                                                Next
                                            Catch ex As Exception
                                            End Try
                                            Thread.Sleep(100)
                                        End While
                                    End Sub)
        ' As a background thread it cannot keep the test process alive.
        answering.IsBackground = True
        answering.Start()
        Try
            Example.Program.Main(args)
        Finally
            ' Set in Finally so the answering loop ends even when Main throws.
            done = True
        End Try
    End Sub

    ' The lines of stubs.log in a folder, waiting up to 10 s for it to hold at least count lines.
    Private Function LogLines(ByVal folder As String, ByVal count As Integer) As String()
        Dim log As String = Path.Combine(folder, "stubs.log")
        Dim lines() As String = {}
        ' 100 tries at 100 ms gives the 10 s limit. On timeout it returns whatever it read, so the
        ' caller's assertion shows the actual lines.
        For i As Integer = 1 To 100
            If File.Exists(log) Then lines = File.ReadAllLines(log)
            If lines.Length >= count Then Exit For
            Thread.Sleep(100)
        Next
        Return lines
    End Function

    Private Function Shortcut(ByVal name As String) As String
        Return Path.Combine(desktop, name & ".lnk")
    End Function

    Private Sub PlaceShortcuts(ByVal ParamArray names() As String)
        For Each name As String In names
            ' The content is irrelevant; the uninstall tests only check whether each file still
            ' exists.
            File.WriteAllText(Shortcut(name), "TargetPath=x")
        Next
    End Sub

    <Fact>
    Public Sub ServerInstallCreatesBothShortcutsAndStartsAutofix()
        Host(DialogResult.OK, "/arg1=" & inst, "/arg2=S", "/B2=1")

        Assert.Contains("TargetPath=" & inst & "\FCAddressBookUtility.exe", File.ReadAllLines(Shortcut(Utility)))
        Assert.Contains("TargetPath=" & inst & "\FCAddressBookLANServer.exe", File.ReadAllLines(Shortcut(LanServer)))
        Assert.Equal({"FCAddressBookUtility.exe AUTOFIX"}, LogLines(inst, 1))
    End Sub

    <Fact>
    Public Sub NodeInstallCreatesNodeShortcutAndInstallsSqlClientForThisOs()
        Host(DialogResult.OK, "/arg1=" & inst, "/arg2=N", "/B2=1")

        Assert.Contains("TargetPath=" & inst & "\AddressBook.exe", File.ReadAllLines(Shortcut(Node)))
        Dim package As String = If(Environment.Is64BitOperatingSystem, "sqlncli_x64.msi", "sqlncli.msi")
        Assert.Equal({"msiexec.exe /passive /qb /i " & inst & "\SQLClient\" & package}, LogLines(root, 1))
    End Sub

    <Theory>
    <InlineData("S")>
    <InlineData("N")>
    Public Sub InstallWithoutB2StartsNothing(ByVal kind As String)
        Host(DialogResult.OK, "/arg1=" & inst, "/arg2=" & kind)

        ' Absence can't be polled for, so it waits a fixed second for any late writer before
        ' checking.
        Thread.Sleep(1000)
        Assert.False(File.Exists(Path.Combine(inst, "stubs.log")))
        Assert.False(File.Exists(Path.Combine(root, "stubs.log")))
    End Sub

    <Fact>
    Public Sub ServerUninstallAnsweredYesDeletesShortcutsAndStopsSqlServer()
        PlaceShortcuts(Utility, LanServer, Node)

        Host(DialogResult.Yes, "/u", "/arg1=" & inst, "/arg2=S")

        Assert.False(File.Exists(Shortcut(Utility)))
        Assert.False(File.Exists(Shortcut(LanServer)))
        ' Sorted because the three stops may be logged in any order.
        Assert.Equal({"net stop MSSQL$SQLEXPRESS", "net stop SQLBrowser", "net stop SQLWriter"},
                     LogLines(root, 3).OrderBy(Function(line) line).ToArray())
    End Sub

    <Fact>
    Public Sub ServerUninstallAnsweredNoStopsNothing()
        PlaceShortcuts(Utility, LanServer)

        Host(DialogResult.No, "/u", "/arg1=" & inst, "/arg2=S")

        Assert.False(File.Exists(Shortcut(Utility)))
        Thread.Sleep(1000)
        Assert.False(File.Exists(Path.Combine(root, "stubs.log")))
    End Sub

    <Fact>
    Public Sub NodeUninstallDeletesOnlyTheNodeShortcut()
        PlaceShortcuts(Utility, LanServer, Node)

        Host(DialogResult.Yes, "/u", "/arg1=" & inst, "/arg2=N")

        Assert.False(File.Exists(Shortcut(Node)))
        Assert.True(File.Exists(Shortcut(Utility)))
        Assert.True(File.Exists(Shortcut(LanServer)))
    End Sub

    <Fact>
    Public Sub ExecuteCommandReturnsTheExitCode()
        ' Needs sh on the PATH, and checks that the exit code 3 comes back unchanged.
        Assert.Equal(3, ClsCustomInstall.Installer1.ExecuteCommand("sh", "-c ""exit 3""", 10000))
    End Sub

    <Fact>
    Public Sub ShortcutCallsIntoAMissingFolderReturnFalseAndWriteNothing()
        Dim installer As New ClsCustomInstall.Installer1()
        Dim missing As String = Path.Combine(root, "missing")

        Assert.False(installer.CreateShortCut(Node, missing, inst & "\AddressBook.exe", inst, inst & "\AddressBook.exe", 0))
        Assert.False(installer.DeleteShortCut(Node, missing))
        ' Also proves neither call created the folder as a side effect.
        Assert.False(Directory.Exists(missing))
    End Sub
End Class
