''' <summary>
''' Holds a record count field of any non-empty length and returns it as the integer that
''' ByteConverter.ToInt32 builds.
''' </summary>
Public Class NoOfCardVehicleUnitRecords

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
    ' Unlike the two-byte counters, this field accepts any length from one byte upward; only an
    ' empty array is Invalid.
    If Buffer.Length >= 1 Then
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
    ' An instance made with the empty constructor has status Unknown and so returns 0.
    If meStatus > Enumerations.Status.Unknown Then
      Return ByteConverter.ToInt32(myBuffer)
    Else
      Return 0
    End If
  End Function

#End Region

End Class
