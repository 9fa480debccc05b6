''' <summary>
''' A holder for management of connections.
''' </summary>
Public MustInherit Class clsConnectionHolder
    Implements IDisposable

    ''' <summary>
    ''' Derived classes release connections here. disposing is True when called through the public
    ''' Dispose.
    ''' </summary>
    Protected MustOverride Sub Dispose(disposing As Boolean)

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Resources are already released, so finalisation is skipped.
        GC.SuppressFinalize(Me)
    End Sub
End Class
