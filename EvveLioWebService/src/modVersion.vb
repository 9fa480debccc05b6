Public Module modVersion
    ''' <summary>
    ''' This is the web service's own version, separate from EvveLioVersion, which is read from the
    ''' database.
    ''' </summary>
    Public Const WebServiceVersion As String = "4.2.14"
End Module
