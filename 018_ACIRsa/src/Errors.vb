' Defines three consecutive integer error codes, 20000 through 20002, for program-wide use.
Option Strict On
Option Explicit On

Friend Module Errors
	Public Const absErrorUnattendedClient As Integer = 20000
	Public Const absErrorInvalidSettings As Integer = 20001
	Public Const absErrorInvalidPeriod As Integer = 20002
End Module
