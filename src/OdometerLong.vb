''' <summary>
''' Holds a four-byte odometer count and returns it in three forms: raw, in kilometres and in
''' metres. The two scalings agree, since 5 metres per count means 200 counts per kilometre. All
''' three methods return 0 while the status is not above Unknown.
''' </summary>
Public Class OdometerLong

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
    If Buffer.Length = 4 Then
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
      Return ByteConverter.ToInt32(myBuffer)
    Else
      Return 0
    End If
  End Function

  Public Function ToKilometre() As Integer
    If meStatus > Enumerations.Status.Unknown Then
      ' The division produces a Double, and CInt rounds half values to the nearest even integer:
      ' 1000 gives 5, 300 gives 1.5 and then 2, and 500 gives 2.5 and then 2.
      Return CInt(ByteConverter.ToInt32(myBuffer) / 200)
    Else
      Return 0
    End If
  End Function

  Public Function ToMetre() As Long
    If meStatus > Enumerations.Status.Unknown Then
      ' Multiplying by the Long literal 5L makes the product a Long, so a large count such as
      ' 500000000 gives 2500000000 without overflowing Integer.
      Return ByteConverter.ToInt32(myBuffer) * 5L
    Else
      Return 0
    End If
  End Function

#End Region

End Class
