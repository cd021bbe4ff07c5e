''' <summary>
''' Does Excel's part for the add-in, on the stand-in Excel from stubs/:
''' Example.exe SHEET.tsv [RANGE] [CONTROL]
''' loads the tab-separated sheet, selects RANGE (A1 style: A1:B3, A:B, 2:3; A1 by default),
''' connects xCELLgeo.connect, loads its ribbon, computes the add-in's formulas, presses the ribbon
''' control CONTROL and prints the sheet.
''' </summary>
Module Program

    Sub Main(ByVal args As String())
        Dim app As New ExcelApplication()
        Dim iRow As Integer = 0
        For Each sLine As String In File.ReadAllLines(args(0))
            iRow += 1
            Dim sValues As String() = sLine.Split(ControlChars.Tab)
            For iCol As Integer = 1 To sValues.Length
                app.Cells(iRow, iCol).Value = sValues(iCol - 1)
            Next
        Next
        Dim sRange As String() = If(args.Length > 1, args(1), "A1").Split(":"c)
        app.Range(CellAt(app, sRange.First, True), CellAt(app, sRange.Last, False)).Select()

        ' As Excel does: the add-in by its ProgID, then its ribbon and the ribbon's onLoad.
        Dim addin As Object = CreateObject("xCELLgeo.connect")
        Dim custom As Array = New Object() {}
        addin.OnConnection(app, ext_ConnectMode.ext_cm_AfterStartup, "xCELLgeo.connect", custom)
        Dim xRibbon As XElement = XElement.Parse(CType(addin, IRibbonExtensibility).GetCustomUI("Microsoft.Excel.Workbook"))
        CallByName(addin, xRibbon.@onLoad, CallType.Method, New RibbonUI())

        ' Cells such as =_DotToDec(A1) get what the add-in's function returns, #VALUE! on an error.
        For Each cell As Object In app.Sheet.UsedRange
            Dim mFormula As Match = Regex.Match(Convert.ToString(cell.Value), "^=(\w+)\((.*)\)$")
            If mFormula.Success Then
                Dim oArgs As Object() = mFormula.Groups(2).Value.Split(","c).Select(Function(s) Argument(app, s.Trim)).ToArray
                Try
                    cell.Value = CallByName(addin, mFormula.Groups(1).Value, CallType.Method, oArgs)
                Catch ex As Exception
                    cell.Value = "#VALUE!"
                End Try
            End If
        Next

        If args.Length > 2 Then
            Dim xControl As XElement = xRibbon.Descendants.FirstOrDefault(Function(x) x.@id = args(2))
            Dim control As New RibbonControl(args(2))
            If xControl Is Nothing Then
                Console.WriteLine("The ribbon has no control " & args(2) & ".")
            ElseIf xControl.@getEnabled IsNot Nothing AndAlso Not CallByName(addin, xControl.@getEnabled, CallType.Method, control) Then
                Console.WriteLine(args(2) & " is disabled.")
            Else
                CallByName(addin, xControl.@onAction, CallType.Method, control)
            End If
        End If

        Dim used As SheetRange = app.Sheet.UsedRange
        For iRow = 1 To used.Row + used.Rows.Count - 1
            Dim r As Integer = iRow
            Console.WriteLine(String.Join(ControlChars.Tab, Enumerable.Range(1, used.Column + used.Columns.Count - 1).Select(Function(c) app.Cells(r, c).Value)))
        Next
        addin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, custom)
    End Sub

    ''' <summary>The first or last cell of an A1-style reference, of a whole column or row too.</summary>
    Private Function CellAt(ByVal app As ExcelApplication, ByVal sRef As String, ByVal bFirst As Boolean) As Object
        Dim m As Match = Regex.Match(sRef.ToUpper, "^([A-Z]*)([0-9]*)$")
        Dim iCol As Integer = 0
        For Each ch As Char In m.Groups(1).Value
            iCol = iCol * 26 + Asc(ch) - 64
        Next
        Dim iRow As Integer = If(m.Groups(2).Value = "", 0, CInt(m.Groups(2).Value))
        If iCol = 0 Then iCol = If(bFirst, 1, Worksheet.ColumnCount)
        If iRow = 0 Then iRow = If(bFirst, 1, Worksheet.RowCount)
        Return app.Cells(iRow, iCol)
    End Function

    ''' <summary>A formula's argument: a cell's value, TRUE or FALSE, a quoted text, or as written.</summary>
    Private Function Argument(ByVal app As ExcelApplication, ByVal sArg As String) As Object
        If Regex.IsMatch(sArg, "^[A-Za-z]+[0-9]+$") Then Return CellAt(app, sArg, True).Value
        If sArg.ToUpper = "TRUE" OrElse sArg.ToUpper = "FALSE" Then Return CBool(sArg)
        Return sArg.Trim(""""c)
    End Function

End Module
