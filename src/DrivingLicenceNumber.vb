''' <summary>
''' Holds a sixteen-byte licence number field and converts it to text with ByteConverter.ToString
''' the first time ToString is called. Expand caches the string and moves the status from Valid to
''' Parsed, so later calls return the cached text. Assigning a new buffer clears the cache and
''' resets the status.
''' </summary>
Public Class DrivingLicenceNumber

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
    ' Any length other than 16 leaves no buffer and an Invalid status.
    If Buffer.Length = 16 Then
      myBuffer = Buffer
      meStatus = Enumerations.Status.Valid
    Else
      myBuffer = Nothing
      meStatus = Enumerations.Status.Invalid
    End If
    'Erzwingt Dekodierung beim nächsten ToString()
    msDrivingLicenceNumber = Nothing
  End Sub

#End Region

#Region "Public Procedures "

  Private msDrivingLicenceNumber As String = Nothing
  Private Sub Expand()
    ' Only a Valid status is decoded; after the first decode the status is Parsed, so
    ' ByteConverter.ToString runs once per assigned buffer.
    If meStatus = Enumerations.Status.Valid Then
      'Dekodierung
      msDrivingLicenceNumber = ByteConverter.ToString(myBuffer)
      'Setzt Status auf Geparst
      meStatus = Enumerations.Status.Parsed
    End If
  End Sub

  Public Overrides Function ToString() As String
    Expand()
    Return msDrivingLicenceNumber
  End Function

#End Region

End Class
