''' <summary>
''' Wraps one 5-byte record: byte 0 becomes a D1D2Status and bytes 1 to 4 become a TimeReal for the
''' change. Reading either property builds both objects together and keeps them until a new buffer
''' is set.
''' </summary>
Public Class VuD1D2StatusRecord
    Private myBuffer As Byte() = Nothing
    Private meStatus As Enumerations.Status = 0
    Private moD1D2Status As D1D2Status
    Private moDateTimeOfStateChange As TimeReal

    Public Sub New()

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

    ''' <summary>
    ''' Reads 0 before any buffer, Valid or NotValid after SetBuffer, and DataAvailable after the
    ''' first property read.
    ''' </summary>
    Public ReadOnly Property Status() As Enumerations.Status
        Get
            Return meStatus
        End Get
    End Property

    Private Sub SetBuffer(ByVal Buffer As Byte())
        ' Any length other than exactly 5 gives NotValid, and both properties then return Nothing.
        If Buffer.Length = 5 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Valid
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.NotValid
        End If
        moD1D2Status = Nothing
        moDateTimeOfStateChange = Nothing
    End Sub

    Private Sub Expand()
        ' Moving to DataAvailable means the two objects are built only once per buffer.
        If meStatus = Enumerations.Status.Valid Then
            moD1D2Status = New D1D2Status(ByteConverter.SubArray(myBuffer, 0, 1))
            moDateTimeOfStateChange = New TimeReal(ByteConverter.SubArray(myBuffer, 1, 4))
            meStatus = Enumerations.Status.DataAvailable
        End If
    End Sub

    Public ReadOnly Property D1D2Status() As D1D2Status
        Get
            Expand()
            Return moD1D2Status
        End Get
    End Property

    Public ReadOnly Property DateTimeOfStateChange() As TimeReal
        Get
            Expand()
            Return moDateTimeOfStateChange
        End Get
    End Property
End Class
