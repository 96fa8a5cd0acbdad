''' <summary>
''' Collects two-byte activity change entries and lets callers read each one as a whole integer or
''' through five views, each of which decodes its own bits of the same value. ActivityChangeData
''' only appends and indexes ActivityChangeInfo items. Each ActivityChangeInfo checks the buffer
''' length when the buffer is set and records the outcome in its status, and every accessor tests
''' that status before decoding. The views take bit &amp;H8000, bit &amp;H4000, bit &amp;H2000, the
''' two bits under &amp;H1800 and the low eleven bits, which together cover all sixteen bits.
''' </summary>
Public Class ActivityChangeData

#Region " Constructors "

  Public Sub New()

  End Sub

#End Region

#Region " Public Properties "

  Private moActivityChangeInfos As New Collection
  Public Sub Add(ByVal ActivityChangeInfo As ActivityChangeInfo)
    moActivityChangeInfos.Add(ActivityChangeInfo)
  End Sub
  Public ReadOnly Property Count() As Integer
    Get
      Return moActivityChangeInfos.Count
    End Get
  End Property
  ''' <summary>
  ''' Indices run from 1 to Count because Microsoft.VisualBasic.Collection is one-based; 0, or any
  ''' value above Count, raises an error.
  ''' </summary>
  Default Public ReadOnly Property Item(ByVal Index As Integer) As ActivityChangeInfo
    Get
      Return moActivityChangeInfos.Item(Index)
    End Get
  End Property

#End Region

End Class

Public Class ActivityChangeInfo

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
    ' A failed set also drops any previously stored bytes, so an entry never keeps old data under
    ' an Invalid status.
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
      Return ByteConverter.ToInt32(myBuffer)
    Else
      Return 0
    End If
  End Function

#End Region

  ''' <summary>
  ''' Each view property builds a new object around the same array on every call, with no caching,
  ''' so after a Buffer change the views read the new bytes.
  ''' </summary>
  Public ReadOnly Property SlotNumber() As SlotNumber
    Get
      If Status > Enumerations.Status.Unknown Then
        Return New SlotNumber(myBuffer)
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property DrivingStatus() As DrivingStatus
    Get
      If Status > Enumerations.Status.Unknown Then
        Return New DrivingStatus(myBuffer)
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property CardStatus() As CardStatus
    Get
      If Status > Enumerations.Status.Unknown Then
        Return New CardStatus(myBuffer)
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property CurrentActivity() As CurrentActivity
    Get
      If Status > Enumerations.Status.Unknown Then
        Return New CurrentActivity(myBuffer)
      Else
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property TimeOfChange() As TimeOfChange
    Get
      If Status > Enumerations.Status.Unknown Then
        Return New TimeOfChange(myBuffer)
      Else
        Return Nothing
      End If
    End Get
  End Property

End Class
