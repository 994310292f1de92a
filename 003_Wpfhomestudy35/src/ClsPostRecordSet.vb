''' <summary>
''' Builds a form post to tothw.aspx on PostServerIP. The constructor adds the db name and an exestr
''' value chosen from the server enum. mssql shares value 5 with msimt, so both send imtmswcy, and
''' an undefined value adds no exestr. OpenSql then adds the query text, stores the DataTable
''' returned by GetDt in dtable, and reports whether it is non-Nothing. close disposes that table.
''' </summary>
Public Class ClsPostRecordSet
    Private cwp As ClsWebPost
    Public dtable As DataTable

    Public Enum enum_Serveriplist
        s103 = 0
        tot1 = 2
        tot2 = 3
        tot3 = 4
        msimt = 5
        mssql = 5
    End Enum
    Sub New(ServerIPadd As enum_Serveriplist, Dbname As String)
        cwp = New ClsWebPost("http://" & PostServerIP & "/onstudy/tothw.aspx")
        cwp.addParam("db", Dbname, False)


        Select Case ServerIPadd

            Case enum_Serveriplist.s103
                cwp.addParam("exestr", "s103wcy", False)
            Case enum_Serveriplist.tot1
                cwp.addParam("exestr", "tot1wcy", False)
            Case enum_Serveriplist.tot2
                cwp.addParam("exestr", "tot2wcy", False)
            Case enum_Serveriplist.tot3
                cwp.addParam("exestr", "tot3wcy", False)
            Case enum_Serveriplist.msimt
                cwp.addParam("exestr", "imtmswcy", False)

        End Select
    End Sub

    Public Function OpenSql(Sqlstr As String, Optional ByVal noReturn As Boolean = False) As Boolean
        cwp.addParam("sqstr", Sqlstr, True)
        dtable = cwp.GetDt()
        If Not (dtable Is Nothing) Then
            Return True
        Else
            Return False
        End If

    End Function


    Public Sub close()

        If Not (dtable Is Nothing) Then
            dtable.Dispose()
        End If


    End Sub

End Class
