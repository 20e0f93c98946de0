' Declares two enumerations for licensing: status results and the value kinds a parameter can
' take.
Imports System.Security.Cryptography
Imports vlmutil
Imports System.Management
Imports Microsoft.Win32

Namespace Licensing

	''' <summary>
	''' Values are set explicitly, so Integer conversions give these fixed numbers, with zero
	''' meaning no error.
	''' </summary>
	Public Enum StatusCode
		STATUS_NO_ERROR = 0
		STATUS_LICENSE_UPDATED = 1
		STATUS_LICENSE_EXPIRED = 2
		STATUS_BAD_DECRYPT = 3
		STATUS_DATABASE_ERROR = 4
		STATUS_BAD_PARSE = 5
		STATUS_INVALID_EXPIRY = 6
		STATUS_SERVERID_MISMATCH = 7
		STATUS_INVALID_LICENSE = 8
		STATUS_LICENSE_DEACTIVATED = 9
		STATUS_INVALID_DEMO_LICENSE = 10
		STATUS_LICENSE_UPDATED_WITH_WARNING = 11
		STATUS_LICENSE_UNKNOWN_ERROR = 12
	End Enum

	Public Enum ParamType
		TYPE_BOOLEAN = 0
		TYPE_NUMERIC = 1
		TYPE_STRING = 2
	End Enum
End Namespace
