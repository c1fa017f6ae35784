' Gives access to a Jet database through OLE DB, with one connection string per instance: a cached
' string built from config.ini, a string given directly, or one built from a file path and
' password. Each method that runs SQL opens its own connection from that string. Most close it
' before returning; the two that return a reader use CloseConnection, so closing the reader closes
' the connection. The parameterized methods write one positional ? per aFieldParm entry and then
' add parameters in the same order, so array order decides which value fills which placeholder.
Imports System.Data.OleDb

Public Class ClsData_oledb

    ''' <summary>
    ''' Each instance keeps the connection string it was built with.
    ''' </summary>
    Private sCnn As String
    ' The string built from config.ini, shared by all instances.
    Private Shared sIniCnn As String

    ''' <summary>
    ''' Goes through GetCnnString, which reads the config file only once per process; a string
    ''' given to another instance is not used.
    ''' </summary>
    Public Sub New()
        '带盘符的完整的MDB文件路径
        sCnn = GetCnnString()

    End Sub

    Public Sub New(ByVal strCnn As String)
        '带盘符的完整的MDB文件路径
        sCnn = strCnn

    End Sub

    ''' <summary>
    ''' Builds a Jet 4.0 OLE DB string for an MDB file that has a database password; both arguments
    ''' go into the string as given.
    ''' </summary>
    Public Sub New(ByVal mdbFile As String, ByVal pwd As String)

        sCnn = "Provider=Microsoft.Jet.OLEDB.4.0;Persist Security Info=true;Jet OLEDB:Database password=" & pwd & ";Data Source=" & mdbFile
    End Sub

    ''' <summary>
    ''' Returns a connection that is already open, and the caller must close it. GetDataTable,
    ''' ExeSelectWithParams and ExeCmdWithParms get their connections here.
    ''' </summary>
    Public Function GetConn() As OleDbConnection
        Dim cnn As New OleDbConnection()

        cnn.ConnectionString = sCnn
        cnn.Open()



        Return cnn

    End Function

    Public Shared Function GetCnnString() As String
        '连接数据库

        If sIniCnn = "" Then
            Dim CnnString As String
            Dim iniPathFile As String = My.Application.Info.DirectoryPath & "\" & "config.ini"
            Dim MdbPathFile As String = GetUini("Parm", "MdbPathFile", "", iniPathFile)
            ' The password slot is left empty, so this string suits only an MDB without a database
            ' password; use the two-argument constructor otherwise.
            CnnString = "Provider=Microsoft.Jet.OLEDB.4.0;Persist Security Info=true;Jet OLEDB:Database password=;Data Source=" & MdbPathFile   '无密码
            sIniCnn = CnnString

        End If
        Return sIniCnn
    End Function

    ''' <summary>
    ''' Holds one column for the parameterized methods. FieldNm is written into the SQL text as the
    ''' column name and also serves as the parameter name, FieldValue is bound to the matching ?,
    ''' and FieldType is read only by ExeCmdWithParms.
    ''' </summary>
    Public Structure aFieldParm
        Public FieldNm As String
        Public FieldValue As Object
        Public FieldType As SqlDbType

        Public Sub New(ByVal fName As String, ByVal fValue As Object, ByVal fType As SqlDbType)
            FieldNm = fName
            FieldValue = fValue
            FieldType = fType
        End Sub
    End Structure
    ''' <summary>
    ''' ExeCmdWithParms builds statements only for cmdInsert and cmdUpdate; any other value,
    ''' cmdSelect included, makes it return 0 without opening a connection.
    ''' </summary>
    Public Enum ExecuteCmd
        cmdInsert = 1
        cmdUpdate = 2
        cmdSelect = 3
    End Enum

    Public Function GetReader(ByVal ssql As String) As OleDbDataReader
        '请使用完后就执行reader.close
        Dim cnn As New OleDbConnection()
        Try
            '连接数据库
            Dim cmd As OleDbCommand

            cnn.ConnectionString = sCnn
            cnn.Open()
            cmd = New OleDbCommand()
            cmd.Connection = cnn
            cmd.CommandText = ssql
            ' CloseConnection keeps the connection open until the caller closes the reader. If the
            ' call fails, the Catch closes the connection before rethrowing.
            Return cmd.ExecuteReader(CommandBehavior.CloseConnection)

        Catch ex As Exception
            cnn.Close()
            cnn.Dispose()
            Throw ex
        End Try

    End Function

    Public Function GetDataTable(ByVal ssql As String) As DataTable
        '用实例（.GetDataTable）执行sql语句返回DataTable,

        '连接数据库
        Dim cmd As OleDbCommand
        Dim cnn As OleDbConnection

        cmd = New OleDbCommand()
        cnn = GetConn()
        cmd.Connection = cnn
        cmd.CommandText = ssql

        Dim reader As OleDbDataReader
        Dim datatab As New DataTable()

        Try
            ' SingleResult asks for the first result set only. If execution fails, the connection
            ' from GetConn is closed here, because the Finally below is never reached.
            reader = cmd.ExecuteReader(CommandBehavior.SingleResult)
        Catch ex As Exception
            cnn.Close()
            cnn.Dispose()

            Throw ex
        End Try

        Try
            ' Load copies all rows into the table, so the reader and the connection can be closed
            ' before the table is returned.
            datatab.Load(reader)
        Finally
            reader.Close()
            cnn.Close()
            cnn.Dispose()
        End Try
        Return datatab


    End Function

    Public Function ExeQueryExist(ByVal strsql As String) As String
        '关闭数据库前获取第一行第一列的值，若字段为null，返回空的字符串''''''''''''


        '连接数据库
        Dim cnn As New OleDbConnection()
        cnn.ConnectionString = sCnn
        cnn.Open()

        Dim cmd As New OleDbCommand(strsql, cnn)

        Dim dr As OleDbDataReader

        Dim S_Val As String
        Try
            dr = cmd.ExecuteReader()
            If dr.Read() Then
                ' A NULL first field and an empty result both give an empty string, so the return
                ' value cannot tell the two apart.
                If IsDBNull(dr(0)) Then
                    S_Val = ""
                Else
                    S_Val = dr.GetValue(0).ToString
                End If

                dr.Close()
            Else
                dr.Close()
                S_Val = ""
            End If
        Catch ex As Exception
            Throw ex
        Finally
            cnn.Close()
            cnn.Dispose()
        End Try

        Return S_Val

    End Function

    Public Function ExeQueryExist_Int32(ByVal strSql As String) As Integer
        ' Val reads the leading number of the string, so "12abc" gives 12, and the empty string
        ' from a missing row or a NULL gives 0.
        Return Val(ExeQueryExist(strSql))
    End Function

    Public Function ExeNonQuerySQL(ByVal strSQL As String) As Long
        '用实例（.ExeNonQuerySQL)执行不返回数据时的INSERT UPDATE DELETE 语句，返回受影响记录数"""""""""""""""""""""""""""""""""""""""""""""""""""

        Dim cnn As New OleDbConnection()
        Try
            '连接数据库
            Dim cmd As OleDbCommand

            cnn.ConnectionString = sCnn
            cnn.Open()

            '执行不需要返回记录集的SQL,返回影响的行数

            cmd = New OleDbCommand(strSQL, cnn)

            Return cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex

        Finally
            cnn.Close()
            cnn.Dispose()
        End Try

    End Function

    Public Function ExeQuerySQLDs(ByVal strsql As String) As DataSet
        '用实例（.ExeQuerySQLDs）执行sql语句返回DataSet,DS一个个表

        Dim cnn As New OleDbConnection()
        Try
            '连接数据库
            Dim cmd As OleDbCommand

            cnn.ConnectionString = sCnn
            cnn.Open()

            cmd = New OleDbCommand(strsql, cnn)
            Dim ds As New DataSet
            Dim da As New OleDbDataAdapter(cmd)
            ' Fill leaves open a connection it finds open, so the Finally has to close it.
            da.Fill(ds)

            Return ds
        Catch ex As Exception
            Throw ex
        Finally
            cnn.Close()
            cnn.Dispose()
        End Try

    End Function

    Public Function ExeSelectWithParams(ByVal strSel As String, ByVal ArrParms() As aFieldParm) As OleDbDataReader
        'SELECT table FROM ...传入参数到sql,'''''''''''
        'ArrParms:参数组
        Dim cnn As OleDbConnection
        Dim rs As OleDbDataReader
        Dim cmd As OleDbCommand
        Dim strSql As String = ""
        Dim aField As aFieldParm
        Dim AWhereCmd As String


        ' ArrParms must hold at least one entry; an empty array fails at this index before any
        ' connection is opened.
        aField = ArrParms(0)
        AWhereCmd = aField.FieldNm & "=" & "?"

        Dim i As Int16
        For i = 1 To ArrParms.Length - 1
            aField = ArrParms(i)
            AWhereCmd = AWhereCmd & " and " & aField.FieldNm & "=" & "?"
        Next
        ' strSel must not carry its own WHERE clause. For example, "select * from T" with fields A
        ' and B gives "select * from T where A=? and B=?".
        strSql = strSel & " where " & AWhereCmd
        
        '连接数据库
        
        cnn = GetConn()
        cmd = New OleDbCommand(strSql, cnn)

        For i = 0 To ArrParms.Length - 1
            aField = ArrParms(i)
            ' Values are added in array order to match the ? placeholders by position. FieldType
            ' is not used here, so the provider infers each type from FieldValue.
            cmd.Parameters.Add(New OleDbParameter(aField.FieldNm, aField.FieldValue))
        Next

        Try
            ' On success the reader owns the connection. If execution throws, the connection is
            ' closed and Nothing is returned instead of an exception, so callers must check for
            ' Nothing.
            rs = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return rs
        Catch
            cnn.Close()
            cnn.Dispose()
            Return Nothing
        End Try

    End Function
    Public Function ExeCmdWithParms(ByVal ExeCmd As ExecuteCmd, ByVal TableNm As String, ByVal ArrParms() As aFieldParm, ByVal strWhere As String) As Int16
        Dim cnn As OleDbConnection
        Dim cmd As OleDbCommand
        Dim aField As aFieldParm

        Dim i As Int16
        Dim strFd As String
        Dim strVal As String
        Dim strSel As String = ""
        Dim strWvalue As String

        Dim parm As OleDbParameter
        Dim RowsAffected As Int16
        Dim ex As Exception

        Select Case ExeCmd
            Case ExecuteCmd.cmdInsert
                strSel = "Insert into " & TableNm & "("
                ' Fields A, B and C for table T give "Insert into T(A,B,C) values(?,?,?)"; an
                ' empty ArrParms fails at this index.
                aField = ArrParms(0)
                strFd = aField.FieldNm
                strVal = "?"
                For i = 1 To ArrParms.Length - 1 'ArrParms.Length  参数个数
                    aField = ArrParms(i)
                    strFd = strFd & "," & aField.FieldNm
                    strVal = strVal & ",?"
                Next
                strSel = strSel & strFd & ") values(" & strVal & ")"

            Case ExecuteCmd.cmdUpdate
                strSel = "Update " & TableNm & " Set "
                aField = ArrParms(0)
                strWvalue = aField.FieldNm & "=?"
                For i = 1 To ArrParms.Length - 1 'ArrParms.Length  参数个数
                    aField = ArrParms(i)
                    strWvalue = strWvalue & "," & aField.FieldNm & "=?"
                Next
                ' strWhere is appended as written, so it must contain the WHERE keyword itself.
                ' Fields A and B with "where id=1" give "Update T Set A=?,B=? where id=1"; only
                ' the Set values are parameters.
                strSel = strSel & strWvalue & " " & strWhere

            Case Else
                strSel = ""

        End Select

        If strSel = "" Then
            Return 0
        End If


        cnn = GetConn()
        cmd = New OleDbCommand(strSel, cnn)

        For i = 0 To ArrParms.Length - 1
            aField = ArrParms(i)
            parm = cmd.CreateParameter
            parm.ParameterName = aField.FieldNm
            ' A throwaway SqlClient.SqlParameter turns the SqlDbType into the matching DbType for
            ' the OLE DB parameter.
            parm.DbType = New SqlClient.SqlParameter(aField.FieldNm, aField.FieldType).DbType
            parm.Value = aField.FieldValue
            parm.Direction = ParameterDirection.Input
            cmd.Parameters.Add(parm)
        Next

        Try
            ' No Finally is present, so both this path and the Catch close the connection
            ' themselves.
            RowsAffected = cmd.ExecuteNonQuery()
            cnn.Close()
            cnn.Dispose()

            Return RowsAffected

        Catch ex
            cnn.Close()
            cnn.Dispose()

            Throw ex

        End Try


    End Function

    Public Function ExeStoreProcedure(ByVal strProcNm As String) As String
        '用实例（.ExeStoreProcedure ）执行存储过程, 返回第一行第一列,若字段为null，返回空的字符串""
        '不带参数执行存储过程
        Dim cnn As New OleDbConnection()
        Dim cmd As OleDbCommand
        Dim ex As Exception

        Dim dr As OleDbDataReader

        Dim S_Val As String

        '连接数据库

        cnn.ConnectionString = sCnn
        cnn.Open()

        cmd = New OleDbCommand()
        cmd.Connection = cnn

        cmd.CommandType = CommandType.StoredProcedure

        '存储过程名称
        cmd.CommandText = strProcNm

        Try
            dr = cmd.ExecuteReader()
            If dr.Read() Then
                ' DBNull's ToString returns an empty string, so a NULL field yields "" here too,
                ' as in ExeQueryExist.
                S_Val = dr.GetValue(0).ToString
                dr.Close()
            Else
                dr.Close()
                S_Val = ""
            End If

        Catch ex
            Throw ex

        Finally
            cnn.Close()
            cnn.Dispose()
        End Try


        Return S_Val

    End Function

End Class
