Option Explicit On
Option Strict On

''' <summary>
''' 36-byte address: the same record as Name, a code page byte and 35 bytes of text.
''' </summary>
Public Class Address
	Inherits Name

	Public Sub New()
	End Sub

	Public Sub New(ByVal Buffer() As Byte)
		MyBase.New(Buffer)
	End Sub

End Class
