#Region "clsAssert"

''' <summary>
''' Exception type used in asserts (<see cref="Asserts.Assert"/>, etc)
''' </summary>
<DebuggerStepThrough()>
Public Class clsAssert
	Inherits clsError

	''' <summary>
	''' Creates a new instance of <see cref="clsAssert"/> with the specified <paramref name="message"/>
	''' </summary>
	''' <param name="message">The message to be displayed to the end user</param>
	''' <remarks>
	''' Forwards <see cref="clsError(String)"/> class, automatically adding "assertion failed" to the message
	''' <para />
	''' If the debugger (ie VS or IDE) is attached, a breakepoint is hit
	''' </remarks>
	Public Sub New(ByVal message As String)
		' The message gets a fixed prefix and a blank line. For example, "x is 0" becomes
		' "Assertion failed:", two newlines, then "x is 0". The class inherits clsError, so a
		' Catch for clsError also catches failed asserts.
		MyBase.New(String.Concat("Assertion failed:", vbNewLine, vbNewLine, message))

		' Debugger.Break is called only when a debugger is attached. Without one, the constructor
		' just builds the exception and no break or debugger prompt happens.
		If System.Diagnostics.Debugger.IsAttached Then
			Debugger.Break()
		End If
	End Sub
End Class

#End Region

#Region "clsError"

''' <summary>
''' The root of all code-generated exception types.
''' <para/>
''' This is usually used to signal an internal error such as a broken procedure, missing records, etc
''' </summary>
Public Class clsError
	Inherits System.ApplicationException

	''' <summary>
	''' Creates a new instance of <see cref="clsError"/> with the specified <paramref name="message"/>
	''' </summary>
	''' <param name="message">The message to be displayed to the end user</param>
	Public Sub New(ByVal message As String)
		MyBase.New(message)
	End Sub

	''' <summary>
	''' Creates a new instance of <see cref="clsError"/> with the specified <paramref name="message"/>
	''' and <paramref name="innerException"/>
	''' </summary>
	''' <param name="message">The message to be displayed to the end user</param>
	''' <param name="innerException">The InnerException details to be included</param>
	Public Sub New(ByVal message As String, ByVal innerException As Exception)
		' The inner exception is kept as InnerException, so the original stack trace stays
		' available to whoever catches this.
		MyBase.New(message, innerException)
	End Sub
End Class

#End Region

#Region "clsWarning"

''' <summary>
''' A type of exception that represents a Warning to the end user.
''' </summary>
''' <remarks>
''' This is generally used to warn the end user that something has happened (ie they have performed an 
''' action that is not allowed, such as sent orders for a dead stock etc).
''' </remarks>
Public Class clsWarning
	Inherits System.ApplicationException

	''' <summary>
	''' Creates a new instance of <see cref="clsWarning"/> with the specified <paramref name="message"/>
	''' </summary>
	''' <param name="message">The message to be displayed to the end user</param>
	Public Sub New(ByVal message As String)
		' This derives from ApplicationException directly, not from clsError. A handler that
		' catches clsError does not catch warnings.
		MyBase.New(message)
	End Sub

	''' <summary>
	''' Creates a new instance of <see cref="clsWarning"/> with the specified <paramref name="message"/>
	''' and <paramref name="innerException"/>
	''' </summary>
	''' <param name="message">The message to be displayed to the end user</param>
	''' <param name="innerException">The InnerException details to be included</param>
	Public Sub New(ByVal message As String, ByVal innerException As Exception)
		MyBase.New(message, innerException)
	End Sub
End Class

#End Region

#Region "clsInformation"

''' <summary>
''' A type of exception that simply represents informational notices which are to be reported to the 
''' end user.
''' </summary>
''' <remarks>
''' This type of exception is generally used for messages that appear fatal to the end user - 
''' often reporting that something is wrong with a file system, print server, etc.
''' <para />
''' It is acceptable for this exception class to be used in combination with <see cref="clsSilentError"/>,
''' so that it is reported and then silently eaten (ie not reported as an error to support).
''' For example if a user cancels payroll in the middle of paying the employees.
''' </remarks>
Public Class clsInformation
	Inherits System.ApplicationException

	''' <summary>
	''' Creates a new instance of <see cref="clsInformation"/> with the specified <paramref name="message"/>
	''' </summary>
	''' <param name="message">The message to be displayed to the end user</param>
	Public Sub New(ByVal message As String)
		' This also derives from ApplicationException directly, not from clsError. A Catch for
		' clsError, clsWarning or clsSilentError does not catch it.
		MyBase.New(message)
	End Sub

	''' <summary>
	''' Creates a new instance of <see cref="clsInformation"/> with the specified <paramref name="message"/>
	''' and <paramref name="innerException"/>
	''' </summary>
	''' <param name="message">The message to be displayed to the end user</param>
	''' <param name="innerException">The InnerException details to be included</param>
	Public Sub New(ByVal message As String, ByVal innerException As Exception)
		MyBase.New(message, innerException)
	End Sub
End Class

#End Region

#Region "clsSilentError"

''' <summary>
''' The most generic type of code-generated Exception class, used to silently swallow and ignore errors
''' </summary>
''' <remarks>
''' This exception is also used to abort out of processing without displaying a message, as is the 
''' case of the end user clicking cancel on a print server, timeout, etc.
'''	<para />
'''	Generally it means that this error will be handled gracefully (ie ignored by user and logged) if 
'''	it is encountered; Used correctly it can completely abort a process similar to <see cref="Microsoft.VisualBasic.End()"/> 
'''	but can unroll any <see cref="Microsoft.VisualBasic.Using"/> statements, <see cref="IDisposable.Dispose()"/> methods etc.
'''	<para />
'''	Note that the correctGP behaviour when a user cancels a print server is to silently abort out of 
'''	the process and release all resources.  <c>End</c> may cause a memory leak, etc, whereas this 
'''	Exception type will allow the framework to resume normal processing once it catches this exception
'''	at the appropriate place.
''' </remarks>
<DebuggerStepThrough()>
Public Class clsSilentError
	Inherits System.ApplicationException

	''' <summary>
	''' Creates a new instance of <see cref="clsSilentError"/> with no specific message or information
	''' </summary>
	Public Sub New()
		' The text is fixed. There is no constructor that takes only a message; pass an inner
		' exception to supply one.
		MyBase.New("This is a clsSilentError exception.")
	End Sub

	''' <summary>
	''' Creates a new instance of <see cref="clsSilentError"/> with the specified <paramref name="message"/>
	''' and <paramref name="innerException"/>
	''' </summary>
	''' <param name="message">The message to be displayed to the end user</param>
	''' <param name="innerException">The InnerException details to be included in the Error Reporting database</param>
	Public Sub New(ByVal message As String, ByVal innerException As Exception)
		' This is the only way to give a silent error its own message. It always carries an inner
		' exception, which may be Nothing.
		MyBase.New(message, innerException)
	End Sub
End Class

#End Region
