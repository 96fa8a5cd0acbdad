''' <summary>
''' Reads a minute count from the low eleven bits of a two-byte field and formats it as hours and
''' minutes. ToInt32 masks the value and returns 0 while the status is not above Unknown. ToString
''' builds a TimeSpan from that count and keeps its first five characters.
''' </summary>
Public Class TimeOfChange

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
    If Buffer.Length = 2 Then
      myBuffer = Buffer
      meStatus = Enumerations.Status.Valid
    Else
      myBuffer = Nothing
      meStatus = Enumerations.Status.Invalid
    End If
  End Sub

#End Region

#Region "Public Procedures "

  Public Function ToInt32() As Integer
    If meStatus > Enumerations.Status.Unknown Then
      ' Masking with &H7FF keeps eleven bits, so the minute count lies between 0 and 2047 and the
      ' flag bits used by the sibling views are excluded.
      Return ByteConverter.ToInt32(myBuffer) And &H7FF
    Else
      Return 0
    End If
  End Function

  Public Overrides Function ToString() As String
    ' ToString does not check the status itself; a status that is not above Unknown makes ToInt32
    ' return 0, which formats as 00:00, and 754 minutes becomes 12:34:00, which is cut to 12:34.
    Dim oTimeSpan As TimeSpan = New TimeSpan(0, ToInt32(), 0)
    Return oTimeSpan.ToString.Substring(0, 5)
  End Function

#End Region

End Class
