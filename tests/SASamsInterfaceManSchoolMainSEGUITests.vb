Imports System.Diagnostics
Imports System.IO
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports SASAMSInterfaceManSchoolSEGUIPrj
Imports Xunit

''' <summary>
''' The form's jobs, under Xvfb and MONO_IOMAP=all, on the stand-in host installation
''' (stubs/sasams-host.sh). The tests share that installation and run one at a time.
''' </summary>
Public Class SASamsInterfaceManSchoolMainSEGUITests
    ''' <summary>
    ''' Each test drives the school-manager form against a host installation that
    ''' stubs/sasams-host.sh builds with EMIS number 700123456 and district "Cape   Town", then
    ''' reads the form's status label. A test may first alter the installation through a shell
    ''' command or seed folders with files. The helper run starts an external program with HOST and
    ''' SYSTEM set, so those commands can use $HOST and $SYSTEM, and it fails the test on a nonzero
    ''' exit. installHost rebuilds the folder from scratch, and import clicks Import while a
    ''' background task answers the file dialog with xdotool.
    ''' </summary>
    Private Const Title As String = "LURITS/SA-SAMS Import Interface (School Manager)"
    Private Const SystemFolder As String = "/usr/share/DepartmentOfBasicEducation/SASAMSInterface/SASAMSInterfaceSchool/ControlSchoolInterface"
    ''' <summary>
    ''' Climbs four folders from the test assembly's folder to reach the repository root that holds
    ''' stubs and src.
    ''' </summary>
    Private Shared ReadOnly Repository As String = Path.GetFullPath(AppDomain.CurrentDomain.BaseDirectory + "/../../../..")
    Private Shared ReadOnly HostFolder As String = Path.GetTempPath() + "sasams-host"

    Private Shared Sub run(ByVal program As String, ParamArray arguments() As String)
        ' Each argument is wrapped in double quotes with inner quotes backslash-escaped, so "Cape
        ' Town" arrives as one argument with its three spaces intact.
        Dim start As New ProcessStartInfo(program, String.Join(" ", Array.ConvertAll(arguments, Function(a) """" + a.Replace("""", "\""") + """")))
        start.UseShellExecute = False
        start.EnvironmentVariables("HOST") = HostFolder
        start.EnvironmentVariables("SYSTEM") = SystemFolder
        Using process As Process = Process.Start(start)
            process.WaitForExit()
            ' A nonzero exit fails the test, including the exit code of timeout when a --sync
            ' search never finds its window in time.
            Assert.Equal(0, process.ExitCode)
        End Using
    End Sub

    Private Shared Sub installHost()
        ' Removing the old folder first keeps files from an earlier test out of this one.
        If Directory.Exists(HostFolder) Then Directory.Delete(HostFolder, True)
        run("sh", Repository + "/stubs/sasams-host.sh", HostFolder, "700123456", "Cape   Town")
    End Sub

    ''' <summary>
    ''' Shows the form and clicks Import; once the file dialog is open, answers it with the
    ''' xdotool commands given. Returns the status text.
    ''' </summary>
    Private Shared Function import(ParamArray dialogAnswer()() As String) As String
        Using form As New SASamsInterfaceManSchoolMainSEGUI
            form.Show()
            ' The dialog answer runs on a separate task so that it can act while the Import click
            ' below is still in progress on the form's thread.
            Dim answer As Task = Task.Run(Sub()
                                              ' Broken-installation tests pass no answer, since
                                              ' they expect no dialog, so the task ends at once.
                                              If dialogAnswer.Length = 0 Then Return
                                              run("timeout", "30", "xdotool", "search", "--sync", "--onlyvisible", "--name", "Interface files to be imported selection")
                                              For Each command As String() In dialogAnswer
                                                  run("xdotool", command)
                                              Next
                                          End Sub)
            CType(form.Controls("btImportInterfaceFiles"), Button).PerformClick()
            ' Wait rethrows a failed assertion from inside the task, so a dialog that never
            ' appears also fails the test.
            answer.Wait()
            Assert.True(form.Enabled)
            Return form.Controls("lbProcessingStatus").Text
        End Using
    End Function

    <Fact>
    Public Sub Start_ShowsTheMainWindow()
        Dim start As New ProcessStartInfo("mono", """" + Repository + "/src/bin/Debug/net48/SASAMSInterfaceManSchoolSEGUIPrj.exe""")
        start.UseShellExecute = False
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using program As Process = Process.Start(start)
            Try
                ' xdotool treats --name as a regular expression, and the title's parentheses and
                ' slash must match literally.
                run("timeout", "60", "xdotool", "search", "--sync", "--onlyvisible", "--name", Text.RegularExpressions.Regex.Escape(Title))
                Assert.False(program.HasExited)
            Finally
                ' Killing the process in Finally stops the program from outliving a failed search.
                program.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Exit_ClosesAndDisposesTheForm()
        Dim form As New SASamsInterfaceManSchoolMainSEGUI
        form.Show()
        ' Before any import, the status label shows the window title.
        Assert.Equal(Title, form.Controls("lbProcessingStatus").Text)
        CType(form.Controls("btExit"), Button).PerformClick()
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub Import_CopiesTheValidFilesAndMergesTheErrorsFolder()
        installHost()
        Dim source As String = HostFolder + "/picked/receiving/"
        Dim valid() As String = {"Learners_700123456_Tx12_20260101_0001.xml", "Educators_700123456_Tx3_20260101_0002.xml"}
        ' Each invalid name breaks one rule: a letter in the EMIS number, a seven-digit date, or a
        ' numeric first field in place of a word.
        Dim invalid() As String = {"Learners_70012345X_Tx12_20260101_0001.xml", "Learners_700123456_Tx12_2026011_0001.xml", "12345_700123456_Tx12_20260101_0001.xml"}
        Directory.CreateDirectory(source)
        Directory.CreateDirectory(HostFolder + "/picked/errors")
        ' This pre-existing error file must end up in InterfaceFiles/errors, which shows that the
        ' errors folder is merged.
        File.WriteAllText(HostFolder + "/picked/errors/error.xml", "<error/>")
        For Each name As String In valid.Concat(invalid)
            File.WriteAllText(source + name, "<file/>")
        Next

        ' All seven quoted full paths are typed into the dialog's file-name box, 5 ms per key, and
        ' Return confirms the selection.
        Dim status As String = import({"type", "--delay", "5", String.Join(" ", valid.Concat(invalid).Select(Function(name) """" + source + name + """"))}, {"key", "Return"})

        Assert.StartsWith("1) All/some invalid files were not imported", status)
        Dim imported As String = HostFolder + "/InterfaceFiles/"
        ' Only the two valid files reach receiving; both lists are sorted so that directory
        ' listing order does not matter.
        Assert.Equal(valid.OrderBy(Function(name) name), Directory.GetFiles(imported + "receiving").Select(Function(name) Path.GetFileName(name)).OrderBy(Function(name) name))
        For Each folder As String In {"sending", "sent", "receiving", "updated", "errors", "processed"}
            Assert.True(Directory.Exists(imported + folder), folder)
        Next
        Assert.True(File.Exists(imported + "errors/error.xml"))
    End Sub

    <Theory>
    <InlineData("picked/sending")>
    <InlineData("InterfaceFiles/receiving")>
    Public Sub Import_ReportsFilesItDidNotCopy(ByVal folder As String)
        installHost()
        ' Both cases are reported as not imported: a file picked from a sending folder, and one
        ' already in the destination receiving folder.
        Dim name As String = HostFolder + "/" + folder + "/Learners_700123456_Tx12_20260101_0001.xml"
        Directory.CreateDirectory(HostFolder + "/InterfaceFiles/errors")
        Directory.CreateDirectory(Path.GetDirectoryName(name))
        File.WriteAllText(name, "<file/>")
        Assert.StartsWith("1) All/some invalid files were not imported", import({"type", """" + name + """"}, {"key", "Return"}))
    End Sub

    <Fact>
    Public Sub Import_CancelledDialogImportsNothing()
        installHost()
        Assert.StartsWith("1) No files selected for import", import({"key", "Escape"}))
    End Sub

    <Theory>
    <InlineData("rm ""$SYSTEM/SASAMSInterfaceConfiguration.xml""", "1) System configuration file not found")>
    <InlineData("echo '<sasams/>' > ""$SYSTEM/SASAMSInterfaceConfiguration.xml""", "System configuration file path does not exist")>
    <InlineData("rm ""$HOST/SASAMS.mdb""", "1) Cannot find the SASAMS database")>
    <InlineData("echo text > ""$HOST/SASAMS.mdb""", "database contains unretrievable EMIS data")>
    <InlineData("sqlite3 ""$HOST/SASAMS.mdb"" 'UPDATE School SET EmisNumber = NULL'", "database contains no EMIS/District data")>
    <InlineData("rm ""$HOST""/Configuration/*", "1) Cannot find school configuration file")>
    <InlineData("echo '<sasams/>' > ""$HOST""/Configuration/*", "Missing configuration path for importing files")>
    Public Sub Import_ReportsABrokenInstallation(ByVal breakInstallation As String, ByVal message As String)
        installHost()
        ' bash -c is used so that redirections, globs and $HOST/$SYSTEM expand; messages are
        ' matched with Contains because some do not start with "1)".
        run("bash", "-c", breakInstallation)
        Assert.Contains(message, import())
    End Sub
End Class
