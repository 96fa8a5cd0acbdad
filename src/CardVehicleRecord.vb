''' <summary>
''' One vehicle-used entry. Odometer begin is bytes 0-2, end 3-5, first use 6-9, last use 10-13,
''' registration 14-28 and block counter 29-30. Entries of 48 bytes add a VIN at 31-47.
''' </summary>
Public Class CardVehicleRecord

    ''' <summary>
    ''' Keeps the caller's array by reference, not a copy; Nothing only after an empty buffer.
    ''' </summary>
    Private myBuffer() As Byte = Nothing
    ''' <summary>
    ''' StatusNULL after the parameterless constructor, StatusOK or StatusMissing after SetBuffer,
    ''' and StatusExpanded once a getter has decoded the entry.
    ''' </summary>
    Private meStatus As Enumerations.Status = Enumerations.Status.StatusNULL

    Private moVehicleOdometerBegin As OdometerShort
    Private moVehicleOdometerEnd As OdometerShort
    Private moVehicleFirstUse As TimeReal
    Private moVehicleLastUse As TimeReal
    Private moVehicleRegistration As VehicleRegistrationIdentification
    Private moVuDataBlockCounter As VuDataBlockCounter
    Private moVehicleIdentificationNumber As VehicleIdentificationNumber

    ''' <summary>
    ''' With no buffer the status stays StatusNULL, so every getter returns Nothing until Buffer is
    ''' assigned.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub

    Public Property Buffer() As Byte()
        Get
            Return myBuffer
        End Get
        Set(ByVal Value() As Byte)
            SetBuffer(Value)
        End Set
    End Property

    Public ReadOnly Property Status() As Enumerations.Status
        Get
            Return meStatus
        End Get
    End Property

    ''' <summary>
    ''' Any non-empty buffer is accepted as StatusOK; Buffer must not be Nothing, since Length is
    ''' read first.
    ''' </summary>
    Private Overloads Sub SetBuffer(ByVal Buffer() As Byte)
        ' Length is not checked against 31 or 48 here. The caller slices entries of the size its
        ' generation uses.
        If Buffer.Length > 0 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.StatusOK
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.StatusMissing
        End If
        ' Resetting every part, the VIN included, keeps a VIN decoded from an earlier 48-byte
        ' entry from surviving when a 31-byte entry is set.
        moVehicleOdometerBegin = Nothing
        moVehicleOdometerEnd = Nothing
        moVehicleFirstUse = Nothing
        moVehicleLastUse = Nothing
        moVehicleRegistration = Nothing
        moVuDataBlockCounter = Nothing
        moVehicleIdentificationNumber = Nothing
    End Sub

    ''' <summary>
    ''' Reads bytes 0 through 30 with no length test, so the buffer must hold at least 31 bytes;
    ''' decoding happens once, on the first getter call.
    ''' </summary>
    Private Overloads Sub Expand()
        If meStatus = Enumerations.Status.StatusOK Then

            moVehicleOdometerBegin = New OdometerShort(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, 0, 3))
            moVehicleOdometerEnd = New OdometerShort(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, 3, 3))
            moVehicleFirstUse = New TimeReal(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, 6, 4))
            moVehicleLastUse = New TimeReal(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, 10, 4))
            moVehicleRegistration = New VehicleRegistrationIdentification(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, 14, 15))
            ' The block counter at 29-30 is the last field of the 31-byte form.
            moVuDataBlockCounter = New VuDataBlockCounter(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, 29, 2))
            ' First-generation 31-byte entries carry no VIN, so VehicleIdentificationNumber stays
            ' Nothing for them.
            If Me.myBuffer.Length >= 48 Then
                moVehicleIdentificationNumber = New VehicleIdentificationNumber(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, 31, 17))
            End If
            ' After this the getters return the cached objects without decoding again.
            meStatus = Enumerations.Status.StatusExpanded

        End If
    End Sub

    ''' <summary>
    ''' Every getter calls Expand first, so whichever is read first decodes the whole entry.
    ''' </summary>
    Public ReadOnly Property VehicleOdometerBegin() As OdometerShort
        Get
            Call Expand()
            Return moVehicleOdometerBegin
        End Get
    End Property

    Public ReadOnly Property VehicleOdometerEnd() As OdometerShort
        Get
            Call Expand()
            Return moVehicleOdometerEnd
        End Get
    End Property

    Public ReadOnly Property VehicleFirstUse() As TimeReal
        Get
            Call Expand()
            Return moVehicleFirstUse
        End Get
    End Property

    Public ReadOnly Property VehicleLastUse() As TimeReal
        Get
            Call Expand()
            Return moVehicleLastUse
        End Get
    End Property

    Public ReadOnly Property VehicleRegistration() As VehicleRegistrationIdentification
        Get
            Call Expand()
            Return moVehicleRegistration
        End Get
    End Property

    Public ReadOnly Property VuDataBlockCounter() As VuDataBlockCounter
        Get
            Call Expand()
            Return moVuDataBlockCounter
        End Get
    End Property

    ''' <summary>
    ''' Still Nothing for entries under 48 bytes even after a successful Expand, so callers must
    ''' test for Nothing before using it.
    ''' </summary>
    Public ReadOnly Property VehicleIdentificationNumber() As VehicleIdentificationNumber
        Get
            Call Expand()
            Return moVehicleIdentificationNumber
        End Get
    End Property
End Class
