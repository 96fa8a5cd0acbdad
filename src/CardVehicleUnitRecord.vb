''' <summary>
''' Decodes one 10-byte vehicle-unit record: a 4-byte time, a 1-byte manufacturer code, a 1-byte
''' device ID and a 4-byte software version. Unlike the signed sections, it keeps its own buffer and
''' status. SetBuffer accepts exactly 10 bytes. The first property read runs Expand once, which
''' caches all four fields and sets StatusExpanded.
''' </summary>
Public Class CardVehicleUnitRecord

    Private myBuffer() As Byte = Nothing
    Private meStatus As Enumerations.Status = Enumerations.Status.StatusNULL

    Private moTimeReal As TimeReal
    Private moManufacturerCode As ManufacturerCode
    Private moDeviceID As Integer
    Private moVuSoftwareVersion As VuSoftwareVersion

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
    ''' Any other length leaves the buffer Nothing and the status StatusMissing, so every property
    ''' returns its cleared value: Nothing for the objects and 0 for DeviceID.
    ''' </summary>
    Private Overloads Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length = 10 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.StatusOK
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.StatusMissing
        End If

        moTimeReal = Nothing
        moManufacturerCode = Nothing
        moDeviceID = Nothing
        moVuSoftwareVersion = Nothing
    End Sub

    Private Overloads Sub Expand()
        If meStatus = Enumerations.Status.StatusOK Then

            moTimeReal = New TimeReal(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, 0, 4))
            moManufacturerCode = New ManufacturerCode(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, 4, 1))
            ' The device ID is a single byte converted to an integer rather than wrapped in its
            ' own type.
            moDeviceID = GARTENIA.Tacho.ByteConverter.ToInt32(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, 5, 1))
            moVuSoftwareVersion = New VuSoftwareVersion(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, 6, 4))

            meStatus = Enumerations.Status.StatusExpanded
        End If
    End Sub

    Public ReadOnly Property TimeReal() As TimeReal
        Get
            Call Expand()
            Return moTimeReal
        End Get
    End Property

    Public ReadOnly Property ManufacturerCode() As ManufacturerCode
        Get
            Call Expand()
            Return moManufacturerCode
        End Get
    End Property

    Public ReadOnly Property VuSoftwareVersion() As VuSoftwareVersion
        Get
            Call Expand()
            Return moVuSoftwareVersion
        End Get
    End Property

    Public ReadOnly Property DeviceID() As Integer
        Get
            Call Expand()
            Return moDeviceID
        End Get
    End Property

End Class
