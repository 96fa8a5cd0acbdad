''' <summary>
''' Holds a driver card application identification and decodes it lazily into a card type, a card
''' structure version and a set of record counts, then verifies a signature over the raw bytes.
''' Unlike the fixed-length records, any non-empty buffer is accepted here; the layout is chosen
''' during decoding from the buffer's length. The first property read or Check call decodes the
''' fields and moves the status from Parsed to Expanded. A new buffer clears every decoded field and
''' the signature, so the signature must be set after the buffer.
''' </summary>
Public Class DriverCardApplicationIdentification
    Inherits TachoSignature

    Private moTypeOfTachographCardId As EquipmentType
    Private moCardStructureVersion As CardStructureVersion
    Private moNoOfEventsPerType As NoOfEventsPerType
    Private moNoOfFaultsPerType As NoOfFaultsPerType
    Private moActivityStructureLength As CardActivityLengthRange
    Private moNoOfCardVehicleRecords As NoOfCardVehicleRecords
    Private moNoOfCardPlaceRecords As NoOfCardPlaceRecords
    Private moNoOfGNSSADRecords As NoOfGNSSADRecords
    Private moNoOfSpecificConditionRecords As NoOfSpecificConditionRecords
    Private moNoOfCardVehicleUnitRecords As NoOfCardVehicleUnitRecords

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
        ' Any length of 1 byte or more is kept with status Parsed; only an empty array gives
        ' ParseError. Buffer must not be Nothing, because its Length is read.
        If Buffer.Length > 0 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Parsed
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.ParseError
        End If

        ' All ten decoded fields and the signature are reset, so a short buffer following a long
        ' one cannot leave the three extra counters from the long layout behind.
        moTypeOfTachographCardId = Nothing
        moCardStructureVersion = Nothing
        moNoOfEventsPerType = Nothing
        moNoOfFaultsPerType = Nothing
        moActivityStructureLength = Nothing
        moNoOfCardVehicleRecords = Nothing
        moNoOfCardPlaceRecords = Nothing
        moNoOfGNSSADRecords = Nothing
        moNoOfSpecificConditionRecords = Nothing
        moNoOfCardVehicleUnitRecords = Nothing
        moSignature = Nothing
    End Sub

    Private Sub Expand()
        ' Runs only in the Parsed state, so the layout choice and the decoding happen once per
        ' buffer.
        If meStatus = Enumerations.Status.Parsed Then
            ' Version 5.2: changed because of the new 1C driver card with 17 bytes
            If myBuffer.Length < 17 Then
                ' The short layout reads offsets 0 to 9, ten bytes in all: 1 + 2 + 1 + 1 + 2 + 2 +
                ' 1.
                moTypeOfTachographCardId = New EquipmentType(ByteConverter.SubArray(myBuffer, 0, 1))
                moCardStructureVersion = New CardStructureVersion(ByteConverter.SubArray(myBuffer, 1, 2))
                moNoOfEventsPerType = New NoOfEventsPerType(ByteConverter.SubArray(myBuffer, 3, 1))
                moNoOfFaultsPerType = New NoOfFaultsPerType(ByteConverter.SubArray(myBuffer, 4, 1))
                moActivityStructureLength = New CardActivityLengthRange(ByteConverter.SubArray(myBuffer, 5, 2))
                moNoOfCardVehicleRecords = New NoOfCardVehicleRecords(ByteConverter.SubArray(myBuffer, 7, 2))
                ' In this layout the place-record count is 1 byte, at offset 9.
                moNoOfCardPlaceRecords = New NoOfCardPlaceRecords(ByteConverter.SubArray(myBuffer, 9, 1))
            Else
                ' The long layout is used for 17 bytes or more and reads offsets 0 to 16.
                moTypeOfTachographCardId = New EquipmentType(ByteConverter.SubArray(myBuffer, 0, 1))
                moCardStructureVersion = New CardStructureVersion(ByteConverter.SubArray(myBuffer, 1, 2))
                moNoOfEventsPerType = New NoOfEventsPerType(ByteConverter.SubArray(myBuffer, 3, 1))
                moNoOfFaultsPerType = New NoOfFaultsPerType(ByteConverter.SubArray(myBuffer, 4, 1))
                moActivityStructureLength = New CardActivityLengthRange(ByteConverter.SubArray(myBuffer, 5, 2))
                moNoOfCardVehicleRecords = New NoOfCardVehicleRecords(ByteConverter.SubArray(myBuffer, 7, 2))
                ' Here the place-record count is widened to 2 bytes at offsets 9 and 10, which
                ' moves every later field; for example, a 17-byte buffer ends with the
                ' vehicle-unit count at offsets 15 and 16.
                moNoOfCardPlaceRecords = New NoOfCardPlaceRecords(ByteConverter.SubArray(myBuffer, 9, 2))
                ' These three counters exist only in the long layout; after a shorter buffer their
                ' properties return Nothing.
                moNoOfGNSSADRecords = New NoOfGNSSADRecords(ByteConverter.SubArray(myBuffer, 11, 2))
                moNoOfSpecificConditionRecords = New NoOfSpecificConditionRecords(ByteConverter.SubArray(myBuffer, 13, 2))
                moNoOfCardVehicleUnitRecords = New NoOfCardVehicleUnitRecords(ByteConverter.SubArray(myBuffer, 15, 2))
            End If
            ' Expanded is set after either branch, so a second call does not decode again.
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub

    ''' <summary>
    ''' Every getter calls Expand first, so the first read of any one property decodes all available
    ''' fields.
    ''' </summary>
    Public ReadOnly Property TypeOfTachographCardId As EquipmentType
        Get
            Expand()
            Return moTypeOfTachographCardId
        End Get
    End Property

    Public ReadOnly Property CardStructureVersion As CardStructureVersion
        Get
            Expand()
            Return moCardStructureVersion
        End Get
    End Property

    Public ReadOnly Property NoOfEventsPerType As NoOfEventsPerType
        Get
            Expand()
            Return moNoOfEventsPerType
        End Get
    End Property

    Public ReadOnly Property NoOfFaultsPerType As NoOfFaultsPerType
        Get
            Expand()
            Return moNoOfFaultsPerType
        End Get
    End Property

    Public ReadOnly Property ActivityStructureLength As CardActivityLengthRange
        Get
            Expand()
            Return moActivityStructureLength
        End Get
    End Property

    Public ReadOnly Property NoOfCardVehicleRecords As NoOfCardVehicleRecords
        Get
            Expand()
            Return moNoOfCardVehicleRecords
        End Get
    End Property

    Public ReadOnly Property NoOfCardPlaceRecords As NoOfCardPlaceRecords
        Get
            Expand()
            Return moNoOfCardPlaceRecords
        End Get
    End Property
    ''' <summary>
    ''' With a buffer shorter than 17 bytes this property, and the two below it, return Nothing even
    ''' after expansion.
    ''' </summary>
    Public ReadOnly Property NoOfGNSSADRecords As NoOfGNSSADRecords
        Get
            Expand()
            Return moNoOfGNSSADRecords
        End Get
    End Property

    Public ReadOnly Property NoOfSpecificConditionRecords As NoOfSpecificConditionRecords
        Get
            Expand()
            Return moNoOfSpecificConditionRecords
        End Get
    End Property

    Public ReadOnly Property NoOfcardvehicleUnitRecords As NoOfCardVehicleUnitRecords
        Get
            Expand()
            Return moNoOfCardVehicleUnitRecords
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
        ' Decoding has to precede the status change, because Expand does nothing once the status
        ' is no longer Parsed.
        Expand()

        If moSignature Is Nothing Then
            meStatus = Enumerations.Status.NoSignature
        Else
            Dim b As Boolean = False
            ' A member state certificate longer than cn_Certificate_Length routes to Check2Gen,
            ' and any other length to Check; both verify the whole raw buffer, whichever layout it
            ' uses.
            If MemberStateCertificate.Buffer.Length > cn_Certificate_Length Then
                b = moSignature.Check2Gen(myBuffer, MemberStateCertificate, EquipmentCertificate)
            Else

                b = moSignature.Check(myBuffer, MemberStateCertificate, EquipmentCertificate)
            End If
            ' The outcome replaces the previous status with Verified or VerifyError.
            If b = True Then
                meStatus = Enumerations.Status.Verified
            Else
                meStatus = Enumerations.Status.VerifyError
            End If
        End If
    End Sub
End Class
