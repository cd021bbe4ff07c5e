''' <summary>
''' Runs the add-in as Excel does, on the stand-in Excel, from this project's output folder, where
''' the build puts the add-in with its user.dat and license.xml. Each test starts from a new install,
''' registered with Excel: a trial with no run used and no databases.
''' </summary>
Public Class ConnectTests

    ''' <summary>
    ''' This is the add-in's own folder. The tests write user.dat, license.xml and the databases
    ''' here and read user.dat back, so what the add-in counts and saves is seen through this path.
    ''' </summary>
    Private ReadOnly sAppFold As String = Path.GetDirectoryName(GetType(connect).Assembly.Location)
    ''' <summary>
    ''' Creating it writes the 14.0 keys to the registry, so CurVer reads Excel.Application.14 (the
    ''' part before the dot) and InstallRoot exists for 14.0.
    ''' </summary>
    Private ReadOnly app As New ExcelApplication()
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own app, addin, ribbon and
    ''' seen list. Module state such as dDictBlk is not reset that way.
    ''' </summary>
    Private ReadOnly addin As New connect()
    Private ReadOnly ribbon As New RibbonUI()
    ' The titles of the message boxes shown, and "Form1" for the form.
    Private ReadOnly seen As New List(Of String)
    Private custom As Array = New Object() {}

    Private Const CountryCsv As String = """1.0.0.0"",""1.0.0.255"",""16777216"",""16777471"",""AU"",""Australia""" & vbLf &
        """1.0.1.0"",""1.0.3.255"",""16777472"",""16778239"",""CN"",""China"""
    Private Const BlocksHead As String = "Copyright (c) 2012 MaxMind LLC.  All Rights Reserved." & vbLf & "startIpNum,endIpNum,locId" & vbLf &
        """16777216"",""16777471"",""17"""
    Private Const BlocksCsv As String = BlocksHead & vbLf & """16778240"",""16779263"",""21"""
    Private Const LocationCsv As String = "locId,country,region,city,postalCode,latitude,longitude,metroCode,areaCode" & vbLf &
        "17,""AU"",""07"",""Melbourne"","""",-37.8167,144.9667,," & vbLf & "21,""AU"",""02"",""Sydney"",""2000"",-33.8833,151.2167,,"

    Public Sub New()
        ' Each test starts as a trial with no run counted.
        File.WriteAllText(sAppFold & "/user.dat", "LicType=Trial" & vbCrLf & "TryCnt=00")
        Using regKey As RegistryKey = OptionsKey()
            ' With this entry present the add-in finds itself registered and shows no restart
            ' message; the registration tests clear it to see the other path.
            regKey.SetValue("OPEN", "/A ""xCELLgeo.connect""")
        End Using
        For Each sDir As String In {"/dbcountry", "/dbcity"}
            If Directory.Exists(sAppFold & sDir) Then Directory.Delete(sAppFold & sDir, True)
        Next
        ' As in a new Excel: no block pieces indexed yet.
        dDictBlk.Clear()
    End Sub

    ''' <summary>Runs the action, closing each message box and form it shows as a user would; Form1 first imports sImport.</summary>
    Private Sub Answer(ByVal action As Action, Optional ByVal sImport As String() = Nothing)
        ' A Windows Forms timer ticks only while a message loop runs on this thread, which
        ' MessageBox and ShowDialog start. So each tick happens inside the modal box or form and
        ' closes it, letting action return.
        Dim tClicker As New Timer With {.Interval = 100}
        AddHandler tClicker.Tick,
            Sub()
                ' ToList copies OpenForms first, because closing a form removes it from the
                ' collection being walked.
                For Each f As Form In System.Windows.Forms.Application.OpenForms.Cast(Of Form).ToList
                    Dim fViewer As Form1 = TryCast(f, Form1)
                    seen.Add(If(fViewer Is Nothing, f.Text, "Form1"))
                    If fViewer IsNot Nothing AndAlso sImport IsNot Nothing Then fViewer.ImportDatabases(sImport)
                    f.Close()
                Next
            End Sub
        tClicker.Start()
        Try
            action()
        Finally
            tClicker.Dispose()
        End Try
    End Sub

    Private Sub ConnectAddin(Optional ByVal oApp As ExcelApplication = Nothing)
        Answer(Sub() addin.OnConnection(If(oApp, app), ext_ConnectMode.ext_cm_AfterStartup, "xCELLgeo.connect", custom))
    End Sub

    ''' <summary>Connects and loads the ribbon, as Excel does at startup.</summary>
    Private Sub Start()
        ConnectAddin()
        ' FSStoolsInitialize is the ribbon's onLoad callback, as the ribbon test checks. Passing
        ' ribbon lets tests read which controls the add-in invalidates.
        addin.FSStoolsInitialize(ribbon)
    End Sub

    Private Sub Column(ByVal iCol As Integer, ParamArray oValues As Object())
        For i As Integer = 0 To oValues.Length - 1
            app.Cells(i + 1, iCol).Value = oValues(i)
        Next
    End Sub

    Private Function Cell(ByVal sAddress As String) As Object
        ' The column is read from one letter only. "B12" gives column Asc("B") - 64 = 2 and row
        ' 12.
        Return app.Cells(CInt(sAddress.Substring(1)), Asc(sAddress(0)) - 64).Value
    End Function

    Private Sub SelectRange(ByVal iRow1 As Integer, ByVal iCol1 As Integer, ByVal iRow2 As Integer, ByVal iCol2 As Integer)
        app.Range(app.Cells(iRow1, iCol1), app.Cells(iRow2, iCol2)).Select()
    End Sub

    Private Function Settings() As String
        ' Lines are joined with spaces, so "LicType=Trial" & vbCrLf & "TryCnt=01" compares as
        ' "LicType=Trial TryCnt=01", whichever line ending was written.
        Return File.ReadAllText(sAppFold & "/user.dat").Replace(vbCrLf, " ").Replace(vbLf, " ").Trim
    End Function

    ''' <summary>Installed databases: the blocks file cut so that its piece holds only the first block.</summary>
    Private Sub Install()
        Directory.CreateDirectory(sAppFold & "/dbcountry")
        Directory.CreateDirectory(sAppFold & "/dbcity/blockfiles")
        File.WriteAllText(sAppFold & "/dbcountry/GeoIPCountryWhois.csv", CountryCsv)
        File.WriteAllText(sAppFold & "/dbcity/GeoLiteCity-Blocks.csv", BlocksCsv)
        File.WriteAllText(sAppFold & "/dbcity/GeoLiteCity-Location.csv", LocationCsv)
        File.WriteAllText(sAppFold & "/dbcity/blockfiles/GeoLiteCity-Blocks_0001.csv", BlocksHead)
    End Sub

    Private Function OptionsKey() As RegistryKey
        ' Spelt as regAutomationAddin spells it: Mono's registry caches a key by its spelling.
        Return Registry.CurrentUser.CreateSubKey("SOFTWARE\Microsoft\Office\14.0\Excel\Options\")
    End Function

    <Fact>
    Public Sub ConnectingRegistersTheAddinOnceAndCountsATrialRun()
        ' Clearing every Options value leaves no OPEN entry for the add-in to find, so it must
        ' write one.
        Using regKey As RegistryKey = OptionsKey()
            For Each sValue As String In regKey.GetValueNames
                regKey.DeleteValue(sValue)
            Next
        End Using
        ConnectAddin()
        ' The first connect registers, asks for a restart and counts a run. TryCnt goes from 00 to
        ' 01, then to 02 on the second connect, which shows nothing because the entry now exists.
        Assert.Equal({"xCELLgeo: Please restart Excel"}, seen)
        Using regKey As RegistryKey = OptionsKey()
            Assert.Equal("/A ""xCELLgeo.connect""", regKey.GetValue("OPEN"))
        End Using
        Assert.Equal("LicType=Trial TryCnt=01", Settings())

        seen.Clear()
        ConnectAddin()
        Assert.Empty(seen)
        Assert.Equal("LicType=Trial TryCnt=02", Settings())
    End Sub

    <Fact>
    Public Sub RegistrationTakesTheNextOpenValue()
        Using regKey As RegistryKey = OptionsKey()
            For Each sValue As String In regKey.GetValueNames
                regKey.DeleteValue(sValue)
            Next
            ' OPEN is taken by another add-in, so the add-in's entry is expected under OPEN1.
            regKey.SetValue("OPEN", "/A ""Other.addin""")
        End Using
        ConnectAddin()
        Using regKey As RegistryKey = OptionsKey()
            Assert.Equal("/A ""xCELLgeo.connect""", regKey.GetValue("OPEN1"))
        End Using
    End Sub

    <Fact>
    Public Sub AnUnreadableSettingsFileDisconnectsTheAddin()
        ' Without user.dat the settings cannot be read; one message follows and GetCustomUI gives
        ' no ribbon.
        File.Delete(sAppFold & "/user.dat")
        ConnectAddin()
        Assert.Equal({"xCELLgeo"}, seen)
        Assert.Null(CType(addin, IRibbonExtensibility).GetCustomUI("Microsoft.Excel.Workbook"))
    End Sub

    <Fact>
    Public Sub AnUnreadableLicenseShowsForm1()
        Dim sLicense As String = File.ReadAllText(sAppFold & "/license.xml")
        ' "<License>" has no closing tag, so parsing fails. Finally restores the file because the
        ' constructor does not rewrite license.xml for later tests.
        File.WriteAllText(sAppFold & "/license.xml", "<License>")
        Try
            ConnectAddin()
        Finally
            File.WriteAllText(sAppFold & "/license.xml", sLicense)
        End Try
        Assert.Equal({"xCELLgeo", "Form1"}, seen)
        Assert.Null(CType(addin, IRibbonExtensibility).GetCustomUI("Microsoft.Excel.Workbook"))
    End Sub

    <Fact>
    Public Sub TheRibbonLoadsForExcel12To15AndEnablesWhatIsInstalled()
        For Each sVersion As String In {"12.0", "14.0", "15.0", "16.0"}
            ' The same addin is connected once for each version's application; 16.0 gets no
            ' ribbon.
            ConnectAddin(New ExcelApplication(sVersion))
            Dim sRibbon As String = CType(addin, IRibbonExtensibility).GetCustomUI("Microsoft.Excel.Workbook")
            If sVersion = "16.0" Then
                Assert.Null(sRibbon)
            Else
                ' Every callback that the ribbon names is a method of connect.
                Dim xRibbon As XElement = XElement.Parse(sRibbon)
                Assert.Equal("FSStoolsInitialize", xRibbon.@onLoad)
                For Each xButton As XElement In xRibbon.Descendants.Where(Function(x) x.@onAction IsNot Nothing)
                    Assert.NotNull(GetType(connect).GetMethod(xButton.@onAction))
                    Assert.Equal(If(xButton.@id = "btnForm", Nothing, "myGetEnabled"), xButton.@getEnabled)
                Next
            End If
        Next

        addin.FSStoolsInitialize(ribbon)
        ' onLoad invalidates the five buttons that have getEnabled, in this order.
        Assert.Equal({"btnDot2Dec", "btnDec2Dot", "btnRevDNS", "btnGeoCtry", "btnGeoCity"}, ribbon.Invalidated)
        Dim sEnabled = Function() String.Join(" ", From sId In {"btnDot2Dec", "btnDec2Dot", "btnRevDNS", "btnGeoCtry", "btnGeoCity", "btnForm"} Where addin.myGetEnabled(New RibbonControl(sId)))
        ' With no databases only the three conversions are enabled. btnForm is in the list but is
        ' never reported enabled by myGetEnabled.
        Assert.Equal("btnDot2Dec btnDec2Dot btnRevDNS", sEnabled())
        Install()
        addin.FSStoolsInitialize(ribbon)
        Assert.Equal("btnDot2Dec btnDec2Dot btnRevDNS btnGeoCtry btnGeoCity", sEnabled())
    End Sub

    <Fact>
    Public Sub DottedToDecimalConvertsTheDataOfSelectedColumns()
        ' A2 is left empty and B1 lies outside the selection, so both must stay as they are.
        Column(1, "1.0.0.1", Nothing, "abc", "8.8.8.8")
        Column(2, "1.0.0.1")
        Start()
        SelectRange(1, 1, Worksheet.RowCount, 1)
        Answer(Sub() addin.myDot2Dec())
        Assert.Equal({"16777217", Nothing, "abc", "134744072", "1.0.0.1"}, {Cell("A1"), Cell("A2"), Cell("A3"), Cell("A4"), Cell("B1")}.Select(Function(v) v?.ToString))
        ' "abc" is no address, and says so once.
        Assert.Equal({"xCELLgeo"}, seen)
    End Sub

    <Fact>
    Public Sub WholeRowsAndTheWholeSheetAreNarrowedToTheirData()
        app.Cells(2, 2).Value = "1.0.0.1"
        app.Cells(2, 4).Value = "8.8.8.8"
        app.Cells(3, 3).Value = "1"
        Start()
        ' Row 2 is selected to the last column. The add-in is called without Answer here, so it
        ' must show no message box, and C3 on row 3 stays "1".
        SelectRange(2, 1, 2, Worksheet.ColumnCount)
        addin.myDot2Dec()
        Assert.Equal({"16777217", "134744072", "1"}, {Cell("B2"), Cell("D2"), Cell("C3")}.Select(Function(v) v.ToString))
        Assert.Equal({2, 2, 1}, {app.Selection.Row, app.Selection.Column, app.Selection.Rows.Count})

        ' Selecting the whole sheet converts every filled cell back, with C3's "1" becoming
        ' 0.0.0.1.
        app.Cells.Select()
        addin.myDec2Dot()
        Assert.Equal({"1.0.0.1", "8.8.8.8", "0.0.0.1"}, {Cell("B2"), Cell("D2"), Cell("C3")}.Select(Function(v) v.ToString))
    End Sub

    <Fact>
    Public Sub DecimalToDottedConvertsTheSelection()
        ' 4294967295 is 2^32 - 1, the largest address, so it gives 255.255.255.255.
        Column(1, "16777217", "abc", "4294967295")
        Start()
        SelectRange(1, 1, 3, 1)
        Answer(Sub() addin.myDec2Dot())
        Assert.Equal({"1.0.0.1", "abc", "255.255.255.255"}, {Cell("A1"), Cell("A2"), Cell("A3")})
    End Sub

    <Fact>
    Public Sub ReverseDnsNamesTheHost()
        Column(1, "127.0.0.1", "abc")
        Start()
        SelectRange(1, 1, 2, 1)
        Answer(Sub() addin.myRevDNS())
        ' Only A1 is checked. The name depends on the machine's resolver giving localhost for
        ' 127.0.0.1.
        Assert.Equal("localhost", Cell("A1"))
    End Sub

    <Fact>
    Public Sub CountryOfEachAddress()
        Install()
        Column(1, "1.0.0.1", "abc", "1.0.2.3")
        Start()
        SelectRange(1, 1, 3, 1)
        Answer(Sub() addin.myGeoCtry())
        Assert.Equal({"Australia, AU", "abc", "China, CN"}, {Cell("A1"), Cell("A2"), Cell("A3")})
    End Sub

    <Fact>
    Public Sub CityOfEachAddressFromTheBlockPiecesOrTheWholeBlocksFile()
        Install()
        ' 1.0.4.1 is not in the piece, so it is found in the whole blocks file.
        Column(1, "1.0.0.1", "abc", "1.0.4.1")
        Start()
        SelectRange(1, 1, 3, 1)
        Answer(Sub() addin.myGeoCity())
        ' Each result lists city, region, postal code, country, latitude and longitude, then the
        ' empty metro and area codes.
        Assert.Equal({"Melbourne, 07, , AU, -37.8167, 144.9667, , ", "abc", "Sydney, 02, 2000, AU, -33.8833, 151.2167, , "},
                     {Cell("A1"), Cell("A2"), Cell("A3")})
    End Sub

    <Fact>
    Public Sub WorksheetFunctions()
        Start()
        Assert.Equal("16777217", addin._DotToDec("1.0.0.1"))
        Assert.Equal("1.0.0.1", addin._DecToDot("16777217"))
        Assert.Equal("localhost", addin._ReverseDNS(" 127.0.0.1 "))
        ' Before Install the look-up functions return a text saying the file is missing rather
        ' than failing.
        Assert.Equal("Country File not found.", addin._GetCountryFromIP("1.0.0.1"))
        Assert.Equal("City File not found.", addin._GetCityFromIP("1.0.0.1"))
        Install()
        addin.FSStoolsInitialize(ribbon)
        Assert.Equal("Australia, AU", addin._GetCountryFromIP("1.0.0.1"))
        ' With its default flags the worksheet function puts longitude before latitude, the other
        ' way round from myGeoCity's cells.
        Assert.Equal("Sydney, 02, 2000, AU, 151.2167, -33.8833, , ", addin._GetCityFromIP("1.0.4.1"))
        ' With only the third of the seven flags set, just the city and the country code come
        ' back.
        Assert.Equal("Melbourne, AU", addin._GetCityFromIP("1.0.0.1", False, False, True, False, False, False, False))
    End Sub

    <Fact>
    Public Sub Form1ImportsTheDatabasesAndEnablesTheirButtons()
        ' A fresh temporary folder stands for the user's downloads, holding files with the names
        ' ImportDatabases recognises.
        Dim sDownloads As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(sDownloads)
        File.WriteAllText(sDownloads & "/GeoIPCountryWhois.csv", CountryCsv)
        File.WriteAllText(sDownloads & "/GeoLiteCity-Blocks.csv", BlocksCsv)
        File.WriteAllText(sDownloads & "/GeoLiteCity-Location.csv", LocationCsv)
        Start()
        ' Answer hands the three files to Form1 when myFormLauncher opens it, then closes the
        ' form.
        Answer(Sub() addin.myFormLauncher(New RibbonControl("btnForm")), Directory.GetFiles(sDownloads))
        Directory.Delete(sDownloads, True)

        Assert.Equal({"Form1"}, seen)
        Assert.True(addin.myGetEnabled(New RibbonControl("btnGeoCtry")))
        Assert.True(addin.myGetEnabled(New RibbonControl("btnGeoCity")))
        Assert.Equal(CountryCsv, File.ReadAllText(sAppFold & "/dbcountry/GeoIPCountryWhois.csv"))
        ' The pieces of the blocks file hold all its lines, in order.
        Dim sPieces As String() = Directory.GetFiles(sAppFold & "/dbcity/blockfiles").OrderBy(Function(s) s).ToArray
        Assert.Equal(BlocksCsv.Split(vbLf), sPieces.SelectMany(Function(s) File.ReadAllLines(s)))
        ' The new pieces serve look-ups at once.
        Assert.Equal("Melbourne, AU", addin._GetCityFromIP("1.0.0.1", False, False, True, False, False, False, False))
    End Sub

    <Fact>
    Public Sub AnAsyncLookupThatFailsIsStillCountedDone()
        Dim dLookup As New myQueryMMDelegate(AddressOf queryMaxMind)
        g_iActiveMMDelegateCount = 1
        ' The constructor removed dbcountry, so the look-up fails reading the missing file. No
        ' callback is given, so the test calls myquerymmCallback itself.
        Dim ar As IAsyncResult = dLookup.BeginInvoke(sAppFold & "/dbcountry/GeoIPCountryWhois.csv", "COUNTRY", New geoData, Nothing, Nothing)
        Assert.ThrowsAny(Of IOException)(Sub() myquerymmCallback(ar))
        ' The counter, set to 1 before the call, must fall to 0 even though the callback passes
        ' the IOException on.
        Assert.Equal(0, g_iActiveMMDelegateCount)
    End Sub

    <Fact>
    Public Sub AnExpiredTrialDisablesTheButtonsAndDoesNothing()
        ' TryCnt starts at 28. Connecting and the first conversion bring it to 30, and A1 is still
        ' converted.
        File.WriteAllText(sAppFold & "/user.dat", "LicType=Trial" & vbCrLf & "TryCnt=28")
        Column(1, "1.0.0.1", "1.0.0.2")
        Start()
        SelectRange(1, 1, 1, 1)
        addin.myDot2Dec()
        Assert.Equal("LicType=Trial TryCnt=30", Settings())
        Assert.Equal("16777217", Cell("A1").ToString)

        ribbon.Invalidated.Clear()
        SelectRange(2, 1, 2, 1)
        ' Beyond that point the conversion is refused: a message and Form1 appear, A2 stays as
        ' text and TryCnt stays at 30.
        Answer(Sub() addin.myDot2Dec())
        Assert.Equal({"xCELLgeo", "Form1"}, seen)
        Assert.Equal("1.0.0.2", Cell("A2"))
        Assert.Equal("LicType=Trial TryCnt=30", Settings())
        Assert.Equal(5, ribbon.Invalidated.Count)
        Assert.All(ribbon.Invalidated, Sub(sId) Assert.False(addin.myGetEnabled(New RibbonControl(sId))))
    End Sub

    <Fact>
    Public Sub RegisterFunctionMarksTheClassProgrammable()
        ' COM keeps the class under its GUID, upper case in braces, in HKEY_CLASSES_ROOT\CLSID.
        ' RegisterFunction must add the Programmable subkey and UnregisterFunction must remove it.
        Dim sKey As String = "CLSID\{" & GetType(connect).GUID.ToString.ToUpper & "}\Programmable"
        connect.RegisterFunction(GetType(connect))
        Assert.NotNull(Registry.ClassesRoot.OpenSubKey(sKey))
        connect.UnregisterFunction(GetType(connect))
        Assert.Null(Registry.ClassesRoot.OpenSubKey(sKey))
    End Sub

End Class
