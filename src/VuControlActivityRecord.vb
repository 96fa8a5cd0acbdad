''' <summary>
''' Represents a VuControlActivityRecord record.
''' </summary>
''' <remarks></remarks>
Public Class VuControlActivityRecord
    Private myBuffer() As Byte
    Private meStatus As Enumerations.Status

    Private moControlType As ControlType
    Private moControlTime As TimeReal
    Private moControlCardNumber As FullCardNumber
    ''' <summary>
    ''' Set only for 32-byte records. It stays Nothing for the other accepted length.
    ''' </summary>
    Private moControlCardNumberAndGeneration As FullCardNumberAndGeneration
    Private moDownloadPeriodBeginTime As TimeReal
    Private moDownloadPeriodEndTime As TimeReal


    Public Sub New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.Null_Byte_Array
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
Status = meStatus
End Get
End Property

Private Sub SetBuffer(ByVal Buffer() As Byte)
        ' Only two lengths are accepted. Any other leaves status Invalid_Buffer, and every
        ' property returns Nothing.
        If (Buffer.Length = cn_VuControlActivityRecord_Length) Or (Buffer.Length = 32) Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Valid_Data_Set
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.Invalid_Buffer
        End If
        ' Clearing the cached fields makes a new buffer be reparsed on the next property read.
        moControlType = Nothing
        moControlTime = Nothing
        moControlCardNumber = Nothing
        moDownloadPeriodBeginTime = Nothing
        moDownloadPeriodEndTime = Nothing
        moControlCardNumberAndGeneration = Nothing
    End Sub

''' <summary>
''' Parses all fields in one pass on the first property read. The Expanded status then stops any
''' further parsing.
''' </summary>
Private Sub Expand()
        If (meStatus = Enumerations.Status.Valid_Data_Set) Then
            ' Control type is the single byte at offset 0, and the control time follows at 1-4 in
            ' both layouts.
            moControlType = New ControlType(ByteConverter.SubArray(myBuffer, 0, 1))
            moControlTime = New TimeReal(ByteConverter.SubArray(myBuffer, 1, 4))
            ' Bytes 5-22 for both layouts. In a 32-byte record they are the first 18 bytes of the
            ' 19-byte number-with-generation field at 5-23.
            moControlCardNumber = New FullCardNumber(ByteConverter.SubArray(myBuffer, 5, 18))

            ' The cn_VuControlActivityRecord_Length layout places the period begin at 23-26 and
            ' the end at 27-30.
            If Buffer.Length = cn_VuControlActivityRecord_Length Then
                moDownloadPeriodBeginTime = New TimeReal(ByteConverter.SubArray(myBuffer, 23, 4))
                moDownloadPeriodEndTime = New TimeReal(ByteConverter.SubArray(myBuffer, 27, 4))
            ElseIf Buffer.Length = 32 Then
                ' The generation byte at 23 pushes the period times one byte on, to 24-27 and
                ' 28-31, filling all 32 bytes.
                moControlCardNumberAndGeneration = New FullCardNumberAndGeneration(ByteConverter.SubArray(myBuffer, 5, 19))
                moDownloadPeriodBeginTime = New TimeReal(ByteConverter.SubArray(myBuffer, 24, 4))
                moDownloadPeriodEndTime = New TimeReal(ByteConverter.SubArray(myBuffer, 28, 4))
            End If
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub

    Public ReadOnly Property ControlType() As ControlType
        Get
            Expand()
            ControlType = moControlType
        End Get
    End Property

    Public ReadOnly Property ControlTime() As TimeReal
        Get
            Expand()
            ControlTime = moControlTime
        End Get
    End Property

    ''' <summary>
    ''' Nothing unless the buffer was 32 bytes long.
    ''' </summary>
    Public ReadOnly Property ControlCardNumberAndGeneration() As FullCardNumberAndGeneration
        Get
            Expand()
            ControlCardNumberAndGeneration = moControlCardNumberAndGeneration
        End Get
    End Property

    Public ReadOnly Property ControlCardNumber() As FullCardNumber
        Get
            Expand()
            ControlCardNumber = moControlCardNumber
        End Get
    End Property

    Public ReadOnly Property DownloadPeriodBeginTime() As TimeReal
        Get
            Expand()
            DownloadPeriodBeginTime = moDownloadPeriodBeginTime
        End Get
    End Property

    Public ReadOnly Property DownloadPeriodEndTime() As TimeReal
        Get
            Expand()
            DownloadPeriodEndTime = moDownloadPeriodEndTime
        End Get
    End Property
End Class
