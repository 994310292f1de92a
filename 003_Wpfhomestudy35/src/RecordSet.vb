' Wraps a MySQL query result in a cursor-style record set. A connection string is stored, a SELECT
' fills a DataSet through a MySqlDataAdapter, and an index field then walks the rows of the first
' table with the Move methods, BOF/EOF and the default FieldValue indexer. Connection, or a
' constructor taking a connection string, must run before OpenRecordSet or OpenRecordSetNew, since
' both return False while ConOnBool is False; Requery reruns the stored query text. Edits go
' through the indexer, or AddNew then Update, which builds insert, update and delete commands from
' the select through MySqlCommandBuilder. A separate group of helpers builds UPDATE statement text
' from rows or from accumulated column assignments instead of writing through the adapter.
Imports MySql.Data.MySqlClient
Imports MySql.Data.Types
Imports System.Data.OleDb
Imports System.IO
Imports System.Xml

''' <summary>
''' Navigation, editing, searching and counting all act on dset.Tables(0), whatever name the table
''' was filled under.
''' </summary>
Public Class RecordSet
    '====클레스 태그
    Private conn As New MySqlConnection
    Private NewBool As Boolean = False

    Private dadapter As MySqlDataAdapter
    Public myDset As New DataSet
    Public myDTable As New DataTable
    Public myDtr As DataRow
    Public mySqlStr As String = ""
    Public mySqlTable As String = ""
    Private cmdbld      As MySqlCommandBuilder
    Private select_command As MySqlCommand
    Private insert_command As MySqlCommand
    Private delete_command As MySqlCommand
    Private update_command As MySqlCommand
    ''' <summary>
    ''' Replaced by a new DataSet on every open, requery or XML load, so a reference taken earlier
    ''' keeps the old rows.
    ''' </summary>
    Public dset As DataSet
    Public dtable As DataTable
    ''' <summary>
    ''' Detached row created by AddNew; it joins the table only when Update runs.
    ''' </summary>
    Private drow As DataRow
    ''' <summary>
    ''' Current row position: -1 after opening an empty result, and it may pass Rows.Count - 1 after
    ''' MoveNext or a failed forward search, which EOF then reports.
    ''' </summary>
    Private index As Long
    ''' <summary>
    ''' While True, the FieldValue setters write into drow instead of the current row, but the
    ''' getters still read Rows(index).
    ''' </summary>
    Private newRow As Boolean
    ''' <summary>
    ''' Result of the last Find call, read through NoMatch.
    ''' </summary>
    Private found As Boolean
    ''' <summary>
    ''' Last select text; Requery() without arguments runs it again.
    ''' </summary>
    Private SQLQuery As String
    ''' <summary>
    ''' Number of matches counted by the last FindFirst or FindLast; every open and requery reset it
    ''' to 0.
    ''' </summary>
    Private foundrecords_counter As Long
    ''' <summary>
    ''' False while Fill runs and set True after it, so it stays False when Fill throws.
    ''' </summary>
    Private operation_finished As Boolean = False
    ''' <summary>
    ''' Set by Connection and the connection-string constructors, cleared by CloseRecordSet; the
    ''' Open methods refuse to run while it is False.
    ''' </summary>
    Private ConOnBool As Boolean = False
    ''' <summary>
    ''' Compared in Connection so that a repeated call with the same string returns at once.
    ''' </summary>
    Private NowConStr As String
    ''' <summary>
    ''' Accumulates "column = value" pieces from InPutUpdateList until GetUpdateSqlAll hands them
    ''' out and clears it.
    ''' </summary>
    Private UpSqlTotal As String = ""

    ''' <summary>
    ''' Leaves the connection without a connection string and ConOnBool False, so Connection must
    ''' run before any Open call.
    ''' </summary>
    Sub New()
        Try
            Me.conn = New MySqlConnection
            Me.dadapter = New MySqlDataAdapter
            Me.dset = New DataSet
            Me.index = 0
            Me.newRow = False
            Me.foundrecords_counter = 0


        Catch  e As Exception
            MsgBox("Error: " & e.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
        End Try
    End Sub
    ''' <summary>
    ''' Stores the string without opening the connection; the adapter opens it during Fill.
    ''' NowConStr stays unset, so a later Connection call with the same string still goes through
    ''' the full reassignment.
    ''' </summary>
    Sub New(constr As String)
        Try
            Me.conn = New MySqlConnection(constr)
            Me.dadapter = New MySqlDataAdapter
            Me.dset = New DataSet
            Me.index = 0
            Me.newRow = False
            Me.foundrecords_counter = 0
            ConOnBool = True
        Catch  e As Exception
            MsgBox("Error: " & e.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
        End Try
    End Sub
    ''' <summary>
    ''' Runs the query at once; if anything throws, a message box is shown and ConOnBool stays
    ''' False.
    ''' </summary>
    Sub New(constr As String, SQLstr As String)
        Try
            Me.conn = New MySqlConnection(constr)
            SQLQuery = SQLstr
            Me.operation_finished = False
            Me.dadapter = New MySqlDataAdapter(SQLQuery, conn)
            ' AddWithKey brings primary key information into the table, which MySqlCommandBuilder
            ' needs in Update; Passthrough keeps result column names unmapped.
            dadapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            dadapter.MissingMappingAction = MissingMappingAction.Passthrough
            Me.dset = New DataSet
            Me.dtable = New DataTable
            ' The empty table is added under "Table" first so that Fill writes into it and dtable
            ' refers to the filled table.
            Me.dtable = Me.dset.Tables.Add("Table")
            dadapter.Fill(dset, "Table")
            Me.operation_finished = True
            ' Index -1 on an empty result makes BOF True right away; otherwise the cursor starts
            ' on row 0.
            If Me.dset.Tables(0).Rows.Count = 0 Then
                Me.index = -1
            Else
                Me.index = 0
            End If
            ConOnBool = True
            newRow = False
            Me.foundrecords_counter = 0
        Catch e As Exception
            MsgBox("Error: " & e.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
        End Try
    End Sub

    ''' <summary>
    ''' Everything is released through CloseRecordSet, which also disposes the table, set and
    ''' adapter.
    ''' </summary>
    Sub Dispose()
        CloseRecordSet()
    End Sub

    ''' <summary>
    ''' Builds a connection string from the database name and WinServerIP and only stores it through
    ''' Connection; no server is contacted here. With Allow Zero Datetime=True the provider returns
    ''' datetime columns as MySqlDateTime, which mysqlDateChage converts.
    ''' </summary>
    Function ConnectionMjb(Optional Dbname As String = "jwmjb") As Boolean
        Return Connection("DATABASE=" & Dbname & ";SERVER=" & WinServerIP & ";user id=dbuser;password=YOUR_DB_PASSWORD;port=3306;charset=utf8;" & "Allow Zero Datetime=True;")
    End Function

    ''' <summary>
    ''' Only records the string; the server is first contacted when an adapter fills, so connection
    ''' failures mostly surface in the Open and Requery methods.
    ''' </summary>
    Function Connection(constr As String) As Boolean
        '2020-11-07 기존 열린 쿼리db와 같으면 바로 true
        '2020-11-07 기존 열린 쿼리db와 다르면 기존 것 닫고 새로운 것 열기
        Try
            If constr = NowConStr And ConOnBool = True Then
                Return True
            End If
            ' An open connection is closed first so that the new string applies to the next fill.
            If conn.State = ConnectionState.Open Then
                CloseRecordSet()
            End If
            NowConStr = constr
            conn.ConnectionString = constr
            ConOnBool = True
            Return True
        Catch ex As Exception
            ' The exception message is compared to one fixed text to pick a
            ' network-troubleshooting dialog; any other message gets the generic dialog, and the
            ' method returns False.
            If ex.Message = "[DBNETLIB][ConnectionOpen (Connect()).]SQL Server가 없거나 액세스할 수 없습니다." Then
                ' MySql 서버에 연결할 수 없음
                MsgBox("WELVIREL 서버 접속이 불안정합니다. 인터넷 회선점검 및 보안설정 및 " &
                       "윈도우 방화벽, 공유기 방화벽 및 인터넷 회사에서 제한이 없는지 확인하세요.",
                   MsgBoxStyle.Critical, "WELVIREL Server Not Connect")
            Else
                MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
            End If
            Connection = False
            ConOnBool = False
        End Try
    End Function

    ''' <summary>
    ''' Works like OpenRecordSet, but the table is named from TableName; navigation still reads
    ''' Tables(0), which here is that same table because dset is new.
    ''' </summary>
    Function OpenRecordSetNew(SQLstr As String,
                            Optional ByRef TableName As String = "Table") As Boolean
        If ConOnBool = False Then Return False
        Try
            SQLQuery = SQLstr

            Me.operation_finished = False
            Me.dadapter = New MySqlDataAdapter(SQLQuery, conn)
            dadapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            dadapter.MissingMappingAction = MissingMappingAction.Passthrough
            Me.dset = New DataSet
            Me.dtable = New DataTable
            Me.dtable = Me.dset.Tables.Add(TableName)
            dadapter.Fill(dset, TableName)
            Me.operation_finished = True
            ' dset was just created with one table, so Tables(0) is the table that Fill filled.
            If dset.Tables.Count > 0 Then
                dtable = dset.Tables(0)
            End If
            If Me.dset.Tables(0).Rows.Count = 0 Then
                Me.index = -1
            Else
                Me.index = 0
            End If
            newRow = False
            Me.foundrecords_counter = 0
            Return True
        Catch  ex As Exception
            If ex.Message = "[DBNETLIB][ConnectionOpen (Connect()).]SQL Server가 없거나 액세스할 수 없습니다." Then
                ' MySql 서버에 연결할 수 없음
                MsgBox("WELVIREL 서버 접속이 불안정합니다. 인터넷 회선점검 및 보안설정 및 " &
                       "윈도우 방화벽, 공유기 방화벽 및 인터넷 회사에서 제한이 없는지 확인하세요.",
                   MsgBoxStyle.Critical, "WELVIREL Server Not Connect")
            Else
                MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
            End If
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Replaces each MySqlDateTime column with a System.DateTime column of the same name, copying
    ''' every row and keeping DBNull. The converted column ends up last: with columns
    ''' [A(MySqlDateTime), B, C], A is removed and re-added after C, i drops back to -1, and the
    ''' next pass checks B, which now sits at position 0.
    ''' </summary>
    Public Sub mysqlDateChage()
        '2022-02-10
        For i As Integer = 0 To dtable.Columns.Count - 1
            If dtable.Columns(i).DataType.ToString = "MySql.Data.Types.MySqlDateTime" Then
                ' Adding this column throws if the result already has a column named
                ' TempDateTime_Del.
                Dim tempColumn As DataColumn = New DataColumn("TempDateTime_Del", Type.GetType("System.DateTime"))
                dtable.Columns.Add(tempColumn)
                Dim nDt As MySqlDateTime = New MySqlDateTime
                For j As Integer = 0 To dtable.Rows.Count - 1
                    If dtable.Rows(j).Item(i) Is DBNull.Value Then
                        dtable.Rows(j).Item("TempDateTime_Del") = DBNull.Value
                    Else
                        nDt = CType(dtable.Rows(j).Item(i), MySqlDateTime)
                        dtable.Rows(j).Item("TempDateTime_Del") = nDt.GetDateTime
                    End If
                Next
                Dim colName As String = dtable.Columns(i).ColumnName
                dtable.Columns.RemoveAt(i)
                dtable.Columns("TempDateTime_Del").ColumnName = colName
                ' The For bound is evaluated once, but the column count stays the same because one
                ' column is removed for each one added, so stepping back keeps the scan aligned.
                i -= 1
            End If
        Next
    End Sub
    ''' <summary>
    ''' Replaces dset and dtable with the contents of an XML file whose schema is inferred by
    ''' ReadXml. It returns False when the FC.FileReal check fails or the file yields no table. The
    ''' index, the query text and the connection are left as they were.
    ''' </summary>
    Public Function LoadXml(Filename As String) As Boolean
        LoadXml = False

        If FC.FileReal(Filename) = True Then
            Using fs As New FileStream(Filename, FileMode.Open, FileAccess.Read)
                Dim xmlr As XmlTextReader = New XmlTextReader(fs)
                dtable = New DataTable
                dset = New DataSet
                dset.ReadXml(xmlr)
                If dset.Tables.Count > 0 Then
                    dtable = dset.Tables(0)
                    Return True
                End If
            End Using
        End If
    End Function

    ''' <summary>
    ''' Requires a prior Connection; on success the cursor is at row 0, or at -1 for an empty
    ''' result.
    ''' </summary>
    Function OpenRecordSet(SQLstr As String) As Boolean
        If ConOnBool = False Then Return False
        Try
            SQLQuery = SQLstr

            Me.operation_finished = False
            Me.dadapter = New MySqlDataAdapter(SQLQuery, conn)
            dadapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            dadapter.MissingMappingAction = MissingMappingAction.Passthrough
            Me.dset = New DataSet
            Me.dtable = New DataTable
            Me.dtable = Me.dset.Tables.Add("Table")
            dadapter.Fill(dset, "Table")
            Me.operation_finished = True
            If dset.Tables.Count > 0 Then
                dtable = dset.Tables(0)
            End If
            If Me.dset.Tables(0).Rows.Count = 0 Then
                Me.index = -1
            Else
                Me.index = 0
            End If
            newRow = False
            Me.foundrecords_counter = 0
            Return True

        Catch  ex As Exception
            ' Same fixed-message test as in Connection; only the dialog text differs.
            If ex.Message = "[DBNETLIB][ConnectionOpen (Connect()).]SQL Server가 없거나 액세스할 수 없습니다." Then
                ' MySql 서버에 연결할 수 없음
                MsgBox("인터넷 서버와 연결이 불안정합니다. 방화벽 또는 인터넷 회사의 포트가 막혀 있을 수 있습니다.",
                   MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
            Else
                MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
            End If
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs when either the flag is set or the connection is open. Clearing NowConStr makes the
    ''' next Connection call reconfigure even with the same string. Any exception is swallowed.
    ''' </summary>
    Sub CloseRecordSet()
        Try
            If Me.ConOnBool = True Or Me.conn.State = ConnectionState.Open Then
                Me.ConOnBool = False
                Me.NowConStr = ""
                conn.Dispose()
                conn.Close()

                ' The DataSet is disposed only when dtable exists.
                If Not Me.dtable Is Nothing Then
                    Me.dtable.Dispose()
                    Me.dset.Dispose()

                End If

                If Not Me.dadapter Is Nothing Then
                    Me.dadapter.Dispose()
                End If
            End If
        Catch  ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' None of the Move methods checks bounds; callers test BOF and EOF. MoveLast on an empty table
    ''' gives -1, so BOF is True.
    ''' </summary>
    Sub MoveFirst()
        Me.index = 0
    End Sub
    Sub MoveLast()
        Try
            Me.index = Me.dset.Tables(0).Rows.Count - 1
        Catch  e As Exception
            MsgBox("Error: " & e.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
        End Try
    End Sub
    Sub MoveNext()
        Me.index += 1
    End Sub
    Sub MovePrevious()
        Me.index -= 1
    End Sub
    ''' <summary>
    ''' The new row takes the schema of Tables(0) but stays detached; set its fields through the
    ''' indexer, then call Update.
    ''' </summary>
    Sub AddNew()
        Try
            Me.drow = Me.dset.Tables(0).NewRow()
            newRow = True
        Catch  e As Exception
            MsgBox("Error: " & e.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
        End Try
    End Sub
    ''' <summary>
    ''' Declared without a return type, so it returns a boxed True or False. A pending AddNew row is
    ''' added first; if the later save throws, that row remains in the table with newRow already
    ''' False.
    ''' </summary>
    Function Update()
        Try
            If Me.newRow Then
                Me.dset.Tables(0).Rows.Add(Me.drow)
                Me.newRow = False
            End If
            ' The command builder derives its commands from the adapter's select, so Update works
            ' only after an Open or Requery and needs a single-table select whose key columns were
            ' loaded.
            cmdbld = New MySqlCommandBuilder(Me.dadapter)
            dadapter.UpdateCommand = cmdbld.GetUpdateCommand
            dadapter.DeleteCommand = cmdbld.GetDeleteCommand
            dadapter.InsertCommand = cmdbld.GetInsertCommand
            dadapter.Update(Me.dset.Tables(0))
            Return True
        Catch  e As Exception
            Update = False
            MsgBox("Error: " & e.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
        End Try
    End Function
    ''' <summary>
    ''' Independent of the class state: it opens its own OLE DB connection, fills a temporary
    ''' DataSet with Sqlstr, reads the XML file at xmlpath into that DataSet and sends the changes
    ''' through commands generated by OleDbCommandBuilder. Update(DataSet) writes only the default
    ''' "Table" table that Fill created.
    ''' </summary>
    Sub UpdateNew(constr As String, Sqlstr As String, xmlpath As String)
        Try

            Using conn As New OleDbConnection(constr)
                Dim adapter As New OleDbDataAdapter
                adapter.SelectCommand = New OleDbCommand(Sqlstr, conn)
                Dim OleDbCmb As OleDbCommandBuilder = New OleDbCommandBuilder(adapter)
                conn.Open()
                Dim DsetTemp As New DataSet
                adapter.Fill(DsetTemp)
                DsetTemp.ReadXml(xmlpath)
                adapter.Update(DsetTemp)


            End Using


        Catch ex As Exception
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
        End Try
    End Sub
    ''' <summary>
    ''' A criteria of Nothing matches DBNull cells; any other criteria skips DBNull cells and uses
    ''' VB's = comparison. When nothing matches, the index ends at Rows.Count, so EOF is True.
    ''' </summary>
    Sub FindFirst(columnName As String,
                  criteria As Object)
        Try
            found = False
            index = 0
            Do Until found Or index >= dset.Tables(0).Rows.Count
                If criteria Is Nothing Then
                    If IsDBNull(dset.Tables(0).Rows(index).Item(columnName)) Then
                        found = True
                    Else
                        index += 1
                    End If
                Else
                    If IsDBNull(dset.Tables(0).Rows(index).Item(columnName)) Then
                        index += 1
                    Else
                        If dset.Tables(0).Rows(index).Item(columnName) = criteria Then
                            found = True
                        Else
                            index += 1
                        End If
                    End If
                End If
            Loop
            ' Counts every match by repeating FindNext until NoMatch, then returns to the first
            ' hit. For values [5, null, 5, 7] with criteria 5, the first hit is at 0, FindNext
            ' lands on 2 and then runs past the end, so RecordsFound is 2 and the index is back at
            ' 0.
            If found Then
                foundrecords_counter = 0
                Dim savedIndex As Long = Me.index
                Do Until NoMatch
                    foundrecords_counter += 1
                    FindNext(columnName, criteria)
                Loop
                index = savedIndex
                ' The counting loop ends with found False, so it is set True again to match the
                ' restored index.
                found = True
            Else
                foundrecords_counter = 0
            End If
        Catch  ex As Exception
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
        End Try
    End Sub
    ''' <summary>
    ''' Mirrors FindFirst from the last row backwards; with no match the index ends at -1, so BOF is
    ''' True. The count is the same set of matches, gathered with FindPrevious.
    ''' </summary>
    Sub FindLast(columnName As String,
                 criteria As Object)
        Try
            found = False
            index = dset.Tables(0).Rows.Count - 1
            Do Until found Or index <= -1
                If criteria Is Nothing Then
                    If IsDBNull(dset.Tables(0).Rows(index).Item(columnName)) Then
                        found = True
                    Else
                        index -= 1
                    End If
                Else
                    If IsDBNull(dset.Tables(0).Rows(index).Item(columnName)) Then
                        index -= 1
                    Else
                        If dset.Tables(0).Rows(index).Item(columnName) = criteria Then
                            found = True
                        Else
                            index -= 1
                        End If
                    End If
                End If
            Loop
            If found Then
                foundrecords_counter = 0
                Dim savedIndex As Long = Me.index
                Do Until NoMatch
                    foundrecords_counter += 1
                    FindPrevious(columnName, criteria)
                Loop
                index = savedIndex
                found = True
            Else
                foundrecords_counter = 0
            End If
        Catch  ex As Exception
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
        End Try
    End Sub
    ''' <summary>
    ''' Searches from the row before the current one, using the same match rules as FindFirst; it
    ''' does not change RecordsFound.
    ''' </summary>
    Sub FindPrevious(columnName As String,
                   criteria As Object)


        Try
            index -= 1
            found = False
            Do Until found Or index <= -1
                If criteria Is Nothing Then
                    If IsDBNull(dset.Tables(0).Rows(index).Item(columnName)) Then
                        found = True
                    Else
                        index -= 1
                    End If
                Else
                    If IsDBNull(dset.Tables(0).Rows(index).Item(columnName)) Then
                        index -= 1
                    Else
                        If dset.Tables(0).Rows(index).Item(columnName) = criteria Then
                            found = True
                        Else
                            index -= 1
                        End If
                    End If
                End If
            Loop

        Catch  ex As Exception
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
        End Try
    End Sub
    ''' <summary>
    ''' Searches from the row after the current one; with no match the index ends at Rows.Count.
    ''' </summary>
    Sub FindNext(columnName As String,
                 criteria As Object)
        Try
            index += 1
            found = False
            Do Until found Or index >= dset.Tables(0).Rows.Count
                If criteria Is Nothing Then
                    If IsDBNull(dset.Tables(0).Rows(index).Item(columnName)) Then
                        found = True
                    Else
                        index += 1
                    End If
                Else
                    If IsDBNull(dset.Tables(0).Rows(index).Item(columnName)) Then
                        index += 1
                    Else
                        If dset.Tables(0).Rows(index).Item(columnName) = criteria Then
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
    ''' Reruns the stored query without checking ConOnBool, so it depends only on the connection
    ''' string already set.
    ''' </summary>
    Function Requery() As Boolean
        Try
            Me.operation_finished = False
            Me.dadapter = New MySqlDataAdapter(SQLQuery, conn)
            dadapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            dadapter.MissingMappingAction = MissingMappingAction.Passthrough
            Me.dset = New DataSet
            Me.dtable = Me.dset.Tables.Add("Table")
            dadapter.Fill(dset, "Table")
            Me.operation_finished = True
            If Me.dset.Tables(0).Rows.Count = 0 Then
                Me.index = -1
            Else
                Me.index = 0
            End If
            newRow = False
            Me.foundrecords_counter = 0
            Return True
        Catch  e As Exception
            MsgBox("Error: " & e.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Replaces the stored query, so a later Requery() repeats this text.
    ''' </summary>
    Function Requery(SQLstr As String) As Boolean
        Try
            SQLQuery = SQLstr
            Me.operation_finished = False
            Me.dadapter = New MySqlDataAdapter(SQLQuery, conn)
            dadapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            dadapter.MissingMappingAction = MissingMappingAction.Passthrough
            Me.dset = New DataSet
            Me.dtable = Me.dset.Tables.Add("Table")
            dadapter.Fill(dset, "Table")
            Me.operation_finished = True
            If Me.dset.Tables(0).Rows.Count = 0 Then
                Me.index = -1
            Else
                Me.index = 0
            End If
            newRow = False
            Me.foundrecords_counter = 0
            Return True
        Catch  e As Exception
            MsgBox("Error: " & e.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' True before any Find has run, because found starts False.
    ''' </summary>
    ReadOnly Property NoMatch() As Boolean
        Get
            If found Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

#Region "Bookmark property"
    ''' <summary>
    ''' Exposes index as Object; the setter converts the value to Long late-bound, with no range
    ''' check.
    ''' </summary>
    Property AbsolutePosition() As Object
        Get
            Return index
        End Get
        Set(ByVal Value As Object)
            index = Value
        End Set
    End Property
#End Region

    ReadOnly Property BOF() As Boolean
        Get
            If index < 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ReadOnly Property EOF() As Boolean
        Get
            ' Reads Tables(0), so it throws when no result has been loaded, as after the
            ' parameterless constructor.
            If index > Me.dset.Tables(0).Rows.Count - 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' The getter returns Nothing when the row or column is missing (for example at BOF or EOF),
    ''' which differs from the DBNull of an empty cell. The setter changes only the in-memory row;
    ''' the database sees it after Update.
    ''' </summary>
    Default Property FieldValue(ByVal columnName As String) As Object
        Get
            Try
                Return dset.Tables(0).Rows(index).Item(columnName)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As Object)
            Try
                If newRow Then
                    drow(columnName) = Value
                Else
                    dset.Tables(0).Rows(index).Item(columnName) = Value
                End If
            Catch  e As Exception
                MsgBox("Error: " & e.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Same behaviour as the name-based indexer, addressing the column by position.
    ''' </summary>
    Default Property FieldValue(ByVal columnIndex As Integer) As Object
        Get
            Try
                Return dset.Tables(0).Rows(index).Item(columnIndex)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(ByVal Value As Object)
            Try
                If newRow Then
                    drow(columnIndex) = Value
                Else
                    dset.Tables(0).Rows(index).Item(columnIndex) = Value
                End If
            Catch  e As Exception
                MsgBox("Error: " & e.Message, MsgBoxStyle.Critical, "WELVIREL Server Connect Err")
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Set only by FindFirst and FindLast.
    ''' </summary>
    ReadOnly Property RecordsFound() As Long
        Get
            Return foundrecords_counter
        End Get
    End Property
    ReadOnly Property RecordsCount() As Long
        Get
            Return dset.Tables(0).Rows.Count
        End Get
    End Property

    ''' <summary>
    ''' Connects, fills and closes at once, returning the fill result. If Connection fails,
    ''' ConOnBool is False, so OpenRecordSet returns False without querying.
    ''' </summary>
    Function OpenOneShot(SQLstr As String, Optional DbName As String = "engcamp") As Boolean

        If SQLstr = "" Then Return False
        Me.Connection("DATABASE=" & DbName & ";SERVER=" & WinServerIP & ";user id=dbuser;password=YOUR_DB_PASSWORD;port=3306;charset=utf8;" & "Allow Zero Datetime=True;")
        Dim boolTemp As Boolean = OpenRecordSet(SQLstr)
        CloseRecordSet()
        Return boolTemp
    End Function


    ''' <summary>
    ''' Same as OpenOneShot but leaves the connection configured, so later Open or Requery calls
    ''' reuse it.
    ''' </summary>
    Function OpenAutoSQl(SQLstr As String, Optional DbName As String = "engcamp") As Boolean
        If SQLstr = "" Then Return False

        Me.Connection("DATABASE=" & DbName & ";SERVER=" & WinServerIP & ";user id=dbuser;password=YOUR_DB_PASSWORD;port=3306;charset=utf8;" & "Allow Zero Datetime=True;")
        Return OpenRecordSet(SQLstr)
    End Function


    ReadOnly Property IsLoadingFinnished() As Boolean
        Get
            Return operation_finished
        End Get
    End Property
    ReadOnly Property Fields As System.Data.DataColumnCollection
        Get
            Return dset.Tables(0).Columns
        End Get
    End Property
    ''' <summary>
    ''' Builds a "column = value" fragment; a DataColumn formats as its name. String form quotes the
    ''' value passed through DbNT and escapes it with MySqlHelper.EscapeString; otherwise the DbVal
    ''' result is inserted unquoted.
    ''' </summary>
    Function GetWhereSqlStr(ColumnName As DataColumn, Dtr As DataRow, Optional TypeString As Boolean = False) As String
        If TypeString Then
            Return String.Format("{0} = '{1}'", ColumnName, MySqlHelper.EscapeString(DbNT(Dtr(ColumnName), "")))
        Else
            Return String.Format("{0} = {1}", ColumnName, DbVal(Dtr(ColumnName)))
        End If
    End Function
    ''' <summary>
    ''' Builds a full UPDATE statement from every column except id and idx (case-insensitive). The
    ''' branch is chosen by each cell's runtime type: for a row {id = 3, name = a'b} and WhereStr
    ''' "id = 3", the result is "Update t Set name = 'a\'b' Where id = 3".
    ''' </summary>
    Function UpdateSqlMake(TableName As String, dtr As DataRow, WhereStr As String) As String
        '2021.07.24
        Dim updatestr As String = ""

        Dim StrType As Type = GetType(String)
        For i00 As Integer = 0 To dtr.Table.Columns.Count - 1
            If LCase(dtr.Table.Columns(i00).ColumnName) <> "id" And LCase(dtr.Table.Columns(i00).ColumnName) <> "idx" Then
                If updatestr <> "" Then
                    updatestr = updatestr & ", "
                End If
                ' A DBNull cell is neither String nor Date, so it goes through the DbVal branch.
                If dtr.Item(i00).GetType = StrType Then
                    updatestr = updatestr & String.Format("{0} = '{1}'", dtr.Table.Columns(i00).ColumnName, MySqlHelper.EscapeString(DbNT(dtr.Item(dtr.Table.Columns(i00).ColumnName), "")))
                Else
                    ' Dates are written as the current culture's short date plus HH:mm:ss.
                    If (dtr.Item(i00).GetType = GetType(Date)) Then
                        updatestr = updatestr & String.Format("{0} = CAST('{1}' AS datetime)", dtr.Table.Columns(i00).ColumnName, CDate(dtr.Item(dtr.Table.Columns(i00).ColumnName)).ToShortDateString & " " & CDate(dtr.Item(dtr.Table.Columns(i00).ColumnName)).ToString("HH:mm:ss"))
                    Else
                        updatestr = updatestr & String.Format("{0} = {1}", dtr.Table.Columns(i00).ColumnName, DbVal(dtr.Item(dtr.Table.Columns(i00).ColumnName)))
                    End If
                End If
            End If
        Next
        Return String.Format("Update {0} Set {1} Where {2}", TableName, updatestr, WhereStr)
    End Function

    ''' <summary>
    ''' Sets the row value and records the same assignment for the UPDATE text, so the row and
    ''' UpSqlTotal stay in step.
    ''' </summary>
    Sub UpdateDatarow(ColumnName As String, inValue As Object, ByRef Dtr As DataRow)
        Dtr(ColumnName) = inValue
        InPutUpdateList(ColumnName, inValue)
    End Sub
    ''' <summary>
    ''' Appends one assignment to UpSqlTotal, with the same quoting and date formatting as
    ''' UpdateSqlMake. DBNull values are skipped entirely, so a column set to null never appears in
    ''' the generated text.
    ''' </summary>
    Sub InPutUpdateList(ColumnName As String, NValue As Object)
        '2022-03-09 업데이트 시 입력받아서 만들어주고 전체 업데이트 바로 실행
        '2022-03-09 앞: 전체문장, 뒤: 전체 업데이트 변수 초기화
        '2021-02-20 할일 업데이트 용 실행구문
        If NValue Is DBNull.Value Then
            Return
        End If
        If UpSqlTotal <> "" Then
            UpSqlTotal &= ", "
        End If
        If TypeOf NValue Is String Then
            UpSqlTotal &= String.Format("{0} = '{1}'", ColumnName, MySqlHelper.EscapeString(DbNT(NValue, "")))
        ElseIf TypeOf NValue Is Date Then
            UpSqlTotal &= String.Format("{0} = CAST('{1}' AS datetime)", ColumnName, CDate(NValue).ToShortDateString & " " & CDate(NValue).ToString("HH:mm:ss"))
        Else
            UpSqlTotal &= String.Format("{0} = {1}", ColumnName, DbVal(NValue))
        End If
    End Sub
    ''' <summary>
    ''' Returns the accumulated assignment list and clears it, so a second call without new
    ''' InPutUpdateList calls returns an empty string; the caller adds the UPDATE, table and WHERE
    ''' parts.
    ''' </summary>
    Function GetUpdateSqlAll() As String
        Dim rtstr As String = UpSqlTotal
        UpSqlTotal = ""
        Return rtstr
    End Function
    ''' <summary>
    ''' Falls back to the default Date value (DateTime.MinValue) when GetDateTime throws.
    ''' </summary>
    Function MyDt(nowDatetime As MySqlDateTime) As DateTime
        Try
            Return nowDatetime.GetDateTime
        Catch

            Return New Date()
        End Try
    End Function
    Function MyDt(nowDatetime As DateTime) As MySqlDateTime
        Return New MySqlDateTime(nowDatetime)
    End Function
    ''' <summary>
    ''' Returns 1 for True and 0 for False.
    ''' </summary>
    Function CBoolTomyint(Boolvalue As Boolean) As Integer
        If Boolvalue Then
            Return 1
        Else
            Return 0
        End If
    End Function

End Class
