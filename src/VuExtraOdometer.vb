''' <summary>
''' Holds a block whose bytes 2 and 3 count 8-byte odometer records, followed by a signature. Expand
''' runs on the first read of VuOdometerData or Signature: it cuts the record bytes out for
''' VuOdometerData, takes the signature that follows, and moves to DataAvailable. Check expands
''' first, then verifies the signature over the buffer minus its first 2 bytes and its trailing
''' signature bytes.
''' </summary>
Public Class VuExtraOdometer
    Inherits TachoSignature
    Private moVuOdometerData As VuOdometerData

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
        moVuOdometerData = Nothing
        moSignature = Nothing
    End Sub

    Private Sub Expand()
        If meStatus = Enumerations.Status.Valid Then
            ' Bytes 0 and 1 are skipped here and are also left out of the signed range in Check.
            Dim i As Integer = 2
            Dim iNumberOfRecords As Integer = ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, i, 2))
            i += 2

            ' A count larger than the buffer holds is cut down to whole 8-byte records. For
            ' example, count 10 in a 50-byte buffer leaves 46 bytes, so iLength = 40 (5
            ' records).
            Dim iLength As Integer = iNumberOfRecords * 8
            If iLength > myBuffer.Length - i Then
                iLength = (Math.Max(0, myBuffer.Length - i) \ 8) * 8
            End If
            ' Only the record bytes go to VuOdometerData, which splits them into 8-byte records.
            moVuOdometerData = New VuOdometerData(ByteConverter.SubArray(myBuffer, i, iLength))
            i += iLength

            ' The signature is read right after the records. For example, with count 2 it starts
            ' at byte 20 and is taken only if the buffer holds at least 20 + cn_Signature_Length
            ' bytes.
            If i + cn_Signature_Length <= myBuffer.Length Then
                moSignature = New Signature(ByteConverter.SubArray(myBuffer, i, cn_Signature_Length))
            End If

            meStatus = Enumerations.Status.DataAvailable
        End If
    End Sub

    Public ReadOnly Property VuOdometerData() As VuOdometerData
        Get
            Expand()
            Return moVuOdometerData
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
