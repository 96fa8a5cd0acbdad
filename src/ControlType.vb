''' <summary>
''' Holds a one-byte field that can be read whole as an integer or through four views
''' (CardDownloading, VuDownloading, Printing and Display). Each view is built anew from the same
''' byte array on every access. The length check on assignment sets the status, and the status gates
''' both ToInt32 and the view properties. A status that never rose above Unknown yields 0 or
''' Nothing.
''' </summary>
Public Class ControlType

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
    ' Only a single byte is accepted, matching the one-byte length that CardDownloading also
    ' requires.
    If Buffer.Length = 1 Then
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
      ' Returns the whole byte value unmasked, while the views each pick out their own bits.
      Return ByteConverter.ToInt32(myBuffer)
    Else
      Return 0
    End If
  End Function

  Public ReadOnly Property CardDownloading() As CardDownloading
    Get
      If Status > Enumerations.Status.Unknown Then
        ' Returns a fresh CardDownloading holding the same array, and that class keeps only the
        ' &H80 bit of it.
        Return New CardDownloading(myBuffer)
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property VuDownloading() As VuDownloading
    Get
      If Status > Enumerations.Status.Unknown Then
        Return New VuDownloading(myBuffer)
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property Printing() As Printing
    Get
      If Status > Enumerations.Status.Unknown Then
        Return New Printing(myBuffer)
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property Display() As Display
    Get
      If Status > Enumerations.Status.Unknown Then
        Return New Display(myBuffer)
      Else
        Return Nothing
      End If
    End Get
  End Property

#End Region

End Class
