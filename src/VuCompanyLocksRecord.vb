' Parses one company-lock record into lock-in and lock-out times, company name, address and card
' number. The constructor or the Buffer setter only checks the length and clears cached fields.
' The first property read calls Expand, which slices the buffer at fixed offsets and sets status
' to Expanded so later reads reuse the parsed objects. Bytes 0-97 are read the same way for every
' accepted length; only a 99-byte buffer also yields the card number with generation. Any other
' length leaves status Invalid_Buffer, and every property returns Nothing.
Imports GARTENIA.Tacho.Definitions

''' <summary>
''' Represents a company locks record.
''' Length: 1. Generation = 98, 2. Generation = 99
''' </summary>
''' <remarks></remarks>
Public Class VuCompanyLocksRecord
    Private myBuffer() As Byte
    Private meStatus As Enumerations.Status

    Private moLockInTime As TimeReal
Private moLockOutTime As TimeReal
    Private moCompanyName As Name
    Private moCompanyAddress As Address
    Private moCompanyCardNumber As FullCardNumber
    Private moCompanyCardNumberAndGeneration As FullCardNumberAndGeneration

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
' Accepts cn_VuCompanyLocksRecord_Length or 99 bytes. Both layouts start identically, so Expand
' needs only one length test.
If (Buffer.Length = cn_VuCompanyLocksRecord_Length) Or (Buffer.Length = 99) Then
myBuffer = Buffer
meStatus = Enumerations.Status.Valid_Data_Set
Else
            myBuffer = Nothing
meStatus = Enumerations.Status.Invalid_Buffer
End If

        ' Clearing these makes a replaced buffer be parsed afresh on the next property read.
        moLockInTime = Nothing
        moLockOutTime = Nothing
moCompanyName = Nothing
moCompanyAddress = Nothing
moCompanyCardNumber = Nothing
        moCompanyCardNumberAndGeneration = Nothing
End Sub

Private Sub Expand()
If (meStatus = Enumerations.Status.Valid_Data_Set) Then
            moLockInTime = New TimeReal(ByteConverter.SubArray(myBuffer, 0, 4))
            moLockOutTime = New TimeReal(ByteConverter.SubArray(myBuffer, 4, 4))
            moCompanyName = New Name(ByteConverter.SubArray(myBuffer, 8, 36))
            moCompanyAddress = New Address(ByteConverter.SubArray(myBuffer, 44, 36))
' Bytes 80-97 for both lengths. In a 99-byte record these are the first 18 bytes of the 19-byte
' number-with-generation field.
moCompanyCardNumber = New FullCardNumber(ByteConverter.SubArray(myBuffer, 80, 18))
            If Buffer.Length = 99 Then
                ' Covers the same bytes 80-98. Byte 98 is read by nothing else.
                moCompanyCardNumberAndGeneration = New FullCardNumberAndGeneration(ByteConverter.SubArray(myBuffer, 80, 19))
            End If
            meStatus = Enumerations.Status.Expanded
        End If
    End Sub

    Public ReadOnly Property LockInTime() As TimeReal
        Get
            Expand()
            LockInTime = moLockInTime
        End Get
    End Property

    Public ReadOnly Property LockOutTime() As TimeReal
        Get
            Expand()
            LockOutTime = moLockOutTime
        End Get
    End Property

    Public ReadOnly Property CompanyName() As Name
        Get
            Expand()
            CompanyName = moCompanyName
        End Get
    End Property

    Public ReadOnly Property CompanyAddress() As Address
        Get
            Expand()
            CompanyAddress = moCompanyAddress
        End Get
    End Property

    Public ReadOnly Property CompanyCardNumber() As FullCardNumber
        Get
            Expand()
            CompanyCardNumber = moCompanyCardNumber
        End Get
    End Property

    ''' <summary>
    ''' Nothing unless the buffer was exactly 99 bytes long.
    ''' </summary>
    Public ReadOnly Property CompanyCardNumberAndGeneration() As FullCardNumberAndGeneration
        Get
            Expand()
            CompanyCardNumberAndGeneration = moCompanyCardNumberAndGeneration
        End Get
    End Property
End Class
