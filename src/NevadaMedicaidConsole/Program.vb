' Runs a batch that reads client parameter CSV files, queries an eligibility web service for each
' one, and archives each file once it has been processed. Settings are read from a store seeded
' with the defaults below. Recipients are gathered from numbered settings and become part of the
' email setup that each MedicaidCsvReadWrite receives. When a selection pattern is set, every
' matching subfolder of the parameter directory is scanned. Otherwise only the single named file
' is handled. Logging is set up first and flushed in Finally, so a failure is logged rather than
' rethrown.
Imports ezemail
Imports ezlog
Imports ezsettings
Imports NevadaMedicaidFunctionality
Module Program
    Sub Main(args As String())
        ' Setup has to come before any Log call, and the Flush in Finally depends on it.
        ezlog.ezlog.Instance.Setup("D:\DwssMedicaid\Log", "Nevada Medicaid Api bridge to CAREWare")
        ezlog.ezlog.Instance.Log("lw1ttmp5yn", "Starting Parameter Checking")
        Try
            ' These key names are the ones read below, and the store is built from this map and
            ' its folder.
            Dim defaultSettings As New Dictionary(Of String, String)
            defaultSettings("DwssApiUrl") = "https://services.dwss.nv.gov/AdapServices/adapeligibility"
            defaultSettings("ParameterCsvFileName") = "D:\DwssMedicaid\MedicaidEligCln\Clients Check Medicaid Eligibility DWSS Server.csv"
            defaultSettings("CsvOutWorkingDir") = "D:\DwssMedicaid\MedicaidEligWorkingDir"
            defaultSettings("PdiOutputDir") = "D:\DwssMedicaid\MedicaidEligOutput"
            defaultSettings("Smpt_Enc_EPwd") = ""
            defaultSettings("Smpt_EmailSecurityProtocol") = ""
            defaultSettings("Smpt_EmailServer") = "smtp.gmail.com"
            defaultSettings("Smpt_EmailReqAuth") = "False"
            defaultSettings("Smpt_EmailUserName") = "defaultUser"
            defaultSettings("Smpt_EmailReqSSL") = "True"
            defaultSettings("Smpt_FromEmail") = "default@noone.com"
            defaultSettings("Smpt_EmailServerPort") = ""
            defaultSettings("Smpt_Recipient_1") = ""
            defaultSettings("Smpt_Recipient_2") = ""
            defaultSettings("Smpt_Recipient_3") = ""
            defaultSettings("ParamFileSelPattern") = "dwss_*.csv"
            defaultSettings("ParameterCSVFileDir") = "D:\DwssMedicaid\MedicaidEligCln"
            defaultSettings("ProcessedFilesDir") = "D:\DwssMedicaid\ProcessedFiles"
            defaultSettings("PDISource") = "00000000-0000-0000-0000-000000000000"
            Dim siteSettings As New ezsettings.ezsettings("D:\DwssMedicaid\Settings", defaultSettings)
            Dim dwssApiUrl = siteSettings.Setting("DwssApiUrl")

            Dim parameterCsvFileName = siteSettings.Setting("ParameterCsvFileName")

            Dim csvOutWorkingDir = siteSettings.Setting("CsvOutWorkingDir")
            Dim pdiOutputDir = siteSettings.Setting("PdiOutputDir")

            ' Recipients are read as 1, 2, 3 and so on, stopping at the first empty value. If 1
            ' and 3 are set but 2 is empty, only 1 is collected.
            Dim recipientCounter As Integer = 1
            Dim toCcList As New ArrayList
            While True
                Dim recip = siteSettings.Setting("Smpt_Recipient_" & recipientCounter)
                If recip <> "" Then
                    toCcList.Add(recip)
                Else
                    Exit While
                End If
                recipientCounter += 1
            End While

            Dim emailSetup = ezemail.ezemail.GetEmailNotificationSetup(siteSettings, toCcList)

            ' One query engine is built once and shared by every file processed in this run.
            Dim dwssSqe As New NvMedicaidServiceQueryEngine(dwssApiUrl)

            ' An empty pattern switches to single-file mode, which uses ParameterCsvFileName.
            If siteSettings.Setting("ParamFileSelPattern") <> "" Then
                ' The pattern matches folder names, not file names. Every file in a matched folder
                ' is processed, whatever its extension.
                For Each paramDir As String In IO.Directory.GetDirectories(siteSettings.Setting("ParameterCSVFileDir"), siteSettings.Setting("ParamFileSelPattern"))
                    For Each paramFile As String In IO.Directory.GetFiles(paramDir)
                        ' If processing throws, the Catch ends the whole run. The current file is
                        ' not moved, and the remaining files are not processed.
                        Dim medicaidService As New MedicaidCsvReadWrite(paramFile, csvOutWorkingDir, pdiOutputDir, emailSetup)
                        medicaidService.ProcessParamList(dwssSqe)
                        If Not IO.Directory.Exists(siteSettings.Setting("ProcessedFilesDir")) Then
                            IO.Directory.CreateDirectory(siteSettings.Setting("ProcessedFilesDir"))
                        End If
                        ' No date prefix is added here; a name already in ProcessedFilesDir gets a
                        ' number, so the earlier file stays.
                        IO.File.Move(paramFile, MedicaidCsvReadWrite.FreePath(IO.Path.Combine(siteSettings.Setting("ProcessedFilesDir"), IO.Path.GetFileName(paramFile))))
                    Next
                    ' Nested subfolders are never read, so a folder that still holds files in them
                    ' is kept.
                    If Not IO.Directory.EnumerateFiles(paramDir, "*", IO.SearchOption.AllDirectories).Any() Then IO.Directory.Delete(paramDir, True)
                Next
            Else
                ' The file is moved only after ProcessParamList returns, so a failed run leaves it
                ' in place.
                Dim medicaidService As New MedicaidCsvReadWrite(parameterCsvFileName, csvOutWorkingDir, pdiOutputDir, emailSetup)
                medicaidService.ProcessParamList(dwssSqe)
                ' The yyyyMMdd prefix keeps runs on different days apart. A second run on the same
                ' day gets a number after the name.
                IO.Directory.CreateDirectory(siteSettings.Setting("ProcessedFilesDir"))
                IO.File.Move(parameterCsvFileName, MedicaidCsvReadWrite.FreePath(IO.Path.Combine(siteSettings.Setting("ProcessedFilesDir"), Format(Today, "yyyyMMdd") & IO.Path.GetFileName(parameterCsvFileName))))
            End If
            Console.WriteLine("Done.")
        Catch ex As Exception
            ' Only the message is logged, and "Done." is not printed.
            ezlog.ezlog.Instance.Log("f4%9tyt8jv", ex.Message)
        Finally
            ' Runs on both success and failure, so log entries are written either way.
            ezlog.ezlog.Instance.Flush()
        End Try
    End Sub

End Module
