''' <summary>
''' Reads four SystemOption rows once, at construction, and exposes them read-only, each taken from
''' the OptionValue column of a query by OptionName. The version joins VERSNO and VERSBUILD with a
''' dot; for example, 4 and 12 give "4.12".
''' </summary>
Public Class clsSystemOptions

    Private mBrokerName As String
    Private mWBVersion As String
    Private mDeftBillerCode As String

    Public Sub New()
        Dim verno, versbuild As String

        verno = OpenReadOnly("SELECT * FROM SystemOption WHERE OptionName = 'VERSNO'")("OptionValue")
        versbuild = OpenReadOnly("SELECT * FROM SystemOption WHERE OptionName = 'VERSBUILD'")("OptionValue")

        mBrokerName = OpenReadOnly("SELECT * FROM SystemOption WHERE OptionName = 'BROKERNAME'")("OptionValue")

        mWBVersion = verno & "." & versbuild
        mDeftBillerCode = OpenReadOnly("SELECT * FROM SystemOption WHERE OptionName = 'DEFTBILLERCODE'")("OptionValue")
    End Sub

    Public ReadOnly Property BrokerName() As String
        Get
            Return mBrokerName
        End Get
    End Property

    Public ReadOnly Property EvveLioVersion As String
        Get
            Return mWBVersion
        End Get
    End Property

    Public ReadOnly Property DeftBillerCode As String
        Get
            Return mDeftBillerCode
        End Get
    End Property
End Class
