Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.IO

Module modDAL

#Region " Public Data Structures "

    ''' <summary>
    ''' Holds the result of a connection attempt. When both attempts fail, connect_to_mdb
    ''' concatenates the fields from each.
    ''' </summary>
    Public Structure INFO
        Public success As Boolean
        Public errMsg As String
        Public errStack As String
        Public methodName As String
    End Structure

#End Region

#Region " Declarations "

    ''' <summary>
    ''' The log and the database both live in install_location, the application's base directory.
    ''' </summary>
    Private Const PROCESS_LOG As String = "GSTR.log"
    Private Const DEFAULT_MDB As String = "GSTR.mdb"

    ''' <summary>
    ''' The single shared connection, opened by connect_oledb or connect_jet and used by read_query,
    ''' exec_query and AccessBulkCopy. release_connection sets it back to Nothing.
    ''' </summary>
    Private gCn As OleDbConnection = Nothing
    Public install_location As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>
    ''' Last-error text and stack trace shared by the error handlers. read_query, exec_query and
    ''' AccessBulkCopy reset errvar to "" on success.
    ''' </summary>
    Public errvar As String = ""
    Public errstack As String = ""

#End Region

#Region " Helper Functions "

    ''' <summary>
    ''' coltype is a type name resolved by Type.GetType, such as "System.Int32". Errors here are
    ''' only recorded in errvar, not logged.
    ''' </summary>
    Public Sub addDataColumn(ByRef dt As DataTable, ByVal colname As String, ByVal coltype As String, Optional ByVal default_value As Object = Nothing)

        On Error GoTo errHandler

        Dim dc As DataColumn = New DataColumn()

        With dc
            .ColumnName = colname
            .DataType = Type.GetType(coltype)
            .AllowDBNull = True
            If Not default_value Is Nothing Then .DefaultValue = default_value
        End With

        ' Because dt is ByRef, a Nothing table is replaced by a new one that the caller receives.
        If dt Is Nothing Then dt = New DataTable()
        dt.Columns.Add(dc)
        Exit Sub

errHandler:
        errvar = Err.Description
    End Sub

    ''' <summary>
    ''' columns and values are paired by index, so values needs at least as many entries as columns.
    ''' When doInsertAt is True, the row goes in at insertPos instead of being appended.
    ''' </summary>
    Public Sub addDataRow(ByRef dt As DataTable, ByVal columns() As String, ByVal values() As Object, _
                          Optional ByVal doInsertAt As Boolean = False, Optional ByVal insertPos As Integer = 0)

        On Error GoTo errHandler

        Dim drow As DataRow = dt.NewRow()

        For iInd = columns.GetLowerBound(0) To columns.GetUpperBound(0)
            drow(columns(iInd)) = values(iInd)
        Next

        Select Case doInsertAt
            Case False
                dt.Rows.Add(drow)
            Case True
                dt.Rows.InsertAt(drow, insertPos)
        End Select
        Exit Sub

errHandler:
        errvar = Err.Description
    End Sub

    ''' <summary>
    ''' Appends one line to the process log. Any failure, such as the file being held by another
    ''' writer while FileShare.None is requested, is ignored without a message.
    ''' </summary>
    Public Sub writeLogEntry(ByVal entryToWrite As String, Optional ByVal isError As Boolean = False, _
                             Optional ByVal sMethodname As String = "", Optional ByVal stackTrace As String = "")

        On Error GoTo errHandler

        Dim processLogFile As String = Path.Combine(install_location, PROCESS_LOG)
        Dim log_stream = New FileStream(processLogFile, FileMode.Append, FileAccess.Write, FileShare.None)
        Dim log_file As StreamWriter = New StreamWriter(log_stream)

        If isError Then
            Dim errFile As String = StrConv(Mid(stackTrace, InStrRev(stackTrace, ":") + 1), VbStrConv.ProperCase)
            log_file.WriteLine(Format(Date.Now, "dd/MM/yyyy hh:mm:ss tt") & " :: " & "Method = " & sMethodname & ", " & _
                               errFile.Replace("Line ", "Line #") & ", ErrorDescription = " & entryToWrite)
        Else
            log_file.WriteLine(Format(Date.Now, "dd/MM/yyyy hh:mm:ss tt") & " :: " & entryToWrite)
        End If

        log_file.Flush()

        ' close the file
        log_file.Close()
        log_stream.Close()

        Exit Sub

