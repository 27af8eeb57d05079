Imports System.Data.SqlClient
Imports System.Text

Namespace MSSQL
Public Class Db
	Private gcn As SqlConnection
	Private _cs As ConnectionString
	Private _spid As Int32
	''' <summary>
	''' Client-side count of open transaction levels. Only this class's Tran methods update it.
	''' </summary>
	Private _TranCountEstimate As Integer

	Private _userId As Int16

	' SQL Understands only english date format
	Private Shared sqlCulture As Globalization.CultureInfo = Globalization.CultureInfo.GetCultureInfo(1033)

	' Must be created by OpenConnection
	Private Sub New()
	End Sub

	Public Shared Function OpenConnection(ByVal objConnectionString As ConnectionString, userId As Int16) As Db
		Dim retDB As Db
		retDB = OpenConnection(objConnectionString.Value)
		retDB._cs = objConnectionString
		retDB._userId = userId
		Return retDB
	End Function

	Private Shared Function OpenConnection(ByVal cs As String) As Db
		Dim retCnt As New Db
		retCnt.ConnectToDB(cs)
		Return retCnt
	End Function

	Private Sub ConnectToDB(ByVal cs As String)
		' ***********************
		' Opens connection to DB
		' ***********************

		Dim lclCnt As SqlConnection = New SqlConnection
		' The exception is held and rethrown after the Try. gcn is assigned only after a
		' successful Open, so a failed open leaves it Nothing.
		Dim fEx As Exception = Nothing

		' Built connection string
		lclCnt.ConnectionString = cs

		Try
			lclCnt.Open()
			gcn = lclCnt
		Catch ex As Exception
			lclCnt = Nothing
			fEx = ex
		End Try
		If Not fEx Is Nothing Then
			Throw fEx
		End If

		' Read SPID
		Try
			' SPID identifies this server session. It is read once, right after opening.
			_spid = CInt(SQLExecScalar("select @@spid"))
		Catch ex As Exception
			fEx = ex
			gcn.Close()
		End Try
		If Not fEx Is Nothing Then
			Throw New JallevexException("SE01002E_SQL_READSPID_FAILED",, fEx)
		End If
	End Sub

	Public Function CloneConnection() As Db
		Dim newDB As New Db()
		newDB._cs = _cs
		newDB._userId = _userId
		' Opens a separate session with its own SPID, transactions and isolation level. _cs must
		' be set, so the source must come from the public OpenConnection.
		newDB.ConnectToDB(_cs.Value)
		Return newDB
	End Function

	Public Function CloseConnection(ByVal poolClear As Boolean, ByRef fEx As Exception) As Integer
		' Returns 0 on success
		Dim ex As Exception
		' Zero may be returned so we sign the close with value 16 (non zero)
		Dim vRes As Integer = 0

		' 1 means never connected. 0 means already closed or closed now. 16 means ClearPool or
		' Close threw, and only then is fEx assigned.
		If gcn Is Nothing Then
			Return 1
		End If

		If gcn.State <> ConnectionState.Open Then
			Return 0
		End If

		Try
			If poolClear Then
				' Discards pooled connections for this connection string, so the next open creates
				' a fresh physical connection.
				SqlConnection.ClearPool(gcn)
			End If
			gcn.Close()
		Catch ex
			fEx = ex
			vRes = 16
		End Try

		Return vRes
	End Function

	Public ReadOnly Property Connection() As SqlConnection
		<System.Diagnostics.DebuggerStepThrough()> _
		Get
			Return gcn
		End Get
	End Property

	Public ReadOnly Property Spid() As Int32
		<System.Diagnostics.DebuggerStepThrough()> _
		Get
			Return _spid
		End Get
	End Property

	Public Property DBNameInUse() As String
		' Name of database in use
		Get
			Return gcn.Database
		End Get
		Set(ByVal Value As String)
			' Requires an open connection. This switches the current database for the whole
			' session.
			gcn.ChangeDatabase(Value)
		End Set
	End Property

	' *******************************************************************************************
	' * Transactions
	' *******************************************************************************************
	Public Sub TranSetIsoLevel(ByVal iso As IsolationLevel)
		Dim isoStrSql As String
		Dim fEx As Exception = Nothing

		' Determine isolation level
		Select Case iso
			Case System.Data.IsolationLevel.ReadCommitted
				isoStrSql = "read committed"

			Case System.Data.IsolationLevel.ReadUncommitted
				isoStrSql = "read uncommitted"

			Case System.Data.IsolationLevel.Serializable
				isoStrSql = "serializable"

			Case System.Data.IsolationLevel.RepeatableRead
				isoStrSql = "repeatable read"

			' Snapshot, Chaos and Unspecified have no mapping here and are rejected.
			Case Else
				Throw New JallevexException("SE01081L_SQL_ISOLEVEL_UNKNOWN",
				 New String() {iso.ToString()})
		End Select

		Try
			' The isolation level applies to the whole session. It stays in force for later
			' transactions on this connection until it is set again.
			SQLExecNQ("set transaction isolation level " + isoStrSql)
		Catch ex As Exception
			fEx = ex
		End Try
		If Not fEx Is Nothing Then
			Throw New JallevexException("SE01082E_SQL_ISOLEVEL_SWITCHFAILED",, fEx)
		End If
	End Sub

	Public Sub TranBegin()
		TranBegin(IsolationLevel.Unspecified)
	End Sub

	Public Sub TranBegin(ByVal iso As IsolationLevel)
		Dim fEx As Exception = Nothing

		Try
			' Set isolation level
			If iso <> System.Data.IsolationLevel.Unspecified Then
				TranSetIsoLevel(iso)
			End If
		Catch ex As Exception
			fEx = ex
		End Try

		' If switching the isolation level fails, no transaction is started and the estimate is
		' unchanged. Both failures surface as SE01083E.
		If fEx Is Nothing Then
			' Begin transaction only if isolation passes
			Try
				SQLExecNQ("begin tran")
				' The estimate only moves after the server accepted BEGIN TRAN.
				_TranCountEstimate += 1
			Catch ex As Exception
				fEx = ex
			End Try
		End If
		If Not fEx Is Nothing Then
			Throw New JallevexException("SE01083E_SQL_TRAN_BEGIN_FAILED",, fEx)
		End If
	End Sub

	Public Sub TranCommit()
		' *****************
		' Commit Tran
		' *****************

		Dim fEx As Exception = Nothing

		Try
			SQLExecNQ("commit")
			' In SQL Server a nested COMMIT only lowers @@trancount by one. Work is committed only
			' when the outermost level is committed.
			_TranCountEstimate -= 1
		Catch ex As Exception
			fEx = ex
		End Try

		If Not fEx Is Nothing Then
			Throw New JallevexException("SE01084E_SQL_TRAN_COMMIT_FAILED",, fEx)
		End If
	End Sub

	Public Sub TranCommitAll()
		' *****************
		' Commit all tran
		' *****************

		Dim fEx As Exception = Nothing

		Try
			' Commits every nesting level in one batch, so the estimate can be reset to zero.
			SQLExecNQ("while @@trancount > 0 commit")
			_TranCountEstimate = 0
		Catch ex As Exception
			fEx = ex
		End Try

		If Not fEx Is Nothing Then
			Throw New JallevexException("SE01085E_SQL_TRAN_COMMITALL_FAILED",, fEx)
		End If
	End Sub

	Public Sub TranRollback()
		Dim fEx As Exception = Nothing

		Try
			' ROLLBACK without a savepoint name undoes every nesting level, so @@trancount drops
			' to 0. The @@trancount guard avoids an error when no transaction is open.
			SQLExecNQ("if @@trancount > 0 rollback")
			_TranCountEstimate = 0
		Catch ex As Exception
			fEx = ex
		End Try

		If Not fEx Is Nothing Then
			Throw New JallevexException("SE01086E_SQL_TRAN_ROLLBACK_FAILED",, fEx)
		End If
	End Sub

	Public Function TranGetTranCount() As Integer
		' **************************************
		' Returns real SQL tran count
		' Sets estimate as well
		' **************************************
		Dim cnt As Integer = -1
		Dim fEx As Exception

		' Updates estimate of tran count
		fEx = Nothing
		Try
			cnt = CInt(SQLExecScalar("select @@trancount"))
			' Resynchronises the estimate with the server's real count.
			_TranCountEstimate = cnt
		Catch ex As Exception
			fEx = ex
		End Try
		If Not fEx Is Nothing Then
			Throw New JallevexException("SE01087E_SQL_TRAN_GETCOUNT_FAILED",, fEx)
		End If

		Return cnt
	End Function

	Public ReadOnly Property TranCountEstimate() As Integer
		' ************************************************************
		' Returns tran count estimate
		'
		' NOTE:
		' If tran is forced to rollback or script issues "commit all"
		' this count is estimate and can differ from SQL real TranCount
		' ************************************************************
		<System.Diagnostics.DebuggerStepThrough()> _
		Get
			Return _TranCountEstimate
		End Get
	End Property

	Public ReadOnly Property IsInTransaction() As Boolean
		' **************************************
		' Returns true if is in transaction
		' **************************************
		<System.Diagnostics.DebuggerStepThrough()> _
		Get
			' Uses the client-side estimate, not the server. After a server-forced rollback this
			' can report True with no transaction open.
			If _TranCountEstimate > 0 Then
				Return True
			Else
				Return False
			End If
		End Get
	End Property

	' *******************************************************************************************
	' * CRUD functions
	' *******************************************************************************************
	Public Function SQLRawUpdate(ByVal tableName As String, ByVal rid As Guid, ByVal columns() As String,
		ByVal data() As Object) As Integer
		' *******************************************************************
		' Update data using SQL "update statement".
		' Take rowId as location.
		' Returns number of updated records.
		'
		' It fails if data or columns is null,
		' if their dimension is different
		' if fails the update.
		' Runtime errors are generated (by whom call this function)
		' *******************************************************************
		Dim strSql As String
		Dim strValues As String
		Dim i As Integer

		If columns Is Nothing Or data Is Nothing _
		 Or tableName Is Nothing Then
			Throw New JallevexException("SE01021L_SQL_RAW_UPDATE_NULLPARAM")
		End If
		If columns.Length <> data.Length Then
			Throw New JallevexException("SE01022L_SQL_RAW_UPDATE_DIFFPARAMCOUNT")
		End If

		strSql = ""
		strValues = ""

		Dim vals(columns.Length - 1) As Object

		' Build a list of values to insert
		For i = 0 To columns.Length - 1
			' Column i is bound to @p{i}, matching vals(i). For columns {"A","B"}, this builds ",
			' A = @p0" and ", B = @p1", and Substring(2) drops the first ", ". An empty columns
			' array makes Substring(2) throw.
			strValues = strValues + ", " + columns(i) + " = @p" + CStr(i) + _
			 vbNewLine
			vals(i) = GetParamValue(data(i))
		Next i
		' Remove trailing comma-blank
		strValues = strValues.Substring(2)

		strSql = "update " + tableName + vbNewLine + "set " + strValues + _
		 "where rowid = '" + rid.ToString + "' select @@rowcount"

		Return CInt(SQLExecScalarParams(strSql, vals))
	End Function

	Public Function SQLRawUpdate(ByVal tableName As String, ByVal rid As Guid, ByVal updateDate As DateTime, ByVal columns() As String, _
		ByVal data() As Object) As Integer
		' *******************************************************************
		' Update data using SQL "update statement".
		' Take rowId as location.
		' Returns number of updated records.
		'
		' It fails if data or columns is null,
		' if their dimension is different
		' if fails the update.
		' Runtime errors are generated (by whom call this function)
		' *******************************************************************
		Dim strSql As String
		Dim strValues As String
		Dim i As Integer

		If columns Is Nothing Or data Is Nothing _
		 Or tableName Is Nothing Then
			Throw New JallevexException("SE01021L_SQL_RAW_UPDATE_NULLPARAM")
		End If
		If columns.Length <> data.Length Then
			Throw New JallevexException("SE01022L_SQL_RAW_UPDATE_DIFFPARAMCOUNT")
		End If

		strSql = ""
		strValues = ""

		Dim vals(columns.Length - 1) As Object

		' Build a list of values to insert
		For i = 0 To columns.Length - 1
			strValues = strValues + ", " + columns(i) + " = @p" + CStr(i) + _
			 vbNewLine
			vals(i) = GetParamValue(data(i))
		Next i
		' Remove trailing comma-blank
		strValues = strValues.Substring(2)

		strSql = "update " + tableName + vbNewLine + "set " + strValues + _
		 "where rowid = '" + rid.ToString + "'"

		' A zero Ticks value (an unset DateTime) skips the optimistic check. Otherwise the
		' expected updatedate is bound as the next parameter after the columns; with 3 columns it
		' is @p3. A result of 0 then means the row was missing or its updatedate had changed.
		If updateDate.Ticks <> 0 Then
			ReDim Preserve vals(columns.Length)
			vals(columns.Length) = updateDate
			strSql += " and updatedate = @p" + CStr(columns.Length)
		End If

		' @@rowcount must directly follow the update, or it would report a different statement's
		' count.
		strSql += " select @@rowcount"
		Return CInt(SQLExecScalarParams(strSql, vals))
	End Function

	Public Function SQLRawInsert(ByVal tableName As String, ByVal columns() As String, _
		ByVal data() As Object, ByVal reloadCols As String()) As Object()
		' ****************************************************************
		' Writes record into db.
		' Requires data and col names (specified in columns).
		' If their dimension is different or any of them is nothing
		' method fails.
		' If reloadCols is specified new data is reloaded. In such case
		' the ROWID column with correct rowid must be specified
		' together with other columns.
		' If reload fails error is raised as well.
		'
		' Function returns reloaded columns
		'
		' Each of these causes to throw exception:
		' If the table does not exist or some required column is missing
		' any error during insert/update
		' ****************************************************************
		Dim dataAdapter As SqlDataAdapter    ' Database Adaptor
		Dim strColumnSql As String          ' String of columns
		Dim strValues As String             ' String of values to insert
		Dim strSql As String               ' SQL to be executed
		Dim i As Integer                    ' Loop counter
		Dim dtReload As System.Data.DataTable ' Recordset for column reloading
		Dim reloadRow As System.Data.DataRow  ' Data Row from DT
		Dim reloadData() As Object
		Dim rowId As String
		Dim sqlEx As Exception = Nothing

		If columns Is Nothing Or data Is Nothing _
		 Or tableName Is Nothing Then
			Throw New JallevexException("SE01031L_SQL_RAW_INSERT_NULLPARAM")
		End If
		If columns.Length <> data.Length Then
			Throw New JallevexException("SE01032L_SQL_RAW_INSERT_DIFFPARAMCOUNT")
		End If

		strColumnSql = ""
		strValues = ""
		strSql = ""
		' Build comma separated list of columns for insert
		For i = 0 To columns.Length - 1
			strColumnSql = strColumnSql + ", " + columns(i)
		Next i
		' Remove trailing comma-blank
		strColumnSql = strColumnSql.Substring(2)

		Dim vals(data.Length - 1) As Object
		' All zeros, so every parameter is input. The length equals vals so that SQLExecNQ's count
		' check passes.
		Dim isOutput(data.Length - 1) As Byte
		For i = 0 To data.Length - 1
			strValues = strValues + ", @p" + CStr(i)
			vals(i) = GetParamValue(data(i))
		Next i
		' Remove trailing comma-blank
		strValues = strValues.Substring(2)

		' Gives "insert into T (A, B) select @p0, @p1", with values bound by position.
		strSql = "insert into " + tableName + " (" + strColumnSql + ") " + _
		 "select " + strValues

		' Run the insert
		Try
			' SQLExecNQ reports execution errors as JallevexException, and a parameter that can't
			' be built fails with its own exception. Either is held and rethrown after the Try.
			SQLExecNQ(strSql, vals, isOutput)
		Catch ex As Exception
			sqlEx = ex
		End Try

		If Not sqlEx Is Nothing Then
			Throw sqlEx
		End If

		' Reload columns if needed
		If Not (reloadCols Is Nothing) AndAlso reloadCols.Length > 0 Then
			dtReload = New System.Data.DataTable
			ReDim reloadData(reloadCols.Length - 1)

			' Prepare list of columns to reload
			strSql = ""
			For i = 0 To reloadCols.Length - 1
				If strSql <> "" Then
					strSql += ", "
				End If
				strSql += reloadCols(i)
			Next i

			' Get row ID of inserted item
			rowId = Nothing
			For i = 0 To columns.Length - 1
				' The ROWID column is matched case-insensitively. The value comes from the
				' caller's data, untrimmed. If no ROWID column is passed, @rowId is null, no row
				' matches, and SE01033L is raised.
				If columns(i).ToUpper = "ROWID" Then
					rowId = data(i).ToString()
					Exit For
				End If
			Next i

			' tableName is wrapped in brackets here, so it must be a single unqualified name for
			' the reload select to find it.
			strSql = "select " + strSql + " from [" + tableName + "] where RowID = @rowId"
			dataAdapter = New SqlDataAdapter( _
			 strSql, gcn)
			dataAdapter.SelectCommand.CommandType = System.Data.CommandType.Text
			dataAdapter.SelectCommand.Parameters.AddWithValue("@rowId", If(rowId Is Nothing, CObj(DBNull.Value), rowId))
			dataAdapter.SelectCommand.CommandTimeout = 0
			dataAdapter.Fill(dtReload)

			dataAdapter.Dispose()
			dataAdapter = Nothing

			' Exactly one row must come back. Zero or several rows both fail.
			If dtReload.Rows.Count <> 1 Then
				Throw New JallevexException("SE01033L_SQL_RAW_INSERT_RELOADCOUNT")
			End If

			' Fill reloaded values
			reloadRow = dtReload.Rows(0)
			For i = 0 To reloadCols.Length - 1
				' Values are taken by position, in the order of reloadCols.
				reloadData(i) = reloadRow(i)
			Next i
			Return (reloadData)
		Else
			Return (Nothing)
		End If
	End Function

	' *******************************************************************************************
	' * Select statements to get data into recordset
	' *******************************************************************************************
	Public Function SQLGetDataTable(ByVal qryText As String) As System.Data.DataTable
		' ******************************************************************
		'  Returns DataTable object. Without parameters
		'  see other overload with parameters.
		' ******************************************************************

		Dim dt As New System.Data.DataTable
		Dim da As SqlDataAdapter

		da = New SqlClient.SqlDataAdapter(qryText, gcn)
		' A CommandTimeout of 0 means no time limit, so long queries wait indefinitely.
		da.SelectCommand.CommandTimeout = 0
		da.Fill(dt)
		da.Dispose()
		da = Nothing

		Return dt
	End Function

	Public Function SQLGetDataTable(ByVal qryText As String, ByRef params() As Object) As System.Data.DataTable
		' ******************************************************************
		'  Returns DataTable object. "qryText" contains parameters placeholder.
		'   "params" are used instead of these.
		'  WARNING:
		'   if "params" contains "nothing", no subs is performed.
		' ******************************************************************

		Dim dt As New System.Data.DataTable
		Dim da As SqlDataAdapter

		da = New SqlClient.SqlDataAdapter(qryText, gcn)

		' Add params if needed
		If Not (params Is Nothing OrElse params.Length <= 0) Then
			If Not (params Is Nothing OrElse params.Length <= 0) Then
				Dim sqlParam As System.Data.SqlClient.SqlParameter
				Dim i As Integer

				' Parameters are named @p0, @p1 ... by array index. qryText must use exactly those
				' names.
				For i = 0 To params.Length - 1
					' Nothing must become DBNull. A parameter whose value is Nothing is not sent
					' to the server.
					If params(i) Is Nothing Then
                    sqlParam = New System.Data.SqlClient.SqlParameter("@p" & CStr(i), DBNull.Value)
					Else
                    sqlParam = New System.Data.SqlClient.SqlParameter("@p" & CStr(i), params(i))
					End If
					da.SelectCommand.Parameters.Add(sqlParam)
				Next i
			End If
		End If

		da.SelectCommand.CommandTimeout = 0
		da.Fill(dt)
		da.Dispose()
		da = Nothing

		Return dt
	End Function

	Public Function SQLGetDataTableSchema(ByVal qryText As String, ByRef params() As Object) As System.Data.DataTable
		' ******************************************************************
		'  Returns DataTable object. "qryText" contains parameters placeholder.
		'   "params" are used instead of these.
		'  WARNING:
		'   if "params" contains "nothing", no subs is performed.
		' ******************************************************************

		Dim dt As New System.Data.DataTable
		Dim da As SqlDataAdapter

		da = New SqlClient.SqlDataAdapter(qryText, gcn)

		' Add params if needed
		If Not (params Is Nothing OrElse params.Length <= 0) Then
			If Not (params Is Nothing OrElse params.Length <= 0) Then
				Dim sqlParam As System.Data.SqlClient.SqlParameter
				Dim i As Integer

				For i = 0 To params.Length - 1
					If params(i) Is Nothing Then
                    sqlParam = New System.Data.SqlClient.SqlParameter("@p" & CStr(i), DBNull.Value)
					Else
                    sqlParam = New System.Data.SqlClient.SqlParameter("@p" & CStr(i), params(i))
					End If
					da.SelectCommand.Parameters.Add(sqlParam)
				Next i
			End If
		End If

		da.SelectCommand.CommandTimeout = 0
		' Reads only column and key metadata for the query result. No rows are loaded.
		da.FillSchema(dt, SchemaType.Source)
		da.Dispose()
		da = Nothing

		Return dt
	End Function

	Public Function SQLGetDataSet(ByVal qryText As String, ByRef params() As Object) As System.Data.DataSet
		Dim ds As New System.Data.DataSet
		Dim da As SqlDataAdapter

		da = New SqlClient.SqlDataAdapter(qryText, gcn)

		' Add params if needed
		If Not (params Is Nothing OrElse params.Length <= 0) Then
			If Not (params Is Nothing OrElse params.Length <= 0) Then
				Dim sqlParam As System.Data.SqlClient.SqlParameter
				Dim i As Integer

				For i = 0 To params.Length - 1
					If params(i) Is Nothing Then
						sqlParam = New System.Data.SqlClient.SqlParameter("@p" & CStr(i), DBNull.Value)
					Else
						sqlParam = New System.Data.SqlClient.SqlParameter("@p" & CStr(i), params(i))
					End If
					da.SelectCommand.Parameters.Add(sqlParam)
				Next i
			End If
		End If

		da.SelectCommand.CommandTimeout = 0
		' Every result set of the batch becomes a separate table in the DataSet.
		da.Fill(ds)
		da.Dispose()
		da = Nothing

		Return ds

	End Function

	' *******************************************************************************************
	' * Functions to execute data for NonQuery statement
	' *******************************************************************************************
	Public Function SQLExecNQ(ByVal qryText As String, ByRef params() As Object, ByVal isOutput() As Byte) As Integer
		' ******************************************************************
		'  Executes "qryText" as text for NonQuery.
		'  "qryText" contains parameters placeholder. "params" are used instead of these.
		'   If "isOutput" is specified its length MUST be same ,as "params" length.
		'   If it contains 1, appropriate parameter is taken as Output.
		'  WARNING:
		'   if "params" contains "nothing", no subs is performed.
		'  Returns @@rowcount value.
		' ******************************************************************

		Dim ret As Integer = 0
		Dim da As SqlDataAdapter
		Dim fEx As Exception = Nothing

		da = New SqlClient.SqlDataAdapter(qryText, gcn)

		' Add params if needed
		If Not (params Is Nothing OrElse params.Length <= 0) Then
			Dim sqlParam As System.Data.SqlClient.SqlParameter
			Dim i As Integer

			' Whenever params are given, isOutput is required and must have the same length.
			If isOutput Is Nothing OrElse isOutput.Length <> params.Length Then
				Throw New JallevexException("SE01052L_SQL_NQPARAM_OUTPUT_COUNT_DIFF")
			End If

			For i = 0 To params.Length - 1
				If params(i) Is Nothing Then
					sqlParam = New System.Data.SqlClient.SqlParameter("@p" & CStr(i), DBNull.Value)
				Else
					sqlParam = New System.Data.SqlClient.SqlParameter("@p" & CStr(i), params(i))
					' Cannot insert binary value into sql.VarBinary column.
					' Convert sqlDbType to Image
					If sqlParam.SqlDbType = SqlDbType.VarBinary Then
						sqlParam.SqlDbType = SqlDbType.Image
						sqlParam.DbType = DbType.Binary
					End If
				End If
				If Not (isOutput Is Nothing) Then
					If isOutput(i) = 1 Then
						sqlParam.Direction = ParameterDirection.Output
					End If
				End If
				da.SelectCommand.Parameters.Add(sqlParam)
			Next i
		End If

		da.SelectCommand.CommandTimeout = 0
		Try
			' Returns rows affected. Statements that affect no rows, such as SET or BEGIN TRAN,
			' return -1.
			ret = da.SelectCommand.ExecuteNonQuery
		Catch ex As Exception
			fEx = ex
		End Try

		If Not fEx Is Nothing Then
			Throw New JallevexException("SE01053E_SQL_NQPARAM_EXEC_ERROR",, fEx)
		End If

		da.Dispose()
		da = Nothing

		Return ret
	End Function

	Public Function SQLExecScalar(ByVal qryText As String) As Object
		' **************************************************************
		'  Executes "qryText" as scalar query.
		'  Returns Scalar Value
		' **************************************************************

		Dim returnValue As Object = Nothing
		Dim fEx As Exception = Nothing
		Dim da As SqlDataAdapter

		da = New SqlClient.SqlDataAdapter(qryText, gcn)
		da.SelectCommand.CommandTimeout = 0
		Try
			' Returns the first column of the first row. It is Nothing when there are no rows and
			' DBNull when the value is SQL null.
			returnValue = da.SelectCommand.ExecuteScalar
		Catch ex As Exception
			fEx = ex
		End Try
		If Not fEx Is Nothing Then
			Throw New JallevexException("SE01050E_SQL_SCALAR_ERROR",, fEx)
		End If

		da.Dispose()
		da = Nothing

		Return returnValue
	End Function

	Public Function SQLExecNQ(ByVal qryText As String) As Integer
		' ******************************************************************
		'  Executes "qryText" NonQuery command.
		'  Returns @@rowcount value.
		' ******************************************************************

		Dim ret As Integer = 0
		Dim da As SqlDataAdapter
		Dim fEx As Exception = Nothing

		da = New SqlClient.SqlDataAdapter(qryText, gcn)
		da.SelectCommand.CommandTimeout = 0
		Try
			ret = da.SelectCommand.ExecuteNonQuery
		Catch ex As Exception
			fEx = ex
		End Try

		If Not fEx Is Nothing Then
			Throw New JallevexException("SE01051E_SQL_NQ_ERROR",, fEx)
		End If

		da.Dispose()
		da = Nothing

		Return ret
	End Function

	' *******************************************************************************************
	' * Functions to manipulate with SQL and selects
	' *******************************************************************************************
	Public Function GetStringFormParams(ByVal params() As Object, Optional ByVal addParams() As Object = Nothing) As String
		' *********************************************************
		' Returns comma list of params.
		' Parmas should contain values to be converted to string.
		' Param can be string, integer or date.
		' *********************************************************

		Dim i As Integer
		Dim strSql As String

		strSql = ""
		If Not (params Is Nothing) AndAlso params.Length <> 0 Then
			For i = 0 To params.Length - 1
				strSql = GetStringFormParam((params(i)), strSql)
			Next i
		End If

		If Not (addParams Is Nothing) AndAlso addParams.Length <> 0 Then
			For i = 0 To addParams.Length - 1
				strSql = GetStringFormParam((addParams(i)), strSql)
			Next i
		End If

		Return strSql
	End Function

	Public Function GetStringFormParam(ByVal param As Object, Optional ByVal str As String = "") As String
		' **********************************************
		' Adds value ('string', 123 or 'date') to "str"
		' "str" is prepared to include additional value
		' After this sub value is "value, new_value"
		' **********************************************

		Dim strParam As String
		Dim arr As System.Array
		Dim bArr As System.Text.StringBuilder

		' If "str" already contains some value, add ", " to passed string
		If str <> "" Then
			str += ", "
		End If

		' cope with params of "nothing" value => Value is converted to db's null
		If param Is Nothing OrElse IsDBNull(param) OrElse ((TypeOf param Is String Or TypeOf param Is Char) AndAlso param = "") Then
			str += "null"

			' cope with string
		ElseIf TypeOf param Is String Then
			' Whitespace-only strings also end up as null. Other strings are trimmed, single
			' quotes are doubled, and the N prefix keeps them Unicode.
			param = CStr(param).Trim
			If param = "" Then
				str += "null"
			Else
				strParam = param.Replace("'", "''")
				str += "N'" + strParam + "'"
			End If

		ElseIf TypeOf param Is Char Then
			If Asc(param) = 0 Then
				str += "null"
			ElseIf param = "" Then
				str += "null"
			Else
				str &= ("N'" & param & "'")
			End If

		ElseIf TypeOf param Is Date Then
			' Produces 'yyyyMMdd hh:mm:ss.fff'. This unseparated date form is read the same way
			' whatever the server's language setting; the year is not zero-padded.
			str += "'" + CStr(CType(param, DateTime).Year) + Format(CType(param, DateTime).Month, "00") + Format(CType(param, DateTime).Day, "00") + _
			 " " + Format(CType(param, DateTime).Hour, "00") + _
			 ":" + Format(CType(param, DateTime).Minute, "00") + _
			 ":" + Format(CType(param, DateTime).Second, "00") + _
			 "." + Format(CType(param, DateTime).Millisecond, "000") + "'"
		ElseIf TypeOf param Is Boolean Then
			' Booleans become 1 or 0, matching the bit type.
			str &= IIf(CBool(param), 1, 0)

			' Cope with decimal data format to string
		ElseIf TypeOf param Is Decimal Then
			' Formatted with the fixed culture so the decimal separator is always a dot. For
			' example, 1234.5 becomes 1234.5, never 1234,5.
			str += CType(param, Decimal).ToString(sqlCulture)

			' Cope with guid
		ElseIf TypeOf param Is Guid Then
			str += "'" & CType(param, Guid).ToString() & "'"

		ElseIf TypeOf param Is Array Then
			arr = CType(param, Array)
			bArr = New StringBuilder(arr.Length * 2)
			' Each byte becomes two hex digits. For example, {10, 255} gives 0x0AFF.
			For Each b As Byte In arr
				If b < 16 Then
					bArr.Append("0" & Hex(b))
				Else
					bArr.Append(Hex(b))
				End If
			Next b
			str += "0x" + bArr.ToString
		Else
			' Other types use ToString with the current culture.
			str += param.ToString
		End If

		' Return new value
		Return (str)
	End Function

	Private Shared Function GetParamValue(ByVal param As Object) As Object
		' Empty strings and zero chars are stored as db's null
		If param Is Nothing OrElse IsDBNull(param) Then
			Return DBNull.Value
		ElseIf TypeOf param Is String Then
			Dim strParam As String = CStr(param).Trim
			If strParam = "" Then
				Return DBNull.Value
			End If
			Return strParam
		ElseIf TypeOf param Is Char Then
			If AscW(CChar(param)) = 0 Then
				Return DBNull.Value
			End If
			Return CStr(param)
		End If
		Return param
	End Function

	Private Function SQLExecScalarParams(ByVal qryText As String, ByVal params() As Object) As Object
		Dim returnValue As Object = Nothing
		Dim fEx As Exception = Nothing
		Dim sqlParam As SqlParameter

		Using cmd As New SqlCommand(qryText, gcn)
			cmd.CommandTimeout = 0
			' params must not be Nothing. Callers pass values from GetParamValue, so no element is
			' Nothing.
			For i As Integer = 0 To params.Length - 1
				sqlParam = New SqlParameter("@p" & CStr(i), params(i))
				' Byte arrays are inferred as VarBinary and are sent as Image instead, as in
				' SQLExecNQ.
				If sqlParam.SqlDbType = SqlDbType.VarBinary Then
					sqlParam.SqlDbType = SqlDbType.Image
				End If
				cmd.Parameters.Add(sqlParam)
			Next i
			Try
				returnValue = cmd.ExecuteScalar
			Catch ex As Exception
				fEx = ex
			End Try
		End Using
		If Not fEx Is Nothing Then
			Throw New JallevexException("SE01050E_SQL_SCALAR_ERROR",, fEx)
		End If

		Return returnValue
	End Function

	' *******************************************************************************************
	' * Events logging
	' *******************************************************************************************
	Public Function WriteInfo(ByVal eventId As Int16, ByVal message As String) As Boolean
		Return WriteSystemLog(ExceptionTypeEnum.Info, eventId, message)
	End Function

	Public Function WriteWarning(ByVal eventId As Int16, ByVal message As String) As Boolean
		Return WriteSystemLog(ExceptionTypeEnum.Warning, eventId, message)
	End Function

	Public Function WriteWarning(ByVal eventId As Int16, messageId As String, params() As String) As Boolean
		Dim msg As String = My.Resources.ResourceManager.GetString(messageId)
		Return WriteSystemLog(ExceptionTypeEnum.Warning, eventId, msg)
	End Function

	Public Function WriteEvent(ByVal messageId As String, params() As String) As Object
		Dim resString As String = My.Resources.ResourceManager.GetString(messageId)
		' The resource text must have at least three "|" parts: event id, type byte, then message.
		' For "12|2|Text", event 12 of type 2 is logged with message "Text". Anything after a
		' third "|" is dropped.
		Dim resPartition() As String = Split(resString, "|")
		Dim message As String = resPartition(2)

		Return WriteSystemLog(CType(resPartition(1), Byte), CType(resPartition(0), Int16), message)
	End Function

	Public Function WriteEvent(ByVal myEx As JallevexException) As Boolean
		Return WriteSystemLog(myEx.Type, CShort(myEx.EventId), myEx.MessageInfo)
	End Function

	Public Function WriteSystemLog(ByVal type As ExceptionTypeEnum, ByVal eventId As Int16, ByVal message As String) As Boolean
		' ***************************************************
		' Writes event into SystemLog
		' ***************************************************
		Dim success As Boolean = True
		Dim cols() As String
		Dim vals() As Object
		Dim ex As Exception

		Try
			cols = New String() {"Type", "EventId", "UserId", "Message"}
			' Values are in the same order as cols. The enum is stored as a byte.
			vals = New Object() {CType(type, Byte), eventId, _userId, message}
			' The log row is written on this connection. If a transaction is open, the row belongs
			' to it and is undone by a rollback.
			SQLRawInsert("SystemLog", cols, vals, Nothing)
		Catch ex
			' Any failure to log is reported only through the False result and never propagates.
			success = False
		End Try

		Return success
	End Function

End Class
End Namespace
