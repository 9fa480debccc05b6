#Region "Imports"

Imports System.IO
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.Common

#End Region


#Region "clsConnection"

''' <summary>
''' Based on <see cref="DbConnection"/>, this class provides the ability to open a database and
''' maintains the state of the connection
''' </summary>
Public NotInheritable Class clsConnection

#Region "Variables"

	Private ReadOnly mProviderFactory As DbProviderFactory
	Private ReadOnly mConnection As DbConnection
	Private ReadOnly mIsSqlServer As Boolean
	Private ReadOnly mDsn As clsIni

	''' <summary>
	''' These are set only by the DSN constructor. The server/credential constructors leave both as
	''' "", so UserId and Password return "" on those instances.
	''' </summary>
	Private ReadOnly mUserID As String = ""
	Private ReadOnly mPassword As String = ""

	Private mTransaction As DbTransaction

	Private mTransactionCount As Integer
	Private mConnectionCount As Integer

#End Region

#Region "New"

	''' <summary>
	''' Returns a Connection instance
	''' </summary>
	''' <param name="dsnPath">A path to a DSN file that we'll read the connection information from</param>
	''' <param name="password">For SQL Server databases: we'll use the password from this parameter
	''' instead of trying to parse the plaintext password from the DSN file.</param>
	''' <remarks>Does not keep a connection to the database open (ie only use this to check connection exists)</remarks>
	Public Sub New(ByVal dsnPath As String, ByVal password As String)
		Me.New(dsnPath, password, True)
	End Sub

	''' <summary>
	''' Returns a Connection instance
	''' </summary>
	''' <param name="dsnPath">A path to a DSN file that we'll read the connection information from</param>
	Public Sub New(ByVal dsnPath As String)
		Me.New(dsnPath, "", False)
	End Sub

	Private Sub New(ByVal dsnPath As String, ByVal password As String, ByVal passwordProvided As Boolean)

		If Not File.Exists(dsnPath) Then
			Throw New clsAssert("clsConnection.New: expected a DSN path to an existing file.")
		End If

		' Open DSN file
		Dim dsnInfo As New clsIni(dsnPath)

		' Get DBMS type
		With dsnInfo.Section("ODBC")

			' Any Driver name starting with "SQL", in any case, selects SqlClient. Every other
			' driver is treated as an Access file opened through the Jet OLE DB provider.
			mIsSqlServer = .Item("Driver").StartsWith("SQL", StringComparison.InvariantCultureIgnoreCase)
		End With

		' Only a SQL Server DSN keeps mDsn. For Access, and for the credential constructors, it
		' stays Nothing, so UpdateDsnEncryptedPassword returns at once.
		If mIsSqlServer Then
			' Retain the clsIni instance for later changes (ie to store password)
			mDsn = dsnInfo
		End If

		' Create factory by DBMS type
		If mIsSqlServer Then
			mProviderFactory = SqlClientFactory.Instance
		Else
			mProviderFactory = OleDbFactory.Instance
		End If

		' Create an unconnected connection
		mConnection = mProviderFactory.CreateConnection

		' Complete parsing of INI file
		If mIsSqlServer Then
			' We are doing our BEST to support whatever crap is determined in the SQLEXPRESS / ODBC imaginative archetecture

			Dim trustedConnection As Boolean = False

			Dim server As String = ""
			Dim userId As String = ""

			Dim fid As String
			Dim eid As String
			Dim pwd As String

			Dim database As String = ""

			With dsnInfo.Section("ODBC")
				server = .Item("Server")

				If Me.IsTrustedConnectionYesValue(.Item("Trusted_Connection")) _
				 OrElse Me.IsTrustedConnectionYesValue(.Item("Integrated Security")) Then

					trustedConnection = True
				End If


				userId = .Item("UID")
				' "User Id" wins over "UID" when both are set. An empty result falls back to "sa"
				' below.
				If Not String.IsNullOrEmpty(.Item("User Id")) Then
					userId = .Item("User Id")
				End If

				mUserID = If(String.IsNullOrEmpty(userId), "sa", userId)

				If passwordProvided Then
					' Use provided password
					mPassword = password

				Else

					fid = .Item("FID")
					eid = .Item("EID")
					pwd = .Item("PWD")
					' "Password" wins over "PWD".
					If Not String.IsNullOrEmpty(.Item("Password")) Then
						pwd = .Item("Password")
					End If

					' The stored password is read from FID first, then EID, then PWD/Password. A
					' password passed to the constructor skips all three.
					If Not String.IsNullOrEmpty(fid) Then
						mPassword = modDatabase.LameDecrypt(fid, modDatabase.CryptoMode.FID)

					ElseIf Not String.IsNullOrEmpty(eid) Then
						mPassword = modDatabase.LameDecrypt(eid, modDatabase.CryptoMode.EID)

					Else
						mPassword = pwd
					End If
				End If

				database = .Item("Database")
			End With

			Dim sqlConnBuilder As DbConnectionStringBuilder = mProviderFactory.CreateConnectionStringBuilder

			' "Address" and "Trusted_Connection" are synonyms that SqlConnectionStringBuilder
			' accepts for Data Source and Integrated Security.
			sqlConnBuilder.Add("Address", server)
			sqlConnBuilder.Add("Database", database)

			' A trusted connection puts no user or password in the string, although mUserID and
			' mPassword are still filled.
			If trustedConnection Then
				sqlConnBuilder.Add("Trusted_Connection", "true")
			Else
				sqlConnBuilder.Add("Trusted_Connection", "false")
				sqlConnBuilder.Add("User ID", mUserID)
				sqlConnBuilder.Add("Password", mPassword)
			End If

			mConnection.ConnectionString = sqlConnBuilder.ConnectionString

		Else

			Dim defaultDir As String
			Dim dbq As String

			With dsnInfo.Section("ODBC")
				defaultDir = .Item("DefaultDir")
				dbq = .Item("DBQ")
			End With

			Dim oleDbConnBuilder As DbConnectionStringBuilder = mProviderFactory.CreateConnectionStringBuilder

			oleDbConnBuilder.Add("Provider", "Microsoft.Jet.OLEDB.4.0")
			oleDbConnBuilder.Add("Data Source", Slash(defaultDir) & dbq)

			mConnection.ConnectionString = oleDbConnBuilder.ConnectionString

		End If

	End Sub

	''' <summary>
	''' "yes", "true" or "sspi", in any case, count as trusted. Empty, missing and all other values
	''' do not.
	''' </summary>
	Private Function IsTrustedConnectionYesValue(ByVal value As String) As Boolean
		If String.IsNullOrEmpty(value) Then
			Return False

		Else
			If value.Equals("yes", StringComparison.InvariantCultureIgnoreCase) Then
				Return True

			ElseIf value.Equals("true", StringComparison.InvariantCultureIgnoreCase) Then
				Return True

			ElseIf value.Equals("sspi", StringComparison.InvariantCultureIgnoreCase) Then
				Return True

			Else
				Return False
			End If

		End If

	End Function

	''' <summary>
	''' Returns a Connection instance
	''' </summary>
	Public Sub New(ByVal serverName As String, ByVal userName As String, ByVal password As String)

		mProviderFactory = SqlClientFactory.Instance
		mConnection = mProviderFactory.CreateConnection

		mIsSqlServer = True

		Dim sqlConnBuilder As DbConnectionStringBuilder = mProviderFactory.CreateConnectionStringBuilder
		sqlConnBuilder.Add("Trusted_Connection", "false")
		sqlConnBuilder.Add("Address", serverName)
		sqlConnBuilder.Add("User ID", userName)
		sqlConnBuilder.Add("Password", password)

		mConnection.ConnectionString = sqlConnBuilder.ConnectionString

	End Sub

	''' <summary>
	''' Returns a Connection instance.
	''' <para />
	''' Does not keep a connection to the database open
	''' </summary>
	Public Sub New(ByVal serverName As String, ByVal databaseName As String, ByVal userName As String, ByVal password As String)

		mProviderFactory = SqlClientFactory.Instance
		mConnection = mProviderFactory.CreateConnection

		mIsSqlServer = True

		Dim sqlConnBuilder As DbConnectionStringBuilder = mProviderFactory.CreateConnectionStringBuilder
		sqlConnBuilder.Add("Trusted_Connection", "false")
		sqlConnBuilder.Add("Address", serverName)
		sqlConnBuilder.Add("User ID", userName)
		sqlConnBuilder.Add("Password", password)
		sqlConnBuilder.Add("Database", databaseName)

		mConnection.ConnectionString = sqlConnBuilder.ConnectionString
	End Sub


	''' <summary>
	''' This opens mConnection directly, bypassing the open count and the DSN rewrite in Open. If
	''' the connection is already held open, Open throws and this returns False. Every failure shows
	''' only as False.
	''' </summary>
	Public Function CanConnectToServer() As Boolean
		Try
			mConnection.Open()
			mConnection.Close()
		Catch ex As Exception
			Return False
		End Try

		Return True

	End Function

	''' <summary>
	''' Replace PWD= and FID= style entries with an OriginalVPCGP-style EID= entry.
	''' </summary>
	''' <remarks>
	'''	Data stored in a .DSN file can be encrypted as FID = finance input - LameCrypt (on the diamond server), 
	''' EID = encryption input - LameCrypt (GP7, now maintained to be backwards-compatible)
	''' or not encrypted at all (PWD = plaintext).
	''' <para />
	''' Making an Open() call hooks through us, where we check if the password has been converted to EID,
	''' if it hasn't we do so now.
	''' </remarks>
	Private Sub UpdateDsnEncryptedPassword()

		If Not mIsSqlServer Then
			Return
		End If

		If mDsn Is Nothing Then
			Return
		End If

		Dim iniSection As clsIniSection = mDsn.Section("ODBC")

		' "sa" is written back as empty because the constructor turns an empty user back into
		' "sa". The other entries are blanked so no plaintext copy remains and EID holds the
		' password.
		iniSection.Item("UID") = If(Me.UserId = "sa", "", Me.UserId)
		iniSection.Item("User Id") = ""
		iniSection.Item("PWD") = ""
		iniSection.Item("Password") = ""
		iniSection.Item("FID") = ""
		iniSection.Item("EID") = LameEncrypt(Password)

		mDsn.Save()

	End Sub

	''' <summary>
	''' Returns the Connection UserId
	''' </summary>
	Public ReadOnly Property UserId As String
		Get
			Return mUserID
		End Get
	End Property

	''' <summary>
	''' Returns the Connection password
	''' </summary>
	Public ReadOnly Property Password As String
		Get
			Return mPassword
		End Get
	End Property

#End Region

#Region "Open / Close"

	''' <summary>
	''' Returns the number of times the connection is currently held open
	''' </summary>
	Public ReadOnly Property ConnectionCount As Integer
		Get
			Return mConnectionCount
		End Get
	End Property

	''' <summary>
	''' Opens the connection to the database and increases the connection count
	''' </summary>
	Private Sub Open()
		' A Static local in an instance method is per instance, so each clsConnection rewrites its
		' DSN at most once.
		Static updatedDsn As Boolean

		' Only the 0 to 1 transition opens the physical connection; nested holders just count.
		If mConnectionCount = 0 Then
			mConnection.Open()
		End If

		mConnectionCount += 1

		' check if VPCGP has starred the .dsn file
		If Not updatedDsn Then
			' This runs after mConnection.Open, so a DSN whose connection fails to open is never
			' rewritten.
			Me.UpdateDsnEncryptedPassword()

			updatedDsn = True
		End If
	End Sub

	''' <summary>
	''' Closes the connection to the database and decreases the connection count
	''' </summary>
	''' <remarks>Will not close the connection if it is still being held open</remarks>
	Private Sub Close()
		' Every Close must pair with an earlier Open. The physical close happens only when the
		' count returns to 0.
		mConnectionCount -= 1

		If mConnectionCount = 0 Then
			mConnection.Close()
		End If
	End Sub

#End Region

#Region "ExecuteSql overloads"

	''' <summary>
	''' Creates a new <see cref="DbDataAdapter"/> for the specified SQL
	''' </summary>
	''' <param name="sql">The SQL to use for the data adapter</param>
	''' <returns>A <see cref="DbDataAdapter"/> instance whose <see cref="DbDataAdapter.SelectCommand"/> has the specified sql</returns>
	''' <remarks>
	''' Does not open a connection to the Database, so executing the return Adapters Update/Insert/Delete commands will fail
	''' until after the <see cref="DbDataAdapter.SelectCommand"/>'s connection has been opened
	''' </remarks>
	Friend Function NewAdapter(ByVal sql As String) As DbDataAdapter
		Dim toReturn As DbDataAdapter = mProviderFactory.CreateDataAdapter

		Dim selectCmd As DbCommand = mProviderFactory.CreateCommand
		selectCmd.Connection = mConnection
		selectCmd.CommandText = sql
		' Commands on a connection with a pending transaction must carry that transaction. The
		' adapter captures the current one, and one made before a transaction starts keeps
		' Nothing.
		selectCmd.Transaction = mTransaction
		' A timeout of 0 means the select waits as long as the server takes.
		selectCmd.CommandTimeout = 0

		toReturn.SelectCommand = selectCmd

		Return toReturn
	End Function

	''' <summary>
	''' Creates a new <see cref="DbCommandBuilder"/> for the specified <see cref="DbDataAdapter"/>
	''' </summary>
	''' <param name="dataAdapter">The adapter to use for the data adapter</param>
	''' <returns>A <see cref="DbCommandBuilder"/> instance whose <see cref="DbCommandBuilder.DataAdapter"/> instance is that passed in</returns>
	''' <remarks>
	''' Often used with an adapter created via <see cref="NewAdapter"/>, the <see cref="DbCommandBuilder"/> allows
	''' us to take a <see cref="DbDataAdapter.SelectCommand"/> and it will deduce the <see cref="DbDataAdapter.InsertCommand"/>, 
	''' <see cref="DbDataAdapter.UpdateCommand"/> and <see cref="DbDataAdapter.DeleteCommand"/>.
	''' </remarks>
	Friend Function NewCommandBuilder(ByVal dataAdapter As DbDataAdapter) As DbCommandBuilder
		Dim toReturn As DbCommandBuilder = mProviderFactory.CreateCommandBuilder

		toReturn.DataAdapter = dataAdapter
		' Brackets quote the generated identifiers, so names with spaces or reserved words still
		' work in the generated INSERT, UPDATE and DELETE.
		toReturn.QuotePrefix = "["
		toReturn.QuoteSuffix = "]"
		' With SetAllValues False, generated UPDATEs set only the columns that changed.
		toReturn.SetAllValues = False

		Return toReturn
	End Function

