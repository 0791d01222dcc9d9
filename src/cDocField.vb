' Holds one document field as a name and value pair of strings.
Option Strict Off
Option Explicit On
Public Class cDocField
	Public sFieldName As String
	Public sFieldValue As String
End Class
