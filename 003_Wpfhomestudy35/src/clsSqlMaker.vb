''' <summary>
''' Collects column/value pairs for one table and renders them as a single MySQL INSERT or UPDATE
''' statement. SetItem stores each value with a type name, and GetValueStr later switches on that
''' name to format the literal. When a DataRow is supplied, the type comes from that row's column,
''' some unchanged values are skipped, and the row itself is updated as well. A column set twice
''' keeps only its latest value. Get_InsertSql and Get_UpdateSql clear the queued items once they
''' have built a statement, and Get_UpdateSql also clears WhereStr, so each statement needs a fresh
''' set of SetItem calls.
''' </summary>
Public Class ClsSqlMaker

    Structure ItemData
        Public ColumnName As String
        Public Columnvalue As Object
        ''' <summary>
        ''' Type name with the "System." or "MySql.Data.Types." prefix removed, e.g. "String" or
        ''' "MySqlDateTime".
        ''' </summary>
        Public ColumnType As String

        Public UpSqlStr As String
        Public InsertSqlStr As String
    End Structure

    ''' <summary>
    ''' ItemData entries in the order they were set; this order fixes the column order in the
    ''' generated SQL.
    ''' </summary>
    Dim AList As New ArrayList

    Public DataTableName As String
    Public WhereStr As String

    Public NDtr As DataRow

    Public Sub New(TableName As String, Optional inWhereStr As String = "", Optional ByRef GiDtr As DataRow = Nothing)
        DataTableName = TableName
        WhereStr = inWhereStr
        If GiDtr IsNot Nothing Then
            NDtr = GiDtr
        End If
    End Sub

    Public Sub Close()
        AList.Clear()
    End Sub

    Public Sub SetItem(ColumnName As String, NewValue As Object)
        Dim CurItemData As New ItemData
        Dim columnType As String = ""
        If NDtr Is Nothing Then

            ' Without a row, the type comes from the runtime type of NewValue, so NewValue must
            ' not be Nothing here; an Int32 gives "Int32", and DBNull gives "DBNull", which falls
            ' to Case Else in GetValueStr.
            columnType = NewValue.GetType.FullName
            columnType = columnType.Replace("System.", "")
            columnType = columnType.Replace("MySql.Data.Types.", "")
            CurItemData.ColumnType = columnType

        Else
            If NewValue IsNot Nothing Then
                If NDtr.Item(ColumnName) IsNot DBNull.Value Then
                    ' Is compares references, so this exit fires only for the identical object;
                    ' value equality is checked for Boolean and DateTime below.
                    If NewValue Is NDtr.Item(ColumnName) Then Exit Sub
                End If
            End If
            '만약 NDtr 에 값이 있을 경우에
            '값의 형식을 알아내어 있으면서 그 테이블의 형식하고 다르면 테이블에 재지정한다.
            columnType = NDtr.Table.Columns(ColumnName).DataType.Name
            columnType = columnType.Replace("System.", "")
            columnType = columnType.Replace("MySql.Data.Types.", "")
            CurItemData.ColumnType = columnType
            ' Only Boolean and DateTime columns skip a value equal to the row's current non-null
            ' value; every other type always rewrites the row and is queued.
            Select Case CurItemData.ColumnType

                Case "Boolean"
                    If (Not NewValue Is DBNull.Value) And (Not NDtr.Item(ColumnName) Is DBNull.Value) Then
                        '값이 DBNULL 이 아니면서
                        '값이 변경되는게 없으면 나간다.
                        If NDtr.Item(ColumnName) = CBool(NewValue) Then Exit Sub
                    End If

                Case "DateTime"

                    If (Not NewValue Is DBNull.Value) And (Not NDtr.Item(ColumnName) Is DBNull.Value) Then
                        If CDate(NDtr.Item(ColumnName)) = CDate(NewValue) Then Exit Sub
                    End If

            End Select

            ' The row is written before queuing, so NDtr already shows the pending values.
            NDtr.Item(ColumnName) = NewValue

        End If
        CurItemData.Columnvalue = NewValue


        CurItemData.ColumnName = ColumnName

        Dim CheckItemData As New ItemData

        ' Walking backwards keeps RemoveAt from skipping entries; the older entry for the same
        ' column is dropped, so the latest value wins and moves to the end.
        For i As Integer = AList.Count - 1 To 0 Step -1
            CheckItemData = CType(AList.Item(i), ItemData)
            If ColumnName = CheckItemData.ColumnName Then
                AList.RemoveAt(i)
            End If
        Next


        AList.Add(CurItemData)


    End Sub

    Public Sub RemoveItem(ColumnName As String)
        Dim CItemData As New ItemData

        For i As Integer = AList.Count - 1 To 0 Step -1
            CItemData = CType(AList.Item(i), ItemData)
            If ColumnName = CItemData.ColumnName Then
                AList.RemoveAt(i)
            End If
        Next
    End Sub

    Public Function Get_InsertSql() As String
        Dim RStr As String = ""


        ' An empty table name shows a message and returns "" without clearing the queued items.
        If DataTableName = "" Then
            MsgBox("테이블 명이 지정 되지 않았습니다.")
            Return RStr
        End If

        If AList.Count = 0 Then
            Return RStr
        End If

        Dim NFirstStr As String = ""
        Dim NSecondStr As String = ""
        Dim NItemData As New ItemData
        For i As Integer = 0 To AList.Count - 1
            NItemData = CType(AList(i), ItemData)
            If i = 0 Then
                NFirstStr = NFirstStr & NItemData.ColumnName
                NSecondStr = NSecondStr & GetValueStr(NItemData)

            Else
                NFirstStr = NFirstStr & ", " & NItemData.ColumnName
                NSecondStr = NSecondStr & ", " & GetValueStr(NItemData)

            End If


        Next

        ' For example, name="a" (String) and flag=True (Boolean) on table t give "Insert into t
        ' (name, flag) VALUES ('a', 1);".
        RStr = String.Format("Insert into {0} ({1}) VALUES ({2});", DataTableName, NFirstStr, NSecondStr)
        AList.Clear()
        Return RStr
    End Function
    Public Function Get_UpdateSql() As String
        Dim RStr As String = ""

        If DataTableName = "" Then
            MsgBox("테이블 명이 지정 되지 않았습니다.")
            Return RStr
        End If
        If WhereStr = "" Then
            MsgBox("조건절이 지정 되지 않았습니다.")
            Return RStr
        End If
        If AList.Count = 0 Then
            Return RStr
        End If
        Dim NItemData As New ItemData()

        Dim NFirstStr As String = ""
        For i As Integer = 0 To AList.Count - 1
            NItemData = CType(AList(i), ItemData)
            If i = 0 Then
                NFirstStr = NItemData.ColumnName & " = " & GetValueStr(NItemData)
            Else
                NFirstStr = NFirstStr & ", " & NItemData.ColumnName & " = " & GetValueStr(NItemData)
            End If
        Next
        ' WhereStr is inserted as raw text inside parentheses and then cleared, so the next update
        ' needs a new condition.
        RStr = String.Format("Update {0} Set {1} Where ({2});", DataTableName, NFirstStr, WhereStr)

        WhereStr = ""

        AList.Clear()

        Return RStr
    End Function


    Public Function GetValueStr(NValue As ItemData) As String
        Dim RStr As String = ""
        ' An item with no type name yields an empty literal.
        If NValue.ColumnType = "" Then Return ""
        Select Case NValue.ColumnType
            Case "String"
                RStr = String.Format("'{0}'", MySql.Data.MySqlClient.MySqlHelper.EscapeString(DbNT(NValue.Columnvalue, "")))
                ' A string equal to "now()" in any letter case is emitted unquoted, so MySQL
                ' evaluates it as a function call.
                If LCase(DbNT(NValue.Columnvalue, "").Replace("'", "''")) = "now()" Then RStr = String.Format("{0}", "now()")
            Case "DateTime"
                If NValue.Columnvalue Is DBNull.Value Then
                    RStr = "NULL"
                Else
                    ' The date part uses the current culture's short date format and the time part
                    ' uses 24-hour HH:mm:ss; any value on 1900-01-01 is replaced by now().
                    RStr = String.Format("CAST('{0}' AS datetime)", (CDate(NValue.Columnvalue).ToShortDateString & " " & CDate(NValue.Columnvalue).ToString("HH:mm:ss")))
                    If CDate(NValue.Columnvalue).ToShortDateString = CDate("1900-01-01").ToShortDateString Then
                        RStr = String.Format("{0}", "now()")
                    End If
                End If

            Case "MySqlDateTime"
                Dim NV As MySql.Data.Types.MySqlDateTime
                If Not NValue.Columnvalue Is DBNull.Value Then
                    NV = CType(NValue.Columnvalue, MySql.Data.Types.MySqlDateTime)

                    ' A zero date whose text matches this string is replaced by the current time;
                    ' the "u" format gives "yyyy-MM-dd HH:mm:ssZ", and the Z is removed.
                    If NV.ToString = "0000-00-00 오전 12:00:00" Then
                        RStr = String.Format("'{0}'", Now().ToString("u").Replace("Z", ""))
                        Return RStr
                    End If

                    RStr = String.Format("'{0}'", rsWELVIREL.MyDt(NV).ToString("u").Replace("Z", ""))
                Else
                    RStr = String.Format("NULL")
                End If


            Case "Boolean"

                RStr = ""
                Debug.Print(NValue.ToString)

                ' Booleans are emitted as 1 or 0.
                If CBool(NValue.Columnvalue) = True Then
                    RStr = String.Format("{0}", 1)
                Else
                    RStr = String.Format("{0}", 0)
                End If

            Case Else
                ' All other types are written unquoted through DbVal.
                RStr = String.Format("{0}", DbVal(NValue.Columnvalue))

        End Select

        Return RStr
    End Function

End Class
