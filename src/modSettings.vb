Module modSettings

    ' g_AppFold is the add-in's folder; the databases live under it. g_SetFold holds user.dat and
    ' license.xml.
    Friend g_AppFold As String
    Friend g_SetFold As String
    Friend g_Settings As Dictionary(Of String, String)
    Friend sCountryFile As String
    Friend sCityFileBlk As String
    Friend sCityFileLoc As String

    ''' <summary>
    ''' Sets the folders and database files and reads the settings. For a trial licence,
    ''' LicRestrict is added from license.xml, as myLicChecker does after saving.
    ''' </summary>
    Friend Sub initialize()
        g_AppFold = Path.GetDirectoryName(GetType(modSettings).Assembly.Location)
        g_SetFold = g_AppFold
        sCountryFile = g_AppFold & "\dbcountry\GeoIPCountryWhois.csv"
        sCityFileBlk = g_AppFold & "\dbcity\GeoLiteCity-Blocks.csv"
        sCityFileLoc = g_AppFold & "\dbcity\GeoLiteCity-Location.csv"

        g_Settings = ReadSettingsFromFile(g_SetFold & "\user.dat")
        Dim dResults As Dictionary(Of String, String) = ChkLicenseFile(g_SetFold & "\license.xml")
        If dResults("LicenseType").Equals("Trial") Then
            g_Settings.Add("LicRestrict", dResults("TrialRestriction"))
        End If
    End Sub

    ''' <summary>
    ''' user.dat holds one key=value a line. Errors are tagged "[1..]" for OnConnection.
    ''' </summary>
    Friend Function ReadSettingsFromFile(ByVal sFile As String) As Dictionary(Of String, String)
        Try
            Dim dSettings As New Dictionary(Of String, String)
            For Each sLine As String In File.ReadAllLines(sFile)
                If sLine.Contains("=") Then
                    dSettings.Add(sLine.Substring(0, sLine.IndexOf("=")), sLine.Substring(sLine.IndexOf("=") + 1))
                End If
            Next
            Return dSettings
        Catch ex As Exception
            Throw New Exception("The settings file could not be read. [101]", ex)
        End Try
    End Function

    ''' <summary>
    ''' LicRestrict is left out: it comes from license.xml at every load.
    ''' </summary>
    Friend Sub saveSettingsFile(ByVal sFile As String)
        File.WriteAllLines(sFile, From kv In g_Settings Where kv.Key <> "LicRestrict" Select kv.Key & "=" & kv.Value)
    End Sub

    ''' <summary>
    ''' Reads license.xml's elements (LicenseType, TrialRestriction) by name. Errors are tagged
    ''' "[2..]", which makes OnConnection show Form1.
    ''' </summary>
    Friend Function ChkLicenseFile(ByVal sFile As String) As Dictionary(Of String, String)
        Try
            Dim dResults As New Dictionary(Of String, String)
            For Each xItem As XElement In XElement.Parse(File.ReadAllText(sFile)).Elements
                dResults.Add(xItem.Name.LocalName, xItem.Value)
            Next
            Return dResults
        Catch ex As Exception
            Throw New Exception("The license file could not be read. [201]", ex)
        End Try
    End Function

    Friend Function getOSarchitecture() As Integer
        If Environment.Is64BitOperatingSystem Then
            Return 64
        End If
        Return 32
    End Function

    ''' <summary>
    ''' The installed Excel's version as CurVer names it, for example "Excel.Application.14".
    ''' </summary>
    Friend Function getExcelVersion() As String
        Using regKey As RegistryKey = Registry.ClassesRoot.OpenSubKey("Excel.Application\CurVer")
            Return regKey.GetValue("").ToString
        End Using
    End Function

    ''' <summary>
    ''' 64 where a 64-bit OS has Excel's InstallRoot key outside Wow6432Node, as regAutomationAddin
    ''' tests it; else 32.
    ''' </summary>
    Friend Function getExcelArchitecture(ByVal sVersion As String) As Integer
        Dim sVer As String = sVersion.Substring(sVersion.LastIndexOf(".") + 1) & ".0"
        Using regKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\" & sVer & "\Excel\InstallRoot", False)
            If getOSarchitecture() = 64 AndAlso regKey IsNot Nothing Then
                Return 64
            End If
        End Using
        Return 32
    End Function

End Module
