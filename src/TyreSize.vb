' - text string (15 bytes)
Public Class TyreSize

    Private myBuffer As Byte() = Nothing
    Private meStatus As Status = Status.Unset

    ''' <summary>
    ''' Cached text of the 15 bytes; filled lazily by Expand and cleared by each SetBuffer.
    ''' </summary>
    Private msTyreSize As String = Nothing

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
    ''' Resetting msTyreSize here, together with status going back to Parital, makes the next
    ''' ToString decode the new bytes instead of returning text from the old buffer.
    ''' </summary>
    Private Sub SetBuffer(Buffer As Byte())
        If Buffer.Length = 15 Then
            Me.myBuffer = Buffer
            meStatus = Status.Parital
        Else
            Me.myBuffer = Nothing
            meStatus = Tacho.Status.InvalidLength
        End If
        msTyreSize = Nothing
    End Sub

    Private Sub Expand()
        ' Runs once per valid buffer: Expanded status makes later calls reuse the cache, and unset
        ' or wrong-length buffers are never read.
        If meStatus = Status.Parital Then
            Me.msTyreSize = ByteConverter.ToString(myBuffer)
            meStatus = Status.Expanded
        End If
    End Sub

    ''' <summary>Returns the tyre size <i>(text string)</i>.</summary>
    ''' <returns>Tyre size string.</returns>
    Public Overrides Function ToString() As String
        Expand()
        Return msTyreSize
    End Function

End Class
