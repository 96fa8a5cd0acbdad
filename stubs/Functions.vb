' Stand-in for the maker's GARTENIA.Common library, written from its callers in src/.
Imports System.Text

Namespace Common

  ''' <summary>Shared helper functions.</summary>
  Public Class Functions

    Shared Sub New()
      ' ISO 8859 and KOI8 code pages are not built into .NET without this provider.
      Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
    End Sub

    ''' <summary>
    ''' Decodes Buffer with the code page of the regulation (1..16 = ISO/IEC 8859-1..-16,
    ''' 80 = KOI8-R, 85 = KOI8-U). A code page .NET lacks gives one character per byte.
    ''' Nothing is trimmed; the callers remove NUL characters and spaces.
    ''' </summary>
    Public Shared Function GetString(ByVal CodePage As Integer, ByVal Buffer As Byte()) As String
      If Buffer Is Nothing Then Return Nothing
      Dim oEncoding As Encoding = Nothing
      Dim iDotNetCodePage As Integer = 0
      Select Case CodePage
        Case 1 To 16
          iDotNetCodePage = 28590 + CodePage
        Case 80
          iDotNetCodePage = 20866
        Case 85
          iDotNetCodePage = 21866
      End Select
      If iDotNetCodePage <> 0 Then
        Try
          oEncoding = Encoding.GetEncoding(iDotNetCodePage)
        Catch ex As Exception
          oEncoding = Nothing
        End Try
      End If
      If oEncoding IsNot Nothing Then Return oEncoding.GetString(Buffer)

      Dim oBuilder As New StringBuilder(Buffer.Length)
      For Each byChar As Byte In Buffer
        oBuilder.Append(ChrW(byChar))
      Next
      Return oBuilder.ToString()
    End Function

  End Class

End Namespace
