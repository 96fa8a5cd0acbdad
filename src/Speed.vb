' - unsigned (1 byte resolution 1 [km/h])
Public Class Speed

    ''' <summary>
    ''' Shared reference to the caller's one-byte array.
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
    ''' One byte only; any other length clears the buffer and sets InvalidLength.
    ''' </summary>
    Private Sub SetBuffer(Buffer As Byte())
        If Buffer.Length = 1 Then
            Me.myBuffer = Buffer
            meStatus = Status.Parital
        Else
            Me.myBuffer = Nothing
            meStatus = Tacho.Status.InvalidLength
        End If
    End Sub

    ''' <summary>Returns the speed.</summary>
    ''' <returns>Speed as Int32.</returns>
    Public Function ToInt32() As Integer
        ' Unset means no buffer has been assigned yet, so 0 is returned.
        If meStatus > Status.Unset Then
            ' The Byte widens to Integer without sign, so the result lies in 0 to 255; for example
            ' &H5A gives 90 km/h.
            Return myBuffer(0)
        Else
            Return 0
        End If
    End Function

End Class
