''' <summary>
''' Holds a registration number whose first byte selects a code page and whose remaining bytes hold
''' the text. CodePage wraps that first byte, and ToString decodes the rest through
''' Functions.GetString with that code page, then removes null characters and trims the result. Both
''' return Nothing unless the status is above Unknown.
''' </summary>
Public Class VehicleRegistrationNumber

#Region " Constructors "

  Public Sub New()

  End Sub

  Public Sub New(ByVal Buffer As Byte())
    SetBuffer(Buffer)
  End Sub

#End Region

#Region " Public Properties "

  Private myBuffer As Byte() = Nothing
  Public Property Buffer() As Byte()
    Get
      Return myBuffer
    End Get
    Set(ByVal Value As Byte())
      SetBuffer(Value)
    End Set
  End Property

  Private meStatus As Enumerations.Status = Enumerations.Status.Unknown
  Public ReadOnly Property Status() As Enumerations.Status
    Get
      Return meStatus
    End Get
  End Property

#End Region

#Region " Private Procedures "

  Private Sub SetBuffer(ByVal Buffer As Byte())
    ' Lengths of 13 and 14 bytes are both accepted, and either one leaves at least twelve text
    ' bytes after the code page byte.
    If Buffer.Length = 13 Or Buffer.Length = 14 Then
      myBuffer = Buffer
      meStatus = Enumerations.Status.Valid
    Else
      myBuffer = Nothing
      meStatus = Enumerations.Status.Invalid
    End If
  End Sub

#End Region

#Region "Public Procedures "

  Public ReadOnly Property CodePage() As CodePage
    Get
      If meStatus > Enumerations.Status.Unknown Then
        ' The CodePage object receives a one-byte slice through its Buffer setter and is rebuilt
        ' on every read.
        Return New CodePage() With {.Buffer = ByteConverter.SubArray(myBuffer, 0, 1)}
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public Overrides Function ToString() As String
    If meStatus > Enumerations.Status.Unknown Then
      ' Null padding is removed before the trim, so text padded with nulls and spaces, such as "AB
      ' 123" followed by padding, comes back as "AB 123".
      Return Functions.GetString(myBuffer(0), ByteConverter.SubArray(myBuffer, 1, myBuffer.Length - 1)).Replace(ControlChars.NullChar, "").Trim
    Else
      Return Nothing
    End If
  End Function

#End Region

End Class
