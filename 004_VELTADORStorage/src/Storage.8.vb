Option Strict On
Option Explicit On

Imports System.IO
Imports System.IO.Compression
Imports BRIDATOR.Data.Compression
Imports BRIDATOR.Data.Encryption
Imports BRIDATOR.Data.BufferManagement
Imports BRIDATOR.Data.TypeInfo
Imports BRIDATOR.Data

Partial Public Class Storage
	Inherits IStorage

	'File-based Storage Declarations
	Private mblnCalledFromCreate As Boolean = False

	''' <summary>
	''' Starts False, so any read before assignment sees the flag cleared.
	''' </summary>
	Private mblnForceLanguageOrBlank As Boolean = False
	''' <summary>
	''' Starts as String.Empty rather than Nothing, so string operations on it need no null check
	''' before assignment.
	''' </summary>
	Private mstrLoadedAddInReferenceId As String = String.Empty

End Class
