''' <summary>
''' Holds a block whose bytes 2 and 3 count 64-byte speed records, followed by a signature. Expand
''' runs on the first read of VuExtraSpeedData or Signature: it passes the count and records to
''' VuDetailedSpeedData, takes the signature that follows, and moves to DataAvailable. Check expands
''' first, then verifies the signature over the buffer minus its first 2 bytes and its trailing
''' signature bytes.
''' </summary>
Public Class VuExtraSpeed
    Inherits TachoSignature
    Private moVuExtraSpeedData As VuDetailedSpeedData

    Public Sub New()
        myBuffer = Nothing
        meStatus = 0
    End Sub

    Public Sub New(ByVal Buffer As Byte())
        SetBuffer(Buffer)
    End Sub

    Public Property Buffer() As Byte()
        Get
            Return myBuffer
        End Get
        Set(ByVal Value As Byte())
            SetBuffer(Value)
        End Set
    End Property

    ' set buffer
    Private Sub SetBuffer(ByVal Buffer As Byte())
        ' Any non-empty array is accepted. Clearing the cached data and signature makes the next
        ' read parse the new bytes.
        If Buffer.Length > 0 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Valid
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.NotValid
        End If
        moVuExtraSpeedData = Nothing
        moSignature = Nothing
    End Sub

    Private Sub Expand()
        If meStatus = Enumerations.Status.Valid Then
            ' Bytes 0 and 1 are skipped here and are also left out of the signed range in Check.
            Dim i As Integer = 2
            Dim iNumberOfRecords As Integer = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, i, 2))
            ' The slice starts at the count itself, so VuDetailedSpeedData receives the count
            ' as its first 2 bytes. For example, count 3 gives iLength = 2 + 192 = 194.
            Dim iLength As Integer = 2 + iNumberOfRecords * 64
            If iLength > myBuffer.Length - i Then
                ' A count larger than the buffer holds is cut down to whole 64-byte records plus
                ' the 2 count bytes. For example, count 10 in a 200-byte buffer leaves 196 bytes
                ' after the count, and 196 \ 64 is 3, so iLength is 194.
                iLength = 2 + (Math.Max(0, myBuffer.Length - i - 2) \ 64) * 64
            End If
            moVuExtraSpeedData = New VuDetailedSpeedData(ByteConverter.SubArray(myBuffer, i, iLength))
            i += iLength
            ' The signature starts right after the last whole record. For example, count 3 puts it
            ' at byte 196.
            If i + cn_Signature_Length <= myBuffer.Length Then
                moSignature = New Signature(ByteConverter.SubArray(myBuffer, i, cn_Signature_Length))
            End If
            meStatus = Enumerations.Status.DataAvailable
        End If
    End Sub

    Public ReadOnly Property VuExtraSpeedData() As VuDetailedSpeedData
        Get
            Expand()
            Return moVuExtraSpeedData
        End Get
    End Property

    Public Overrides Property Signature() As Signature
        Get
            Expand()
            Return MyBase.Signature
        End Get
        Set(ByVal Value As Signature)
            moSignature = Value
        End Set
    End Property

    ''' <summary>
    ''' When no signature fitted after the records, the status becomes NoSignature and no
    ''' verification is attempted.
    ''' </summary>
    Public Overrides Sub Check(ByVal MemberStateCertificate As Certificate, ByVal EquipmentCertificate As Certificate)
        Expand()
        If moSignature Is Nothing Then
            meStatus = Enumerations.Status.NoSignature
        Else
            ' The signed range is measured from the buffer end, so it runs from byte 2 up to the
            ' start of the trailing cn_Signature_Length bytes.
            If moSignature.Check(ByteConverter.SubArray(myBuffer, 2, myBuffer.Length - cn_Signature_Length - 2), MemberStateCertificate, EquipmentCertificate) = True Then
                meStatus = Enumerations.Status.SignatureValid
            Else
                meStatus = Enumerations.Status.SignatureNotValid
            End If
        End If
    End Sub

End Class