#End Region

#Region "ExecuteDatabaseTransaction"

	''' <summary>
	''' Executes the <paramref name="databaseAction"/>, wrapped in a database transaction.
	''' </summary>
	''' <param name="databaseAction">Includes a database operation that expects to be committed as a single unit.
	''' <para />
	''' Once the action is complete, the database transactions will be committed.
	''' <para />
	''' Action that expects database operations to all be executed as a single unit and expects committing to be 
	''' the responsibility of the transaction handler - ensures re-entrant calls can safely commit at the right time</param>
	''' <exception cref="clsError">If the transaction failed with an exception, the original exception will be wrapped and thrown</exception>
	Public Sub ExecuteDatabaseTransaction(ByVal databaseAction As Action)
		' The count goes up before the Try so the Finally always undoes it, even when
		' BeginTransaction throws.
		mTransactionCount += 1

		Try

			' Only the outermost call begins and commits; nested calls run inside the same
			' transaction. A nested failure rolls everything back only if it propagates out of the
			' root action. If it is caught inside, the root still commits.
			If mTransactionCount = 1 Then

				' Only the root transaction will set the transaction to null once its complete
				Using Me.HoldOpen
					' HoldOpen keeps the connection open for the whole transaction, across any
					' Open/Close pairs inside the action.
					mTransaction = mConnection.BeginTransaction

					Try
						' DATABASE CODE IS INVOKED HERE
						databaseAction.Invoke()
					Catch
						' Roll back, then rethrow the original exception unchanged.
						mTransaction.Rollback()
						Throw
					End Try

					mTransaction.Commit()
				End Using

			Else
				' DATABASE CODE IS INVOKED HERE (recursive - do nothing other than run the databaseAction)

				databaseAction.Invoke()
			End If

		Finally
			mTransactionCount -= 1

			' The transaction is cleared only when the outermost call ends, after commit or
			' rollback, so later commands run without one.
			If mTransactionCount = 0 Then
				mTransaction = Nothing
			End If
		End Try
	End Sub

