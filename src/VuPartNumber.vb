' - text string (16 bytes) (simple status)
Public Class VuPartNumber

    Private myBuffer As Byte() = Nothing
    Private meStatus As Status = Status.Unset

    ''' <summary>
    ''' Cache for the decoded part number.
    ''' </summary>
    Private msVuPartNumber As String = Nothing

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
    ''' Keeps only a 16-byte array; other lengths store Nothing and set InvalidLength. Clearing
    ''' msVuPartNumber prevents a stale cached value after reassignment.
    ''' </summary>
    Private Sub SetBuffer(Buffer As Byte())
        If Buffer.Length = 16 Then
            Me.myBuffer = Buffer
            meStatus = Status.Parital
        Else
            Me.myBuffer = Nothing
            meStatus = Tacho.Status.InvalidLength
        End If
        msVuPartNumber = Nothing
    End Sub

    Private Sub Expand()
        ' Lazy decode: the text is built on first request and Expanded status stops it from being
        ' rebuilt.
        If meStatus = Status.Parital Then
            Me.msVuPartNumber = ByteConverter.ToString(myBuffer)
            meStatus = Status.Expanded
        End If
    End Sub

    Public Overrides Function ToString() As String
        ' Yields Nothing if the buffer is unset or had the wrong length, because Expand does
        ' nothing then.
        Expand()
        Return msVuPartNumber
    End Function

End Class
