' Wraps one MySQL connection for the application. One of the Connection methods points it at a
' chosen server and database. OpenRecordSetMy then runs a SELECT into a fresh DataSet exposed
' through myDset and myDTable, and UpdateMy writes edits in that DataSet back through the same
' data adapter. The calls must come in that order, because UpdateMy reuses the adapter and SELECT
' from the latest OpenRecordSetMy, and CloseRecordSet disposes the results and the connection at
' the end. Failures are reported with message boxes rather than thrown, and the remaining helpers
' convert between Date values, whole-second counts held as strings, and the connector's
' MySqlDateTime type.
Imports MySql.Data
Imports MySql.Data.Types

Public Class ClsMysql

    ''' <summary>
    ''' Single connection shared by every Connection method and by OpenRecordSetMy; its connection
    ''' string is only rebuilt while it is closed.
    ''' </summary>
    Private conn As New MySql.Data.MySqlClient.MySqlConnection
    ''' <summary>
    ''' Adapter from the most recent OpenRecordSetMy; UpdateMy derives its insert, update and delete
    ''' commands from this adapter's SELECT.
    ''' </summary>
    Private dadapter As MySql.Data.MySqlClient.MySqlDataAdapter
    ''' <summary>
    ''' Replaced with a new object on each OpenRecordSetMy call, so references a caller kept still
    ''' point at the previous results.
    ''' </summary>
    Public myDset As New DataSet
    Public myDTable As New DataTable
    Private cmdbld As MySqlClient.MySqlCommandBuilder
    Private select_command As MySqlClient.MySqlCommand
    Private insert_command As MySqlClient.MySqlCommand
    Private delete_command As MySqlClient.MySqlCommand
    Private update_command As MySqlClient.MySqlCommand
    ''' <summary>
    ''' nmysql의 tdate를 datetime형으로 변환
    ''' </summary>
    ''' <param name="inputtimestr"></param>
    ''' <returns></returns>
    Public Function MyTintToDate(ByVal inputtimestr As String) As Date
        ' Appending seven zeros multiplies the second count by 10,000,000 ticks per second; "3600"
        ' adds one hour to the 09:00 base and gives 1970-01-01 10:00:00, while "0" gives the base
        ' itself.
        Dim t1datetime As Date
        Dim t1 As String
        t1 = "1970-01-01 09:00:00"
        t1datetime = CDate(t1)
        MyTintToDate = t1datetime.AddTicks(CLng(inputtimestr & "0000000"))
    End Function

    ''' <summary>
    ''' Inverse of MyTintToDate: subtracts the same base and drops the last seven digits of the tick
    ''' difference, truncating to whole seconds; 1970-01-01 09:01:30 gives 900000000 ticks and so
    ''' "90".
    ''' </summary>
    Public Function MyDateToTint(ByVal inputtime As DateTime) As String
        Dim t1datetime As Date
        Dim t1 As String
        t1 = "1970-01-01 09:00:00"
        t1datetime = CDate(t1)
        MyDateToTint = CStr(inputtime.Ticks - t1datetime.Ticks)
        If MyDateToTint.Length > 7 Then
            MyDateToTint = Mid(MyDateToTint, 1, MyDateToTint.Length - 7)
        Else
            ' A difference written with seven or fewer characters, under one second, comes out as
            ' "0".
            MyDateToTint = 0
        End If

    End Function
    Sub Connection(Optional ByVal DbName As String = "engcamp")
        Try
            ' An already open connection is left untouched, so switching server or database needs
            ' it closed first.
            If conn.State = ConnectionState.Closed Then
                conn.ConnectionString = "DATABASE=" & DbName & ";SERVER=" & WinServerIP & ";" _
                        & "user id=root;password=YOUR_PASSWORD;port=3306;charset=utf8;Allow Zero Datetime=True;Allow user variables=True;Pooling=false;"
                conn.Open()
            End If
        Catch ex As Exception
            MsgBox("서버 연결 실패")
        End Try

    End Sub
    ''' <summary>
    ''' 일부 학교
    ''' </summary>
    Public Server2IP As String = "203.0.113.11"
    Sub Connection2(Optional ByVal DbName As String = "engcamp")
        Try
            ' With no second-server address set, the method returns without trying to connect.
            If ModBasic.PreSchoolId_Tot2IP = "" Then
                Exit Sub
            End If
            If conn.State = ConnectionState.Closed Then
                Server2IP = ModBasic.PreSchoolId_Tot2IP
                conn.ConnectionString = "DATABASE=" & DbName & ";SERVER=" & Server2IP & ";" _
                         & "user id=YOUR_USER;password=YOUR_PASSWORD;port=3306;charset=utf8;Allow Zero Datetime=True;Allow user variables=True;Pooling=false;"
                conn.Open()
            End If
        Catch ex As Exception
            MsgBox("서버 연결 실패")
        End Try

    End Sub
    Sub Connection_103(Optional ByVal DbName As String = "qdb")
        Try
            If conn.State = ConnectionState.Closed Then
                ' The port comes from Server103Port here, unlike the fixed 3306 of the other
                ' connection methods.
                conn.ConnectionString = "DATABASE=" & DbName & ";SERVER=" & Server103IP & ";" _
                                & "user id=YOUR_USER;password=YOUR_PASSWORD;port=" & Server103Port & ";charset=utf8;Allow Zero Datetime=True;Allow user variables=True;Pooling=false;"
                conn.Open()
            End If
        Catch ex As Exception
            MsgBox("서버 연결 실패")
        End Try

    End Sub
    Sub ConnectionTorvania()
        Try
            If conn.State = ConnectionState.Closed Then
                ' Only the connection string is set here, so the connection is still closed when
                ' this method returns.
                conn.ConnectionString = "DATABASE=story2010;SERVER=" & TorvaniaServerIP & ";" _
                        & "user id=YOUR_USER;password=YOUR_PASSWORD;port=3306;charset=utf8;Allow Zero Datetime=True;Allow user variables=True;"
            End If

        Catch ex As Exception
            MsgBox("서버 연결 실패")
        End Try

    End Sub

    ''' <summary>
    ''' Releases the last result set, its adapter and the shared connection; any exception is
    ''' swallowed, so callers cannot tell whether disposal finished.
    ''' </summary>
    Public Sub CloseRecordSet()
        Try
            If myDTable IsNot Nothing Then
                myDTable.Dispose()
                myDset.Dispose()
                If dadapter IsNot Nothing Then
                    dadapter.Dispose()
                End If
                conn.Close()
                conn.Dispose()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub DisconnectDatabase()
        Try
            conn.Close()
        Catch e As MySql.Data.MySqlClient.MySqlException
        End Try
    End Sub

    ''' <summary>
    ''' Runs SQLstr once for each table name given, filling up to three tables of a new DataSet with
    ''' the same query; returns False after showing the error when a fill fails.
    ''' </summary>
    Public Function OpenRecordSetMy(ByVal SQLstr As String,
       Optional ByRef TableName As String = "Table",
       Optional ByRef TableName1 As String = "",
       Optional ByRef TableName2 As String = "") As Boolean
        Try
            ' Fill opens a closed connection itself and closes it afterwards, but the connection
            ' string must already have been set by a Connection method.
            dadapter = New MySql.Data.MySqlClient.MySqlDataAdapter(SQLstr, conn)
            ' AddWithKey loads primary-key information, which the command builder in UpdateMy
            ' needs to generate update and delete commands.
            dadapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            dadapter.MissingMappingAction = MissingMappingAction.Passthrough
            myDset = New DataSet
            myDTable = New DataTable
            myDTable = myDset.Tables.Add(TableName)
            dadapter.Fill(myDset, TableName)
            If TableName1 <> "" Then
                myDTable = (myDset.Tables.Add(TableName1))
                dadapter.Fill(myDset, TableName1)
            End If
            If TableName2 <> "" Then
                myDTable = myDset.Tables.Add(TableName2)
                dadapter.Fill(myDset, TableName2)
            End If
            If myDset.Tables.Count > 0 Then
                ' Whichever table was added last, myDTable ends up pointing at the first one,
                ' TableName.
                myDTable = myDset.Tables(TableName)
            End If

            Return True
        Catch ex As Exception
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "WELVIREL li-Server Error")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Must follow OpenRecordSetMy, and only changes in the first table of myDset are saved; errors
    ''' are shown in a message box, not thrown.
    ''' </summary>
    Public Sub UpdateMy()
        Try
            cmdbld = New MySql.Data.MySqlClient.MySqlCommandBuilder(dadapter)
            dadapter.UpdateCommand = cmdbld.GetUpdateCommand
            dadapter.DeleteCommand = cmdbld.GetDeleteCommand
            dadapter.InsertCommand = cmdbld.GetInsertCommand
            dadapter.Update(myDset.Tables(0))
        Catch ex As Exception
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "WELVIREL li-Server Error")
        End Try

    End Sub

    Public Sub New()
        ' Copies the second-server address at construction; Connection2 copies it again just
        ' before connecting.
        Server2IP = ModBasic.PreSchoolId_Tot2IP
    End Sub

    Public Function CmyDateStr(ByVal Dt As MySql.Data.Types.MySqlDateTime) As String
        If Dt.IsNull = False Then
            CmyDateStr = Dt.ToString
        Else
            ' A NULL MySQL date becomes the string "1900-01-01".
            CmyDateStr = "1900-01-01"
        End If
    End Function
    Public Function CmyDateTime(ByVal Dt As MySql.Data.Types.MySqlDateTime) As Date
        If Dt.IsNull = False Then
            CmyDateTime = Dt.GetDateTime
        Else
            ' The string is converted implicitly to the Date 1900-01-01, so NULL dates get the
            ' same fallback as in CmyDateStr.
            CmyDateTime = "1900-01-01"
        End If
    End Function
    Public Function CmyDate(ByVal Dt As Date) As MySql.Data.Types.MySqlDateTime

        ' Wraps a .NET Date in the connector's MySqlDateTime type.
        CmyDate = New MySql.Data.Types.MySqlDateTime(Dt)

    End Function
End Class
