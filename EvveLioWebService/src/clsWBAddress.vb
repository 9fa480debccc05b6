''' <summary>
''' No longer used.- fields moved to companyaddresses and personaddresses tables on serverm
''' Not deleting this code just yet in case it all needs to come back to life
''' </summary>
''' <remarks></remarks>
Public Class clsWBAddress

    ''' <summary>
    ''' Starts True and changes only when CopyFrom copies the flag from another address.
    ''' </summary>
    Private mIsNew As Boolean = True

    ''' <summary>
    ''' Set by any setter that actually changes a value; cleared only by MakeClean.
    ''' </summary>
    Private mIsDirty As Boolean
    ''' <summary>
    ''' The fields start as "" rather than Nothing, so Trim and the comparisons below work on a
    ''' freshly created object.
    ''' </summary>
    Private mAddress1 As String = ""
    Private mAddress2 As String = ""
    Private mCity As String = ""
    Private mState As String = ""
    Private mPostCode As String = ""
    Private mCountry As String = ""

    Public ReadOnly Property IsNew() As Boolean
        Get
            Return mIsNew
        End Get
    End Property

    Public ReadOnly Property IsDirty() As Boolean
        Get
            Return mIsDirty
        End Get
    End Property

    ReadOnly Property IsBlank As Boolean
        Get
            ' And does not short-circuit, so all six fields are checked. A field that holds only
            ' spaces counts as empty, so an address whose only content is Address1 = "   " is
            ' blank.
            If String.IsNullOrEmpty(Trim(mAddress1)) And _
               String.IsNullOrEmpty(Trim(mAddress2)) And _
               String.IsNullOrEmpty(Trim(mCity)) And _
               String.IsNullOrEmpty(Trim(mState)) And _
               String.IsNullOrEmpty(Trim(mPostCode)) And _
               String.IsNullOrEmpty(Trim(mCountry)) Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property

    Public Property Address1() As String
        Get
            Return mAddress1
        End Get
        Set(ByVal value As String)
            ' Assigning an equal value leaves IsDirty unchanged. VB string comparison treats
            ' Nothing and "" as equal, so swapping one for the other does not mark the address
            ' dirty.
            If mAddress1 <> value Then
                mAddress1 = value
                mIsDirty = True
            End If
        End Set
    End Property

    Public Property Address2() As String
        Get
            Return mAddress2
        End Get
        Set(ByVal value As String)
            If mAddress2 <> value Then
                mAddress2 = value
                mIsDirty = True
            End If
        End Set
    End Property

    Public Property City() As String
        Get
            Return mCity
        End Get
        Set(ByVal value As String)
            If mCity <> value Then
                mCity = value
                mIsDirty = True
            End If
        End Set
    End Property

    Public Property State() As String
        Get
            Return mState
        End Get
        Set(ByVal value As String)
            If mState <> value Then
                mState = value
                mIsDirty = True
            End If
        End Set
    End Property

    Public Property Postcode() As String
        Get
            Return mPostCode
        End Get
        Set(ByVal value As String)
            If mPostCode <> value Then
                mPostCode = value
                mIsDirty = True
            End If
        End Set
    End Property

    Public Property Country() As String
        Get
            Return mCountry
        End Get
        Set(ByVal value As String)
            If mCountry <> value Then
                mCountry = value
                mIsDirty = True
            End If
        End Set
    End Property

    Public Sub MakeClean()
        mIsDirty = False
    End Sub

    Public Function GetAddress2Or3() As String

        ' If Address2 is empty or only spaces, this returns the combined city, state and postcode
        ' line; otherwise it returns Address2 untrimmed.
        Return If(String.IsNullOrEmpty(Trim(mAddress2)), GetAddress3(), mAddress2)

    End Function

    Public Function GetAddress3OrBlank() As String

        ' Returns the city line only when Address2 is filled, so that, used together with
        ' GetAddress2Or3, the city line appears exactly once.
        Return If(String.IsNullOrEmpty(Trim(mAddress2)), "", GetAddress3())

    End Function

    Public Function GetAddress3() As String

        ' Builds the line from the trimmed parts and adds a single space only between non-empty
        ' ones. For example, City "", State "NSW" and Postcode "2000" give "NSW 2000", with no
        ' leading space.
        Dim value As String = Trim(City)

        If Not String.IsNullOrEmpty(Trim(State)) Then
            If Not String.IsNullOrEmpty(value) Then value &= " "
            value &= Trim(State)
        End If

        If Not String.IsNullOrEmpty(Trim(Postcode)) Then
            If Not String.IsNullOrEmpty(value) Then value &= " "
            value &= Trim(Postcode)
        End If

        Return value

    End Function

    Public Function GetCityAndState() As String

        Dim value As String

        ' City "Springfield" with a blank State gives "Springfield". A blank City returns the
        ' trimmed State, which may be "".
        If Not String.IsNullOrEmpty(Trim(mCity)) Then
            value = Trim(mCity)
            If Not String.IsNullOrEmpty(Trim(mState)) Then
                value &= " " & Trim(mState)
            End If
        Else
            value = Trim(mState)
        End If

        Return value

    End Function

    Public Sub CopyFrom(ByVal rhs As clsWBAddress)
        With rhs
            ' Copies the status flags as well as the data, so the copy reports the same new and
            ' dirty state as the source.
            mIsNew = .IsNew
            mIsDirty = .IsDirty
        End With
        CopyDataFrom(rhs)
    End Sub

    ''' <summary>
    ''' Copies the fields directly, not through the setters, so IsDirty stays unchanged even when
    ''' the values differ.
    ''' </summary>
    Public Sub CopyDataFrom(ByVal rhs As clsWBAddress)
        With rhs
            mAddress1 = .Address1
            mAddress2 = .Address2
            mCity = .City
            mState = .State
            mPostCode = .Postcode
            mCountry = .Country
        End With
    End Sub

    ' Compare the addresses to see if they're the same - doesn't care if the other has been saved before
    Public Function IsSamePlaceAs(ByVal rhs As clsWBAddress) As Boolean

        With rhs
            Dim same As Boolean
            ' Compares the untrimmed fields exactly, and the first field that differs decides the
            ' result; IsNew and IsDirty are not compared.
            If mAddress1 <> .Address1 Then
                same = False
            ElseIf mAddress2 <> .Address2 Then
                same = False
            ElseIf mCity <> .City Then
                same = False
            ElseIf mState <> .State Then
                same = False
            ElseIf mPostCode <> .Postcode Then
                same = False
            ElseIf mCountry <> .Country Then
                same = False
            Else
                same = True
            End If
            Return same
        End With

    End Function

End Class