#End Region

#Region "IsAccess / IsSqlServer"

	Public ReadOnly Property IsAccess As Boolean
		Get
			Return Me.IsSqlServer = False
		End Get
	End Property

	Public ReadOnly Property IsSqlServer As Boolean
		Get
			Return mIsSqlServer
		End Get
	End Property

#End Region

#Region "Execute SQL"

	<DebuggerStepThrough>
	Public Sub ExecuteSql(ByVal sql As String)
		Dim cmd As DbCommand = mConnection.CreateCommand

		cmd.CommandText = sql
		' This lets the command join an open ExecuteDatabaseTransaction; outside one it is
		' Nothing.
		cmd.Transaction = mTransaction

		Using Me.HoldOpen
			cmd.ExecuteNonQuery()
		End Using

	End Sub

#End Region

#Region "OpenReadOnly / OpenReadWrite"

	Public Function OpenReadOnly(ByVal sql As String) As clsRecordset

		Return clsRecordset.OpenReadOnly(Me, sql)
	End Function

	''' <summary>
	''' Returns a recordset based on a stored procedure or table name, flagged as readonly.  
	''' Used to return a stored procedure that may have unpredictable fieldnames.
	''' <para />  You would not want to use this stored procedure to make changes to the database
	''' </summary>
	Public Function OpenReadOnlyScript(ByVal sql As String) As clsRecordset
		Return clsRecordset.OpenReadOnlyScript(Me, sql)
	End Function

	''' <summary>
	''' Gets a recordset opened as KeySet cursor type with optimistic locking (so recordset allows edit and updates)
	''' <para />  Created specificly to open temp tables with IDENTITY columns in them that need to be both readwrite and 
	''' have the autonumber work properly with their addnew functionality.
	''' </summary>
	Public Function OpenReadWrite(ByVal sql As String) As clsRecordset
		Return clsRecordset.OpenReadWrite(Me, sql)
	End Function

