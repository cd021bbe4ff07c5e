' Looks up geolocation data for an IPv4 address held as an unsigned 32-bit number (IPint) in
' comma-separated range files. The file is either streamed through TextFieldParser or queried as a
' text table through the Jet OLE DB provider. A lookup fills a geoData in stages: COUNTRY sets the
' country fields from a start/end range, BLOCK maps the address to a location ID, and CITY uses
' that ID for region, city, postal and coordinate fields, so BLOCK must run before CITY. Module
' fields are shared by all calls, including asynchronous ones finished by myquerymmCallback.
' carveBlockFile splits a large block file into numbered pieces.
Imports Microsoft.VisualBasic.FileIO
Imports System.IO
Imports System.Threading
Imports System.Runtime.Remoting.Messaging

Module modMaxMind

    ''' <summary>
    ''' One address and its lookup results; every field is text except IPint, which is the value
    ''' compared against the numeric range columns.
    ''' </summary>
    Friend Structure geoData
        Dim sIP As String
        Dim IPint As UInt32
        Dim locID As String
        Dim country As String
        Dim countryF As String
        Dim region As String
        Dim city As String
        Dim postalCode As String
        Dim latitude As String
        Dim longitude As String
        Dim metrocode As String
        Dim areacode As String
    End Structure

    ''' <summary>
    ''' Keyed by file path and holding the first numeric first-column value found in that file; Add
    ''' throws on a repeated path, so each path is recorded once and later attempts are caught and
    ''' dropped.
    ''' </summary>
    Friend dDictBlk As Dictionary(Of String, String) = New Dictionary(Of String, String)
    ''' <summary>
    ''' Nothing means no block match yet; once set, every BLOCK lookup stops without touching
    ''' s.locID until something outside this module sets it back to Nothing.
    ''' </summary>
    Friend g_sLocID As String = Nothing
    ''' <summary>
    ''' An Integer initialised with Nothing starts at 0; the callback lowers it with Interlocked so
    ''' concurrent callbacks do not lose decrements.
    ''' </summary>
    Friend g_iActiveMMDelegateCount As Integer = Nothing

    ' //execute async mehod call back
    Friend Sub myquerymmCallback(result As IAsyncResult)
        ' //cast the asynchronous delegate to the original type
        Dim ar As AsyncResult = CType(result, AsyncResult)
        ' AsyncDelegate is the delegate BeginInvoke was called on, so this cast only succeeds for
        ' calls started through myQueryMMDelegate.
        Dim myMMDelegate As myQueryMMDelegate = DirectCast(ar.AsyncDelegate, myQueryMMDelegate)

        ' //execute end invoke command
        Try
            ' EndInvoke takes the two ByRef parameters before the IAsyncResult; passing Nothing
            ' discards their final values, and any exception from the lookup is rethrown here.
            myMMDelegate.EndInvoke(Nothing, Nothing, result)
        Finally
            '// Done, and cleanup, also when the call failed; callbacks may run at the same time
            Interlocked.Decrement(g_iActiveMMDelegateCount)
        End Try
    End Sub

    ''' <summary>
    ''' Matches the signatures of queryMaxMind and oledbMaxMind, so either can be started with
    ''' BeginInvoke and finished in myquerymmCallback.
    ''' </summary>
    Delegate Sub myQueryMMDelegate(ByRef dbFile As String, ByVal dbType As String, ByRef s As geoData)

    ''' <summary>
    ''' Scans rows until one has a first field that parses as a number, then stores it under the
    ''' file path; e.g. a text header followed by a row starting 16777216 stores "16777216".
    ''' </summary>
    Friend Sub queryMaxMindBlk(ByRef dbFile As String)
        Using sFileStream As New FileStream(dbFile, FileMode.Open, FileAccess.Read)
            Using myParser As New TextFieldParser(sFileStream)
                myParser.TextFieldType = FieldType.Delimited
                myParser.SetDelimiters(",")
                While Not myParser.EndOfData
                    ' Per-row Try skips lines that ReadFields cannot parse and a failed Add, then
                    ' moves on to the next row.
                    Try
                        Dim currentRow As String() = myParser.ReadFields()
                        ' The literal 0 is passed where TryParse expects its out argument, so the
                        ' parsed value is thrown away and only success matters.
                        If (Double.TryParse(currentRow(0), 0)) Then
                            Call dDictBlk.Add(dbFile, currentRow(0))
                            Return
                        End If
                    Catch ex As Exception
                    End Try
                End While
                ' Reached only when no row had a numeric first field; the dictionary is left
                ' unchanged.
                Return
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Linear scan that stops at the first matching row; dbType picks the column layout, and an
    ''' unknown dbType reads the whole file without changing s.
    ''' </summary>
    Friend Sub queryMaxMind(ByRef dbFile As String, ByVal dbType As String, ByRef s As geoData)
        Using sFileStream As New FileStream(dbFile, FileMode.Open, FileAccess.Read)
            Using myParser As New TextFieldParser(sFileStream)
                myParser.TextFieldType = FieldType.Delimited
                myParser.SetDelimiters(",")
                While Not myParser.EndOfData
                    Try
                        Dim currentRow As String() = myParser.ReadFields()
                        Select Case dbType
                            Case "COUNTRY"
                                ' Inclusive range test on columns 2 and 3, e.g. IPint 100 matches
                                ' a row 50,150; a row whose bounds are not UInt32 text throws and
                                ' is skipped by the outer Catch.
                                If ((s.IPint >= Convert.ToUInt32(currentRow(2))) And (s.IPint <= Convert.ToUInt32(currentRow(3)))) Then
                                    s.country = currentRow(4)
                                    s.countryF = currentRow(5)
                                    Return
                                End If
                            Case "BLOCK"
                                Try
                                    ' When an earlier call already stored a location ID, the first
                                    ' row read returns at once and this call leaves s.locID as it
                                    ' was.
                                    If (g_sLocID Is Nothing) Then
                                        If ((s.IPint >= Convert.ToUInt32(currentRow(0))) And (s.IPint <= Convert.ToUInt32(currentRow(1)))) Then
                                            s.locID = currentRow(2)
                                            g_sLocID = currentRow(2)
                                            Return
                                        End If
                                    Else
                                        Return
                                    End If
                                Catch ex As Exception

                                End Try
                            Case "CITY"
                                ' Plain text equality, so "17" does not match "017".
                                If (s.locID = currentRow(0)) Then
                                    s.country = currentRow(1)
                                    s.region = currentRow(2)
                                    s.city = currentRow(3)
                                    s.postalCode = currentRow(4)
                                    s.latitude = currentRow(5)
                                    s.longitude = currentRow(6)
                                    s.metrocode = currentRow(7)
                                    s.areacode = currentRow(8)
                                    Return
                                End If
                        End Select
                    Catch ex As Exception
                    End Try
                End While
            End Using
        End Using
    End Sub

    Friend Sub carveBlockFile(dbfile As String)
        Dim iLines As Integer = IO.File.ReadAllLines(dbfile).Length
        ' Pieces go into a blockfiles folder next to the source file.
        If Not (Directory.Exists(Path.GetDirectoryName(dbfile) & "\blockfiles")) Then
            Call Directory.CreateDirectory(Path.GetDirectoryName(dbfile) & "\blockfiles")
        End If
        Using sRead As New StreamReader(dbfile)
            Dim iCount As Integer = Nothing
            While sRead.EndOfStream = False
                Dim jCount As Integer = Nothing
                ' Pieces are named like name_0001.ext, numbered from 1 with four-digit padding; an
                ' existing file of the same name is overwritten.
                Using sWrite As New StreamWriter(Path.GetDirectoryName(dbfile) & "\blockfiles\" & System.IO.Path.GetFileNameWithoutExtension(dbfile) & "_" & Interlocked.Increment(iCount).ToString("D4") & System.IO.Path.GetExtension(dbfile))
                    sWrite.AutoFlush = True
                    While sRead.EndOfStream = False
                        ' The test runs before ReadLine, so the line that ends a piece is not
                        ' consumed and starts the next one; jCount = 1 forces one line per piece
                        ' when the limit is 1 or less.
                        If Interlocked.Increment(jCount) < (iLines / 3) OrElse jCount = 1 Then
                            sWrite.WriteLine(sRead.ReadLine)
                        Else
                            Exit While
                        End If
                    End While
                End Using
            End While
        End Using

        ' //garbage collection
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

    ''' <summary>
    ''' Uses the Jet text driver: the folder is the data source and the file name is the table.
    ''' HDR=No names columns F1, F2 and returns any header row as data. Errors from opening, reading
    ''' or a duplicate key are all swallowed.
    ''' </summary>
    Friend Sub oledbMaxMindBlk(ByRef dbFile As String)
        Dim sDBDir As String = Path.GetDirectoryName(dbFile) & "\"
        Dim sDBFilename As String = Path.GetFileName(dbFile)
        Try
            ' // construct a connection string using our directory
            Dim sConnString As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sDBDir & ";" & _
             "Extended Properties=""Text;HDR=No;FMT=Delimited"""
            Dim sConn As OleDb.OleDbConnection = New OleDb.OleDbConnection(sConnString)
            Try
                ' // construct a sql statement to execute against the file
                Dim sSQL As String = ("SELECT TOP 3 * FROM " & sDBFilename)
                Dim sSQLCmd As OleDb.OleDbCommand = New OleDb.OleDbCommand(sSQL, sConn)
                sConn.Open()
                ' // Execute the SQL command to retrieve a result set (aka: datareader)
                Dim sResults As OleDb.OleDbDataReader = sSQLCmd.ExecuteReader()
                If (sResults.HasRows) Then
                    While sResults.Read()
                        ' TOP 3 limits the search, so the numeric value must be in one of the
                        ' first three rows.
                        If (Double.TryParse(sResults(0).ToString, 0)) Then
                            Call dDictBlk.Add(dbFile, sResults(0).ToString)
                            Exit While
                        End If
                    End While
                End If
                sResults.Close()
            Catch ex As Exception
            End Try
            sConn.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The SQL filter narrows the rows and the loop rechecks each match in code. Errors in BLOCK
    ''' are swallowed, while COUNTRY and CITY errors reach the caller, or EndInvoke when run
    ''' asynchronously.
    ''' </summary>
    Friend Sub oledbMaxMind(ByRef dbFile As String, ByVal dbType As String, ByRef s As geoData)
        Dim sDBDir As String = Path.GetDirectoryName(dbFile) & "\"
        Dim sDBFilename As String = Path.GetFileName(dbFile)
        ' // construct a connection string using our directory
        Dim sConnString As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sDBDir & ";" & _
         "Extended Properties=""Text;HDR=No;FMT=Delimited"""
        Using sConn As OleDb.OleDbConnection = New OleDb.OleDbConnection(sConnString)

            Select Case dbType
                Case "COUNTRY"
                    ' // construct a sql statement to execute against the file
                    Dim sSQL As String = ("SELECT * FROM " & sDBFilename & " WHERE ? BETWEEN F3 AND F4")
                    Dim sSQLCmd As OleDb.OleDbCommand = New OleDb.OleDbCommand(sSQL, sConn)
                    ' The address is compared as a number with the numeric start and end columns.
                    sSQLCmd.Parameters.AddWithValue("?", CDbl(s.IPint))
                    sConn.Open()
                    ' // Execute the SQL command to retrieve a result set (aka: datareader)
                    Dim sResults As OleDb.OleDbDataReader = sSQLCmd.ExecuteReader()
                    If (sResults.HasRows) Then
                        While sResults.Read()
                            If ((s.IPint >= Convert.ToUInt32(sResults(2).ToString)) And (s.IPint <= Convert.ToUInt32(sResults(3).ToString))) Then
                                s.country = sResults(4).ToString
                                s.countryF = sResults(5).ToString
                                Exit While
                            End If
                        End While
                    End If
                    sResults.Close()
                Case "BLOCK"
                    Try
                        ' // construct a sql statement to execute against the file
                        Dim sSQL As String = ("SELECT * FROM " & sDBFilename & " WHERE ? BETWEEN F1 AND F2")
                        Dim sSQLCmd As OleDb.OleDbCommand = New OleDb.OleDbCommand(sSQL, sConn)
                        sSQLCmd.Parameters.AddWithValue("?", CDbl(s.IPint))
                        sConn.Open()
                        ' // Execute the SQL command to retrieve a result set (aka: datareader)
                        Dim sResults As OleDb.OleDbDataReader = sSQLCmd.ExecuteReader()
                        If (sResults.HasRows) Then
                            While sResults.Read()
                                ' A location ID stored by an earlier call makes the loop exit on
                                ' the first returned row without setting s.locID.
                                If (g_sLocID Is Nothing) Then
                                    If ((s.IPint >= Convert.ToUInt32(sResults(0).ToString)) And (s.IPint <= Convert.ToUInt32(sResults(1).ToString))) Then
                                        g_sLocID = sResults(2).ToString
                                        s.locID = sResults(2).ToString
                                        Exit While
                                    End If
                                Else
                                    Exit While
                                End If
                            End While
                        End If
                        sResults.Close()
                    Catch ex As Exception

                    End Try
                Case "CITY"
                    ' // construct a sql statement to execute against the file
                    Dim sSQL As String = ("SELECT * FROM " & sDBFilename & " WHERE F1 LIKE ?")
                    Dim sSQLCmd As OleDb.OleDbCommand = New OleDb.OleDbCommand(sSQL, sConn)
                    ' An empty string stands in when no location ID has been found, so the
                    ' parameter always has a value.
                    sSQLCmd.Parameters.AddWithValue("?", If(s.locID, String.Empty))
                    sConn.Open()
                    ' // Execute the SQL command to retrieve a result set (aka: datareader)
                    Dim sResults As OleDb.OleDbDataReader = sSQLCmd.ExecuteReader()
                    If (sResults.HasRows) Then
                        While sResults.Read()
                            ' Compares as numbers, so "017" matches "17" here; an empty or
                            ' non-numeric locID makes Convert.ToInt32 throw, and the error leaves
                            ' this method.
                            If (Convert.ToInt32(s.locID) = Convert.ToInt32(sResults(0).ToString)) Then
                                s.country = sResults(1).ToString
                                s.region = sResults(2).ToString
                                s.city = sResults(3).ToString
                                s.postalCode = sResults(4).ToString
                                s.latitude = sResults(5).ToString
                                s.longitude = sResults(6).ToString
                                s.metrocode = sResults(7).ToString
                                s.areacode = sResults(8).ToString
                                Exit While
                            End If
                        End While
                    End If
                    sResults.Close()
            End Select
            sConn.Close()
        End Using
    End Sub
End Module
