' - text string (17 bytes)
Public Class VehicleIdentificationNumber

    ''' <summary>
    ''' Caller's array, held by reference.
    ''' </summary>
    Private myBuffer As Byte() = Nothing
    Private meStatus As Status = Status.Unset

    Private msVehicleIdentificationNumber As String = Nothing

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
    ''' Length is checked against cn_VehicleIdentificationNumber_Length; a mismatch clears the
    ''' buffer and sets InvalidLength.
    ''' </summary>
    Private Sub SetBuffer(Buffer As Byte())
        If Buffer.Length = cn_VehicleIdentificationNumber_Length Then
            Me.myBuffer = Buffer
            meStatus = Status.Parital
        Else
            Me.myBuffer = Nothing
            meStatus = Tacho.Status.InvalidLength
        End If
        ' Cleared on every assignment so a VIN decoded from an earlier buffer is never returned
        ' for a new one.
        msVehicleIdentificationNumber = Nothing
    End Sub

    Private Sub Expand()
        ' Decodes only when status is Parital, then marks Expanded so the text is built once per
        ' buffer.
        If meStatus = Status.Parital Then
            Me.msVehicleIdentificationNumber = ByteConverter.ToString(myBuffer)
            meStatus = Status.Expanded
        End If
    End Sub

    ''' <summary>Returns the vehicle identification number <i>(text string)</i>.</summary>
    ''' <returns>Vehicle identification number string.</returns>
    Public Overrides Function ToString() As String
        ' Returns Nothing when no valid buffer was set, since Expand leaves the field unset in
        ' that case.
        Expand()
        Return msVehicleIdentificationNumber
    End Function

End Class
