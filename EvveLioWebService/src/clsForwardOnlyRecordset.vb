' Opens a query and hands its rows out one at a time from a live data reader, instead of loading
' them all into memory. OpenForwardOnly keeps the connection held open and loads only the column
' schema into an empty DataTable. It then executes the reader, and the new recordset owns both the
' reader and the connection hold until Dispose or Close. Rows() builds an enumerator that, on each
' MoveNext, reads the next record and overwrites the single row of that template table with it.
' Columns() describes the same schema.
Option Strict On

Imports System.Data.Common

' NB Does not impelement clsRecordsetRow, only provides .Rows() and .Columns()
Public NotInheritable Class clsForwardOnlyRecordset
    Implements IDisposable

    ''' <summary>
    ''' Keeps the connection open for as long as the reader is in use; it is released only in
    ''' Dispose, after the reader.
    ''' </summary>
    Private ReadOnly mConnectionHolder As clsConnectionHolder

    ' Recordset data
    Private ReadOnly mDataReader As DbDataReader
    ''' <summary>
    ''' Has the query's columns but never more than one row, which the enumerator replaces on every
    ''' advance.
    ''' </summary>
    Private ReadOnly mDataTable As DataTable

    ''' <summary>
    ''' If any step fails, whatever was already created is released before the exception is
    ''' rethrown, so the caller either gets a working recordset or holds nothing.
    ''' </summary>
    Friend Shared Function OpenForwardOnly(connection As clsConnection, sql As String, Optional fillSchema As Boolean = False) As clsForwardOnlyRecordset

        Dim adapter As DbDataAdapter = Nothing
        Dim connectionHolder As clsConnectionHolder
        Dim dataReader As DbDataReader = Nothing

        ' Taken before the Try so that the Catch can always release it.
        connectionHolder = connection.HoldOpen()
        Try
            Dim dataTable = New DataTable()
            adapter = connection.NewAdapter(sql)
            ' Loads column definitions only, with no rows. These column names later decide which
            ' reader fields are copied into each row.
            adapter.FillSchema(dataTable, SchemaType.Mapped)
            ' Runs the adapter's select command a second time, this time as a reader that is read
            ' forward only.
            dataReader = adapter.SelectCommand.ExecuteReader()
            Return New clsForwardOnlyRecordset(connectionHolder, dataReader, dataTable)

        Catch
            ' Releases the resources in the reverse order of creation, then rethrows the original
            ' exception.
            If dataReader IsNot Nothing Then
                dataReader.Dispose()
            End If
            If adapter IsNot Nothing Then
                adapter.Dispose()
            End If
            connectionHolder.Dispose()
            Throw

        End Try

    End Function

    ' Blank template dataTable
    Private Sub New(connectionHolder As clsConnectionHolder, dataReader As DbDataReader, dataTable As DataTable)
        Me.mConnectionHolder = connectionHolder
        Me.mDataReader = dataReader
        Me.mDataTable = dataTable
    End Sub

    Private Sub Dispose() Implements IDisposable.Dispose
        ' A Static local in an instance method is kept per instance, so a second call to Dispose
        ' or Close does nothing.
        Static disposed As Boolean = False
        If Not disposed Then
            disposed = True
            If mDataReader IsNot Nothing Then
                mDataReader.Dispose()
            End If
            If mConnectionHolder IsNot Nothing Then
                mConnectionHolder.Dispose()
            End If
            GC.SuppressFinalize(Me)
        End If
    End Sub

    Public Sub Close()
        Dispose()
    End Sub

    ' For each row In recordset...
    Public Function Rows() As IEnumerable(Of clsRecordsetRow)
        ' Each call wraps the same reader, so a second enumeration continues from where the first
        ' one stopped rather than starting again.
        Return New clsRowsEnumerable(mDataReader, mDataTable)
    End Function

    Public Function Columns() As IEnumerable(Of clsRecordsetColumn)
        Return From dc As DataColumn In mDataTable.Columns.Cast(Of DataColumn)()
               Select New clsRecordsetColumn(dc)
    End Function

    Private Class clsRowsEnumerable
        Implements IEnumerable(Of clsRecordsetRow)

        Private ReadOnly mDataReader As DbDataReader
        Private ReadOnly mDataTable As DataTable

        Public Sub New(dataReader As DbDataReader, dataTable As DataTable)
            mDataReader = dataReader
            mDataTable = dataTable
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of clsRecordsetRow) Implements IEnumerable(Of clsRecordsetRow).GetEnumerator
            Return New clsRowsEnumerator(mDataReader, mDataTable)
        End Function

#Region "IEnumerable (non-generic)"
        Public Function GetEnumeratorNonGeneric() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
#End Region

    End Class

    ' Single Pass Iterator to simulate IDataReader with clsRecordsetRow's
    Private Class clsRowsEnumerator
        Implements IEnumerator(Of clsRecordsetRow)

        ' Working class for enumerator
        Private ReadOnly mDataReader As DbDataReader
        Private ReadOnly mDataTable As DataTable

        Public Sub New(dataReader As DbDataReader, dataTable As DataTable)
            mDataReader = dataReader
            mDataTable = dataTable
        End Sub

        ReadOnly Property Current As clsRecordsetRow Implements IEnumerator(Of clsRecordsetRow).Current
            Get
                ' Always row 0, because MoveNext keeps exactly one row. The returned row is
                ' cleared by the next MoveNext, so read its values before advancing, and only
                ' after MoveNext has returned True.
                Return New clsRecordsetRow(mDataTable.Rows(0))
            End Get
        End Property

        Private ReadOnly Property IEnumeratorCurrent As Object Implements IEnumerator.Current
            Get
                Return Current
            End Get
        End Property

        Function MoveNext() As Boolean Implements IEnumerator.MoveNext

            ' Advance underlying ADO.Net IDataReader
            If Not mDataReader.Read() Then
                Return False
            End If

            ' Replace contents in dataTable/dataRow with current from dataReader
            mDataTable.Clear()
            Dim dataRow = mDataTable.NewRow()
            For Each dataColumn As DataColumn In mDataTable.Columns
                Dim columnName As String = dataColumn.ColumnName
                ' Copies values by name, only for columns in the schema; any extra fields in the
                ' reader are ignored.
                dataRow(columnName) = mDataReader(columnName)
            Next
            mDataTable.Rows.Add(dataRow)

            ' Say the recordset isn't EOF yet
            Return True
        End Function

        Sub Reset() Implements IEnumerator.Reset
            ' A forward-only reader cannot go back to the start.
            Throw New NotImplementedException
        End Sub

        ''' <summary>
        ''' Nothing to release here; the reader belongs to the outer recordset.
        ''' </summary>
        Private Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Class
