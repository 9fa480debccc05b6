Option Explicit On
Option Infer Off


''' <summary>
''' Maybe monad.
''' 
''' Holds a reference to an object that may or may not be set (not instantiated).
''' IsSet indicates if the object is set.
''' IsNotSet indicates if the object is not set and cannot be used.
''' ValueOrDefault returns the object if is set, otherwise the default value of the object.
''' Value returns the object if set, otherwise an exception is raised.
''' 
''' One use of this monad is to return a maybe that contains an object that may or may not 
''' be set but is distinguishable from returning Nothing,
''' 
''' ie
''' (a) Something strNotThere = Nothing - no object (as opposed to this)
''' (b) Something strThere = Non-null value (set)
''' (c) Something strPerhaps = set or unset. So it can be confirmed to be unset,
'''     otherwise the value can be used.
''' </summary>

Public Structure strMaybe(Of T)
    Implements IEquatable(Of strMaybe(Of T))

    ''' <summary>
    ''' The structure's default value has mIsSet False, so Nothing, an undeclared local and a new
    ''' array element are all unset.
    ''' </summary>
    Private ReadOnly mIsSet As Boolean
    Private ReadOnly mValue As T

    ''' <summary>
    ''' Only code in this assembly can make a set value. A set value may still hold Nothing, and
    ''' IsSet stays True.
    ''' </summary>
    Friend Sub New(ByVal value As T)
        mIsSet = True
        mValue = value
    End Sub

    Public ReadOnly Property IsSet() As Boolean
        Get
            Return mIsSet
        End Get
    End Property

    Public ReadOnly Property IsNotSet() As Boolean
        Get
            Return Not mIsSet
        End Get
    End Property

    Public ReadOnly Property Value() As T
        <System.Diagnostics.DebuggerStepThrough()> _
        Get
            ' Check IsSet first, or use ValueOrDefault, to avoid this exception.
            If Not mIsSet Then Throw New clsAssert("Cannot get strMaybe value before it has been set.")
            Return mValue
        End Get
    End Property

    Public ReadOnly Property ValueOrDefault() As T
        Get
            If Not mIsSet Then
                ' This is the default of T: 0 for Integer, Nothing for reference types.
                Dim result As T
                Return result
            End If
            Return mValue
        End Get
    End Property

    Public ReadOnly Property ValueOrDefault(ByVal defaultValue As T) As T
        Get
            If Not mIsSet Then Return defaultValue
            Return mValue
        End Get
    End Property

    Public Function [Select](Of TResult)(ByVal selector As Func(Of T, TResult)) As strMaybe(Of TResult)
        If selector Is Nothing Then
            Throw New clsAssert("strMaybe.Select: selector must not be Nothing.")
        End If
        ' The selector is not called when unset. Its result is always wrapped as set, even when it
        ' is Nothing.
        Return If(mIsSet, NewMaybe(selector.Invoke(mValue)), Nothing)
    End Function

    Public Overrides Function ToString() As String
        If mIsSet Then
            ' A set Nothing prints as "".
            Return If(mValue Is Nothing, "", mValue.ToString())
        End If
        ' A set string "[not set]" prints the same as an unset maybe.
        Return "[not set]"
    End Function

    Public Overrides Function Equals(ByVal rhs As Object) As Boolean
        ' Maybes of different T are never equal.
        Return (TypeOf rhs Is strMaybe(Of T)) AndAlso Equals(CType(rhs, strMaybe(Of T)))
    End Function

    Public Overloads Function Equals(ByVal rhs As strMaybe(Of T)) As Boolean Implements IEquatable(Of strMaybe(Of T)).Equals
        ' Two unset values are equal, a set and an unset value are not, and two set values are
        ' compared with T's default comparer.
        If (Not mIsSet) AndAlso (Not rhs.mIsSet) Then
            Return True  ' Both not set - equal.
        ElseIf (Not mIsSet) OrElse (Not rhs.mIsSet) Then
            Return False  ' One set and one not set - not equal.
        End If
        Return EqualityComparer(Of T).Default.Equals(mValue, rhs.mValue)
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' An unset maybe hashes to 0, the same as a set Integer 0, which is allowed since those
        ' values are unequal.
        If Not mIsSet Then Return 0
        ' The comparer that Equals uses, which also hashes a set Nothing.
        Return EqualityComparer(Of T).Default.GetHashCode(mValue)
    End Function

End Structure
