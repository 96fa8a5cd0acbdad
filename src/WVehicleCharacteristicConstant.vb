' - unsigned (2 bytes resolution 1 [(w+/- pulses)/km])
Public Class WVehicleCharacteristicConstant

    ''' <summary>
    ''' Two raw bytes, held as the caller's array reference.
    ''' </summary>
    Private myBuffer As Byte() = Nothing
    Private meStatus As Status = Status.Unset

    Sub New()
    End Sub

    Sub New(Buffer As Byte())
        SetBuffer(Buffer)
    End Sub

    ''' <summary>Raw data.</summary>
    Public Property Buffer As Byte()
        Get
            Return myBuffer
        End Get
        Set(value As Byte())
            SetBuffer(value)
        End Set
    End Property

    ''' <summary>Data status.</summary>
    Public ReadOnly Property Status As Status
        Get
            Return meStatus
        End Get
    End Property

    ''' <summary>
    ''' Both the constructor and the Buffer setter land here, so w is always checked for exactly 2
    ''' bytes; other lengths clear the buffer and set InvalidLength.
    ''' </summary>
    Private Sub SetBuffer(Buffer As Byte())
        If Buffer.Length = 2 Then
            Me.myBuffer = Buffer
            meStatus = Status.Parital
        Else
            Me.myBuffer = Nothing
            meStatus = Tacho.Status.InvalidLength
        End If
    End Sub

    ''' <summary>Returns w.</summary>
    ''' <returns>w in [(w+/- pulses)/km] as Int32.</returns>
    Public Function ToInt32() As Integer
        ' With status Unset no buffer exists, so 0 is returned; otherwise ByteConverter merges the
        ' two bytes into w.
        If meStatus > Status.Unset Then
            Return ByteConverter.ToInt32(myBuffer)
        Else
            Return 0
        End If
    End Function

End Class
