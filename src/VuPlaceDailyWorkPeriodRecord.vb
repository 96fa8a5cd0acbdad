' Decodes one place record of a daily work period, in either of two sizes. A 28-byte record holds
' a full card number and a 10-byte place record. A 40-byte record holds a card number with
' generation and a 21-byte place record. Parsing waits until one of the three properties is read.
Option Strict On

Imports GARTENIA.Tacho.Enumerations

Public Class VuPlaceDailyWorkPeriodRecord

    Private myBuffer() As Byte
    Private meStatus As Enumerations.Status
    Private moFullCardNumber As FullCardNumber
    Private moFullCardNumberAndGeneration As FullCardNumberAndGeneration
    Private moPlaceRecord As PlaceRecord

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
        ' Only 28 and 40 bytes are accepted. Any other length stores Nothing, and the properties
        ' then return Nothing.
        If Buffer.Length = 28 Or Buffer.Length = 40 Then
            myBuffer = Buffer
            meStatus = Status.SetBuffer
        Else
            myBuffer = Nothing
            meStatus = Status.Error_BufferLength
        End If
        moFullCardNumber = Nothing
        moFullCardNumberAndGeneration = Nothing
        moPlaceRecord = Nothing
    End Sub

    Private Sub Expand()
        If meStatus = Status.SetBuffer Then
            ' Both layouts fill FullCardNumber from the first 18 bytes. A 40-byte record also
            ' reads bytes 0-18 as FullCardNumberAndGeneration, and its place record starts at
            ' offset 19.
            moFullCardNumber = New FullCardNumber(ByteConverter.SubArray(myBuffer, 0, 18))
            If Buffer.Length = 28 Then
                moPlaceRecord = New PlaceRecord(ByteConverter.SubArray(myBuffer, 18, 10))
            Else
                moFullCardNumberAndGeneration = New FullCardNumberAndGeneration(ByteConverter.SubArray(myBuffer, 0, 19))
                moPlaceRecord = New PlaceRecord(ByteConverter.SubArray(myBuffer, 19, 21))
            End If
            meStatus = Status.Expand
        End If
    End Sub


    Public ReadOnly Property FullCardNumber() As FullCardNumber
        Get
            Call Expand()
            Return moFullCardNumber
        End Get
    End Property

    Public ReadOnly Property PlaceRecord() As PlaceRecord
        Get
            Call Expand()
            Return moPlaceRecord
        End Get
    End Property

    ''' <summary>
    ''' Stays Nothing for 28-byte records.
    ''' </summary>
    Public ReadOnly Property FullCardNumberAndGeneration() As FullCardNumberAndGeneration
        Get
            Call Expand()
            Return moFullCardNumberAndGeneration
        End Get
    End Property

End Class