errHandler:
    End Sub

    ''' <summary>
    ''' Tries the ACE provider first and falls back to Jet on the same file. When both fail, the
    ''' messages are joined, for example "ACE error, (JET) -&gt;Jet error" with methodName
    ''' "connect_oledb, connect_jet".
    ''' </summary>
    Public Function connect_to_mdb() As INFO

        On Error GoTo errHandler

        Dim result As New INFO
        result.errMsg = ""
        result.errStack = ""
        result.methodName = "connect_to_mdb"
        result.success = False

        Dim dbFile As String = Path.Combine(install_location, DEFAULT_MDB)
        result = connect_oledb(dbFile)

        If result.success = False Then
            Dim r As INFO = connect_jet(dbFile)
            If r.success = False Then
                result.errMsg &= ", (JET) ->" & r.errMsg
                result.errStack &= ", (JET) ->" & r.errStack
                result.methodName &= ", " & r.methodName
                result.success = False
            ElseIf r.success = True Then
                result = r
            End If
            Return result
        ElseIf result.success = True Then
            Return result
        End If
        Exit Function

errHandler:
        With result
            .errMsg = Err.Description
            If Err.GetException IsNot Nothing Then .errStack = Err.GetException.StackTrace
            .methodName = "connect_to_mdb"
            .success = False
        End With
        Return result
    End Function

    ''' <summary>
    ''' On Error Resume Next lets each drop run even when an earlier one fails, and exec_query logs
    ''' each failure itself. Setting gCn to Nothing makes any later call do nothing.
    ''' </summary>
    Public Sub release_connection(Optional ByVal tables_to_remove() As String = Nothing)

        On Error Resume Next
        If Not gCn Is Nothing Then
            Dim rec_aff As Integer
            If tables_to_remove IsNot Nothing AndAlso tables_to_remove.Length > 0 Then
                For iInd = tables_to_remove.GetLowerBound(0) To tables_to_remove.GetUpperBound(0)
                    rec_aff = exec_query("drop table [" & tables_to_remove(iInd) & "]")
                Next
            End If
            If gCn.State <> ConnectionState.Closed Then gCn.Close()
        End If
        gCn = Nothing
    End Sub

#End Region

#Region " File Helpers "

    ''' <summary>
    ''' A failed check or create is only logged; the caller goes on to the insert regardless.
    ''' </summary>
    Public Sub check_or_create_table(ByVal table As String, ByVal script As String)

        On Error GoTo errHandler

        ' The where 1=2 probe returns no rows but succeeds only when the table exists. Logging is
        ' turned off because a missing table is an expected case here.
        Dim dt_res As DataTable = read_query("select * from [" & table & "] where 1=2", False)
        If Not dt_res Is Nothing Then Exit Sub
        Dim rec_aff As Integer = exec_query(script)
        ' -1 is exec_query's failure value, which it has already logged. Control then falls into
        ' the handler below, which writes another entry.
        If rec_aff = -1 Then
            'table could not be created, log the error...
        Else
            Exit Sub
        End If

errHandler:
        errvar = Err.Description

        If Err.GetException IsNot Nothing Then errstack = Err.GetException.StackTrace Else errstack = ""

        writeLogEntry(errvar, True, "check_or_create_table", errstack)
    End Sub

    ''' <summary>
    ''' Opens the shared connection if it is not already open. On any failure, including a Nothing
    ''' gCn, it returns Nothing, so callers test the result for Nothing.
    ''' </summary>
    Public Function read_query(ByVal select_command As String, Optional ByVal logerror As Boolean = True) As DataTable

        On Error GoTo errHandler

        Dim cmdSelect As OleDbCommand = New OleDbCommand(select_command)

        With cmdSelect
            .CommandType = CommandType.Text
            If gCn.State <> ConnectionState.Open Then gCn.Open()
            .Connection = gCn
            ' A CommandTimeout of 0 means the command waits without a time limit.
            .CommandTimeout = 0
        End With

        Dim adp As OleDbDataAdapter = New OleDbDataAdapter(cmdSelect)
        Dim ds As New DataSet
        adp.Fill(ds, "data")
        Dim dt As DataTable = ds.Tables("data")
        cmdSelect.Dispose()
        adp.Dispose()
        ds.Dispose()
        errvar = ""

        Return dt

