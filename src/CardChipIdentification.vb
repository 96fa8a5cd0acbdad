''' <summary>
''' Holds the 8-byte card chip identification record, splits it on demand into an IC serial number
''' and IC manufacturing references, and verifies a signature over the raw bytes. Assigning a buffer
''' through the constructor or the Buffer property checks its length, sets the status and clears any
''' decoded parts and signature. The first property read or Check call decodes the bytes and moves
''' the status from Parsed to Expanded, so the split runs at most once per buffer. A Signature must
''' be assigned after the buffer, because each buffer assignment discards it.
''' </summary>
Public Class CardChipIdentification
    Inherits TachoSignature


    Private moIcSerialNumber As IcSerialNumber
    Private moIcManufacturingReferences As IcManufacturingReferences

    Public Sub New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.Empty
    End Sub

    Public Sub New(Buffer As Byte())
        SetBuffer(Buffer)
    End Sub

    Public Property Buffer As Byte()
        Get
            Return myBuffer
        End Get
        Set(value As Byte())
            SetBuffer(value)
        End Set
    End Property

    Private Sub SetBuffer(Buffer As Byte())
        ' Only exactly 8 bytes are accepted; any other length leaves no buffer and a ParseError
        ' status. The argument must not be Nothing, since its Length is read first.
        If Buffer.Length = 8 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Parsed
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.ParseError
        End If

        ' Clearing the decoded parts and the signature means a new buffer never keeps values taken
        ' from the previous one, or a signature meant for it.
        moIcSerialNumber = Nothing
        moIcManufacturingReferences = Nothing
        moSignature = Nothing
    End Sub

    Private Sub Expand()
        ' Acts only in the Parsed state, so it decodes at most once per buffer and does nothing
        ' after Empty, ParseError or any status set later.
        If meStatus = Enumerations.Status.Parsed Then
            ' Bytes 0 to 3 become the serial number and bytes 4 to 7 the manufacturing references,
            ' which together cover all 8 bytes.
            moIcSerialNumber = New IcSerialNumber(ByteConverter.SubArray(myBuffer, 0, 4))
            moIcManufacturingReferences = New IcManufacturingReferences(ByteConverter.SubArray(myBuffer, 4, 4))
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub

    Public ReadOnly Property IcSerialNumber As IcSerialNumber
        Get
            Expand()
            Return moIcSerialNumber
        End Get
    End Property


    Public ReadOnly Property IcManufacturingReferences As IcManufacturingReferences
        Get
            Expand()
            Return moIcManufacturingReferences
        End Get
    End Property

    Public Overrides Property Signature As Signature
        Get
            Return moSignature
        End Get
        Set(value As Signature)
            moSignature = value
        End Set
    End Property

    Public Overrides Sub Check(MemberStateCertificate As Certificate, EquipmentCertificate As Certificate)
        ' Expanding before the status is overwritten keeps the parts readable afterwards, because
        ' Expand no longer acts once the status has left Parsed.
        Expand()
        If moSignature Is Nothing Then
            meStatus = Enumerations.Status.NoSignature
        Else
            Dim b As Boolean = False
            ' A member state certificate whose buffer is longer than the inherited
            ' cn_Certificate_Length goes to Check2Gen, and any other length goes to Check; both
            ' are given the raw buffer.
            If MemberStateCertificate.Buffer.Length > cn_Certificate_Length Then
                b = moSignature.Check2Gen(myBuffer, MemberStateCertificate, EquipmentCertificate)
            Else
                b = moSignature.Check(myBuffer, MemberStateCertificate, EquipmentCertificate)
            End If
            ' The result replaces whatever status was held before, Expanded included.
            If b = True Then
                meStatus = Enumerations.Status.Verified
            Else
                meStatus = Enumerations.Status.VerifyError
            End If
        End If
    End Sub

End Class
