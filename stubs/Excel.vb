' Stand-in for Excel (Microsoft.Office.Interop.Excel), the host that loads the add-in: the members
' that connect calls, on one plain worksheet held in memory.

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlDirection
        xlDown = -4121
        xlToLeft = -4159
        xlToRight = -4161
        xlUp = -4162
    End Enum

    Public Interface Application
        ReadOnly Property Version As String
        Property Interactive As Boolean
        Property ScreenUpdating As Boolean
        ReadOnly Property Selection As Object
        ReadOnly Property ActiveSheet As Object
        ReadOnly Property Range(ByVal Cell1 As Object, ByVal Cell2 As Object) As Range
        ReadOnly Property Cells As Range
        ReadOnly Property Rows As Range
        ReadOnly Property Columns As Range
        Sub Volatile(Optional ByVal Volatile As Object = True)
    End Interface

    Public Interface Range
        Default ReadOnly Property Item(ByVal RowIndex As Object, ByVal ColumnIndex As Object) As Object
        ReadOnly Property [End](ByVal Direction As XlDirection) As Range
        ReadOnly Property Row As Integer
        ReadOnly Property Column As Integer
        ReadOnly Property Count As Integer
        Function [Select]() As Object
    End Interface

    ''' <summary>
    ''' Excel with one worksheet. Creating it leaves in the registry what an installed 64-bit Excel
    ''' of its version leaves: the CurVer of Excel.Application and the InstallRoot key.
    ''' </summary>
    Public Class ExcelApplication
        Implements Application

        Public ReadOnly Sheet As Worksheet
        Friend SelectedRange As SheetRange

        Public Sub New(Optional ByVal sVersion As String = "14.0")
            Version = sVersion
            Sheet = New Worksheet(Me)
            SelectedRange = New SheetRange(Sheet, 1, 1, 1, 1)
            Registry.ClassesRoot.CreateSubKey("Excel.Application\CurVer").SetValue("", "Excel.Application." & sVersion.Split("."c)(0))
            Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Office\" & sVersion & "\Excel\InstallRoot").Close()
        End Sub

        Public ReadOnly Property Version As String Implements Application.Version
        Public Property Interactive As Boolean = True Implements Application.Interactive
        Public Property ScreenUpdating As Boolean = True Implements Application.ScreenUpdating

        Public ReadOnly Property Selection As Object Implements Application.Selection
            Get
                Return SelectedRange
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object Implements Application.ActiveSheet
            Get
                Return Sheet
            End Get
        End Property

        ''' <summary>The rectangle spanning both ranges.</summary>
        Public ReadOnly Property Range(ByVal Cell1 As Object, ByVal Cell2 As Object) As Range Implements Application.Range
            Get
                Dim a As SheetRange = Cell1, b As SheetRange = Cell2
                Return New SheetRange(Sheet, Math.Min(a.r1, b.r1), Math.Min(a.c1, b.c1), Math.Max(a.r2, b.r2), Math.Max(a.c2, b.c2))
            End Get
        End Property

        Public ReadOnly Property Cells As Range Implements Application.Cells
            Get
                Return Sheet.Cells
            End Get
        End Property

        Public ReadOnly Property Rows As Range Implements Application.Rows
            Get
                Return Sheet.Rows
            End Get
        End Property

        Public ReadOnly Property Columns As Range Implements Application.Columns
            Get
                Return Sheet.Columns
            End Get
        End Property

        ''' <summary>Marks the calling function for recalculation, which is the host's own work.</summary>
        Public Sub Volatile(Optional ByVal Volatile As Object = True) Implements Application.Volatile
        End Sub
    End Class

    Public Class Worksheet
        Public Const RowCount As Integer = 1048576
        Public Const ColumnCount As Integer = 16384

        Friend ReadOnly App As ExcelApplication
        ' Only filled cells are held, by Key.
        Friend ReadOnly Values As New Dictionary(Of Long, Object)
        Friend ReadOnly Formats As New Dictionary(Of Long, Object)

        Friend Sub New(ByVal oApp As ExcelApplication)
            App = oApp
        End Sub

        Friend Function Key(ByVal r As Integer, ByVal c As Integer) As Long
            Return CLng(r - 1) * ColumnCount + c - 1
        End Function

        Friend Function Filled(ByVal r As Integer, ByVal c As Integer) As Boolean
            Return Values.ContainsKey(Key(r, c))
        End Function

        Friend Function Inside(ByVal r As Integer, ByVal c As Integer) As Boolean
            Return r >= 1 AndAlso r <= RowCount AndAlso c >= 1 AndAlso c <= ColumnCount
        End Function

        Public ReadOnly Property Cells As SheetRange
            Get
                Return New SheetRange(Me, 1, 1, RowCount, ColumnCount)
            End Get
        End Property

        Public ReadOnly Property Rows As SheetRange
            Get
                Return Cells.Rows
            End Get
        End Property

        Public ReadOnly Property Columns As SheetRange
            Get
                Return Cells.Columns
            End Get
        End Property

        ''' <summary>The rectangle of the filled cells; A1 on an empty sheet.</summary>
        Public ReadOnly Property UsedRange As SheetRange
            Get
                If Values.Count = 0 Then Return New SheetRange(Me, 1, 1, 1, 1)
                ' Only cells holding a value count here. Excel's used range also covers cells that
                ' only carry a format, which Formats holds but this ignores.
                Dim rows = Values.Keys.Select(Function(k) CInt(k \ ColumnCount) + 1)
                Dim cols = Values.Keys.Select(Function(k) CInt(k Mod ColumnCount) + 1)
                Return New SheetRange(Me, rows.Min, cols.Min, rows.Max, cols.Max)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A rectangle of cells. Rows and Columns give the same rectangle counted by rows or by columns.
    ''' </summary>
    Public Class SheetRange
        Implements Range, IEnumerable

        Private ReadOnly mSheet As Worksheet
        Friend ReadOnly r1, c1, r2, c2 As Integer
        Private ReadOnly mCountBy As String

        Friend Sub New(ByVal oSheet As Worksheet, ByVal iRow1 As Integer, ByVal iCol1 As Integer, ByVal iRow2 As Integer, ByVal iCol2 As Integer, Optional ByVal sCountBy As String = "Cells")
            mSheet = oSheet
            r1 = iRow1 : c1 = iCol1 : r2 = iRow2 : c2 = iCol2
            mCountBy = sCountBy
        End Sub

        ''' <summary>The cell at RowIndex, ColumnIndex counted from this range's first cell.</summary>
        Default Public ReadOnly Property Item(ByVal RowIndex As Object, ByVal ColumnIndex As Object) As Object Implements Range.Item
            Get
                Dim r As Integer = r1 + CInt(RowIndex) - 1, c As Integer = c1 + CInt(ColumnIndex) - 1
                Return New SheetRange(mSheet, r, c, r, c)
            End Get
        End Property

        ''' <summary>
        ''' Ctrl+arrow from the first cell: inside a block of filled cells it stops at the block's
        ''' last cell, else at the next filled cell, or at the sheet's edge when there is none.
        ''' </summary>
        Public ReadOnly Property [End](ByVal Direction As XlDirection) As Range Implements Range.End
            Get
                Dim dr, dc As Integer
                Select Case Direction
                    Case XlDirection.xlDown : dr = 1
                    Case XlDirection.xlUp : dr = -1
                    Case XlDirection.xlToRight : dc = 1
                    Case XlDirection.xlToLeft : dc = -1
                End Select
                Dim r As Integer = r1, c As Integer = c1
                Dim bInBlock As Boolean = mSheet.Filled(r, c) AndAlso mSheet.Filled(r + dr, c + dc)
                While mSheet.Inside(r + dr, c + dc)
                    If bInBlock AndAlso Not mSheet.Filled(r + dr, c + dc) Then Exit While
                    r += dr : c += dc
                    If Not bInBlock AndAlso mSheet.Filled(r, c) Then Exit While
                End While
                Return New SheetRange(mSheet, r, c, r, c)
            End Get
        End Property

        Public ReadOnly Property Row As Integer Implements Range.Row
            Get
                Return r1
            End Get
        End Property

        Public ReadOnly Property Column As Integer Implements Range.Column
            Get
                Return c1
            End Get
        End Property

        ''' <summary>Like Excel's, it overflows past 2^31 cells.</summary>
        Public ReadOnly Property Count As Integer Implements Range.Count
            Get
                Select Case mCountBy
                    Case "Rows" : Return r2 - r1 + 1
                    Case "Columns" : Return c2 - c1 + 1
                    Case Else : Return CInt(CLng(r2 - r1 + 1) * (c2 - c1 + 1))
                End Select
            End Get
        End Property

        Public ReadOnly Property Rows As SheetRange
            Get
                Return New SheetRange(mSheet, r1, c1, r2, c2, "Rows")
            End Get
        End Property

        Public ReadOnly Property Columns As SheetRange
            Get
                Return New SheetRange(mSheet, r1, c1, r2, c2, "Columns")
            End Get
        End Property

        Public Function [Select]() As Object Implements Range.Select
            mSheet.App.SelectedRange = New SheetRange(mSheet, r1, c1, r2, c2)
            Return True
        End Function

        ''' <summary>The first cell's value; Nothing when it is empty. Setting it fills every cell.</summary>
        Public Property Value As Object
            Get
                ' For a range of several cells Excel gives a two-dimensional array of values; this
                ' stub gives only the first cell's.
                Dim v As Object = Nothing
                mSheet.Values.TryGetValue(mSheet.Key(r1, c1), v)
                Return v
            End Get
            Set(ByVal v As Object)
                For Each cell As SheetRange In Me
                    If v Is Nothing OrElse v.Equals(String.Empty) Then
                        mSheet.Values.Remove(mSheet.Key(cell.r1, cell.c1))
                    Else
                        mSheet.Values(mSheet.Key(cell.r1, cell.c1)) = v
                    End If
                Next
            End Set
        End Property

        ''' <summary>
        ''' This is write-only here, whereas Excel's NumberFormat can also be read.
        ''' </summary>
        Public WriteOnly Property NumberFormat As Object
            Set(ByVal v As Object)
                For Each cell As SheetRange In Me
                    mSheet.Formats(mSheet.Key(cell.r1, cell.c1)) = v
                Next
            End Set
        End Property

        ''' <summary>The cells row by row, as Excel goes through a range.</summary>
        Public Iterator Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            For r As Integer = r1 To r2
                For c As Integer = c1 To c2
                    ' Only SheetRange cells work as arguments here. Excel's Range also takes an
                    ' A1-style address text, and there Cell2 is optional.
                    Yield New SheetRange(mSheet, r, c, r, c)
                Next
            Next
        End Function
    End Class

End Namespace
