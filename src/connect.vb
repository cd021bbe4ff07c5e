' Runs an Excel COM add-in that converts IP addresses between dotted and integer form, resolves
' host names and looks up country or city geolocation data. It works both from ribbon buttons that
' act on the current selection and as worksheet functions. On connection it registers itself as an
' automation add-in in the registry, keeps the Excel application object and runs a trial-license
' check. Each ribbon action checks the license, narrows the selection to cells holding data, then
' rewrites each non-empty cell in place with screen updating off. Geolocation calls a query
' routine when both the OS and Excel are 64-bit and an OLE DB routine otherwise; city lookups
' depend on dDictBlk, which is built when the ribbon loads.
Imports System
Imports Extensibility
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.IO
Imports System.Net
Imports Microsoft.Office.Core
Imports System.Windows.Forms
Imports Excel = Microsoft.Office.Interop.Excel


''' <summary>
''' AutoDual exposes the public members to COM late binding, which lets the underscore-prefixed
''' functions below be called from worksheet formulas once the Programmable key exists.
''' </summary>
<ComVisible(True), ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class connect
    Implements Extensibility.IDTExtensibility2
    Implements IRibbonExtensibility


    ''' <summary>
    ''' The host Excel application, set in OnConnection and released in OnDisconnection; every
    ''' ribbon action and worksheet function goes through it.
    ''' </summary>
    Private WithEvents applicationObject As Microsoft.Office.Interop.Excel.Application
    Dim addInInstance As Object
    ''' <summary>
    ''' Set by FSStoolsInitialize and used to invalidate buttons so the ribbon calls myGetEnabled
    ''' again.
    ''' </summary>
    Dim g_Ribbon As IRibbonUI

    ''' <summary>
    ''' Button enable flags read by myGetEnabled; the two geo flags follow whether the data files
    ''' exist, and an expired trial clears all five.
    ''' </summary>
    Dim bDot2DecEnabled, bDec2DotEnabled, bRevrDNSEnabled, bGeoCtryEnabled, bGeoCityEnabled As Boolean
    ''' <summary>
    ''' Replaced with a new instance for every lookup, so results from one cell or call never carry
    ''' over to the next.
    ''' </summary>
    Private mGeoData As geoData
    ''' <summary>
    ''' Passed to Volatile by each worksheet function; with False, Excel recalculates those formulas
    ''' only when their inputs change.
    ''' </summary>
    Dim bAppVolatile As Boolean = False

    Sub OnAddInsUpdate(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate
    End Sub

    Sub OnBeginShutdown(ByRef custom As System.Array) _
            Implements Extensibility.IDTExtensibility2.OnBeginShutdown
        On Error Resume Next
    End Sub

    ''' <summary>
    ''' Registration is tried first and a failure there only shows a message, so the add-in still
    ''' connects even when the registry write fails.
    ''' </summary>
    Sub OnConnection(ByVal Application As Object, ByVal ConnectMode As Extensibility.ext_ConnectMode, ByVal AddInInst As Object, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnConnection
        Try
            regAutomationAddin()
        Catch ex As Exception
            MsgBox("An error occured attempting to register the user defined functions.", MsgBoxStyle.Critical, "xCELLgeo")
        End Try

        Try
            applicationObject = Application
            addInInstance = AddInInst

            Call initialize()

            ' The license check runs only when the add-in instance's text matches this name; a
            ' failed check stops the connection before OnStartupComplete.
            If AddInInst.ToString = "xCELLgeo.connect" Then
                If myLicChecker() = False Then
                    Exit Sub
                End If
            End If

            ' The host does not raise OnStartupComplete for an add-in loaded after Excel has
            ' started, so it is called directly here.
            If ConnectMode <> Extensibility.ext_ConnectMode.ext_cm_Startup Then
                OnStartupComplete(custom)
            End If
        Catch ex As Exception
            ' Exception messages are sorted by their bracketed tag; a "[1" message disconnects
            ' after the reinstall notice, a "[2" message shows Form1 first, and any other message
            ' is swallowed.
            If ex.Message.Contains("[1") Then
                MsgBox(ex.Message & vbCrLf & vbCrLf & _
                       "If the problem persists, please re-install the application.", MsgBoxStyle.Critical, "xCELLgeo")
                OnDisconnection(ext_DisconnectMode.ext_dm_UserClosed, custom)
            ElseIf ex.Message.Contains("[2") Then
                Dim TFmViewer As Form1 = New Form1
                MsgBox(ex.Message, MsgBoxStyle.OkOnly, "xCELLgeo")
                TFmViewer.ShowDialog()
                OnDisconnection(ext_DisconnectMode.ext_dm_UserClosed, custom)
            End If

        End Try
    End Sub

    Sub OnDisconnection(ByVal RemoveMode As Extensibility.ext_DisconnectMode, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnDisconnection
        On Error Resume Next
        ' OnBeginShutdown is called directly only when Excel itself is not shutting down, because
        ' on host shutdown Excel has already called it.
        If RemoveMode <> Extensibility.ext_DisconnectMode.ext_dm_HostShutdown Then
            OnBeginShutdown(custom)
        End If
        ' Releases the COM reference so Excel can exit; On Error Resume Next covers the case where
        ' the object was never set.
        Marshal.ReleaseComObject(applicationObject)
        applicationObject = Nothing
    End Sub

    Sub OnStartupComplete(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete
        On Error Resume Next

    End Sub

    'Below are the functions needed for the custom Ribbon UI

    Private Function GetCustomUI(ByVal RibbonID As String) As String _
    Implements IRibbonExtensibility.GetCustomUI
        Try
            ' Returns the ribbon XML only for Excel 12.0, 14.0 and 15.0; any other version, or a
            ' failure reading Version, gives Nothing and no custom ribbon.
            If applicationObject.Version = "12.0" Or _
                applicationObject.Version = "14.0" Or _
                applicationObject.Version = "15.0" Then
                Return My.Resources.ribbon
            Else
                Return Nothing
            End If
        Catch ex As Exception

        End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' Ribbon load callback: stores the ribbon and enables the buttons, turning on the geo buttons
    ''' only when their data files exist; city lookup needs both the block file and the location
    ''' file.
    ''' </summary>
    Public Sub FSStoolsInitialize(ByVal ribbon As IRibbonUI)
        g_Ribbon = ribbon
        bDot2DecEnabled = True
        bDec2DotEnabled = True
        bRevrDNSEnabled = True
        If File.Exists(sCountryFile) = True Then
            bGeoCtryEnabled = True
        Else
            bGeoCtryEnabled = False
        End If
        If File.Exists(sCityFileBlk) = True AndAlso File.Exists(sCityFileLoc) = True Then
            bGeoCityEnabled = True
            ' Rebuilds dDictBlk from every file in the blockfiles folder; city lookups later use
            ' it to pick which block file to query.
            If Directory.Exists(g_AppFold & "\dbcity\blockfiles") = True Then
                Call dDictBlk.Clear() 'Need to reset the dictionary object before rebuilding. Must do this outside the query process.
                For Each sFile As String In Directory.GetFiles(g_AppFold & "\dbcity\blockfiles")
                    ' Both the OS and Excel must be 64-bit for the query routine; any other
                    ' combination uses the OLE DB routine. The same rule is used for every lookup
                    ' below.
                    If getOSarchitecture() = 64 And getExcelArchitecture(getExcelVersion()) = 64 Then
                        Call queryMaxMindBlk(sFile)
                    Else
                        Call oledbMaxMindBlk(sFile)
                    End If
                Next
            End If
        Else
            bGeoCityEnabled = False
        End If

        ' Invalidating each button makes the ribbon call myGetEnabled again, so the new flag
        ' values take effect.
        g_Ribbon.InvalidateControl("btnDot2Dec")
        g_Ribbon.InvalidateControl("btnDec2Dot")
        g_Ribbon.InvalidateControl("btnRevDNS")
        g_Ribbon.InvalidateControl("btnGeoCtry")
        g_Ribbon.InvalidateControl("btnGeoCity")

    End Sub

    ''' <summary>
    ''' After the Form1 dialog closes, the data files may have changed, so the two geo flags are
    ''' evaluated again; dDictBlk is not rebuilt here.
    ''' </summary>
    Public Sub myFormLauncher(ByVal control As IRibbonControl)
        Dim TFmViewer As Form1 = New Form1
        TFmViewer.ShowDialog()

        If File.Exists(sCountryFile) = True Then
            bGeoCtryEnabled = True
        Else
            bGeoCtryEnabled = False
        End If
        If File.Exists(sCityFileBlk) = True AndAlso File.Exists(sCityFileLoc) = True Then
            bGeoCityEnabled = True
        Else
            bGeoCityEnabled = False
        End If
        g_Ribbon.InvalidateControl("btnGeoCtry")
        g_Ribbon.InvalidateControl("btnGeoCity")
    End Sub

    ''' <summary>
    ''' Any control id not listed leaves Returnvalue at its default of False, so such a control
    ''' shows as disabled.
    ''' </summary>
    Public Function myGetEnabled(ByVal control As IRibbonControl) As Boolean
        Dim Returnvalue As Boolean
        Select Case control.Id
            Case "btnDot2Dec"
                Returnvalue = bDot2DecEnabled
            Case "btnDec2Dot"
                Returnvalue = bDec2DotEnabled
            Case "btnRevDNS"
                Returnvalue = bRevrDNSEnabled
            Case "btnGeoCtry"
                Returnvalue = bGeoCtryEnabled
            Case "btnGeoCity"
                Returnvalue = bGeoCityEnabled
        End Select
        Return Returnvalue
    End Function


    ''' <summary>
    ''' When Interactive is already False it reports not editing. Otherwise it toggles Interactive
    ''' off and on, which Excel refuses while a cell is in edit mode, so any exception is taken as
    ''' editing.
    ''' </summary>
    Private Function IsEditing() As Boolean

        If applicationObject.Interactive = False Then
            Return False
        End If

        Try
            applicationObject.Interactive = False
            applicationObject.Interactive = True
        Catch
            Return True
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Returns False and disables every button once a trial has used up its allowed count.
    ''' Otherwise it increments and saves the counter and returns True. Non-trial licenses pass
    ''' straight through.
    ''' </summary>
    Private Function myLicChecker() As Boolean

        Dim TFmViewer As Form1

        If g_Settings("LicType").Equals("Trial") Then

            If CType(g_Settings("TryCnt"), Integer) >= CType(g_Settings("LicRestrict"), Integer) Then

                bDot2DecEnabled = False
                bDec2DotEnabled = False
                bRevrDNSEnabled = False
                bGeoCtryEnabled = False
                bGeoCityEnabled = False

                g_Ribbon.InvalidateControl("btnDot2Dec")
                g_Ribbon.InvalidateControl("btnDec2Dot")
                g_Ribbon.InvalidateControl("btnRevDNS")
                g_Ribbon.InvalidateControl("btnGeoCtry")
                g_Ribbon.InvalidateControl("btnGeoCity")

                TFmViewer = New Form1
                MsgBox("Your xCELLgeo trial period has expired." & vbCrLf & vbCrLf & _
                       "Please purchase a license to continue use or uninstall the application. [202]", MsgBoxStyle.OkOnly, _
                       "xCELLgeo")
                TFmViewer.ShowDialog()
                Return False
            Else
                Try
                    ' The counter is padded to two digits, so 7 becomes 8 and is stored as "08".
                    ' The settings are then saved and read back from user.dat, and LicRestrict is
                    ' added again from the license file, because the reload replaces g_Settings.
                    g_Settings("TryCnt") += 1
                    If CType(g_Settings("TryCnt"), Integer) < 10 Then
                        g_Settings("TryCnt") = "0" & g_Settings("TryCnt").ToString
                    End If
                    Call saveSettingsFile(g_SetFold & "\user.dat")
                    g_Settings = ReadSettingsFromFile(g_SetFold & "\user.dat")
                    Dim dResults As Dictionary(Of String, String) = ChkLicenseFile(g_SetFold & "\license.xml")
                    If dResults("LicenseType").Equals("Trial") Then
                        g_Settings.Add("LicRestrict", dResults("TrialRestriction"))
                    End If

                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.Critical, "xCELLgeo")
                    Return False
                End Try

            End If

        End If

        Return True
    End Function

    ''' <summary>
    ''' If a single cell is in edit mode, Ctrl+Enter commits it; with more cells selected the action
    ''' is refused. A full-sheet selection becomes the used range, and whole columns or whole rows
    ''' are cut down to the span that holds data.
    ''' </summary>
    Private Sub myDataSelector()

        If IsEditing() = True Then
            If applicationObject.Selection.count = 1 Then
                SendKeys.SendWait("^{Enter}") 'Ctrl + Enter
            Else
                MsgBox("xCELLgeo cannot function on a selection where you have a cell in edit mode.", MsgBoxStyle.OkOnly, "xCELLgeo")
                Exit Sub
            End If
        End If

        Dim lastrow As Long
        Dim selectionA As Long
        Dim beginr As Long
        Dim selectionE As Long

        If applicationObject.Selection.rows.count = applicationObject.ActiveSheet.rows.count And applicationObject.Selection.columns.count = applicationObject.ActiveSheet.columns.count Then
            applicationObject.ActiveSheet.usedrange.select()

            'If entire columns are selected, narrow the selection to the rows holding data
        ElseIf applicationObject.Selection.rows.count = applicationObject.ActiveSheet.rows.count Then
            With applicationObject
                ' For each column, End(xlDown) from row 1 finds the first filled row. It stops at
                ' the end of a block instead when row 1 is filled, which is why a filled row 1
                ' forces the start back to 1. End(xlUp) from the bottom finds the last filled row.
                ' The smallest start and the largest end are kept.
                For i = 0 To .Selection.Columns.Count - 1
                    ' set to row one of current column
                    beginr = .Range(.Cells(1, .Selection.Column + i), .Cells(.Rows.Count, .Selection.Column + i)).End(Excel.XlDirection.xlDown).Row
                    'set to row itmes(last value).select
                    selectionA = .Cells(.Rows.Count, .Selection.Column + i).End(Excel.XlDirection.xlUp).Row
                    'rows that are empty and caught in start range omitted
                    If beginr < selectionE Or selectionE = 0 Then selectionE = beginr
                    If selectionA > lastrow Or lastrow = 1 Then lastrow = selectionA

                    Try
                        If .Cells(1, .Selection.column + i).value.ToString <> String.Empty Then
                            selectionE = 1
                        End If
                    Catch ex As Exception

                    End Try
                Next
                ' A selection that begins in column 1 always starts at row 1.
                If .Selection.Column = 1 Then
                    selectionE = 1
                End If
                ' Selects from the earliest start row to the latest end row across all the
                ' selected columns.
                .Range(.Cells(selectionE, .Selection.Column), .Cells(lastrow, .Selection.Column + (.Selection.Columns.Count - 1))).Select()
            End With

            'If entire rows are selected, narrow the selection to the columns holding data
        ElseIf applicationObject.Selection.columns.count = applicationObject.ActiveSheet.columns.count Then
            With applicationObject
                ' Same scan turned sideways. Here beginr holds the first filled column and lastrow
                ' holds the last filled column across all selected rows.
                For i = 0 To .Selection.Rows.Count - 1
                    ' set to Column one of current row
                    selectionA = .Range(.Cells(.Selection.Row + i, 1), .Cells(.Selection.Row + i, .Columns.Count)).End(Excel.XlDirection.xlToRight).Column
                    'set to Column itmes(last value).select
                    selectionE = .Cells(.Selection.Row + i, .Columns.Count).End(Excel.XlDirection.xlToLeft).Column
                    'Column that are empty and caught in start range omitted
                    If selectionA < beginr Or beginr = 0 Then beginr = selectionA
                    If selectionE > lastrow Or lastrow = 1 Then lastrow = selectionE
                    Try
                        If .Cells(.Selection.row + i, 1).value.ToString <> String.Empty Then
                            beginr = 1
                        End If
                    Catch ex As Exception

                    End Try
                Next
                If .Selection.row = 1 Then
                    beginr = 1
                End If
                ' Selects the selected rows from the earliest filled column to the rightmost
                ' filled column.
                .Range(.Cells(.Selection.Row, beginr), .Cells(.Selection.Row + (.Selection.Rows.Count - 1), lastrow)).Select()
            End With

        End If

    End Sub

    Public Sub myDot2Dec(Optional ByVal control As IRibbonControl = Nothing)

        If myLicChecker() = False Then
            Exit Sub
        End If

        myDataSelector()

        applicationObject.ScreenUpdating = False

        ' An empty cell's Value is Nothing, so ToString throws and the outer catch skips the cell.
        ' Only a failed conversion of a non-empty cell shows the error box.
        For Each objCell In applicationObject.Selection
            Try
                If objCell.Value.ToString <> String.Empty Then
                    Try
                        ' Setting the whole selection to text format stops Excel from reformatting
                        ' the written values, such as showing large integers in scientific
                        ' notation.
                        applicationObject.Selection.NumberFormat = "@"
                        objCell.Value = BitConverter.ToUInt32(IPAddress.Parse(objCell.value.toString).GetAddressBytes().Reverse().ToArray(), 0)
                    Catch ex As Exception
                        If objCell.Value IsNot Nothing Then
                            MsgBox("Error processing data.", MsgBoxStyle.OkOnly, "xCELLgeo")
                        End If
                    End Try
                End If
            Catch ex As Exception

            End Try
        Next

        ' Turned back on after the loop; the per-cell catches keep the loop from exiting before
        ' this line.
        applicationObject.ScreenUpdating = True

    End Sub

    Public Sub myDec2Dot(Optional ByVal control As IRibbonControl = Nothing)

        If myLicChecker() = False Then
            Exit Sub
        End If

        myDataSelector()

        applicationObject.ScreenUpdating = False

        For Each objCell In applicationObject.Selection
            Try
                If objCell.Value.ToString <> String.Empty Then
                    Try
                        applicationObject.Selection.NumberFormat = "@"
                        objCell.Value = New IPAddress(BitConverter.GetBytes(Convert.ToUInt32(objCell.value)).Reverse().ToArray()).ToString
                    Catch ex As Exception
                        If objCell.Value IsNot Nothing Then
                            MsgBox("Error processing data.", MsgBoxStyle.OkOnly, "xCELLgeo")
                        End If
                    End Try
                End If
            Catch ex As Exception

            End Try
        Next

        applicationObject.ScreenUpdating = True

    End Sub

    ''' <summary>
    ''' Replaces each address or name with the host name that DNS returns; lookups run one cell at a
    ''' time and block Excel until each answers or fails.
    ''' </summary>
    Public Sub myRevDNS(Optional ByVal control As IRibbonControl = Nothing)

        If myLicChecker() = False Then
            Exit Sub
        End If

        myDataSelector()

        applicationObject.ScreenUpdating = False

        For Each objCell In applicationObject.Selection
            Try
                If objCell.Value.ToString <> String.Empty Then
                    Try
                        applicationObject.Selection.NumberFormat = "@"
                        objCell.Value = Dns.GetHostEntry(objCell.value.ToString).HostName
                    Catch ex As Exception
                        If objCell.Value IsNot Nothing Then
                            MsgBox("Error processing data.", MsgBoxStyle.OkOnly, "xCELLgeo")
                        End If
                    End Try
                End If
            Catch ex As Exception

            End Try
        Next

        applicationObject.ScreenUpdating = True

    End Sub

    ''' <summary>
    ''' Writes the result fields countryF and country, joined by a comma, into each cell. A new
    ''' geoData is made per cell so a failed lookup cannot leave the previous cell's result behind.
    ''' </summary>
    Public Sub myGeoCtry(Optional ByVal control As IRibbonControl = Nothing)

        If myLicChecker() = False Then
            Exit Sub
        End If

        myDataSelector()


        applicationObject.ScreenUpdating = False

        For Each objCell In applicationObject.Selection

            Try
                If objCell.Value.ToString <> String.Empty Then
                    Try
                        mGeoData = New geoData()
                        mGeoData.sIP = objCell.value.ToString

                        mGeoData.IPint = BitConverter.ToUInt32(IPAddress.Parse(mGeoData.sIP).GetAddressBytes().Reverse().ToArray(), 0)

                        If getOSarchitecture() = 64 And getExcelArchitecture(getExcelVersion()) = 64 Then
                            queryMaxMind(sCountryFile, "COUNTRY", mGeoData)
                        Else
                            oledbMaxMind(sCountryFile, "COUNTRY", mGeoData)
                        End If

                        objCell.Value = mGeoData.countryF & ", " & mGeoData.country
                    Catch ex As Exception
                        If objCell.Value IsNot Nothing Then
                            MsgBox("Error processing data.", MsgBoxStyle.OkOnly, "xCELLgeo")
                        End If
                    End Try
                End If
            Catch ex As Exception

            End Try
        Next

        applicationObject.ScreenUpdating = True

    End Sub

    ''' <summary>
    ''' City lookup runs in three stages. First it queries the block file chosen from dDictBlk. If
    ''' that gives no location id it queries the full block file. Then it reads the location file
    ''' using that id.
    ''' </summary>
    Public Sub myGeoCity(Optional ByVal control As IRibbonControl = Nothing)

        If myLicChecker() = False Then
            Exit Sub
        End If

        myDataSelector()

        applicationObject.ScreenUpdating = False

        For Each objCell In applicationObject.Selection
            Dim sCTfile As String
            Try
                If objCell.Value.ToString <> String.Empty Then
                    Try
                        mGeoData = New geoData()
                        mGeoData.sIP = objCell.value.ToString
                        ' g_sLocID is where the block query leaves its location id; it is cleared
                        ' first so an id from an earlier cell is not reused.
                        g_sLocID = Nothing

                        mGeoData.IPint = BitConverter.ToUInt32(IPAddress.Parse(mGeoData.sIP).GetAddressBytes().Reverse().ToArray(), 0)

                        sCTfile = String.Empty
                        ' Keeps the last entry whose start value is not above the IP, so the
                        ' choice is right only when dDictBlk enumerates its files in ascending
                        ' start order. For example, with starts 0 and 16777216, the IP 16909060
                        ' picks the second file.
                        For Each pair As KeyValuePair(Of String, String) In dDictBlk
                            If mGeoData.IPint >= Convert.ToUInt32(pair.Value) Then
                                sCTfile = pair.Key
                            End If
                        Next

                        If getOSarchitecture() = 64 And getExcelArchitecture(getExcelVersion()) = 64 Then
                            queryMaxMind(sCTfile, "BLOCK", mGeoData)
                        Else
                            oledbMaxMind(sCTfile, "BLOCK", mGeoData)
                        End If
                        mGeoData.locID = g_sLocID
                        If getOSarchitecture() = 64 And getExcelArchitecture(getExcelVersion()) = 64 Then
                            If mGeoData.locID Is Nothing Then
                                queryMaxMind(sCityFileBlk, "BLOCK", mGeoData)
                            End If
                            If mGeoData.locID IsNot Nothing Then
                                queryMaxMind(sCityFileLoc, "CITY", mGeoData)
                            End If
                        Else
                            If mGeoData.locID Is Nothing Then
                                oledbMaxMind(sCityFileBlk, "BLOCK", mGeoData)
                            End If
                            If mGeoData.locID IsNot Nothing Then
                                oledbMaxMind(sCityFileLoc, "CITY", mGeoData)
                            End If
                        End If

                        ' Output order is city, region, postal code, country, latitude, longitude,
                        ' area code and metro code.
                        objCell.Value = (mGeoData.city & ", " & mGeoData.region & ", " & mGeoData.postalCode &
                            ", " & mGeoData.country & ", " & mGeoData.latitude & ", " & mGeoData.longitude &
                            ", " & mGeoData.areacode & ", " & mGeoData.metrocode)
                    Catch ex As Exception
                        If objCell.Value IsNot Nothing Then
                            MsgBox("Error processing data.", MsgBoxStyle.OkOnly, "xCELLgeo")
                        End If
                    End Try
                End If
            Catch ex As Exception

            End Try
        Next

        applicationObject.ScreenUpdating = True

    End Sub

    ''' <summary>
    ''' Adds an OPEN value holding the /A switch to Excel's Options key so Excel loads the add-in at
    ''' start. It stops early when any OPEN value already names this add-in.
    ''' </summary>
    Private Sub regAutomationAddin()
        'checks and if necssary registers xCELLgeo as Excel automation addin.
        Dim sVer As String
        Dim bExists As Boolean
        Dim iCntrA As Integer
        sVer = getExcelVersion()
        ' Keeps the text after the last period and appends ".0"; a version value ending in ".14"
        ' becomes "14.0", which matches the Office registry key names.
        sVer = sVer.Substring(sVer.LastIndexOf(".") + 1) & ".0"
        Dim regKey As Microsoft.Win32.RegistryKey
        ' On a 64-bit OS, a missing InstallRoot key under LocalMachine selects the Wow6432Node
        ' path under CurrentUser; otherwise the plain path is created. A 32-bit OS only opens the
        ' existing key.
        If getOSarchitecture() = 64 Then
            regKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\" & sVer & "\Excel\InstallRoot", False) 'Tests the current key
            If regKey Is Nothing Then
                'A null value suggests running 32bit Excel on 64bit OS.
                regKey = Registry.CurrentUser.CreateSubKey("SOFTWARE\Wow6432Node\Microsoft\Office\" & sVer & "\Excel\Options\", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Else
                'Must be 64bit Excel of 64Bit OS then
                regKey.Close()
                regKey = Registry.CurrentUser.CreateSubKey("SOFTWARE\Microsoft\Office\" & sVer & "\Excel\Options\", RegistryKeyPermissionCheck.ReadWriteSubTree)
            End If
        Else
            'Must be 32bit Excel of 32Bit OS.
            regKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Office\" & sVer & "\Excel\Options\", RegistryKeyPermissionCheck.ReadWriteSubTree)
        End If
        'Lets test if Excel addin is already registered.
        iCntrA = -1
        bExists = False

        ' iCntrA counts the existing OPEN values, starting from -1. With OPEN and OPEN1 present it
        ' ends at 1, and the new value is written as OPEN2.
        For Each value As String In regKey.GetValueNames
            If value.StartsWith("OPEN") Then
                iCntrA += 1
                If regKey.GetValue(value).contains("xCELLgeo.connect") Then
                    regKey.Close()
                    Return
                End If
            End If
        Next

        If iCntrA = -1 Then
            regKey.SetValue("OPEN", "/A ""xCELLgeo.connect""", RegistryValueKind.String)
        ElseIf iCntrA >= 0 Then
            iCntrA += 1
            regKey.SetValue("OPEN" + iCntrA.ToString, "/A ""xCELLgeo.connect""", RegistryValueKind.String)
        End If
        regKey.Close()
        MsgBox("To complete installation you will need to restart Microsoft Office Excel.", MsgBoxStyle.OkOnly, "xCELLgeo: Please restart Excel")
    End Sub

    ''' <summary>
    ''' Worksheet function: the integer is returned as text through the String return type, and the
    ''' text format set on the selection keeps Excel from reformatting it.
    ''' </summary>
    Function _DotToDec(ByVal DottedIPtoConvert As String) As String
        applicationObject.Volatile(bAppVolatile)

        applicationObject.Selection.NumberFormat = "@"
        Return BitConverter.ToUInt32(IPAddress.Parse(DottedIPtoConvert).GetAddressBytes().Reverse().ToArray(), 0)
    End Function

    ''' <summary>
    ''' Worksheet function counterpart of myDec2Dot; any error propagates, so Excel shows a
    ''' #VALUE!-style error in the cell.
    ''' </summary>
    Function _DecToDot(ByVal DecimalIPtoConvert As String) As String
        applicationObject.Volatile(bAppVolatile)
        applicationObject.Selection.NumberFormat = "@"
        Return New IPAddress(BitConverter.GetBytes(Convert.ToUInt32(DecimalIPtoConvert)).Reverse().ToArray()).ToString
    End Function

    Function _ReverseDNS(ByVal DecimalIPtoLookup As String) As String
        applicationObject.Volatile(bAppVolatile)
        applicationObject.Selection.NumberFormat = "@"
        Return Dns.GetHostEntry(DecimalIPtoLookup.Trim).HostName
    End Function

    ''' <summary>
    ''' Returns a text message instead of failing when the country file is absent; a bad IP still
    ''' throws from IPAddress.Parse.
    ''' </summary>
    Function _GetCountryFromIP(ByVal IPtoGeolocate As String) As String
        If File.Exists(sCountryFile) = False Then
            Return "Country File not found."
        End If
        applicationObject.Volatile(bAppVolatile)

        applicationObject.Selection.NumberFormat = "@"
        mGeoData = New geoData()
        mGeoData.sIP = IPtoGeolocate.Trim

        mGeoData.IPint = BitConverter.ToUInt32(IPAddress.Parse(mGeoData.sIP).GetAddressBytes().Reverse().ToArray(), 0)

        If getOSarchitecture() = 64 And getExcelArchitecture(getExcelVersion()) = 64 Then
            queryMaxMind(sCountryFile, "COUNTRY", mGeoData)
        Else
            oledbMaxMind(sCountryFile, "COUNTRY", mGeoData)
        End If

        Return (mGeoData.countryF & ", " & mGeoData.country)
    End Function

    ''' <summary>
    ''' Each optional flag adds its field after the city, separated by commas. With all flags True
    ''' the order is region, postal code, country, longitude, latitude, area code, metro code. Only
    ''' the block file's presence is checked up front.
    ''' </summary>
    Function _GetCityFromIP(ByVal IPtoGeolocate As String, Optional ByVal region As Boolean = True, _
      Optional ByVal postalcode As Boolean = True, Optional ByVal country As Boolean = True, _
      Optional ByVal longitude As Boolean = True, Optional ByVal latitude As Boolean = True, _
      Optional ByVal areacode As Boolean = True, Optional ByVal metrocode As Boolean = True) As String

        If File.Exists(sCityFileBlk) = False Then
            Return "City File not found."
        End If

        applicationObject.Volatile(bAppVolatile)

        applicationObject.Selection.NumberFormat = "@"
        mGeoData = New geoData()
        mGeoData.sIP = IPtoGeolocate.Trim
        g_sLocID = Nothing

        mGeoData.IPint = BitConverter.ToUInt32(IPAddress.Parse(mGeoData.sIP).GetAddressBytes().Reverse().ToArray(), 0)

        Dim sCTfile As String = String.Empty
        ' Same block-file choice as myGeoCity; when no entry qualifies, sCTfile stays empty and
        ' the fallback query to the full block file supplies the id.
        For Each pair As KeyValuePair(Of String, String) In dDictBlk
            If mGeoData.IPint >= Convert.ToUInt32(pair.Value) Then
                sCTfile = pair.Key
            End If
        Next

        If getOSarchitecture() = 64 And getExcelArchitecture(getExcelVersion()) = 64 Then
            queryMaxMind(sCTfile, "BLOCK", mGeoData)
        Else
            oledbMaxMind(sCTfile, "BLOCK", mGeoData)
        End If

        mGeoData.locID = g_sLocID
        If getOSarchitecture() = 64 And getExcelArchitecture(getExcelVersion()) = 64 Then
            If mGeoData.locID Is Nothing Then
                queryMaxMind(sCityFileBlk, "BLOCK", mGeoData)
            End If
            If mGeoData.locID IsNot Nothing Then
                queryMaxMind(sCityFileLoc, "CITY", mGeoData)
            End If
        Else
            If mGeoData.locID Is Nothing Then
                oledbMaxMind(sCityFileBlk, "BLOCK", mGeoData)
            End If
            If mGeoData.locID IsNot Nothing Then
                oledbMaxMind(sCityFileLoc, "CITY", mGeoData)
            End If
        End If

        Dim strResult As New Text.StringBuilder
        strResult.Append(mGeoData.city)
        If region = True Then
            strResult.Append(", " & mGeoData.region)
        End If
        If postalcode = True Then
            strResult.Append(", " & mGeoData.postalCode)
        End If
        If country = True Then
            strResult.Append(", " & mGeoData.country)
        End If
        If longitude = True Then
            strResult.Append(", " & mGeoData.longitude)
        End If
        If latitude = True Then
            strResult.Append(", " & mGeoData.latitude)
        End If
        If areacode = True Then
            strResult.Append(", " & mGeoData.areacode)
        End If
        If metrocode = True Then
            strResult.Append(", " & mGeoData.metrocode)
        End If
        Return strResult.ToString

    End Function

    ''' <summary>
    ''' Creating CLSID\{GUID}\Programmable under ClassesRoot during COM registration is what makes
    ''' Excel list the class as an automation add-in; the GUID is written in upper case, for example
    ''' {0A1B...}.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub RegisterFunction(ByVal type As Type)
        Registry.ClassesRoot.CreateSubKey(GetSubKeyName(type))
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal type As Type)
        ' Removes only the Programmable subkey that RegisterFunction created.
        Registry.ClassesRoot.DeleteSubKey(GetSubKeyName(type))
    End Sub

    Private Shared Function GetSubKeyName(ByVal type As Type) As String
        Dim s As New System.Text.StringBuilder()
        s.Append("CLSID\{")
        s.Append(type.GUID.ToString().ToUpper)
        s.Append("}\Programmable")
        Return s.ToString()
    End Function

    ''' <summary>
    ''' These three overrides are hidden from COM so the AutoDual interface does not offer ToString,
    ''' Equals or GetHashCode as worksheet functions.
    ''' </summary>
    <ComVisible(False)> _
    Overrides Function ToString() As String
        Return MyBase.ToString()
    End Function

    <ComVisible(False)> _
    Overrides Function Equals(ByVal obj As Object) As Boolean
        Return MyBase.Equals(obj)
    End Function

    <ComVisible(False)> _
    Overrides Function GetHashCode() As Integer
        Return MyBase.GetHashCode()
    End Function

End Class