#End Region

#Region "GetNextID / GetMaxID / GetMinID / IDExists / IDExistsString"

	Public Function GetNextID(ByVal tableName As String, ByVal idFieldName As String) As Integer
		' An empty table gives 1, because GetMaxID returns 0 when there are no rows.
		Return GetMaxID(tableName, idFieldName) + 1
	End Function

	Public Function GetNextExternalClientID() As Integer
		' The smallest ID listed in ClientExternalIDUnused is reused first and then removed. The
		' SequenceNumber counter advances only when that table is empty.
		Dim rs As clsRecordset = Me.OpenReadOnly("SELECT MIN(ExternalClientID) AS NextID  FROM ClientExternalIDUnused")

		Dim nextIdentifier As Integer? = rs.NullableIntegerField("NextID")
		If nextIdentifier.HasValue Then
			' ...delete this now-dead value from the ClientExternalIDUnused table and return it
			Me.ExecuteSql("DELETE FROM ClientExternalIDUnused WHERE ExternalClientID = " & nextIdentifier.Value)

			Return nextIdentifier.Value
		End If

		rs = Nothing

		' Increment using the SequenceNumber table
		Using rsSequence As clsRecordset = Me.OpenReadWrite("SELECT SequenceNumberID, CurrentValue FROM SequenceNumber WHERE SequenceNumberID = " & 122)
			' For example, CurrentValue 500 stores and returns 501.
			Dim nextID As Integer = rsSequence.IntegerField("CurrentValue") + 1
			rsSequence.IntegerField("CurrentValue") = nextID
			rsSequence.Update()

			Return nextID
		End Using
	End Function

	''' <summary>
	''' Returns the highest ID found in the specified table for that field, or 0 if no rows were found
	''' </summary>
	Public Function GetMaxID(ByVal tableName As String, ByVal idFieldName As String) As Integer
		Dim rs As clsRecordset = Me.OpenReadOnly("SELECT MAX(" & idFieldName & ") AS MaxID FROM " & tableName)

		' MAX over no rows is NULL, read here as Nothing, so an empty table returns 0. With IDs 3,
		' 7 and 9 it returns 9.
		Dim value As Integer? = rs.NullableIntegerField("MaxID")
		Return If(value, 0)
	End Function

	''' <summary>
	''' Returns the lowest ID found in the specified table for that field, or 0 if no rows were found
	''' </summary>
	Public Function GetMinID(ByVal tableName As String, ByVal idFieldName As String) As Integer
		Dim rs As clsRecordset = Me.OpenReadOnly("SELECT MIN(" & idFieldName & ") AS MinID FROM " & tableName)

		Dim value As Integer? = rs.NullableIntegerField("MinID")
		Return If(value, 0)
	End Function

	''' <summary>
	''' Returns <c>True</c> if the specified Integer ID is found in that table/field
	''' <para />
	''' Keep in mind that ID fields are of type Integer, not String (eg EmployeeID, not EmployeeCode)
	''' </summary>
	Public Function IDExists(ByVal table As String, ByVal field As String, ByVal id As Integer) As Boolean
		' id is an Integer, so it is concatenated directly. Table and field names are inserted as
		' given.
		Dim rsExists As clsRecordset = Me.OpenReadOnly("SELECT TOP 1 " & field & " FROM " & table & " WHERE " & field & " = " & id)

		Return rsExists.EOF = False
	End Function


	''' <summary>
	''' Returns <c>True</c> if the specified String ID is found in that table/field
	''' <para />
	''' Keep in mind that ID fields are of type <c>Integer</c>, not <c>string</c> (eg <c>EmployeeID</c>, not <c>EmployeeCode</c>)
	''' </summary>
	Public Function IDExistsString(ByVal table As String, ByVal field As String, ByVal id As String) As Boolean
		' Unlike IDExists, the value goes through SQLQuote.
		Dim rsExists As clsRecordset = Me.OpenReadOnly("SELECT TOP 1 " & field & " FROM " & table & " WHERE " & field & " = " & SQLQuote(id))

		Return rsExists.EOF = False
	End Function

