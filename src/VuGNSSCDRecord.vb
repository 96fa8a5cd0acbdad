Option Strict On

Imports GARTENIA.Tacho.Enumerations

''' <summary>
''' A 56-byte record: a 4-byte time stamp, then a 19-byte card number with generation for the driver
''' slot and another for the codriver slot, then a 14-byte GNSS place record. 4 + 19 + 19 + 14 = 56.
''' </summary>
Public Class VuGNSSCDRecord

    Private myBuffer() As Byte
    ''' <summary>
    ''' Tracks the parse state: None after the empty constructor, SetBuffer once bytes are stored
    ''' but not yet parsed, Expand after parsing, and Error_BufferLength for an empty array.
    ''' </summary>
    Private meStatus As Enumerations.Status
    Private moTimeStamp As TimeReal
    Private moCardNumberAndGenDriverSlot As FullCardNumberAndGeneration
    Private moCardNumberAndGenCodriverSlot As FullCardNumberAndGeneration
    Private moGNSSPlaceRecord As GNSSPlaceRecord

    ''' <summary>
    ''' Leaves the status at None, so every property returns Nothing until Buffer is set.
    ''' </summary>
    Public Sub New()
        myBuffer = Nothing
        meStatus = Status.None
    End Sub

    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub

    Public Overloads Property Buffer() As Byte()
        Get
            Buffer = myBuffer
        End Get
        Set(ByVal Value As Byte())
            SetBuffer(Value)
        End Set
    End Property

    Public ReadOnly Property Status() As Status
        Get
            Status = meStatus
        End Get
    End Property

    Private Sub SetBuffer(ByVal Buffer() As Byte)
        ' Only emptiness is checked here, although Expand reads bytes 0 to 55.
        If Buffer.Length > 0 Then
            ' The array is kept by reference, not copied, so changes the caller makes before the
            ' first property read show up in the parsed fields.
            myBuffer = Buffer
            meStatus = Status.SetBuffer
        Else
            myBuffer = Nothing
            meStatus = Status.Error_BufferLength
        End If
        ' Clearing the parsed fields makes the next property read parse the new bytes instead of
        ' returning values from an earlier buffer.
        moTimeStamp = Nothing
        moCardNumberAndGenDriverSlot = Nothing
        moCardNumberAndGenCodriverSlot = Nothing
        moGNSSPlaceRecord = Nothing
    End Sub

    ''' <summary>
    ''' Parses lazily: the first property read after a buffer is set builds all four fields at once.
    ''' </summary>
    Private Sub Expand()
        If meStatus = Status.SetBuffer Then

            ' The offsets follow the layout: 0 + 4 = 4 for the driver slot, 4 + 19 = 23 for the
            ' codriver slot, 23 + 19 = 42 for the place record, which ends at 42 + 14 = 56.
            moTimeStamp = New TimeReal(ByteConverter.SubArray(myBuffer, 0, 4))
            moCardNumberAndGenDriverSlot = New FullCardNumberAndGeneration(ByteConverter.SubArray(myBuffer, 4, 19))
            moCardNumberAndGenCodriverSlot = New FullCardNumberAndGeneration(ByteConverter.SubArray(myBuffer, 23, 19))
            moGNSSPlaceRecord = New GNSSPlaceRecord(ByteConverter.SubArray(myBuffer, 42, 14))

            ' Moving to Expand stops later reads from parsing again; only a new buffer sets the
            ' status back to SetBuffer.
            meStatus = Status.Expand
        End If
    End Sub

    Public ReadOnly Property TimeStamp() As TimeReal
        Get
            ' If the status is None or Error_BufferLength, Expand does nothing and this returns
            ' Nothing.
            Call Expand()
            Return moTimeStamp
        End Get
    End Property

    Public ReadOnly Property CardNumberAndGenDriverSlot() As FullCardNumberAndGeneration
        Get
            Call Expand()
            Return moCardNumberAndGenDriverSlot
        End Get
    End Property

    Public ReadOnly Property CardNumberAndGenCodriverSlot() As FullCardNumberAndGeneration
        Get
            Call Expand()
            Return moCardNumberAndGenCodriverSlot
        End Get
    End Property

    Public ReadOnly Property GNSSPlaceRecord() As GNSSPlaceRecord
        Get
            ' Reading any one of the four properties parses all of them, so the later reads return
            ' the stored objects without parsing again.
            Call Expand()
            Return moGNSSPlaceRecord
        End Get
    End Property

End Class