errHandler:
        errvar = Err.Description
        If Err.GetException IsNot Nothing Then errstack = Err.GetException.StackTrace Else errstack = ""
        If logerror Then writeLogEntry(errvar, True, "read_query", errstack)
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the rows affected reported by ExecuteNonQuery, or -1 after logging when the command
    ''' fails; check_or_create_table treats -1 as failure.
    ''' </summary>
    Public Function exec_query(ByVal script As String) As Integer

        On Error GoTo errHandler

        Dim rec_aff As Integer = 0
        Dim cmdExec As OleDbCommand = New OleDbCommand(script)

        With cmdExec
            .CommandType = CommandType.Text
            If gCn.State <> ConnectionState.Open Then gCn.Open()
            .Connection = gCn
            .CommandTimeout = 0
            rec_aff = .ExecuteNonQuery()
        End With

        errvar = ""
        Return rec_aff

errHandler:
        errvar = Err.Description
        If Err.GetException IsNot Nothing Then errstack = Err.GetException.StackTrace Else errstack = ""
        writeLogEntry(errvar, True, "exec_query", errstack)
        Return -1

    End Function

    ''' <summary>
    ''' Replaces the table's whole contents: all existing rows are deleted, then every row of the
    ''' given table is inserted. Returns {True, rows inserted} or {False, 0}, which the Load handler
    ''' reads as res(0) and res(1).
    ''' </summary>
    Public Function AccessBulkCopy(ByVal table As DataTable) As Object()

        On Error GoTo errHandler

        ' The result of the delete is not checked; a failure is only logged by exec_query.
        exec_query("delete from [" & table.TableName & "]")

        Dim cmdBuilder As OleDbCommandBuilder
        Dim adptTable As OleDbDataAdapter

        For Each row As DataRow In table.Rows
            ' Update inserts only rows in the Added state. Rows marked Unchanged are switched to
            ' Added so they are not skipped and left out of the count.
            If row.RowState = DataRowState.Unchanged Then row.SetAdded()
        Next

        adptTable = New OleDbDataAdapter("select * from [" & table.TableName & "]", gCn)
        cmdBuilder = New OleDbCommandBuilder(adptTable)

        'tell ole connection builder the prefix and the suffix used...
        cmdBuilder.QuotePrefix = "["
        ' The brackets let the generated INSERT quote column names that contain spaces or reserved
        ' words.
        cmdBuilder.QuoteSuffix = "]"

        'Force the builder of the insert, update, and delete commands
        'passing in the value True to indicate that an exception should be thrown
        'if a primary key or unique column can not be determined...
        cmdBuilder.GetInsertCommand(True)
        ' For example, a table of 150 rows, all Added, gives updated = 150.
        Dim updated As Integer = adptTable.Update(table) 'will return affected rows

        errvar = ""

        Return New Object() {True, updated}

errHandler:
        errvar = Err.Description
        If Err.GetException IsNot Nothing Then errstack = Err.GetException.StackTrace Else errstack = ""
        writeLogEntry(errvar, True, "AccessBulkCopy", errstack)
        Return New Object() {False, 0}

    End Function

#End Region

#Region " Connection Handlers "

    ''' <summary>
    ''' Leaves gCn open on success. On failure, gCn is reset to Nothing so later queries do not use
    ''' a connection that never opened.
    ''' </summary>
    Private Function connect_oledb(ByVal source_file As String) As INFO

        On Error GoTo errHandler

        Dim result As INFO
        result.errMsg = ""
        result.errStack = ""
        result.methodName = "connect_oledb"
        result.success = False

        gCn = New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0; Data Source=" & source_file & "; Persist Security Info=False;")
        gCn.Open()

        result.success = True
        Return result

errHandler:
        With result
            .errMsg = Err.Description
            If Err.GetException IsNot Nothing Then .errStack = Err.GetException.StackTrace
            .methodName = "connect_oledb"
            .success = False
        End With
        gCn = Nothing
        Return result
    End Function

    ''' <summary>
    ''' Same contract as connect_oledb but with the Jet 4.0 provider. connect_to_mdb calls it only
    ''' after the ACE attempt fails.
    ''' </summary>
    Private Function connect_jet(ByVal source_file As String) As INFO

        On Error GoTo errHandler

        Dim result As INFO
        result.errMsg = ""
        result.errStack = ""
        result.methodName = "connect_jet"
        result.success = False

        gCn = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & source_file & "; User Id=admin;Password=;")
        gCn.Open()

        result.success = True
        Return result

errHandler:
        With result
            .errMsg = Err.Description
            If Err.GetException IsNot Nothing Then .errStack = Err.GetException.StackTrace
            .methodName = "connect_jet"
            .success = False
        End With
        gCn = Nothing
        Return result
    End Function

#End Region

End Module