#End Region

#Region "SqlIIf / SqlMod"

	''' <summary>
	''' Access uses IIF and SQL Server uses CASE. For example, ("Qty &gt; 0", "1", "0", "HasQty")
	''' gives " CASE WHEN Qty &gt; 0 THEN 1 ELSE 0 END AS HasQty" on SQL Server. The leading space
	''' lets the result follow a keyword directly.
	''' </summary>
	Public Function SQLIIf(ByVal test As String, ByVal trueValue As String, ByVal falseValue As String, Optional ByVal fieldName As String = "") As String
		Dim toReturn As String

		If Me.IsAccess Then
			toReturn = " IIF(" & test & ", " & trueValue & ", " & falseValue & ")"
		Else
			toReturn = " CASE WHEN " & test & " THEN " & trueValue & " ELSE " & falseValue & " END"
		End If

		If String.IsNullOrEmpty(fieldName) Then
			Return toReturn
		Else
			Return toReturn & " AS " & fieldName
		End If
	End Function

	''' <summary>
	''' For example, ("Qty", 3) gives "Qty mod 3" on Access and "Qty % 3" on SQL Server.
	''' </summary>
	Public Function SQLMod(ByVal column As String, ByVal modValue As Integer) As String
		If Me.IsAccess Then
			Return column & " mod " & modValue
		Else
			Return column & " % " & modValue
		End If
	End Function

#End Region

