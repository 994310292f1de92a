Imports System.Data.OleDb

''' <summary>
''' Wraps an OleDb adapter and a DataSet in a cursor-style record set. An Open method fills table 0
''' from a SQL string, and the index field is the current-row cursor moved by the Move and Find
''' methods. The default FieldValue properties read and write the current row, and Update pushes
''' edits back through command-builder commands. Most failures show a message box and return False
''' instead of throwing, so callers must check return values.
''' </summary>
Public Class msRecordSet
    Private conn As OleDbConnection
    Private dadapter As OleDbDataAdapter
    Private cmdbld As OleDbCommandBuilder
    Private select_command As OleDbCommand
    Private insert_command As OleDbCommand
    Private delete_command As OleDbCommand
    Private update_command As OleDbCommand
    ''' <summary>
    ''' Each Open or Requery call replaces dset and dtable with new objects, so references that
    ''' callers hold to the old ones go stale after a reload.
    ''' </summary>
    Public dset As DataSet
    Public dtable As DataTable
    Private drow As DataRow
    ''' <summary>
    ''' Zero-based position of the current row in table 0. It is -1 after loading an empty result,
    ''' and it may move past either end, which BOF and EOF report.
    ''' </summary>
    Private index As Long
    ''' <summary>
    ''' True between AddNew and Update. While set, FieldValue writes go to the detached drow instead
    ''' of the row at index.
    ''' </summary>
    Private newRow As Boolean
    ''' <summary>
    ''' Shared by all four Find methods and read by NoMatch, so it always reflects the most recent
    ''' search.
    ''' </summary>
    Private found As Boolean
    Private SQLQuery As String
    Private foundrecords_counter As Long
    ''' <summary>
    ''' False while a fill is running and left False if Fill throws; IsLoadingFinnished exposes it.
    ''' </summary>
    Private operation_finished As Boolean = False
    Private ConOnBool As Boolean = False
    Private NowConStr As String
    ''' <summary>
    ''' Creates a connection with no connection string, so Connection must be called before any Open
    ''' method. Until a load runs, dset has no tables and members that read Tables(0) will fail.
    ''' </summary>
    Public Sub New()
        Try
            conn = New OleDbConnection
            dadapter = New OleDbDataAdapter
            dset = New DataSet
            index = 0
            newRow = False
            foundrecords_counter = 0
        Catch ex As Exception
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
        End Try
    End Sub
    ''' <summary>
    ''' Stores the connection string but loads nothing; an Open method must run before the cursor
    ''' members can be used.
    ''' </summary>
    Public Sub New(ByVal constr As String)
        Try
            conn = New OleDbConnection(constr)
            dadapter = New OleDbDataAdapter
            dset = New DataSet
            index = 0
            newRow = False
            foundrecords_counter = 0
        Catch ex As Exception
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
        End Try
    End Sub
    ''' <summary>
    ''' Connects and loads immediately. On error the message box is shown and the object is still
    ''' constructed with only some fields set, so callers should check IsLoadingFinnished or
    ''' RecordsCount.
    ''' </summary>
    Public Sub New(ByVal constr As String, ByVal SQLstr As String)
        Try
            conn = New OleDbConnection(constr)
            SQLQuery = SQLstr
            operation_finished = False
            dadapter = New OleDbDataAdapter(SQLQuery, conn)
            ' AddWithKey brings primary-key information into the table, which the command builder
            ' in Update needs to generate UPDATE and DELETE commands.
            dadapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            ' Passthrough keeps source column names unchanged, so FieldValue takes the names
            ' exactly as the query returns them.
            dadapter.MissingMappingAction = MissingMappingAction.Passthrough
            dset = New DataSet
            dtable = New DataTable
            ' Tables.Add returns the new table, so the DataTable created on the previous line is
            ' discarded and dtable ends up as dset.Tables(0).
            dtable = dset.Tables.Add("Table")
            ' Fill opens the connection itself when it is closed and closes it again afterwards,
            ' which is why no explicit Open call appears anywhere.
            dadapter.Fill(dset, "Table")
            operation_finished = True
            ' An empty result sets index to -1 so that BOF is true; otherwise the cursor starts on
            ' the first row.
            If dset.Tables(0).Rows.Count = 0 Then
                index = -1
            Else
                index = 0
            End If
            newRow = False
            foundrecords_counter = 0
        Catch ex As Exception
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
        End Try
    End Sub
    ''' <summary>
    ''' Only delegates to CloseRecordSet. The class does not declare IDisposable, so a Using block
    ''' will not call this.
    ''' </summary>
    Public Sub Dispose()
        CloseRecordSet()
    End Sub
    ''' <summary>
    ''' Closes the connection first if it is open, because ConnectionString can only be changed on a
    ''' closed connection. It returns True without opening, so whether the server is reachable only
    ''' shows up at the next fill.
    ''' </summary>
    Public Function Connection(ByVal constr As String) As Boolean
        Try
            If conn.State <> ConnectionState.Closed Then
                CloseRecordSet()
            End If

            conn.ConnectionString = constr

            Connection = True
        Catch ex As Exception
            ' This matches the exact provider message text to show a network-troubleshooting
            ' message. Any other wording, including the same error in another language, goes to
            ' the generic branch.
            If ex.Message = "[DBNETLIB][ConnectionOpen (Connect()).]SQL Server가 없거나 액세스할 수 없습니다." Then
                MsgBox("WELVIREL 서버 접속이 불안정합니다. 인터넷 회선점검 및 보안설정 및 윈도우 방화벽, 공유기 방화벽 및 인터넷 회사에서 제한이 없는지 확인하세요.", MsgBoxStyle.Critical, "WELVIREL Server Not Connect")
            Else
                MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
            End If
            Connection = False
        End Try

    End Function
    ''' <summary>
    ''' Same as OpenRecordSet but names the filled table. TableName is ByRef but never assigned, so
    ''' the caller's variable is unchanged. Because dset is new, Tables(0) is still this table for
    ''' the cursor members.
    ''' </summary>
    Public Function OpenRecordSetNew(ByVal SQLstr As String, Optional ByRef TableName As String = "Table") As Boolean
        Try
            SQLQuery = SQLstr
            operation_finished = False

            dadapter = New OleDbDataAdapter(SQLQuery, conn)
            dadapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            dadapter.MissingMappingAction = MissingMappingAction.Passthrough
            ' AcceptChangesDuringFill leaves loaded rows Unchanged, so Update sends only later
            ' edits. AcceptChangesDuringUpdate marks rows Unchanged after a successful save, so a
            ' second Update does not resend them.
            dadapter.AcceptChangesDuringUpdate = True
            dadapter.AcceptChangesDuringFill = True
            dset = New DataSet
            dtable = New DataTable
            dtable = dset.Tables.Add(TableName)
            dadapter.Fill(dset, TableName)
            operation_finished = True
            If dset.Tables(0).Rows.Count = 0 Then
                index = -1
            Else
                index = 0
            End If
            newRow = False
            foundrecords_counter = 0

            OpenRecordSetNew = True

        Catch ex As Exception
            If ex.Message = "[DBNETLIB][ConnectionOpen (Connect()).]SQL Server가 없거나 액세스할 수 없습니다." Then
                MsgBox("WELVIREL 서버 접속이 불안정합니다. 인터넷 회선점검 및 보안설정 및 윈도우 방화벽, 공유기 방화벽 및 인터넷 회사에서 제한이 없는지 확인하세요.", MsgBoxStyle.Critical, "WELVIREL Server Not Connect")
            Else
                MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
            End If
            OpenRecordSetNew = False
        End Try
    End Function

    ''' <summary>
    ''' Blank or whitespace-only SQL returns False without touching the connection. Otherwise it
    ''' points the connection at a fixed database on WinServerIP, loads, and closes at once. The
    ''' return value only tells whether the query loaded.
    ''' </summary>
    Public Function OpenOneShot(SQLstr As String) As Boolean
        OpenOneShot = False

        If Trim(SQLstr) = "" Then Exit Function

        ' The result of Connection is ignored. If it fails, OpenRecordSet still runs and reports
        ' its own error.
        Connection("DATABASE=engcamp;SERVER=" & WinServerIP & ";user id=YOUR_USER;password=YOUR_PASSWORD;port=3306;charset=utf8;Allow Zero Datetime=True;")

        OpenOneShot = OpenRecordSet(SQLstr)

        CloseRecordSet()
    End Function

    ''' <summary>
    ''' Points the connection at another fixed database and loads. Unlike OpenOneShot, it does not
    ''' close afterwards, so the cursor members and Update stay usable. It does not check for blank
    ''' SQL.
    ''' </summary>
    Public Function OpenAutoSQl(SQLstr As String) As Boolean
        Connection("PROVIDER=SQLOLEDB;server=" & WinServerIP & ";database=fsboard;uid=YOUR_USER;pwd=YOUR_PASSWORD;")
        OpenAutoSQl = OpenRecordSet(SQLstr)

    End Function
    ''' <summary>
    ''' Main loader. It stores the SQL for Requery, builds a fresh adapter bound to conn, and
    ''' replaces dset and dtable with a new table named "Table". It also resets the cursor, the
    ''' pending-new-row flag and the found count.
    ''' </summary>
    Public Function OpenRecordSet(ByVal SQLstr As String) As Boolean
        Try
            SQLQuery = SQLstr
            operation_finished = False

            dadapter = New OleDbDataAdapter(SQLQuery, conn)
            dadapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            dadapter.MissingMappingAction = MissingMappingAction.Passthrough
            dadapter.AcceptChangesDuringUpdate = True
            dadapter.AcceptChangesDuringFill = True
            dset = New DataSet
            dtable = New DataTable
            dtable = dset.Tables.Add("Table")
            dadapter.Fill(dset, "Table")
            operation_finished = True
            If dset.Tables(0).Rows.Count = 0 Then
                index = -1
            Else
                index = 0
            End If
            newRow = False
            foundrecords_counter = 0

            OpenRecordSet = True

        Catch ex As Exception
            If ex.Message = "[DBNETLIB][ConnectionOpen (Connect()).]SQL Server가 없거나 액세스할 수 없습니다." Then
                MsgBox("WELVIREL 서버 접속이 불안정합니다. 인터넷 회선점검 및 보안설정 및 윈도우 방화벽, 공유기 방화벽 및 인터넷 회사에서 제한이 없는지 확인하세요.", MsgBoxStyle.Critical, "WELVIREL Server Not Connect")
            Else
                MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
            End If
            OpenRecordSet = False
        End Try
    End Function
    ''' <summary>
    ''' Fills without naming a table, so the adapter creates its own table names. The cursor members
    ''' use Tables(0) only, so only the first result set is reachable through them. dtable is not
    ''' reassigned here and still refers to the previous load's table.
    ''' </summary>
    Public Function OpenRecordSetTT(ByVal SQLstr As String) As Boolean
        Try
            SQLQuery = SQLstr
            operation_finished = False

            dadapter = New OleDbDataAdapter(SQLQuery, conn)
            dadapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            dadapter.MissingMappingAction = MissingMappingAction.Passthrough
            dadapter.AcceptChangesDuringUpdate = True
            dadapter.AcceptChangesDuringFill = True
            dset = New DataSet

            dadapter.Fill(dset)
            operation_finished = True
            If dset.Tables(0).Rows.Count = 0 Then
                index = -1
            Else
                index = 0
            End If
            newRow = False
            foundrecords_counter = 0

            OpenRecordSetTT = True

        Catch ex As Exception
            If ex.Message = "[DBNETLIB][ConnectionOpen (Connect()).]SQL Server가 없거나 액세스할 수 없습니다." Then
                MsgBox("WELVIREL 서버 접속이 불안정합니다. 인터넷 회선점검 및 보안설정 및 윈도우 방화벽, 공유기 방화벽 및 인터넷 회사에서 제한이 없는지 확인하세요.", MsgBoxStyle.Critical, "WELVIREL Server Not Connect")
            Else
                MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
            End If
            OpenRecordSetTT = False
        End Try
    End Function
    ''' <summary>
    ''' Any exception is swallowed, so a repeated call or a call on a partly built object shows
    ''' nothing to the user.
    ''' </summary>
    Public Sub CloseRecordSet()
        Try
            If conn.State <> ConnectionState.Closed Then conn.Close()
            If Not conn Is Nothing Then conn.Dispose()
            ' The colon puts both calls inside the single-line If, so dset is disposed only when
            ' dtable is set.
            If Not dtable Is Nothing Then dtable.Dispose() : dset.Dispose()
            If Not dadapter Is Nothing Then dadapter.Dispose()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' None of the Move methods check bounds; callers test BOF and EOF. On an empty table MoveFirst
    ''' gives 0, and EOF is then true because 0 &gt; -1.
    ''' </summary>
    Public Sub MoveFirst()
        index = 0
    End Sub
    ''' <summary>
    ''' On an empty table this gives -1, so BOF is true.
    ''' </summary>
    Public Sub MoveLast()
        Try
            index = dset.Tables(0).Rows.Count - 1
        Catch ex As Exception
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
        End Try
    End Sub
    ''' <summary>
    ''' Example: with 3 rows and index 2, MoveNext gives 3 and EOF becomes true.
    ''' </summary>
    Public Sub MoveNext()
        index += 1
    End Sub
    Public Sub MovePrevious()
        index -= 1
    End Sub
    ''' <summary>
    ''' Creates a detached row with table 0's schema; it is not in the table until Update adds it.
    ''' The FieldValue getters still read the row at index, so values set on the new row cannot be
    ''' read back before Update.
    ''' </summary>
    Public Sub AddNew()
        Try
            drow = dset.Tables(0).NewRow
            newRow = True
        Catch ex As Exception
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
        End Try
    End Sub
    ''' <summary>
    ''' Appends any pending new row, rebuilds the commands and writes all changes of table 0. On
    ''' failure, RejectChanges discards every unsaved edit in the DataSet, including the row just
    ''' added, so the caller must redo the edits.
    ''' </summary>
    Public Function Update() As Boolean
        Try
            Update = True
            If newRow = True Then
                ' The added row goes at the end of the table, and index is not moved to it.
                dset.Tables(0).Rows.Add(drow)
                newRow = False
            End If
            ' The command builder derives its commands from the adapter's select command. This
            ' requires a single-table query whose result includes a primary key.
            cmdbld = New OleDbCommandBuilder(dadapter)
            dadapter.UpdateCommand = cmdbld.GetUpdateCommand 'create an update command object
            dadapter.DeleteCommand = cmdbld.GetDeleteCommand 'create a delete command object
            dadapter.InsertCommand = cmdbld.GetInsertCommand 'create an insert command object
            dadapter.Update(dset.Tables(0))

        Catch ex As Exception
            Update = False
            If dset.HasChanges Then
                dset.RejectChanges()
            End If
            MsgBox("서버 저장이 실패했습니다. 잠시후 다시 시도하세요." & vbCrLf & ex.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
        End Try

    End Function
    ''' <summary>
    ''' Scans from row 0 for the first row whose column equals criteria, where a criteria of Nothing
    ''' matches DBNull. If nothing matches, index is left at the row count, so EOF is true. On a
    ''' match it then counts all matches with repeated FindNext calls and restores index.
    ''' </summary>
    Public Sub FindFirst(ByVal columnName As String, ByVal criteria As Object)
        Try
            found = False
            index = 0
            Do While found = False And index < dset.Tables(0).Rows.Count
                If criteria Is Nothing Then
                    ' support search for "Null"
                    If IsDBNull(dset.Tables(0).Rows(index)(columnName)) Then
                        found = True
                    Else
                        index += 1
                    End If
                Else
                    ' search for row with matching criteria
                    ' Check for DBNull column value before comparison
                    ' to avoid "<>"" comparison >> then continue with the next row in the recordset
                    If IsDBNull(dset.Tables(0).Rows(index)(columnName)) Then
                        index += 1
                    Else
                        ' column value NOT DBNull. So the comparison is allowed.
                        If dset.Tables(0).Rows(index)(columnName) = criteria Then
                            found = True
                        Else
                            index += 1
                        End If
                    End If
                End If
            Loop
            If found = True Then
                ' get total number of rows that match the search criteria
                foundrecords_counter = 0
                Dim tmpIndex As Long
                tmpIndex = index
                ' Example: matches at rows 1 and 4 of 6. index is 1 and the count becomes 1;
                ' FindNext finds row 4 and the count becomes 2; FindNext then runs to index 6 with
                ' found False and the loop ends. index is restored to 1.
                Do Until NoMatch
                    foundrecords_counter += 1
                    FindNext(columnName, criteria)
                Loop
                index = tmpIndex
                ' The counting loop always ends with found False, so it is set back to True here
                ' for NoMatch.
                found = True
            Else
                foundrecords_counter = 0
            End If
        Catch ex As Exception
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
        End Try
    End Sub
    ''' <summary>
    ''' Mirror of FindFirst that scans backward from the last row. If nothing matches, index ends at
    ''' -1 and BOF is true; the count is gathered with FindPrevious.
    ''' </summary>
    Public Sub FindLast(ByVal columnName As String, ByVal criteria As Object)
        Try
            found = False
            index = dset.Tables(0).Rows.Count - 1
            Do While found = False And index > -1
                If criteria Is Nothing Then
                    ' support search for "Null"
                    If IsDBNull(dset.Tables(0).Rows(index)(columnName)) Then
                        found = True
                    Else
                        index -= 1
                    End If
                Else
                    ' search for row with matching criteria
                    ' Check for DBNull column value before comparison
                    ' to avoid "<>"" comparison >> then continue with the next row in the recordset
                    If IsDBNull(dset.Tables(0).Rows(index)(columnName)) Then
                        index -= 1
                    Else
                        ' column value NOT DBNull. So the comparison is allowed.
                        If dset.Tables(0).Rows(index)(columnName) = criteria Then
                            found = True
                        Else
                            index -= 1
                        End If
                    End If
                End If
            Loop
            If found = True Then
                ' get total number of rows that match the search criteria
                foundrecords_counter = 0
                Dim tmpIndex As Long
                tmpIndex = index
                Do Until NoMatch
                    foundrecords_counter += 1
                    FindPrevious(columnName, criteria)
                Loop
                index = tmpIndex
                found = True
            Else
                foundrecords_counter = 0
            End If
        Catch ex As Exception
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
        End Try
    End Sub
    ''' <summary>
    ''' Steps back one row before testing, so the current row is not matched again. If nothing
    ''' matches, index ends at -1 and NoMatch is true. RecordsFound is not updated.
    ''' </summary>
    Public Sub FindPrevious(ByVal columnName As String, ByVal criteria As Object)
        Try
            index -= 1
            found = False
            Do While found = False And index > -1
                If criteria Is Nothing Then
                    ' support search for "Null"
                    If IsDBNull(dset.Tables(0).Rows(index)(columnName)) Then
                        found = True
                    Else
                        index -= 1
                    End If
                Else
                    ' search for row with matching criteria
                    ' Check for DBNull column value before comparison
                    ' to avoid "<>"" comparison >> then continue with the next row in the recordset
                    If IsDBNull(dset.Tables(0).Rows(index)(columnName)) Then
                        index -= 1
                    Else
                        ' column value NOT DBNull. So the comparison is allowed.
                        If dset.Tables(0).Rows(index)(columnName) = criteria Then
                            found = True
                        Else
                            index -= 1
                        End If
                    End If
                End If
            Loop
        Catch ex As Exception
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
        End Try
    End Sub
    ''' <summary>
    ''' Forward counterpart of FindPrevious. If nothing matches, index ends at the row count and EOF
    ''' is true.
    ''' </summary>
    Public Sub FindNext(ByVal columnName As String, ByVal criteria As Object)
        Try
            ' set index to next record before start of search
            index += 1
            found = False
            Do While found = False And index < dset.Tables(0).Rows.Count
                If criteria Is Nothing Then
                    ' support search for "Null"
                    If IsDBNull(dset.Tables(0).Rows(index)(columnName)) Then
                        found = True
                    Else
                        index += 1
                    End If
                Else
                    ' search for row with matching criteria
                    ' Check for DBNull column value before comparison
                    ' to avoid "<>"" comparison >> then continue with the next row in the recordset
                    If IsDBNull(dset.Tables(0).Rows(index)(columnName)) Then
                        index += 1
                    Else
                        ' column value NOT DBNull. So the comparison is allowed.
                        If dset.Tables(0).Rows(index)(columnName) = criteria Then
                            found = True
                        Else
                            index += 1
                        End If
                    End If
                End If
            Loop
        Catch ex As Exception
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
        End Try
    End Sub
    ''' <summary>
    ''' Reloads using the stored SQLQuery and always names the table "Table", even when the last
    ''' load used OpenRecordSetNew with another name.
    ''' </summary>
    Public Function Requery() As Boolean
        Try
            operation_finished = False
            dadapter = New OleDbDataAdapter(SQLQuery, conn)
            dadapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            dadapter.MissingMappingAction = MissingMappingAction.Passthrough
            dset = New DataSet
            dtable = dset.Tables.Add("Table")
            dadapter.Fill(dset, "Table")
            operation_finished = True
            If dset.Tables(0).Rows.Count = 0 Then
                index = -1
            Else
                index = 0
            End If
            newRow = False
            foundrecords_counter = 0

            Requery = True

        Catch ex As Exception
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
            Requery = False
        End Try
    End Function
    ''' <summary>
    ''' Same as OpenRecordSet, but failures get only the generic message box, without the
    ''' network-specific text.
    ''' </summary>
    Public Function Requery(ByVal SQLstr As String) As Boolean
        Try
            SQLQuery = SQLstr
            operation_finished = False
            dadapter = New OleDbDataAdapter(SQLQuery, conn)
            dadapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            dadapter.MissingMappingAction = MissingMappingAction.Passthrough
            dset = New DataSet
            dtable = dset.Tables.Add("Table")
            dadapter.Fill(dset, "Table")
            operation_finished = True
            If dset.Tables(0).Rows.Count = 0 Then
                index = -1
            Else
                index = 0
            End If
            newRow = False
            foundrecords_counter = 0

            Requery = True
        Catch ex As Exception
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
            Requery = False
        End Try
    End Function
    ''' <summary>
    ''' Reflects only the last Find call. Moves and loads do not reset found, so NoMatch keeps
    ''' reporting an old search until the next Find.
    ''' </summary>
    Public ReadOnly Property NoMatch() As Boolean
        Get
            If found = True Then
                NoMatch = False
            Else
                NoMatch = True
            End If
        End Get
    End Property
    ''' <summary>
    ''' Typed as Object. The setter converts the value to Long, so a non-numeric value throws, and
    ''' no bounds check is done.
    ''' </summary>
    Public Property AbsolutePosition() As Object
        Get
            AbsolutePosition = index
        End Get
        Set(ByVal Value As Object)
            index = Value
        End Set
    End Property
    ''' <summary>
    ''' Only a negative index counts as BOF; EOF covers running past the last row.
    ''' </summary>
    Public ReadOnly Property BOF() As Boolean
        Get
            If index < 0 Then
                BOF = True
            Else
                BOF = False
            End If
        End Get
    End Property
    Public ReadOnly Property EOF() As Boolean
        Get
            If index > dset.Tables(0).Rows.Count - 1 Then
                EOF = True
            Else
                EOF = False
            End If
        End Get
    End Property
    ''' <summary>
    ''' An out-of-range index or an unknown column returns Nothing, while a database null returns
    ''' DBNull.Value, so callers can tell the two apart. During AddNew the setter writes to the
    ''' detached row instead.
    ''' </summary>
    Default Public Property FieldValue(ByVal columnName As String) As Object
        Get
            Try
                FieldValue = dset.Tables(0).Rows(index)(columnName)
            Catch ex As Exception
                FieldValue = Nothing
            End Try
        End Get
        Set(ByVal Value As Object)
            Try
                If newRow = True Then
                    drow(columnName) = Value
                Else
                    dset.Tables(0).Rows(index)(columnName) = Value
                End If
            Catch ex As Exception
                MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Ordinal counterpart of the name-based indexer, with the same Nothing and DBNull behaviour
    ''' and the same AddNew redirection.
    ''' </summary>
    Default Public Property FieldValue(ByVal columnIndex As Integer) As Object
        Get
            Try
                FieldValue = dset.Tables(0).Rows(index)(columnIndex)
            Catch ex As Exception
                FieldValue = Nothing
            End Try
        End Get
        Set(ByVal Value As Object)
            Try
                If newRow = True Then
                    drow(columnIndex) = Value
                Else
                    dset.Tables(0).Rows(index)(columnIndex) = Value
                End If
            Catch ex As Exception
                MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Set only by FindFirst and FindLast; every load resets it to 0.
    ''' </summary>
    Public ReadOnly Property RecordsFound() As Long
        Get
            RecordsFound = foundrecords_counter
        End Get
    End Property
    Public ReadOnly Property RecordsCount() As Long
        Get
            RecordsCount = dset.Tables(0).Rows.Count
        End Get
    End Property
    ''' <summary>
    ''' Stays False while a fill runs and after a fill that threw.
    ''' </summary>
    Public ReadOnly Property IsLoadingFinnished() As Boolean
        Get
            IsLoadingFinnished = operation_finished
        End Get
    End Property
    Public ReadOnly Property Fields() As DataColumnCollection
        Get
            Return dset.Tables(0).Columns
        End Get
    End Property
    ''' <summary>
    ''' Builds a "column = value" fragment from the row's value in that column. {0} uses the
    ''' DataColumn's ToString text, normally its name. TypeString picks the quoted form through
    ''' DbNT; otherwise the value goes unquoted through DbVal.
    ''' </summary>
    Public Function GetWhereSqlStr(ColumnName As DataColumn, Dtr As DataRow, Optional TypeString As Boolean = False) As String
        If TypeString Then
            GetWhereSqlStr = String.Format("{0} = '{1}'", ColumnName, DbNT(Dtr.Item(ColumnName)))
        Else
            GetWhereSqlStr = String.Format("{0} = {1}", ColumnName, DbVal(Dtr.Item(ColumnName)))
        End If
    End Function
    ''' <summary>
    ''' Builds a full UPDATE statement from every column of the row except those named id or idx, in
    ''' any letter case. The form of each value is chosen from its runtime type, so a DBNull value
    ''' falls into the DbVal branch. If the row has only id or idx columns, the Set part is empty.
    ''' </summary>
    Public Function UpdateSqlMake(TableName As String, dtr As DataRow, WhereStr As String) As String
        Dim ColumnStr As String = ""
        Dim i As Integer

        For i = 0 To dtr.Table.Columns.Count - 1
            If LCase(dtr.Table.Columns.Item(i).ColumnName) = "id" Or LCase(dtr.Table.Columns.Item(i).ColumnName) = "idx" Then Continue For
            If ColumnStr <> "" Then
                ColumnStr &= ", "
            End If
            If dtr.Item(i).GetType = GetType(String) Then
                ColumnStr &= String.Format("{0} = '{1}'", dtr.Table.Columns.Item(i).ColumnName, DbNT(dtr.Item(dtr.Table.Columns.Item(i).ColumnName)))
            ElseIf dtr.Item(i).GetType = GetType(Date) Then
                ' ToShortDateString follows the current culture, so the date text sent to the
                ' server depends on the machine's regional settings. The time is always in 24-hour
                ' form.
                ColumnStr &= String.Format("{0} = CAST('{1}' AS datetime)", dtr.Table.Columns.Item(i).ColumnName, CDate(dtr.Item(dtr.Table.Columns.Item(i).ColumnName)).ToShortDateString & " " & CDate(dtr.Item(dtr.Table.Columns.Item(i).ColumnName)).ToString("HH:mm:ss"))
            Else
                ColumnStr &= String.Format("{0} = {1}", dtr.Table.Columns.Item(i).ColumnName, DbVal(dtr.Item(dtr.Table.Columns.Item(i).ColumnName)))
            End If
        Next

        ' Example: table member, columns id, name and level, with WhereStr "id = 7". The result is
        ' "Update member Set name = '…', level = … Where id = 7", with the values taken from the
        ' DbNT and DbVal output.
        UpdateSqlMake = String.Format("Update {0} Set {1} Where {2}", TableName, ColumnStr, WhereStr)
    End Function
    ''' <summary>
    ''' Accumulates a SET list built by UpdateDatarow and InPutUpdateList until GetUpdateSqlAll
    ''' takes it. There is one pending list per instance, shared by every caller.
    ''' </summary>
    Dim UpSqlTotal As String = ""
    ''' <summary>
    ''' Writes the value into the row and records the same assignment in the pending SET list, so
    ''' the row and the generated SQL stay in step.
    ''' </summary>
    Public Sub UpdateDatarow(ColumnName As String, inValue As Object, ByRef Dtr As DataRow)
        Dtr.Item(ColumnName) = inValue

        InPutUpdateList(ColumnName, inValue)
    End Sub
    Public Sub InPutUpdateList(ColumnName As String, NValue As Object)
        ' Parsed as (NValue Is DBNull.Value) = False, so DBNull values are skipped: the row
        ' changes but no assignment is appended. Nothing is not DBNull and goes to the DbVal
        ' branch.
        If NValue Is DBNull.Value = False Then
            If UpSqlTotal <> "" Then
                UpSqlTotal &= ", "
            End If

            If TypeOf NValue Is String Then
                UpSqlTotal &= String.Format("{0} = '{1}'", ColumnName, DbNT(NValue))
            ElseIf TypeOf NValue Is Date Then
                ' Uses the same culture-dependent date text as UpdateSqlMake.
                UpSqlTotal &= String.Format("{0} = CAST('{1}' AS datetime)", ColumnName, CDate(NValue).ToShortDateString & " " & CDate(NValue).ToString("HH:mm:ss"))
            Else
                UpSqlTotal &= String.Format("{0} = {1}", ColumnName, DbVal(NValue))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns the pending list and clears it, so a second call returns an empty string. Example:
    ''' after UpdateDatarow("level", 3, r) and UpdateDatarow("memo", "x", r), it returns "level = …,
    ''' memo = '…'", which the caller must wrap in "Update … Set … Where …".
    ''' </summary>
    Public Function GetUpdateSqlAll() As String
        GetUpdateSqlAll = UpSqlTotal
        UpSqlTotal = ""
    End Function
End Class
