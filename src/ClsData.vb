' Wraps ADO.NET access to SQL Server for a desktop program: it runs raw SQL into readers, tables,
' datasets or single text values, builds parameterised INSERT, UPDATE and SELECT text from arrays
' of aFieldParm, normalises feed-item tables and hands out a counter from a config table. The
' connection string sCnn is Shared, so every instance, and the shared GetCnnString, sees whatever
' a constructor or ClearCnnStr last wrote. Six methods reuse one per-instance connection opened
' lazily by GetConn, which stays open until Close is called. GetReader, both ExeStoreProcedure
' overloads and getNewUserNo open and release their own connections instead.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration


' for universal Database CRUD
' for small application for desktop 
Public Class ClsData

    ''' <summary>
    ''' Describes one column for the parameterised builders. FieldNm becomes both the column name in
    ''' the SQL text and, with "@" prefixed, the parameter name, so it must be a plain identifier
    ''' and unique within one array.
    ''' </summary>
    Public Structure aFieldParm
        ' -----------  
        Dim FieldNm As String
        Dim FieldValue As Object
        Dim FieldType As System.Data.SqlDbType

        Public Sub New(ByVal fName As String, ByVal fValue As Object, ByVal fType As SqlDbType)
            FieldNm = fName
            FieldValue = fValue
            FieldType = fType
        End Sub

    End Structure
    ''' <summary>
    ''' Selects the statement that ExeCmdWithParms builds; any other value makes it return 0 without
    ''' touching the database.
    ''' </summary>
    Public Enum ExecuteCmd
        cmdInsert = 1
        cmdUpdate = 2
        cmdSelect = 3

    End Enum
    ''' <summary>
    ''' Shared by all instances, so constructing a new ClsData with a string changes the connection
    ''' string for every existing instance too.
    ''' </summary>
    Private Shared sCnn As String
    ''' <summary>
    ''' Per-instance connection cache, filled by GetConn and reset only by Close.
    ''' </summary>
    Private Cnn0 As SqlConnection
    ''' <summary>
    ''' GetCnnString returns the current shared value when one is set, so the config entry is used
    ''' only while sCnn is still empty.
    ''' </summary>
    Public Sub New()
        ' 设置默认Connection为配置文件中的strcnn
        sCnn = GetCnnString()
    End Sub
    Public Sub New(ByVal strCnn As String)
        sCnn = strCnn
    End Sub

    ''' <summary>
    ''' Later calls return the cached Cnn0 without reading sCnn again, so a changed connection
    ''' string takes effect only after Close.
    ''' </summary>
    Public Function GetConn() As SqlConnection
        If Cnn0 Is Nothing Then
            Dim Cnn As New SqlConnection
            Cnn.ConnectionString = sCnn
            Cnn.Open()
            Cnn0 = Cnn
        End If
        Return Cnn0
    End Function
     
    ''' <summary>
    ''' VB compares Nothing as equal to "", so an unset string also triggers the lookup of the
    ''' "strcnn" connection string in the application config.
    ''' </summary>
    Public Shared Function GetCnnString() As String
        If sCnn = "" Then
            sCnn = ConfigurationManager.ConnectionStrings("strcnn").ConnectionString

        End If
        Return sCnn

    End Function
    ''' <summary>
    ''' Uses its own connection. CommandBehavior.CloseConnection ties that connection to the reader,
    ''' so the caller must close the reader to release it. On failure the connection is closed here
    ''' before rethrowing.
    ''' </summary>
    Public Function GetReader(ByVal ssql As String) As SqlDataReader
        Dim sqlCnn As New SqlConnection  'create sql connection 
        Try
            sqlCnn.ConnectionString = sCnn ' set connection value
            sqlCnn.Open() ' open 

            ' prepare command
            Dim sqlcom As New SqlCommand
            sqlcom.Connection = sqlCnn
            sqlcom.CommandText = ssql  ' set sql string to command

            ' execute command
            Return sqlcom.ExecuteReader(CommandBehavior.CloseConnection)

        Catch ex As Exception
            sqlCnn.Close()
            sqlCnn.Dispose()
            Throw (ex)

        End Try

    End Function
    ''' <summary>
    ''' Runs on the cached connection. Load reads the first result set completely and the reader is
    ''' closed in Finally, which frees the shared connection for the next command.
    ''' </summary>
    Public Function GetDataTable(ByVal ssql As String) As DataTable


        Dim sqlcom As New SqlCommand
        Dim Cnn As SqlConnection = GetConn()
        sqlcom.Connection = Cnn
        sqlcom.CommandText = ssql

        ' execute command
        Dim datread As SqlDataReader
        Dim ndt As New DataTable
        Try
            datread = sqlcom.ExecuteReader(CommandBehavior.SingleResult)
        Catch ex As Exception

            Throw ex
        End Try


        Try
            ndt.Load(datread)
        Finally
            ' close things 
            datread.Close()
        End Try

        ' return value    
        Return ndt


    End Function
    'exe a sql that return a single value 
    Public Function ExeQueryExist(ByVal strsql As String) As String
        ' Returns the first column of the first row as text, or "" when there are no rows. A
        ' DBNull first value also becomes "", so callers cannot tell a null from an empty result.
        Dim Cnn As SqlConnection = GetConn()
        Dim sqlCom As New SqlCommand(strsql, Cnn)
        Try

            Dim rtnValue As SqlDataReader = sqlCom.ExecuteReader
            If rtnValue.Read Then

                ExeQueryExist = rtnValue.GetValue(0).ToString
                rtnValue.Close()
            Else
                rtnValue.Close()
                ExeQueryExist = ""
            End If

        Catch ex As Exception
            Throw (ex)
        End Try


    End Function
    'exeQuery return a kay value with kind of int32 language generic type 
    Public Function ExeQueryExist_int32(ByVal strSql As String) As Int32
        ' Val parses leading numeric text, so "" gives 0 and "42abc" gives 42. CInt then rounds to
        ' even, so "2.5" gives 2, and a value beyond the Int32 range throws OverflowException.
        Return CInt(Val(Me.ExeQueryExist(strSql)))
    End Function
    'exe sql that return the count of affected rows 
    Public Function ExeNonQuerySQL(ByVal strSQL As String) As Int64
        ' The result is ExecuteNonQuery's affected-row count widened to Int64; statements that
        ' report no count give -1.
        Try
            Dim Cnn As SqlConnection = GetConn()

            Dim sCom As New SqlCommand(strSQL, Cnn)

            Return sCom.ExecuteNonQuery
        Catch ex As Exception
            Throw (ex)


        End Try

    End Function
    'exe read sql 
    Public Function ExeQuerySQLDs(ByVal strsql As String) As DataSet
        Try
            Dim Cnn As SqlConnection = GetConn()
            Dim dad As SqlDataAdapter
            Dim sCom As New SqlCommand(strsql, Cnn)
            Dim dast As New DataSet
            ' Fill leaves an already open connection open, and GetConn has opened it. Each result
            ' set of the query becomes one table in dast.
            dad = New SqlDataAdapter(sCom)
            dad.Fill(dast)
            Return dast
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function
    ' close connection 
    Public Sub Close()
        ' Disposes only an open connection, but always clears Cnn0, so the next GetConn opens a
        ' fresh connection using the current sCnn.
        If Not Cnn0 Is Nothing Then
            If (Cnn0.State = ConnectionState.Open) Then
                Cnn0.Close()
                Cnn0.Dispose()
            End If
            Cnn0 = Nothing
        End If
    End Sub

    Public Function ExeSelectWithParams(ByVal strSel As String, ByVal ArrParms() As aFieldParm) As SqlDataReader
        Dim DataRd As SqlDataReader
        ' compound the Where phrase 
        Dim strWh As String, Fld As aFieldParm = Nothing
        Dim strSql As String = "", sCom As SqlCommand
        Dim i As Int16

        Dim Cnn As SqlConnection
        ' ArrParms needs at least one element, because element 0 seeds the clause. For strSel
        ' "select * from T" with fields Name and Age, the text becomes "select * from T where
        ' Name=@Name and Age=@Age".
        Fld = ArrParms(0)
        strWh = (Fld.FieldNm & "=" & "@" & Fld.FieldNm)
        For i = 1 To ArrParms.Length - 1
            Fld = ArrParms(i)
            strWh = (strWh & " and " & Fld.FieldNm & "=" & "@" & Fld.FieldNm)
        Next
        strSql = strSel & " where " & strWh
        ' ' create command and add parms 
        ' get the cnnection from get Data
        Cnn = Me.GetConn()
        sCom = New SqlCommand(strSql, Cnn)
        For i = 0 To ArrParms.Length - 1
            Fld = ArrParms(i)
            sCom.Parameters.Add("@" & Fld.FieldNm, Fld.FieldType)
            sCom.Parameters("@" & Fld.FieldNm).Value = Fld.FieldValue
        Next
        ' under  , execute the command and return the datareader 
        Try
            ' Any execution error is swallowed and Nothing returned, so callers must check for it.
            ' The reader sits on the cached connection and must be closed before this instance
            ' runs another command.
            DataRd = sCom.ExecuteReader
        Catch
            DataRd = Nothing
        End Try
        Return DataRd

    End Function

    ''' <summary>
    ''' For select it returns 1 when any row matches, else 0. For insert and update it returns the
    ''' affected rows. strWhere means different things per case: the trailing clause for update and
    ''' the column list for select.
    ''' </summary>
    Public Function ExeCmdWithParms(ByVal ExeCmd As ExecuteCmd, ByVal TableNm As String, ByVal ArrParms() As aFieldParm, ByVal strWhere As String) As Int16
        Dim Cnn As SqlConnection
        Dim Fld As aFieldParm, strFld As String, strField As String
        Dim strSql As String = "", sCom As SqlCommand
        Dim i As Int16
        Select Case ExeCmd
            Case ExecuteCmd.cmdInsert
                ' Fields Name and Age on table T give "Insert into T(Name,Age)
                ' values(@Name,@Age)".
                strSql = "Insert into " & TableNm & "("
                Fld = ArrParms(0)
                strFld = Fld.FieldNm
                strField = "@" & Fld.FieldNm
                For i = 1 To ArrParms.Length - 1
                    Fld = ArrParms(i)
                    strFld = strFld & "," & Fld.FieldNm
                    strField = strField & ",@" & Fld.FieldNm
                Next
                strSql = strSql & strFld & ") values(" & strField & ")"
            Case ExecuteCmd.cmdUpdate
                ' Only ArrParms become parameters, so strWhere such as "where ID=5" must use
                ' literals or the @names of the given fields. The result is "Update T Set
                ' Name=@Name,Age=@Age where ID=5".
                strSql = "Update " & TableNm & " Set "
                Fld = ArrParms(0)
                strField = Fld.FieldNm & "=" & "@" & Fld.FieldNm
                For i = 1 To ArrParms.Length - 1
                    Fld = ArrParms(i)
                    strField = strField & "," & Fld.FieldNm & "=" & "@" & Fld.FieldNm
                Next
                strSql = strSql & strField & " " & strWhere
            Case ExecuteCmd.cmdSelect
                ' strWhere "ID" with field Name gives "Select ID From T where Name=@Name". Only
                ' whether a first row exists is checked.
                strSql = "Select " & strWhere & " From " & TableNm
                Fld = ArrParms(0)
                strField = (Fld.FieldNm & "=" & "@" & Fld.FieldNm)
                For i = 1 To ArrParms.Length - 1
                    Fld = ArrParms(i)
                    strField = strField & " and " & Fld.FieldNm & "=" & "@" & Fld.FieldNm
                Next
                strSql = strSql & " where " & strField
            Case Else
                strSql = ""
        End Select
        ' check the strinsgql 
        If strSql = "" Then
            ' Reached only through Case Else.
            Return 0
        End If
        ' ' create command and add parms 
        Cnn = Me.GetConn()
        sCom = New SqlCommand(strSql, Cnn)
        For i = 0 To ArrParms.Length - 1
            Fld = ArrParms(i)
            sCom.Parameters.Add("@" & Fld.FieldNm, Fld.FieldType)
            sCom.Parameters("@" & Fld.FieldNm).Value = Fld.FieldValue
        Next
        ' under  , execute the command have 2 cases 
        Try
            Dim rtnValue As Integer = 0
            If ExeCmd = ExecuteCmd.cmdSelect Then
                Dim rtn As SqlDataReader = sCom.ExecuteReader
                If rtn.Read Then

                    rtnValue = 1
                End If
                rtn.Close()
            Else
                rtnValue = sCom.ExecuteNonQuery()
            End If
            ' Converting to Int16 throws OverflowException when more than 32767 rows are affected.
            Return CType(rtnValue, Int16)
        Catch ex As Exception
            Throw (ex)
        End Try

    End Function
    ''' <summary>
    ''' Rewrites the table in place and returns the same instance. It supplies pubdate (renaming
    ''' date), description and author (renaming source, then creator). Any exception is caught and
    ''' ignored, so a table lacking a link column comes back with only the first row's pubdate
    ''' rewritten.
    ''' </summary>
    Public Function doItemTab(ByVal tab As DataTable) As DataTable
        Try
            Dim i As Int16
            Dim ColIdx As Int16 = tab.Columns.IndexOf("pubdate")
            If (ColIdx < 0) Then
                ColIdx = tab.Columns.IndexOf("date")
                If ColIdx >= 0 Then
                    tab.Columns(ColIdx).ColumnName = "pubdate"
                Else
                    tab.Columns.Add(New DataColumn("pubdate", GetType(String), ""))
                End If
            End If
            If tab.Columns.IndexOf("description") < 0 Then
                tab.Columns.Add(New DataColumn("description", GetType(String), ""))
            End If
            If tab.Columns.IndexOf("author") < 0 Then
                If tab.Columns.IndexOf("source") > -1 Then
                    tab.Columns("source").ColumnName = "author"
                Else
                    If tab.Columns.IndexOf("creator") > -1 Then
                        tab.Columns("creator").ColumnName = "author"
                    Else
                        tab.Columns.Add(New DataColumn("author", GetType(String), ""))
                    End If
                End If
            End If

            For i = 0 To tab.Rows.Count - 1
                ' Strips the zone letters CST, EST and MST so IsDate can parse the rest. The zone
                ' offset is dropped rather than applied.
                tab.Rows(i)("pubdate") = tab.Rows(i)("pubdate").ToString.Replace("CST", "").Replace("EST", "").Replace("MST", "")
                If IsDate(tab.Rows(i)("pubdate").ToString) Then
                    Dim xdt As Date = CDate(tab.Rows(i)("pubdate").ToString)
                    ' A parsed date later than one day from now is moved back one year.
                    If xdt > DateAdd(DateInterval.Day, 1, Now()) Then
                        xdt = DateAdd(DateInterval.Year, -1, xdt)
                    End If
                    ' Stored as text; values that cannot be parsed become the current time in the
                    ' default local format.
                    tab.Rows(i)("pubdate") = Format(xdt, "yyyy-MM-dd H:mm:ss")
                Else
                    tab.Rows(i)("pubdate") = Now().ToString
                End If
                tab.Rows(i)("link") = tab.Rows(i)("link").ToString.Trim
            Next
        Catch ex As Exception
        End Try

        Return tab
    End Function
    '获取新闻词汇表 
    Public Function GetWordTable() As DataTable

        ' A separate ClsData keeps its connection apart from this instance's cached one; its
        ' default constructor leaves a non-empty shared sCnn unchanged.
        Dim objData As New ClsData
        Dim strSql = "select ID,WD,PH,SH,PT,ST from Word"
        Dim tab As DataTable = objData.GetDataTable(strSql)
        objData.Close()

        ' With WD as primary key, tab.Rows.Find can look a word up; assigning it throws if WD
        ' holds duplicates or nulls.
        Dim PrimaryKeys(0) As DataColumn
        PrimaryKeys(0) = tab.Columns("WD")
        tab.PrimaryKey = PrimaryKeys
       
        Return tab

    End Function
    'exe a stored procedure that return a single value 
    Public Function ExeStoreProcedure(ByVal strProcNm As String) As String
        ' Uses its own connection, closed in Finally whether or not the procedure fails.
        Dim Cnn As SqlConnection = New SqlConnection
        Cnn.ConnectionString = sCnn ' set connection value
        Cnn.Open() ' open 

        ' prepare command
        Dim sqlcom As New SqlCommand
        sqlcom.Connection = Cnn
        sqlcom.CommandType = System.Data.CommandType.StoredProcedure ' 
        sqlcom.CommandText = strProcNm  ' set sql string to command
        Try
            Dim rtnValue As SqlDataReader = sqlcom.ExecuteReader
            If rtnValue.Read Then

                ExeStoreProcedure = rtnValue.GetValue(0).ToString
                rtnValue.Close()
            Else
                rtnValue.Close()
                ExeStoreProcedure = ""
            End If

        Catch ex As Exception
            Throw (ex)
        Finally
            ' at last close cnn, command 
            Cnn.Close()
            Cnn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns ExecuteNonQuery's count as text, not a value read from the procedure. Every
    ''' parameter is input-only, and ArrParms(0) below requires a non-empty array.
    ''' </summary>
    Public Function ExeStoreProcedure(ByVal strProcNm As String, ByVal ArrParms() As aFieldParm) As String
        Dim Cnn As SqlConnection = New SqlConnection
        Dim Fld As aFieldParm
        Dim i As Integer
        Dim sCom As SqlCommand
        Cnn.ConnectionString = sCnn ' set connection value
        Cnn.Open() ' open 

        ' prepare command
        sCom = New SqlCommand
        sCom.Connection = Cnn
        sCom.CommandType = System.Data.CommandType.StoredProcedure ' 
        sCom.CommandText = strProcNm  ' set sql string to command

        Fld = ArrParms(0)

        ' add parameters 
        Dim par As SqlParameter
        For i = 0 To ArrParms.Length - 1
            Fld = ArrParms(i)
            par = New SqlParameter("@" & Fld.FieldNm, Fld.FieldType)
            par.Value = Fld.FieldValue

            sCom.Parameters.Add(par)


        Next

        Dim rtn As Integer
        Try
            rtn = sCom.ExecuteNonQuery
        Finally
            ' at last close cnn, command 
            Cnn.Close()
            Cnn.Dispose()
        End Try

        Return CStr(rtn)

    End Function

    ' read key value and update key val+1 , if not exist will return 0
    Public Function getNewUserNo() As Int64
        ' Returns the stored value before incrementing it: a stored 100 returns 100 and leaves
        ' 101. The read and the update share one Serializable transaction, so they commit or roll
        ' back together.
        Dim sqlStr As String = "select KeyVAL from config where KeyNm='cuUserNo'"
        ' get connection 
        Dim sqlCnn As New SqlConnection
        sqlCnn.ConnectionString = sCnn
        sqlCnn.Open()
        '
        Dim rtnValue As SqlDataReader = Nothing
        Dim Trans As SqlTransaction = sqlCnn.BeginTransaction(IsolationLevel.Serializable)
        Try
            Dim sqlcom As New SqlCommand(sqlStr, sqlCnn, Trans)
            ' read for  result
            rtnValue = sqlcom.ExecuteReader
            If rtnValue.Read Then

                ' CLng on a DBNull value throws, which takes the rollback path.
                getNewUserNo = CLng(rtnValue.GetValue(0))
                rtnValue.Close()
            Else
                ' With no cuUserNo row the update below changes nothing, so 0 is returned on every
                ' call.
                getNewUserNo = 0
                rtnValue.Close()
            End If

            ' update value 
            sqlStr = "update config set KeyVal=Keyval+1 where  KeyNm='cuUserNo'"
            ' Reusing the command keeps both the connection and the transaction for the update.
            sqlcom.CommandText = sqlStr  ' set new sqlstr
            sqlcom.ExecuteNonQuery()
            Trans.Commit()

        Catch ex As Exception
            If rtnValue IsNot Nothing Then rtnValue.Close()
            Trans.Rollback()
            Throw (ex)

        Finally
            sqlCnn.Close()
            sqlCnn.Dispose()
        End Try

    End Function

    Public Sub ClearCnnStr()
        ' Clears the shared string for all instances, so the next GetCnnString reloads it from the
        ' config; connections already cached by GetConn keep working.
        sCnn = ""

    End Sub

End Class