#Region "LedgerExists / ColumnExists / TableExists / TableSchemas / ColumnSchemas "

	Public Function LedgerExists(ByVal ledger As String) As Boolean
		If String.IsNullOrEmpty(ledger) Then
			Return False

		Else
			' On Access every non-empty ledger name counts as existing. Only SQL Server checks
			' master..sysdatabases.
			Return Me.IsAccess OrElse LedgerExistsSql(ledger)

		End If
	End Function

	Private Function LedgerExistsSql(ByVal ledger As String) As Boolean
		Return Me.OpenReadOnly("SELECT * FROM master..sysdatabases WHERE NAME = " & SQLQuote(ledger)).EOF = False
	End Function


	Public Function ColumnExists(ByVal table As String, ByVal column As String) As Boolean

		If String.IsNullOrEmpty(table) Then
			Return False

		ElseIf String.IsNullOrEmpty(column) Then
			Return False

		Else
			Return If(Me.IsAccess, ColumnExistsAccess(table, column), ColumnExistsSql(table, column))
		End If

	End Function

	Private Function ColumnExistsAccess(ByVal table As String, ByVal column As String) As Boolean
		' OLE DB Columns restrictions are catalog, schema, table, column; Nothing leaves a
		' position unfiltered.
		Dim restrictions() As String = {Nothing, Nothing, table, column}

		' GetSchema needs an open connection, hence HoldOpen.
		Using Me.HoldOpen
			Return mConnection.GetSchema("Columns", restrictions).Rows.Count > 0
		End Using
	End Function

	Private Function ColumnExistsSql(ByVal table As String, ByVal column As String) As Boolean
		Dim rs As clsRecordset = Me.OpenReadOnly("sp_columns @table_name=" & SQLQuote(table) & ", @column_name=" & SQLQuote(column))

		Return rs.EOF = False
	End Function


	Public Function TableExists(ByVal table As String) As Boolean

		If String.IsNullOrEmpty(table) Then
			Return False

		Else
			Return If(Me.IsAccess, TableExistsAccess(table), TableExistsSql(table))
		End If

	End Function

	Private Function TableExistsAccess(ByVal table As String) As Boolean
		Dim restrictions() As String = {Nothing, Nothing, table}

		Using Me.HoldOpen
			Return mConnection.GetSchema("Tables", restrictions).Rows.Count > 0
		End Using
	End Function

	Private Function TableExistsSql(ByVal table As String) As Boolean
		Return Me.OpenReadOnly("sp_tables @table_name=" & SQLQuote(table)).EOF = False
	End Function


	Public Function TableSchemas() As clsRecordset

		Using Me.HoldOpen
			If Me.IsAccess Then
				' The fourth restriction is TABLE_TYPE; "TABLE" leaves out views and system
				' tables.
				Dim restrictions() As String = {Nothing, Nothing, Nothing, "TABLE"}

				Return New clsRecordset(mConnection.GetSchema("Tables", restrictions))

			Else
				' IDENT_CURRENT and IDENT_INCR return NULL for tables without an identity column.
				Return Me.OpenReadOnly("SELECT IDENT_CURRENT(TABLE_NAME) As Seed, " & vbNewLine _
				& "IDENT_INCR(TABLE_NAME) As Increment," & vbNewLine _
				& "TABLE_NAME" & vbNewLine _
				& "FROM INFORMATION_SCHEMA.TABLES" & vbNewLine _
				& "WHERE TABLE_TYPE = 'BASE TABLE'")

			End If
		End Using

	End Function

	Public Function ColumnSchemas(ByVal table As String) As clsRecordset

		Using Me.HoldOpen

			' The table name sits in the third position for both SqlClient and OLE DB, so one call
			' serves both providers.
			Dim restrictions() As String = {Nothing, Nothing, table, Nothing}

			Dim toReturn As New clsRecordset(mConnection.GetSchema("Columns", restrictions))
			toReturn.Sort = "COLUMN_NAME"

			Return toReturn
		End Using
	End Function

#End Region

#Region "StoredProcedureExists / ViewExists"

	Public Function StoredProcedureExists(ByVal storedProcedure As String) As Boolean
		If String.IsNullOrEmpty(storedProcedure) Then
			Return False

		Else
			' Access always returns False here.
			Return Me.IsAccess = False AndAlso StoredProcedureExistsSQL(storedProcedure)

		End If
	End Function

	Private Function StoredProcedureExistsSQL(ByVal storedProcedure As String) As Boolean
		Return Me.OpenReadOnly("sp_stored_procedures @sp_name=" & SQLQuote(storedProcedure)).EOF = False
	End Function


	Public Function ViewExists(ByVal view As String) As Boolean

		If String.IsNullOrEmpty(view) Then
			Return False

		Else
			' On SQL Server, sp_tables lists views and tables alike, so a table with this name
			' also returns True.
			Return If(Me.IsAccess, ViewExistsAccess(view), TableExistsSql(view))

		End If
	End Function

	Private Function ViewExistsAccess(ByVal view As String) As Boolean
		Dim restrictions() As String = {Nothing, Nothing, view}

		Using Me.HoldOpen
			Return mConnection.GetSchema("Views", restrictions).Rows.Count > 0
		End Using
	End Function

#End Region

#Region "CreateTable / UpdateView"

	''' <summary>
	'''	Creates the named table if it does not already exist, otherwise is ignored.
	''' </summary>
	''' <param name="table">table name</param>
	''' <param name="columnDefinitions">SQL snippet defining the column.  Can be obtained from POP upgrade.</param>
	''' <remarks>
	''' We don't check the column defintions match (maybe POP upgrade would change
	''' column definitions)
	''' </remarks>
	Public Sub CreateTable(ByVal table As String, ByVal columnDefinitions As String)
		' An existing table is left unchanged even if its columns differ.
		If TableExists(table) Then Exit Sub

		' ModifySql adapts the statement for Access. For example, "CREATE TABLE dbo.T (ID integer
		' IDENTITY (1,1), Notes text)" becomes "CREATE TABLE T (ID counter (1,1), Notes memo)".
		ExecuteSql(ModifySql("CREATE TABLE dbo." & table & " (" & columnDefinitions & ")"))
	End Sub


	''' <summary>
	'''	Drops the view if it already exists, then recreates it.
	''' </summary>
	''' <param name="view">view name</param>
	''' <param name="sql">The SQL to execute</param>
	Public Sub UpdateView(ByVal view As String, ByVal sql As String)
		DropView(view)

		ExecuteSql(ModifySql("CREATE VIEW dbo." & view & " AS " & sql))
	End Sub

#End Region

