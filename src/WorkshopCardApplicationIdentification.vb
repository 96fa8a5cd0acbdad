''' <summary>
''' Application identification of a workshop card, accepted only as 11 or 19 bytes. Each length has
''' its own field layout.
''' </summary>
Public Class WorkshopCardApplicationIdentification
    Inherits TachoSignature

    Private moTypeOfTachographCardId As EquipmentType
    Private moCardStructureVersion As CardStructureVersion
    Private moNoOfEventsPerType As NoOfEventsPerType
    Private moNoOfFaultsPerType As NoOfFaultsPerType
    Private moActivityStructureLength As CardActivityLengthRange
    Private moNoOfCardVehicleRecords As NoOfCardVehicleRecords
    Private moNoOfCardPlaceRecords As NoOfCardPlaceRecords
    Private moNoOfCalibrationRecords As NoOfCalibrationRecords
    Private moNoOfGNSSADRecords As NoOfGNSSADRecords
    Private moNoOfSpecificConditionRecords As NoOfSpecificConditionRecords
    Private moNoOfCardVehicleUnitRecords As NoOfCardVehicleUnitRecords


    ''' <summary>
    ''' With no buffer the status is Empty, so Expand does nothing and every getter returns Nothing
    ''' until Buffer is assigned.
    ''' </summary>
    Public Sub New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.Empty
    End Sub

    ''' <summary>
    ''' SetBuffer reads Buffer.Length without testing for Nothing, so the argument must be an actual
    ''' array.
    ''' </summary>
    Public Sub New(Buffer As Byte())
        SetBuffer(Buffer)
    End Sub

    ''' <summary>
    ''' Assigning a new array re-runs the length test and drops every decoded field, so one instance
    ''' can be reused for several records.
    ''' </summary>
    Public Property Buffer As Byte()
        Get
            Return myBuffer
        End Get
        Set(value As Byte())
            SetBuffer(value)
        End Set
    End Property

    ''' <summary>
    ''' Other lengths give ParseError, and every getter then returns Nothing. Cached fields and the
    ''' signature are cleared on each call, so assign the signature afterwards.
    ''' </summary>
    Private Sub SetBuffer(Buffer As Byte())
        ' For example, an 11-byte or 19-byte array is kept as Parsed, while a 12-byte or empty
        ' array leaves myBuffer as Nothing with ParseError.
        If Buffer.Length = 11 OrElse Buffer.Length = 19 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Parsed
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.ParseError
        End If

        moTypeOfTachographCardId = Nothing
        moCardStructureVersion = Nothing
        moNoOfEventsPerType = Nothing
        moNoOfFaultsPerType = Nothing
        moActivityStructureLength = Nothing
        moNoOfCardVehicleRecords = Nothing
        moNoOfCardPlaceRecords = Nothing
        moNoOfCalibrationRecords = Nothing
        ' Clearing the three long-layout counts matters when an instance first holds 19 bytes and
        ' then 11, because the short branch of Expand never assigns them and would otherwise leave
        ' the old values visible.
        moNoOfGNSSADRecords = Nothing
        moNoOfSpecificConditionRecords = Nothing
        moNoOfCardVehicleUnitRecords = Nothing
        moSignature = Nothing
    End Sub

    ''' <summary>
    ''' Decodes the buffer into the cached fields only while the status is Parsed; each field is
    ''' taken from a fixed offset with a fixed width through ByteConverter.SubArray, whose arguments
    ''' are the offset and then the length.
    ''' </summary>
    Private Sub Expand()
        If meStatus = Enumerations.Status.Parsed Then

            ' Version 5.2: changed because of the new 1C workshop card with 19 bytes
            If myBuffer.Length < 19 Then
                ' The short layout uses every one of the 11 bytes: one byte at 0, two at 1, one
                ' each at 3 and 4, two at 5, two at 7, then one-byte place and calibration counts
                ' at 9 and 10.
                moTypeOfTachographCardId = New EquipmentType(ByteConverter.SubArray(myBuffer, 0, 1))
                moCardStructureVersion = New CardStructureVersion(ByteConverter.SubArray(myBuffer, 1, 2))
                moNoOfEventsPerType = New NoOfEventsPerType(ByteConverter.SubArray(myBuffer, 3, 1))
                moNoOfFaultsPerType = New NoOfFaultsPerType(ByteConverter.SubArray(myBuffer, 4, 1))
                moActivityStructureLength = New CardActivityLengthRange(ByteConverter.SubArray(myBuffer, 5, 2))
                moNoOfCardVehicleRecords = New NoOfCardVehicleRecords(ByteConverter.SubArray(myBuffer, 7, 2))
                moNoOfCardPlaceRecords = New NoOfCardPlaceRecords(ByteConverter.SubArray(myBuffer, 9, 1))
                moNoOfCalibrationRecords = New NoOfCalibrationRecords(ByteConverter.SubArray(myBuffer, 10, 1))
            Else
                ' Long: the place and calibration counts take two bytes each, so calibration moves
                ' from offset 10 to 11. The three added counts sit at 13, 15 and 17, ending at
                ' byte 18 of 19.
                moTypeOfTachographCardId = New EquipmentType(ByteConverter.SubArray(myBuffer, 0, 1))
                ' The first six fields share their offsets and widths with the short layout, so
                ' only the place count and the fields after it differ.
                moCardStructureVersion = New CardStructureVersion(ByteConverter.SubArray(myBuffer, 1, 2))
                moNoOfEventsPerType = New NoOfEventsPerType(ByteConverter.SubArray(myBuffer, 3, 1))
                moNoOfFaultsPerType = New NoOfFaultsPerType(ByteConverter.SubArray(myBuffer, 4, 1))
                moActivityStructureLength = New CardActivityLengthRange(ByteConverter.SubArray(myBuffer, 5, 2))
                moNoOfCardVehicleRecords = New NoOfCardVehicleRecords(ByteConverter.SubArray(myBuffer, 7, 2))
                moNoOfCardPlaceRecords = New NoOfCardPlaceRecords(ByteConverter.SubArray(myBuffer, 9, 2))
                moNoOfCalibrationRecords = New NoOfCalibrationRecords(ByteConverter.SubArray(myBuffer, 11, 2))
                moNoOfGNSSADRecords = New NoOfGNSSADRecords(ByteConverter.SubArray(myBuffer, 13, 2))
                moNoOfSpecificConditionRecords = New NoOfSpecificConditionRecords(ByteConverter.SubArray(myBuffer, 15, 2))
                moNoOfCardVehicleUnitRecords = New NoOfCardVehicleUnitRecords(ByteConverter.SubArray(myBuffer, 17, 2))
            End If
            ' Moving off Parsed turns later calls into no-ops, so each buffer is decoded once no
            ' matter how many getters are read; a ParseError status never reaches this line, and
            ' the fields stay Nothing.
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub

    Public ReadOnly Property TypeOfTachographCardId As EquipmentType
        Get
            ' Each getter triggers Expand, so reading any one property decodes all fields
            ' together.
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

    Public ReadOnly Property NoOfCalibrationRecords As NoOfCalibrationRecords
        Get
            Expand()
            Return moNoOfCalibrationRecords
        End Get
    End Property

    ''' <summary>
    ''' Nothing when the record used the 11-byte layout; the same holds for the next two counts.
    ''' </summary>
    Public ReadOnly Property NoOfGNSSADRecords As NoOfGNSSADRecords
        Get
            ' Expand assigns this count only in its 19-byte branch.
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

    ''' <summary>
    ''' The property name differs from the field only in letter case, which Visual Basic ignores
    ''' when resolving names.
    ''' </summary>
    Public ReadOnly Property NoOfCardvehicleUnitRecords As NoOfCardVehicleUnitRecords
        Get
            Expand()
            Return moNoOfCardVehicleUnitRecords
        End Get
    End Property


    Public Overrides Property Signature As Signature
        Get
            ' SetBuffer clears the stored signature, so this returns Nothing after every buffer
            ' assignment until a new one is set.
            Return moSignature
        End Get
        Set(value As Signature)
            moSignature = value
        End Set
    End Property

    ''' <summary>
    ''' Calling Expand first fixes the fields before Check moves the status away from Parsed. A
    ''' member-state certificate over 194 bytes selects the second-generation check.
    ''' </summary>
    Public Overrides Sub Check(MemberStateCertificate As Certificate, EquipmentCertificate As Certificate)
        Expand()

        ' A missing signature sets NoSignature without touching either certificate.
        If moSignature Is Nothing Then
            meStatus = Enumerations.Status.NoSignature
        Else
            Dim b As Boolean = False
            ' Only the length of the member-state certificate chooses the check; the equipment
            ' certificate is passed unchanged to whichever method runs. MemberStateCertificate and
            ' its Buffer are read here without a test for Nothing.
            If MemberStateCertificate.Buffer.Length > cn_Certificate_Length Then
                ' Both checks receive the whole stored buffer of 11 or 19 bytes, not the decoded
                ' fields.
                b = moSignature.Check2Gen(myBuffer, MemberStateCertificate, EquipmentCertificate)
            Else

                b = moSignature.Check(myBuffer, MemberStateCertificate, EquipmentCertificate)
            End If
            ' The outcome replaces the Expanded status, but the fields decoded by the Expand call
            ' above stay readable through the getters.
            If b = True Then
                meStatus = Enumerations.Status.Verified
            Else
                meStatus = Enumerations.Status.VerifyError
            End If
        End If
    End Sub
End Class
