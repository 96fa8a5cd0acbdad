''' <summary>
''' Splits a fixed-length registration record into a nation part and a registration number part. The
''' parts are decoded lazily the first time either property is read. Expand builds both the
''' NationNumeric and the VehicleRegistrationNumber from slices of the buffer and then marks the
''' status Parsed, so later reads return the cached objects. Assigning a new buffer clears both
''' caches and resets the status.
''' </summary>
Public Class VehicleRegistrationIdentification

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
    ' The accepted length comes from cn_VehicleRegistrationIdentificationStructure_Length; any
    ' other length sets Invalid and leaves both parts Nothing.
    If Buffer.Length = cn_VehicleRegistrationIdentificationStructure_Length Then
      myBuffer = Buffer
      meStatus = Enumerations.Status.Valid
    Else
      myBuffer = Nothing
      meStatus = Enumerations.Status.Invalid
    End If
    'Erzwingt Dekodierung beim nächsten Property-Aufruf
    moVehicleRegistrationNation = Nothing
    moVehicleRegistrationNumber = Nothing
  End Sub

#End Region

#Region "Public Procedures "

  Private Sub Expand()
    ' Decoding runs only while the status is Valid, so a single call fills both cached parts at
    ' once.
    If meStatus = Enumerations.Status.Valid Then
      'Dekodierung
      moVehicleRegistrationNation = New NationNumeric(ByteConverter.SubArray(myBuffer, 0, 1))
      If Buffer.Length = cn_VehicleRegistrationIdentificationStructure_Length Then
        moVehicleRegistrationNumber = New VehicleRegistrationNumber(ByteConverter.SubArray(myBuffer, 1, 14))
      End If
      'Setzt Status auf Geparst
      meStatus = Enumerations.Status.Parsed
    End If
  End Sub

  Private moVehicleRegistrationNation As NationNumeric = Nothing
  ''' <summary>
  ''' Reading either property first triggers decoding of both parts, so the two properties always
  ''' come from the same buffer.
  ''' </summary>
  Public ReadOnly Property VehicleRegistrationNation() As NationNumeric
    Get
      Expand()
      Return moVehicleRegistrationNation
    End Get
  End Property

  Private moVehicleRegistrationNumber As VehicleRegistrationNumber = Nothing
  Public ReadOnly Property VehicleRegistrationNumber() As VehicleRegistrationNumber
    Get
      Expand()
      Return moVehicleRegistrationNumber
    End Get
  End Property

#End Region

End Class