#Region "DropTable / DropView"

	Public Sub DropTable(ByVal table As String)

		If TableExists(table) = False Then
			Exit Sub
		End If

		ExecuteSql("DROP TABLE " & table)

	End Sub

	Public Sub DropView(ByVal view As String)
		If ViewExists(view) = False Then
			Exit Sub
		End If

		If IsAccess Then
			' Jet drops a view with DROP TABLE.
			ExecuteSql("DROP TABLE " & view)
		Else
			ExecuteSql("DROP VIEW " & view)
		End If
	End Sub

#End Region

#Region "AddColumnToTable / DropColumnFromTable"

	''' <summary>
	'''	Adds a column to the specified table in a generic manner, either 
	'''	SQL or JET, setting up the initial value.
	''' </summary>
	''' <param name="initialValue">This parameter must be specified if allowNulls is false.</param>
	''' <param name="allowNulls">Column data type must permit NULL values</param>
	''' <remarks>
	'''	A column is added with NULL values allowed (if possible), the column is set
	'''	to the initial value (an empty string, zero-byte array or empty date if
	'''	initialValue is Nothing), and then the column is modified to ensure that NULL
	'''	values are rejected.  In this manner we don't worry about what constraint
	'''	or indexes may already exist on this new column.
	'''	<para />
	''' Tests includes data type, and the testing itself deals with DateTime 
	'''	formats for both Access and SQL (at this stage).
	'''	<para />
	''' This routine can detect and handle text and image columns; others the calling app
	''' wants to work with must be hard coded.
	''' </remarks>
	Public Sub AddColumnToTable(ByVal table As String, ByVal column As String, ByVal sqlDataType As String, Optional ByVal initialValue As Object = Nothing, Optional ByVal allowNulls As Boolean = False)

		' This keeps the base type name, e.g. "varchar(50)" becomes "varchar".
		Dim dataType As String = Split(Trim(sqlDataType), "(", 2)(0)

		' text and image columns cannot be made NOT NULL by this routine, so callers must allow
		' NULLs for them.
		If allowNulls = False Then
			Select Case dataType

				Case "text", "image"
					Throw New clsAssert("AddColumnToTable: Type " & dataType & " must have allowNulls set to True.")

			End Select
		End If

		' An existing column is left as is: no type, value or nullability is applied.
		If ColumnExists(table, column) Then
			Exit Sub
		End If

		' The column is added as nullable so existing rows can be filled before the NOT NULL
		' change below.
		' The leading space lets ModifySql turn a bare " text" into Access's memo.
		ExecuteSql("ALTER TABLE " & table & " ADD [" & column & "]" & ModifySql(" " & sqlDataType))

		If allowNulls AndAlso initialValue Is Nothing Then
			Exit Sub
		End If

		' Defaults exist only for these four type names; any other type needs an explicit
		' initialValue.
		If initialValue Is Nothing Then
			Select Case dataType

				Case "varchar", "nvarchar"
					initialValue = ""

				Case "integer", "float"
					initialValue = 0

				Case Else
					Throw New clsAssert("AddColumnToTable: No reasonable default value for " & sqlDataType & "." & vbNewLine _
					 & vbNewLine _
					 & "Is the data type is correct?" & vbNewLine _
					 & vbNewLine _
					 & "Maybe specify an initial value, or let the column allow NULLs.")
			End Select
		End If

		' This fills every existing row, so none is NULL when NOT NULL is applied.
		ExecuteSql("UPDATE " & table & " SET [" & column & "] = " & SQLFormat(initialValue))

		If allowNulls Then
			Exit Sub
		End If

		' The type is restated because ALTER COLUMN replaces the whole column definition.
		ExecuteSql("ALTER TABLE " & table & " ALTER COLUMN [" & column & "] " & ModifySql(sqlDataType) & " NOT NULL")

	End Sub


	Public Sub DropColumnFromTable(ByVal table As String, ByVal column As String)

		If ColumnExists(table, column) = False Then
			Exit Sub
		End If

		ExecuteSql("ALTER TABLE " & table & " DROP COLUMN [" & column & "]")

	End Sub

#End Region

#Region "SqlFormat"

	''' <summary>
	''' Takes a .NET object value and renders it as "SQL".
	''' </summary>
	''' <param name="value">A string value, a boolean value (True renders as
	''' '-1' for example), a DateTime, or a class derived from
	''' ISqlValue (eg clsSqlField is OK, clsSqlConnect is not!).</param>
	''' <remarks>
	''' In the absence of any supplied options, the dates are rendered
	''' ambiguously as dd mmm yyy.  This is good for running on SQL,
	''' however it doesn't port well.
	''' <para />
	''' A date portion of 1899-12-30 is excluded as it is considered to be
	''' the Pervasive date of midnight, and we want to render that
	''' as '21:00', not '30 Dec 1899 21:00'.
	''' <para />
	''' A class derived from clsSQLField will be rendered as an SQL field
	''' name.
	''' <para />
	''' There will be support for text year format in the future.
	''' </remarks>
	Public Function SQLFormat(ByVal value As Object) As String

		' Booleans, strings and dates get provider-specific literals, and ISqlValue objects supply
		' their own SQL. Everything else, numbers included, goes through CStr.
		If TypeOf value Is Boolean Then
			Return SQLBoolean(CType(value, Boolean))

		ElseIf TypeOf value Is String Then
			Return SQLQuote(CStr(value))

		ElseIf TypeOf value Is DateTime Then
			Return SQLDate(CType(value, DateTime))

		Else
			Dim iValue As ISqlValue = TryCast(value, ISqlValue)

			If iValue IsNot Nothing Then
				Return iValue.Sql
			End If

			' Numerics and anything else we don't handle
			Return CStr(value)

		End If
	End Function

	Private Function ModifySql(ByVal sql As String) As String
		If Me.IsAccess Then
			' These are case-insensitive substring replacements over the whole statement, applied
			' only for Access. SQL Server text comes back unchanged.
			sql = Replace(sql, " text", " memo", Compare:=vbTextCompare)
			sql = Replace(sql, "DROP VIEW ", "DROP TABLE ", Compare:=vbTextCompare)
			sql = Replace(sql, "integer IDENTITY ", "counter ", Compare:=vbTextCompare)
			sql = Replace(sql, "CREATE TABLE dbo.", "CREATE TABLE ", Compare:=vbTextCompare)
			sql = Replace(sql, "CREATE VIEW dbo.", "CREATE VIEW ", Compare:=vbTextCompare)
		End If

		Return sql
	End Function



	''' <summary>
	''' Returns a DateTime value as it would be rendered by <see cref="SQLFormat"/>
	''' </summary>
	Public Function SQLDate(ByVal dotNetDate As DateTime) As String

		' The restriction of midnight is necessary for DateTimes to be formatted correctly in SQL Server
		' (and date time values at midnight to be trimmed of the time portion in SQL Server)
		Dim result As String

		' Midnight values render date-only. Any other time appends a 24-hour time such as
		' 14:05:00. The month abbreviation is the invariant culture's, which the database reads
		' whatever the current culture.
		If dotNetDate.TimeOfDay = TimeSpan.Zero Then
			result = dotNetDate.ToString("dd MMM yyyy", Globalization.CultureInfo.InvariantCulture)

		Else
			' The colons are escaped so a culture's own time separator is never used.
			result = dotNetDate.ToString("dd MMM yyyy HH\:mm\:ss", Globalization.CultureInfo.InvariantCulture)

		End If

		' Access date literals are delimited by #, SQL Server ones by single quotes.
		If Me.IsAccess Then
			Return "#" & result & "#"

		Else
			Return "'" & result & "'"

		End If

	End Function

