''' <summary>
''' Holds a block whose bytes 2 and 3 count 5-byte status records, followed by a signature, and
''' parses it only when first asked. Setting a buffer marks it Valid and drops any parsed objects.
''' Reading VuD1D2StatusRecords or Signature runs Expand, which builds both and moves the status to
''' DataAvailable, so later reads reuse them. Check expands first, then verifies the signature and
''' records the result in the status.
''' </summary>
Public Class VuD1D2Status
    Inherits TachoSignature
    ''' <summary>
    ''' Built by Expand; it is Nothing before the first read and again after each new buffer.
    ''' </summary>
    Private moVuD1D2StatusRecords As VuD1D2StatusRecords

    ''' <summary>
    ''' With status 0, Expand does nothing, so both properties return Nothing until a buffer is set.
    ''' </summary>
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
        If Buffer.Length > 0 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Valid
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.NotValid
        End If
        moVuD1D2StatusRecords = Nothing
        moSignature = Nothing
    End Sub

    Private Sub Expand()
        ' Runs only in the Valid state. Setting DataAvailable at the end makes later calls do
        ' nothing, so each buffer is parsed once.
        If meStatus = Enumerations.Status.Valid Then
            moVuD1D2StatusRecords = New VuD1D2StatusRecords
            Dim oVuD1D2StatusRecord As VuD1D2StatusRecord
            ' Records start after the 4-byte header, whose last 2 bytes count them, 5 bytes
            ' each. For example, a count of 2 gives records at offsets 4 and 9.
            Dim iEnd As Integer = 4 + ByteConverter.ToInt32(ByteConverter.SubArray(myBuffer, 2, 2)) * 5
            For i As Integer = 4 To iEnd - 1 Step 5
                oVuD1D2StatusRecord = New VuD1D2StatusRecord(ByteConverter.SubArray(myBuffer, i, 5))
                moVuD1D2StatusRecords.Add(oVuD1D2StatusRecord)
            Next
            ' The 128-byte signature follows the records. Without it the signature stays
            ' Nothing and Check reports NoSignature.
            If iEnd + cn_Signature_Length <= myBuffer.Length Then
                moSignature = New Signature(ByteConverter.SubArray(myBuffer, iEnd, cn_Signature_Length))
            End If
            meStatus = Enumerations.Status.DataAvailable
        End If
    End Sub

    Public ReadOnly Property VuD1D2StatusRecords() As VuD1D2StatusRecords
        Get
            Expand()
            Return moVuD1D2StatusRecords
        End Get
    End Property

    Public Overrides Property Signature() As Signature
        Get
            ' Expand runs first, so a signature found in the buffer is in place before the base
            ' property is read.
            Expand()
            Return MyBase.Signature
        End Get
        Set(ByVal Value As Signature)
            ' A signature assigned before any read is replaced by Expand if the buffer holds one.
            moSignature = Value
        End Set
    End Property

    Public Overrides Sub Check(ByVal MemberStateCertificate As Certificate, ByVal EquipmentCertificate As Certificate)
        Expand()
        If moSignature Is Nothing Then
            meStatus = Enumerations.Status.NoSignature
        Else
            ' The signed range starts at byte 2 and ends where the last cn_Signature_Length bytes
            ' begin, counted from the buffer end and not from the record count. For example, a
            ' buffer of 4 + 10 + cn_Signature_Length bytes signs 12 bytes, bytes 2 to 13.
            If moSignature.Check(ByteConverter.SubArray(myBuffer, 2, myBuffer.Length - cn_Signature_Length - 2), MemberStateCertificate, EquipmentCertificate) = True Then
                meStatus = Enumerations.Status.SignatureValid
            Else
                meStatus = Enumerations.Status.SignatureNotValid
            End If
        End If
    End Sub

End Class
