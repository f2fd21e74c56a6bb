' Runs a Windows form that copies school interface XML files into the configured receiving folder.
' Loading only fixes the system configuration path under the common application data folder. The
' import button reads that XML file to find the configuration folder. getSchoolConfigurationFile
' then opens the school's Access database, whose path is stored in the registry, to read its EMIS
' number and district and to choose the matching school configuration file. That file gives the
' interface folder, and the selected files are copied into it once their names pass a naming
' check. Fields such as emisNumber, interfaceFilesPath and dbConnection are shared between these
' steps and are rewritten on each click.
Imports System.Data.OleDb
Imports Microsoft.Win32
Imports System.IO
Imports System.Reflection
Imports SASAMSInterfaceCLBPrj


Public Class SASamsInterfaceManSchoolMainSEGUI
    ''' <summary>
    ''' Filled from the dialog on each import; the validation loop reads names from it by index.
    ''' </summary>
    Private schoolFiles() As String
    Private systemBaseDirectory, fileSelection As String
    Private configurationFilePath, configurationFileNameSystem As String
    ''' <summary>
    ''' interfaceFilesPath holds the configured root after the school file is read, then is narrowed
    ''' to its receiving subfolder during an import.
    ''' </summary>
    Private databaseName, databasePath, interfaceFilesPath As String
    ''' <summary>
    ''' schoolConfigurationFile is set only when getSchoolConfigurationFile succeeds; directoryIndex
    ''' ends up holding a region folder name rather than a digit.
    ''' </summary>
    Private interfaceFilesDirectory, schoolConfigurationFile, directoryIndex As String
    ''' <summary>
    ''' emisNumber is first set from the database and then overwritten with the number parsed from
    ''' each selected file name; sasamsPassword keeps its earlier value when neither candidate
    ''' password opens the database.
    ''' </summary>
    Private emisNumber, districtName, sasamsPassword As String
    Private interfaceProcessor As SASamsInterfaceProcessor
    Private xmlp As SASamsInterfaceXMLProcessor
    ''' <summary>
    ''' Replaced by each requestConnection call; CanEstablishConnection only opens and closes it.
    ''' </summary>
    Private dbConnection As OleDbConnection
    Private aCursor As Cursor
    Private MivatiaEmisKey As RegistryKey

    ''' <summary>
    ''' Only the system configuration path is computed here; nothing is read until an import is
    ''' requested, so a missing file is reported on the button click.
    ''' </summary>
    Private Sub SASamsInterfaceManSchoolMainGUI_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        systemBaseDirectory = getAppDataPath()
        ' For example
        ' ...\SASAMSInterfaceSchool\ControlSchoolInterface\SASAMSInterfaceConfiguration.xml under
        ' the common application data folder.
        configurationFileNameSystem = getSysConfigPath() + "\SASAMSInterfaceConfiguration.xml"

        lbProcessingStatus.TextAlign = ContentAlignment.MiddleCenter
        lbProcessingStatus.Text = "LURITS/SA-SAMS Import Interface (School Manager)"
        lbProcessingStatus.Show()
    End Sub

    ''' <summary>
    ''' Checks the system file, resolves the school configuration, lets the user pick files,
    ''' validates and copies them, merges a sibling errors folder, then reports the outcome in the
    ''' status label. Each failure before the dialog sets a message and returns with the form still
    ''' enabled.
    ''' </summary>
    Private Sub btImportInterfaceFiles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btImportInterfaceFiles.Click
        Dim schoolConfigurationMessage As String

        lbProcessingStatus.TextAlign = ContentAlignment.MiddleLeft
        If Not My.Computer.FileSystem.FileExists(configurationFileNameSystem) Then
            lbProcessingStatus.Text = "1) System configuration file not found" + vbNewLine + "2) Check whether SASAMS is correctly installed"
        Else
            'Retrieving the configuration path contained within the system configuration file
            xmlp = New SASamsInterfaceXMLProcessor
            xmlp.createDocument()
            xmlp.getDocument(configurationFileNameSystem, "sasams")
            ' A missing node yields Nothing and stops the import; a fresh XML helper is created
            ' again below for the school file.
            configurationFilePath = xmlp.getAnyNodeValue("//ConfigurationPath")
            If configurationFilePath Is Nothing Then
                lbProcessingStatus.Text = "System configuration file path does not exist"
                Exit Sub
            Else
                ' Every occurrence of POP or Province in the path becomes School, so a path such
                ' as ...\ProvinceConfig is read as ...\SchoolConfig.
                configurationFilePath = configurationFilePath.Replace("POP", "School")
                configurationFilePath = configurationFilePath.Replace("Province", "School")
            End If

            ' An empty string means success and leaves schoolConfigurationFile set; any other text
            ' is shown to the user as it is.
            schoolConfigurationMessage = getSchoolConfigurationFile()
            If schoolConfigurationMessage = "" Then

                'Retrieving values contained within school configuration file
                xmlp = New SASamsInterfaceXMLProcessor
                xmlp.createDocument()
                xmlp.getDocument(schoolConfigurationFile, "sasams")
                ' Nothing and an empty value are rejected separately below with the same message.
                interfaceFilesPath = xmlp.getAnyNodeValue("//InterfaceFilesPath")
                If interfaceFilesPath Is Nothing Then
                    lbProcessingStatus.Text = "Missing configuration path for importing files" : Exit Sub
                Else
                    If interfaceFilesPath = "" Then
                        lbProcessingStatus.Text = "Missing configuration path for importing files" : Exit Sub
                    Else
                        ' The six working folders are created only when the root itself is
                        ' missing, and CreateDirectory also creates that root; an existing root is
                        ' used as it is.
                        If My.Computer.FileSystem.DirectoryExists(interfaceFilesPath) Then
                        Else
                            My.Computer.FileSystem.CreateDirectory(interfaceFilesPath + "\sending")
                            My.Computer.FileSystem.CreateDirectory(interfaceFilesPath + "\sent")
                            My.Computer.FileSystem.CreateDirectory(interfaceFilesPath + "\receiving")
                            My.Computer.FileSystem.CreateDirectory(interfaceFilesPath + "\updated")
                            My.Computer.FileSystem.CreateDirectory(interfaceFilesPath + "\errors")
                            My.Computer.FileSystem.CreateDirectory(interfaceFilesPath + "\processed")
                        End If

                        Dim i As Integer
                        Dim schoolFile, eightDigitPart As String
                        Dim txPart As String
                        Dim filesImported As Integer
                        Dim numericValue As Integer
                        Dim invalidFilesDetected As Boolean
                        Dim directorySchoolFilesErrors As String

                        ' The errors path is taken before interfaceFilesPath is narrowed to
                        ' receiving, so both sit under the same configured root.
                        directorySchoolFilesErrors = interfaceFilesPath + "\errors"
                        interfaceFilesPath = interfaceFilesPath + "\receiving"

                        ' The form is hidden while the modal file dialog is open and shown again
                        ' once it closes.
                        Me.Hide()
                        ofdGetInterfaceFiles.Title = "Interface files to be imported selection"
                        ofdGetInterfaceFiles.InitialDirectory = ""
                        ofdGetInterfaceFiles.FileName = ""
                        ofdGetInterfaceFiles.ShowDialog()
                        ' Forward slashes become backslashes so the parsing below can split every
                        ' path on its last backslash.
                        schoolFiles = Array.ConvertAll(ofdGetInterfaceFiles.FileNames, Function(name) name.Replace("/", "\"))
                        Me.Show()

                        lbProcessingStatus.Text = "Please wait - busy importing interface files"

                        aCursor = Cursor.Current
                        Cursor.Current = Cursors.WaitCursor

                        ' The form stays disabled until the import finishes; both later exits, the
                        ' cancelled dialog and the normal end, enable it again.
                        Me.Enabled = False

                        ' A cancelled dialog leaves FileName empty, so nothing is copied.
                        If ofdGetInterfaceFiles.FileName = "" Then
                            lbProcessingStatus.Text = "1) No files selected for import" + vbNewLine + "2) Press 'Import Interface File(s)' for another import OR" + vbNewLine + "3) Press 'ProcessFiles' inside the SA-SAMS LURITS module"
                            Me.Enabled = True
                            Exit Sub
                        End If

                        If schoolFiles.Length > 0 Then
                            ' All selected files are judged by the folder of the first one, since
                            ' the dialog returns files from one folder. Files are copied only when
                            ' that folder ends in "\receiving". Otherwise the loop is skipped and
                            ' the files are reported as not imported.
                            If schoolFiles(0).Remove(schoolFiles(0).LastIndexOf("\")).EndsWith("\receiving") Then
                                ' Validate file conventions of selected files
                                Do While i < schoolFiles.Length

                                    ' Each name must look like
                                    ' prefix_EMIS_TxN_8digits_4digits.xml. For
                                    ' School_123456789_Tx5_12345678_0001.xml the steps give EMIS
                                    ' 123456789, Tx part 5, eight-digit part 12345678, four-digit
                                    ' part 0001 and prefix School. Assigning each part to the
                                    ' Integer numericValue throws on non-numeric text or on a
                                    ' value above Integer.MaxValue, and the outer Catch turns that
                                    ' into an invalid file, so a ten-digit EMIS such as 9999999999
                                    ' is rejected.
                                    Try
                                        schoolFile = schoolFiles(i).Substring(schoolFiles(i).LastIndexOf("\") + 1)
                                        emisNumber = schoolFile.Substring(schoolFile.IndexOf("_") + 1)
                                        emisNumber = emisNumber.Remove(emisNumber.IndexOf("_"))
                                        numericValue = emisNumber
                                        txPart = schoolFile.Substring(schoolFile.IndexOf("_Tx") + 3)
                                        txPart = txPart.Remove(txPart.IndexOf("_"))
                                        numericValue = txPart
                                        ' Rejects names where the EMIS part is not directly
                                        ' followed by _Tx and the Tx part.
                                        If schoolFile.Contains("_" + emisNumber + "_Tx" + txPart + "_") = False Then
                                            invalidFilesDetected = True
                                            i = i + 1
                                            Continue Do
                                        Else
                                            ' Drops the last underscore segment, then keeps what
                                            ' follows the new last underscore, which is the part
                                            ' before the four-digit suffix.
                                            eightDigitPart = schoolFile.Remove(schoolFile.LastIndexOf("_"))
                                            eightDigitPart = eightDigitPart.Substring(eightDigitPart.LastIndexOf("_") + 1)
                                            numericValue = eightDigitPart
                                            If eightDigitPart.Length <> 8 Then
                                                invalidFilesDetected = True
                                                i = i + 1
                                                Continue Do
                                            Else
                                                Dim fourDigitPart As String
                                                fourDigitPart = schoolFile.Substring(schoolFile.LastIndexOf("_") + 1)
                                                ' IndexOf is case-sensitive and returns -1 when .xml
                                                ' is absent, so Remove throws and the name is
                                                ' rejected in the Catch; a name ending in .XML fails
                                                ' this way.
                                                fourDigitPart = fourDigitPart.Remove(fourDigitPart.IndexOf(".xml"))
                                                numericValue = fourDigitPart

                                                If fourDigitPart.Length <> 4 Then
                                                    invalidFilesDetected = True
                                                    i = i + 1
                                                    Continue Do
                                                Else
                                                    ' The whole tail must match exactly, so any text
                                                    ' after the four-digit part other than .xml fails
                                                    ' here.
                                                    If schoolFile.EndsWith("_" + emisNumber + "_Tx" + txPart + "_" + eightDigitPart + "_" + fourDigitPart + ".xml") = False Then
                                                        invalidFilesDetected = True
                                                        i = i + 1
                                                        Continue Do
                                                    Else
                                                        Dim prefix As String
                                                        ' Whatever comes before _EMIS_Tx... is the prefix;
                                                        ' for the example it is School.
                                                        prefix = schoolFile.Remove(schoolFile.LastIndexOf("_" + emisNumber + "_Tx" + txPart + "_" + eightDigitPart + "_" + fourDigitPart + ".xml"))
                                                        ' A prefix that converts to a number marks the file
                                                        ' invalid. A non-numeric or empty prefix makes the
                                                        ' conversion throw, and the empty Catch lets the
                                                        ' check go on.
                                                        Try
                                                            numericValue = prefix
                                                            invalidFilesDetected = True
                                                            i = i + 1
                                                            Continue Do
                                                        Catch
                                                        End Try
                                                        ' The prefix must be a single segment with no
                                                        ' underscore.
                                                        If prefix.Contains("_") Then
                                                            invalidFilesDetected = True
                                                            i = i + 1
                                                            Continue Do
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Catch
                                        invalidFilesDetected = True
                                        i = i + 1
                                        Continue Do
                                    End Try

                                    If emisNumber = Nothing Then
                                        invalidFilesDetected = True
                                        i = i + 1
                                        Continue Do
                                    Else
                                        If emisNumber = "" Then
                                            invalidFilesDetected = True
                                            i = i + 1
                                            Continue Do
                                        Else
                                            ' The target keeps the source file name and sits in
                                            ' the configured receiving folder; an existing file of
                                            ' that name is overwritten.
                                            fileSelection = interfaceFilesPath + schoolFiles(i).Substring(schoolFiles(i).LastIndexOf("\"))

                                            Try
                                                ' A copy that throws marks the file invalid but does
                                                ' not stop the remaining files.
                                                My.Computer.FileSystem.CopyFile(schoolFiles(i), fileSelection, True)
                                            Catch
                                                invalidFilesDetected = True
                                                i = i + 1
                                                Continue Do
                                            End Try

                                            filesImported = filesImported + 1
                                            i = i + 1
                                        End If
                                    End If
                                Loop
                            Else
                                invalidFilesDetected = True
                            End If
                        End If

                        ' Runs after the loop even when some files were rejected, as long as the
                        ' first file came from a receiving folder.
                        If schoolFiles.Length > 0 Then
                            If schoolFiles(0).Remove(schoolFiles(0).LastIndexOf("\")).EndsWith("\receiving") Then
                                Dim directorySchoolFilesReceiving As String
                                directorySchoolFilesReceiving = schoolFiles(0).Remove(schoolFiles(0).LastIndexOf("\"))
                                ' This is the errors folder beside the source's receiving folder.
                                ' C:\X\receiving\a.xml gives C:\X\errors, which is merged into the
                                ' configured errors folder, overwriting files of the same name, unless
                                ' it is that folder.
                                directorySchoolFilesReceiving = directorySchoolFilesReceiving.Remove(directorySchoolFilesReceiving.LastIndexOf("\")) + "\errors"
                                ' The case-insensitive comparison of full paths keeps the errors
                                ' folder from being copied onto itself when files were picked
                                ' straight from the configured receiving folder.
                                If My.Computer.FileSystem.DirectoryExists(directorySchoolFilesReceiving) And String.Compare(Path.GetFullPath(directorySchoolFilesReceiving), Path.GetFullPath(directorySchoolFilesErrors), True) <> 0 Then
                                    My.Computer.FileSystem.CopyDirectory(directorySchoolFilesReceiving, directorySchoolFilesErrors, True)
                                End If
                            End If
                        End If

                        ' One rejected file is enough to show the partial message instead of the
                        ' success message.
                        If invalidFilesDetected = True Then
                            lbProcessingStatus.Text = "1) All/some invalid files were not imported" + vbNewLine + "2) Press 'Import Interface File(s)' for another import OR" + vbNewLine + "3) Press 'ProcessFiles' inside the SA-SAMS LURITS module"
                        Else
                            lbProcessingStatus.Text = "1) Import completed successfully" + vbNewLine + "2) Press 'Import Interface File(s)' for another import OR" + vbNewLine + "3) Press 'ProcessFiles' inside the SA-SAMS LURITS module"
                        End If

                        ' Restores the cursor saved before the wait cursor was set.
                        Cursor.Current = aCursor
                        Me.Enabled = True
                    End If
                End If
            Else
                lbProcessingStatus.Text = schoolConfigurationMessage
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resolves the school configuration file for the local database. It returns an empty string
    ''' and sets schoolConfigurationFile on success, or returns a user message at the first failure.
    ''' Along the way it writes emisNumber, districtName, databasePath, sasamsPassword,
    ''' directoryIndex and dbConnection.
    ''' </summary>
    Private Function getSchoolConfigurationFile() As String
        Dim fileName As String

        lbProcessingStatus.TextAlign = ContentAlignment.MiddleLeft

        interfaceProcessor = New SASAMSInterfaceCLBPrj.SASamsInterfaceProcessor

        emisNumber = ""
        districtName = ""
        'School DB Name and path
        databasePath = getAppSetting("Startup", "Database", "")
        databaseName = databasePath.Substring(databasePath.LastIndexOf("\") + 1)
        If Not My.Computer.FileSystem.FileExists(databasePath) Then
            Return "1) Cannot find the SASAMS database" + vbNewLine + "2) Check whether SASAMS is correctly installed"
        End If

        ' Two candidate passwords are tried in order, and the first that opens the database is
        ' kept for the lookups below.
        If CanEstablishConnection(databasePath, "Admin", "YOUR_DB_PASSWORD_1") Then
            sasamsPassword = "YOUR_DB_PASSWORD_1"
        Else
            If CanEstablishConnection(databasePath, "Admin", "YOUR_DB_PASSWORD_2") Then
                sasamsPassword = "YOUR_DB_PASSWORD_2"
            End If
        End If

        '1. Read School Information to workout School Configuration File
        If interfaceProcessor.retrieveEmisNumber(databasePath, "Admin", sasamsPassword) Then
            emisNumber = interfaceProcessor.getEmisNumber
            If emisNumber Is Nothing Then
                emisNumber = ""
            Else
                emisNumber = emisNumber.Trim
            End If
            ' The first character of the trimmed EMIS number picks the region folder name. For
            ' 712345678 it is 7, giving Gauteng; a blank number or any other first character gives
            ' National.
            If emisNumber.Length > 0 Then
                directoryIndex = emisNumber.Substring(0, 1)
            Else
                directoryIndex = ""
            End If
            Select Case directoryIndex
                Case "1"
                    directoryIndex = "WesternCape"
                Case "2"
                    directoryIndex = "EasternCape"
                Case "3"
                    directoryIndex = "NorthernCape"
                Case "4"
                    directoryIndex = "FreeState"
                Case "5"
                    directoryIndex = "KwazuluNatal"
                Case "6"
                    directoryIndex = "NorthWest"
                Case "7"
                    directoryIndex = "Gauteng"
                Case "8"
                    directoryIndex = "Mpumalanga"
                Case "9"
                    directoryIndex = "Limpopo"
                Case Else
                    directoryIndex = "National"
            End Select
            'district name
            If interfaceProcessor.retrieveDistrictName(databasePath, "Admin", sasamsPassword) Then
                districtName = interfaceProcessor.getDistrictName
                If districtName Is Nothing Then
                    districtName = ""
                Else
                    districtName = districtName.Trim
                End If

                ' Both values must be non-empty. Runs of spaces are collapsed first and then
                ' turned into underscores, so "North  West" becomes North_West.
                If Not (emisNumber = "") And Not (districtName = "") Then
                    Do While districtName.Contains("  ")
                        districtName = districtName.Replace("  ", " ")
                    Loop
                    Do While districtName.Contains(" ")
                        districtName = districtName.Replace(" ", "_")
                    Loop
                Else
                    Return "The '" + databaseName + "' database contains no EMIS/District data"
                End If
            Else
                Return "The '" + databaseName + "' database contains unretrievable district data"
            End If
        Else
            Return "The '" + databaseName + "' database contains unretrievable EMIS data"
        End If

        ' The first file in the configuration folder whose full path contains both the region name
        ' and the EMIS number is taken, so GetFiles order decides between several matches; for
        ' Gauteng and 712345678 a file named Gauteng_712345678.xml matches.
        If My.Computer.FileSystem.DirectoryExists(configurationFilePath) Then
            For Each fileName In My.Computer.FileSystem.GetFiles(configurationFilePath)
                If fileName.Contains(directoryIndex) And fileName.Contains(emisNumber) Then
                    schoolConfigurationFile = fileName
                    Return ""
                End If
            Next
        End If
        Return "1) Cannot find school configuration file" + vbNewLine + "2) Check whether SASAMS is correctly installed"
    End Function

    ''' <summary>
    ''' Closing and then disposing ends the form directly from the button.
    ''' </summary>
    Private Sub btExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btExit.Click
        Me.Close()
        Me.Dispose()
    End Sub

    Private Function getAppDataPath() As String
        ' The system configuration and the school interface data both live under the machine-wide
        ' common application data folder.
        Return Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\DepartmentOfBasicEducation\SASAMSInterface\SASAMSInterfaceSchool"
    End Function

    Private Function getSysConfigPath() As String
        Return getAppDataPath() + "\ControlSchoolInterface"
    End Function

    Private Function getExecutionPath() As String
        Return Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
    End Function

    ''' <summary>
    ''' With group Startup and key Database this reads the value Database from HKCU\Software\VB and
    ''' VBA Program Settings\MivatiaEmis\Startup in the 64-bit view.
    ''' </summary>
    Private Function getAppSetting(ByVal group As String, ByVal key As String, ByVal def As String) As String
        ' A missing key or value yields an empty string.
        Return If(getAppRootKey()?.OpenSubKey(group, False)?.GetValue(key, ""), "")
    End Function

    ''' <summary>
    ''' Opens the group subkey for writing; there is no Nothing guard here, so the group must
    ''' already exist under the root key.
    ''' </summary>
    Private Sub setAppSetting(ByVal group As String, ByVal key As String, ByVal value As String)
        getAppRootKey.OpenSubKey(group, True).SetValue(key, value)
    End Sub

    ''' <summary>
    ''' The opened key is cached in MivatiaEmisKey. A Nothing result is not cached, so a later call
    ''' opens it again.
    ''' </summary>
    Private Function getAppRootKey() As RegistryKey
        If MivatiaEmisKey IsNot Nothing Then
            Return MivatiaEmisKey
        End If
        If IntPtr.Size <> 0 Then
            ' The base-key handle is replaced by the subkey, which is Nothing when the MivatiaEmis
            ' key does not exist; the null-conditional calls in getAppSetting absorb that.
            MivatiaEmisKey = RegistryKey.OpenBaseKey(RegistryHive.CurrentUser, RegistryView.Registry64)
            MivatiaEmisKey = MivatiaEmisKey.OpenSubKey("Software\VB and VBA Program Settings\MivatiaEmis")
        Else
            MivatiaEmisKey = Registry.CurrentUser.OpenSubKey("Software\VB and VBA Program Settings\MivatiaEmis")
        End If
        Return MivatiaEmisKey
    End Function

    Private Sub requestConnection(ByVal databasePath As String, _
                                 ByVal databaseUserId As String, _
                                 ByVal databasePassword As String)

        ' Builds a Jet 4.0 connection for an Access file with a user id and a database password.
        ' The connection is created but not opened here, and it replaces any earlier dbConnection.
        dbConnection = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + databasePath + ";User Id=" + databaseUserId + ";Jet OLEDB:Database Password=" + databasePassword)

    End Sub

    ''' <summary>
    ''' Reports whether the database opens with the given credentials by opening and at once closing
    ''' a fresh connection. Any exception, such as a wrong password or an unreadable file, yields
    ''' False.
    ''' </summary>
    Private Function CanEstablishConnection(ByVal databasePath As String, _
                                          ByVal databaseUserId As String, _
                                          ByVal databasePassword As String) As Boolean

        Dim Result As Boolean = False
        Dim connectionTestCommand As OleDbCommand

        requestConnection(databasePath, databaseUserId, databasePassword)
        connectionTestCommand = New OleDbCommand

        Try
            connectionTestCommand.Connection = dbConnection
            ' The connection was just created and so is still closed, which means this branch runs
            ' on every call.
            If connectionTestCommand.Connection.State <> ConnectionState.Open Then
                connectionTestCommand.Connection.Open()
                connectionTestCommand.Connection.Close()
                Result = True
            End If
        Catch E As Exception
            Result = False
            connectionTestCommand.Dispose()
        End Try
        connectionTestCommand.Dispose()

        Return Result

    End Function

End Class
