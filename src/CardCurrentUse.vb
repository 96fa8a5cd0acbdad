''' <summary>
''' Wraps a 19-byte card record holding the time a session was opened and the vehicle it was opened
''' on, and checks its signature. SetBuffer validates the length and clears cached fields. The first
''' read of either property calls Expand, which slices the buffer and moves the status from StatusOK
''' to StatusExpanded, so later reads reuse the cached objects. Check expands first and then
''' replaces the status with the signature result.
''' </summary>
Public Class CardCurrentUse
    Inherits GARTENIA.Tacho.TachoSignature

    Private moSessionOpenTime As TimeReal
    Private moSessionOpenVehicle As VehicleRegistrationIdentification

    Public Sub New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.StatusNULL
    End Sub

    Public Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub

    Public Overloads Property Buffer() As Byte()
        Get
            Return myBuffer
        End Get
        Set(ByVal Value As Byte())
            SetBuffer(Value)
        End Set
    End Property

    ''' <summary>
    ''' Any length other than 19 leaves the buffer Nothing and the status StatusMissing, so Expand
    ''' does nothing and both properties return Nothing. Cached decodes and the signature are
    ''' dropped so they never refer to an earlier buffer.
    ''' </summary>
    Private Overloads Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length = 19 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.StatusOK
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.StatusMissing
        End If

        moSessionOpenTime = Nothing
        moSessionOpenVehicle = Nothing
        moSignature = Nothing
    End Sub

    Private Overloads Sub Expand()
        If meStatus = Enumerations.Status.StatusOK Then

            ' Bytes 0-3 hold the time and bytes 4-18 the vehicle identification.
            moSessionOpenTime = New TimeReal(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, 0, 4))
            moSessionOpenVehicle = New VehicleRegistrationIdentification(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, 4, 15))

            meStatus = Enumerations.Status.StatusExpanded

        End If
    End Sub

    Public ReadOnly Property SessionOpenTime() As TimeReal
        Get
            Call Expand()
            Return moSessionOpenTime
        End Get
    End Property

    Public ReadOnly Property SessionOpenVehicle() As VehicleRegistrationIdentification
        Get
            Call Expand()
            Return moSessionOpenVehicle
        End Get
    End Property

    Public Overrides Property Signature() As GARTENIA.Tacho.Signature
        Get
            Return moSignature
        End Get
        Set(ByVal Value As GARTENIA.Tacho.Signature)
            moSignature = Value
        End Set
    End Property


    Public Overrides Sub Check(ByVal MemberStateCertificate As GARTENIA.Tacho.Certificate, ByVal EquipmentCertificate As GARTENIA.Tacho.Certificate)
        Call Expand()
        If moSignature Is Nothing Then
            meStatus = Enumerations.Status.NoSignature
        Else
            Dim bCheck As Boolean = False
            ' A member-state certificate longer than cn_Certificate_Length selects the
            ' second-generation check; otherwise the first-generation check is used.
            If MemberStateCertificate.Buffer.Length > cn_Certificate_Length Then
                bCheck = moSignature.Check2Gen(myBuffer, MemberStateCertificate, EquipmentCertificate)
            Else
                bCheck = moSignature.Check(myBuffer, MemberStateCertificate, EquipmentCertificate)
            End If
            If bCheck Then meStatus = Enumerations.Status.SignatureOK Else meStatus = Enumerations.Status.SignatureFault
        End If
    End Sub

End Class
