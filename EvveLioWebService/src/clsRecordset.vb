Option Strict On

Imports System.Data.Common

''' <summary>
''' Disconnected recordset
''' </summary>
Public NotInheritable Class clsRecordset
    Inherits clsRecordsetRow
    Implements IDisposable

    ' Holds DataConnection open if Read-Write
    Private mConnectionHolder As clsConnectionHolder

    ' These only exist if Read-Write
    Private mAdapter As DbDataAdapter
    Private mCommandBuilder As DbCommandBuilder

    ' Recordset data
    Private mDataTable As DataTable
    Private mRows As DataRowCollection

    ''' <summary>
    ''' -1 whenever the cursor is at BOF or EOF.
    ''' </summary>
    Private mRowIndex As Int32

    Private mBOF As Boolean
    Private mEOF As Boolean

    ' Open read-only
    Friend Shared Function OpenReadOnly(connection As clsConnection, sql As String) As clsRecordset

        Using adapter As DbDataAdapter = connection.NewAdapter(sql)
            Dim table = New DataTable()
            adapter.Fill(table)
            Return New clsRecordset(table)
        End Using

    End Function

    ''' <summary>
    ''' OpenReadOnlyScript - Open a recordset with a script. .
    ''' </summary>
    ''' <param name="connection">A valid connection to open</param>
    ''' <param name="sql">SQL script to execute to open the recordset.</param>
    ''' <returns>Recordset created as a result of the SQL script asked for.</returns>
    Friend Shared Function OpenReadOnlyScript(connection As clsConnection, sql As String) As clsRecordset
        ' If the schema of a result set cannot be read, nothing has run yet and the script is
        ' passed to ExecuteSql instead. The recordset then has no rows and only whatever schema
        ' FillSchema loaded. A failure in Fill is thrown: part of the script may already have run.
        Dim table = New DataTable()
        Dim filling As Boolean = False
        Try
            Using adapter As DbDataAdapter = connection.NewAdapter(sql)
                adapter.FillSchema(table, SchemaType.Mapped)
                filling = True
                adapter.Fill(table)
            End Using
        Catch ex As Exception When Not filling
            connection.ExecuteSql(sql)
        End Try
        Return New clsRecordset(table)
    End Function

    ' Open updatable
    Friend Shared Function OpenReadWrite(connection As clsConnection, sql As String) As clsRecordset

        ' NB If there's exception between creating reference and assigning to Return value,
        ' the references won't be disposed. That should never happen. :-)
        Dim adapter As DbDataAdapter = Nothing
        Dim commandBuilder As DbCommandBuilder = Nothing
        ' The connection stays held open for the life of a read-write recordset, because Update
        ' and Delete go back through the adapter.
        Dim connectionHolder = connection.HoldOpen()
        Try
            adapter = connection.NewAdapter(sql)
            commandBuilder = connection.NewCommandBuilder(adapter)
            Dim table = New DataTable()
            adapter.Fill(table)
            Dim retval = New clsRecordset(table)
            ' From here on, ownership of the holder, adapter and command builder passes to the
            ' recordset, which releases them in Dispose.
            retval.mConnectionHolder = connectionHolder
            retval.mAdapter = adapter
            retval.mCommandBuilder = commandBuilder
            Return retval
        Catch
            ' On failure everything created so far is released in reverse order, and the original
            ' exception is rethrown.
            If commandBuilder IsNot Nothing Then
                commandBuilder.Dispose()
            End If
            If adapter IsNot Nothing Then
                adapter.Dispose()
            End If
            connectionHolder.Dispose()
            Throw
        End Try

    End Function

    Public Sub New(dataTable As DataTable)
        mDataTable = dataTable
        mRows = dataTable.Rows

        ' For an empty table this leaves BOF and EOF both True.
        MoveFirst()
    End Sub

    ''' <summary>
    ''' Make the recordset row at the specified index the current row.
    ''' </summary>
    ''' <param name="rowIndex"></param>
    ''' <returns>Whether a row could be set current at the specified index</returns>
    ''' <remarks>
    ''' A recordset can be before the first or after the last row index of
    ''' the set of records. A method call to MoveTo(index), where index is 
    ''' one greater or more than the last index will move the recordset to
    ''' be after the last row.
    ''' A method call to MoveTo(index) where the index is one less or more than zero will move
    ''' the recordset before the first row.
    ''' Blank recordsets (of no rows) are before the first and after the last record
    ''' simultaneously so will always return False if index is not zero.
    ''' </remarks>
    Public Function MoveTo(rowIndex As Int32) As Boolean
        ' Reset EOF and BOF states
        If mRows.Count = 0 Then
            ' Empty recordset in railway carriage between BOF and EOF
            mBOF = True
            mEOF = True
        ElseIf rowIndex >= mRows.Count Then
            mBOF = False
            mEOF = True
        ElseIf rowIndex < 0 Then
            mBOF = True
            mEOF = False
        Else
            mBOF = False
            mEOF = False
        End If

        ' Select new row
        If (mBOF Or mEOF) Then
            ' The index is parked at -1, not left at the requested value. MoveNext and
            ' MovePrevious therefore start from the row count at EOF: MoveNext stays at EOF and
            ' MovePrevious goes to the last row. MovePrevious from BOF stays at BOF.
            mRowIndex = -1
            SetRow(Nothing)
            Return False
        Else
            mRowIndex = rowIndex
            SetRow(mRows(mRowIndex))
            Return True
        End If
    End Function

    ''' <summary>
    ''' Make the first row of the recordset the current row.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>Empty recordsets return False from MoveFirst.</remarks>
    Public Function MoveFirst() As Boolean
        Return MoveTo(0)
    End Function

    Public Function MoveLast() As Boolean
        ' On an empty table this is MoveTo(-1), which sets both BOF and EOF and returns False.
        Return MoveTo(mRows.Count - 1)
    End Function

    Public Function MovePrevious() As Boolean
        Return MoveTo(If(mEOF, mRows.Count, mRowIndex) - 1)
    End Function

    Public Function MoveNext() As Boolean
        Return MoveTo(If(mEOF, mRows.Count, mRowIndex + 1))
    End Function

    ''' <summary>
    ''' Returns if the recordset is before the first row or not.
    ''' Initially the recordset is build set as at the first row.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property BOF As Boolean
        Get
            Return mBOF
        End Get
    End Property

    ''' <summary>
    ''' Returns if this recordset is after the last row of the recordset or not.
    ''' Initially the recordset is build set as at the first row.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property EOF As Boolean
        Get
            Return mEOF
        End Get
    End Property

    ' Add new record at end of rowset (and cursor to it)
    Public Sub AddNew()
        ' The new row exists only in memory until Update is called.
        mRows.Add(mDataTable.NewRow())
        MoveLast()
    End Sub

    ' Delete current row
    Public Sub Delete()
        ' Requires a recordset opened with OpenReadWrite, because mAdapter is set only there.
        mRows(mRowIndex).Delete()
        mAdapter.Update(mDataTable)
        ' After Update the deleted row is gone from mRows, so the same index now points at the
        ' following row. If the deleted row was the last one, this index lands at EOF.
        MoveTo(mRowIndex)
    End Sub

    Public Sub Update()
        mAdapter.Update(mDataTable)
    End Sub

    Private Sub Dispose() Implements IDisposable.Dispose
        ' A Static local in an instance method is kept per instance, so each recordset releases
        ' its resources once.
        Static disposed As Boolean = False
        If Not disposed Then
            disposed = True
            ' Dispose managed resources.
            If mCommandBuilder IsNot Nothing Then
                mCommandBuilder.Dispose()
            End If
            If mAdapter IsNot Nothing Then
                mAdapter.Dispose()
            End If
            If mConnectionHolder IsNot Nothing Then
                mConnectionHolder.Dispose()
            End If
            mCommandBuilder = Nothing
            mAdapter = Nothing
            mConnectionHolder = Nothing
            GC.SuppressFinalize(Me)
        End If
    End Sub

    ' BOF and EOF aren't well defined for Dispose().

    Public Sub Close()
        Dispose()
    End Sub

    ReadOnly Property DataTable As DataTable
        Get
            Return mDataTable
        End Get
    End Property

    Public ReadOnly Property RowCount As Int32
        Get
            Return mRows.Count
        End Get
    End Property

    Public ReadOnly Property ColumnCount As Int32
        Get
            Return mDataTable.Columns.Count
        End Get
    End Property

    ReadOnly Property Row(index As Int32) As clsRecordsetRow
        Get
            ' Each call wraps the row in a new object and does not move the cursor.
            Return New clsRecordsetRow(mRows(index))
        End Get
    End Property

    ReadOnly Property Column(index As Int32) As clsRecordsetColumn
        Get
            Return New clsRecordsetColumn(mDataTable.Columns(index))
        End Get
    End Property

    ReadOnly Property Column(name As String) As clsRecordsetColumn
        Get
            Return New clsRecordsetColumn(mDataTable.Columns(name))
        End Get
    End Property

    ' For each row In recordset...
    Public Function Rows() As IEnumerable(Of clsRecordsetRow)
        Return From dt As DataRow In mDataTable
               Select New clsRecordsetRow(dt)
    End Function

    Public Function Columns() As IEnumerable(Of clsRecordsetColumn)
        Return From dc As DataColumn In mDataTable.Columns.Cast(Of DataColumn)()
               Select New clsRecordsetColumn(dc)
    End Function

    ' Methods to provide data for GridView Control
    Public Function GridView() As DataView
        ' The view is built on the first call and then reused by this instance. It is bound to the
        ' table as it was at that moment.
        Static grid As DataView
        If grid IsNot Nothing Then Return grid
        grid = New DataView(mDataTable)
        Return grid
    End Function

    ReadOnly Property GridRow(index As Int32) As clsRecordsetRow
        Get
            ' The index counts rows in the view's order, not in table order.
            Return New clsRecordsetRow(GridView()(index).Row)
        End Get
    End Property

    '
    ' Provides the DataTable's inbuilt sorting. 
    '
    Public ReadOnly Property DefaultView As DataView
        Get
            Return mDataTable.DefaultView
        End Get
    End Property

    Public WriteOnly Property Sort As String

        Set(value As String)
            ' A held connection is the marker of a read-write recordset.
            If mConnectionHolder IsNot Nothing Then
                Throw New clsAssert("You can only sort a read-only recordset.")
            End If
            mDataTable.DefaultView.Sort = value
            ' The sorted copy replaces the table, so DataTable returns a different object
            ' afterwards and the cursor goes back to the first row.
            mDataTable = mDataTable.DefaultView.ToTable()
            mRows = mDataTable.Rows
            MoveFirst()
        End Set
    End Property

    ReadOnly Property RowIndex As Int32
        Get
            Return mRowIndex
        End Get
    End Property

End Class