#End Region

#Region "DBMSShortNameAndVersion / FormatDBMSVersion / DBMSVersion"

	''' <summary>
	''' Returns a short name describing the DBMS type and version
	''' for use in the splash screen and task pane.
	''' </summary>
	Public Function DBMSShortNameAndVersion() As String
		If Me.IsAccess Then

			Return "Access " & FormatDBMSVersion()
		Else
			Return "SQL " & FormatDBMSVersion()
		End If
	End Function

	''' <summary>
	''' Returns e.g. "00000008.00" for Access or "9.00.1399" for SQL
	''' </summary>
	Private Function FormatDBMSVersion() As String
		Dim chars() As Char = {"0"c}
		' For example, "12.00.2000" gives "12.00", then "12." after trimming zeros, then "12"
		' after trimming the dot. "9.00.1399" gives "9.00.", then "9.00".
		' Leading zeros go first, so Access's "00000008.00" gives "8.00", then "8".
		Dim fsv As String = Left(DBMSVersion().TrimStart(chars), 5).Trim(chars)

		chars = {"."c}
		Return fsv.TrimEnd(chars)
	End Function

	''' <summary>
	''' Returns the DMBS Version (e.g. "00000008.00" for Access or "9.00.1399" for SQL)
	''' </summary>
	Public Function DBMSVersion() As String
		' The version is cached per instance after the first read. ServerVersion needs an open
		' connection, hence HoldOpen.
		Static serverVersion As String = ""

		If String.IsNullOrEmpty(serverVersion) = False Then
			Return serverVersion
		End If

		Using Me.HoldOpen
			serverVersion = mConnection.ServerVersion

			Return serverVersion
		End Using
	End Function

#End Region

#Region "HoldOpen "

	''' <summary>
	''' Each holder opens, or counts, once and closes once when disposed. Use it with Using so the
	''' count always comes back down.
	''' </summary>
	Public Function HoldOpen() As clsConnectionHolder
		Return New clsInternalConnectionHolder(Me)
	End Function

	Private NotInheritable Class clsInternalConnectionHolder
		Inherits clsConnectionHolder

		Private mParent As clsConnection

		Public Sub New(ByVal parent As clsConnection)
			mParent = parent
			mParent.Open()
		End Sub

		Protected Overrides Sub Dispose(ByVal disposing As Boolean)
			' This flag is per holder instance, so a second Dispose does not decrement the count
			' again.
			Static alreadyDisposed As Boolean = False

			If alreadyDisposed Then
				Return
			End If

			' Only the disposing path touches the parent, so a finalizer run leaves the count
			' unchanged.
			If disposing Then
				mParent.Close()
			End If

			alreadyDisposed = True
		End Sub
	End Class

#End Region

End Class

#End Region
