''' <summary>
''' Shows the licence and which databases are installed, and imports MaxMind's GeoLite CSV files
''' into their places under g_AppFold.
''' </summary>
Public Class Form1

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ShowStatus()
    End Sub

    Private Sub ShowStatus()
        lblLicense.Text = "License: " & g_Settings("LicType")
        If g_Settings.ContainsKey("LicRestrict") Then
            lblLicense.Text &= ", " & g_Settings("TryCnt") & " of " & g_Settings("LicRestrict") & " runs used"
        End If
        lblCountry.Text = "Country database: " & If(File.Exists(sCountryFile), "installed", "not installed")
        lblCity.Text = "City database: " & If(File.Exists(sCityFileBlk) AndAlso File.Exists(sCityFileLoc), "installed", "not installed")
    End Sub

    Private Sub btnImport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnImport.Click
        If dlgOpen.ShowDialog(Me) = DialogResult.OK Then
            ImportDatabases(dlgOpen.FileNames)
        End If
    End Sub

    ''' <summary>
    ''' Copies GeoIPCountryWhois.csv, GeoLiteCity-Blocks.csv and GeoLiteCity-Location.csv to their
    ''' places; other files are passed over. A new blocks file is cut into dbcity\blockfiles, in
    ''' place of the pieces of the one before.
    ''' </summary>
    Public Sub ImportDatabases(ByVal sFiles As String())
        For Each sFile As String In sFiles
            Select Case Path.GetFileName(sFile)
                Case "GeoIPCountryWhois.csv"
                    CopyDatabase(sFile, sCountryFile)
                Case "GeoLiteCity-Location.csv"
                    CopyDatabase(sFile, sCityFileLoc)
                Case "GeoLiteCity-Blocks.csv"
                    CopyDatabase(sFile, sCityFileBlk)
                    If Directory.Exists(g_AppFold & "\dbcity\blockfiles") Then
                        Directory.Delete(g_AppFold & "\dbcity\blockfiles", True)
                    End If
                    carveBlockFile(sCityFileBlk)
                    ' The new pieces take the old ones' place in the index that look-ups choose a piece by.
                    dDictBlk.Clear()
                    For Each sPiece As String In Directory.GetFiles(g_AppFold & "\dbcity\blockfiles")
                        queryMaxMindBlk(sPiece)
                    Next
            End Select
        Next
        ShowStatus()
    End Sub

    Private Sub CopyDatabase(ByVal sFrom As String, ByVal sTo As String)
        Directory.CreateDirectory(Path.GetDirectoryName(sTo))
        File.Copy(sFrom, sTo, True)
    End Sub

End Class
