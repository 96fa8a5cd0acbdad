' Parses technical-data blocks on demand. TechnicalData splits its buffer into VuIdentification,
' SensorPaired, VuCalibrationData and a Signature, plus a SensorExternalGNSSCoupled that only the
' record-array path fills, and Check verifies the signature over the signed range. The
' first-generation layout is read at fixed offsets, while other TrepIDs go through VU2
' record-array reads that also store where the signed range starts and ends. Every class keeps its
' raw buffer and builds its children in Expand on the first property read, and assigning Buffer
' clears them. TrepID must be set first, since it picks the layout in TechnicalData and in
' VuCalibrationData.
Option Strict On

Imports GARTENIA.Tacho.ByteConverter

''' <summary>
''' TechnicalDataGen1 selects the fixed layout and any other TrepID the record-array layout. Check
''' treats only TechnicalData as record-array data and verifies every other TrepID over the fixed
''' range.
''' </summary>
Public Class TechnicalData
    Inherits TachoSignature

    Private moVuIdentification As VuIdentification
    Private moSensorPaired As SensorPaired
    Private moVuCalibrationData As VuCalibrationData
    Private moSensorExternalGNSS As SensorExternalGNSSCoupled
    ''' <summary>
    ''' Absolute offset of the VuIdentification record array, where the signed range starts. Only
    ''' ExpandTrep25 sets it.
    ''' </summary>
    Private miStartSignData As Integer = 0
    ''' <summary>
    ''' Absolute offset just before the signature record, where the signed range ends.
    ''' </summary>
    Private miEndSignData As Integer = 0
    ''' <summary>
    ''' Offset just after the signature record in the record-array layout. It is 0 for the fixed
    ''' layout and when ExpandTrep25 stops early.
    ''' </summary>
    Private miEndOffset As Integer = 0

    Sub New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.Empty
    End Sub

    Sub New(ByVal Buffer As Byte())
        SetBuffer(Buffer)
    End Sub

    Public Property Buffer As Byte()
        Get
            Return myBuffer
        End Get
        Set(value As Byte())
            SetBuffer(value)
        End Set
    End Property
    Public Property TrepID As Enumerations.DigitalTREP
        Get
            Return miTrepID
        End Get
        Set(value As Enumerations.DigitalTREP)
            miTrepID = value
        End Set
    End Property

    ''' <summary>
    ''' Parses first, so a value of 0 means either the fixed layout or a record-array parse that did
    ''' not reach the signature.
    ''' </summary>
    Public ReadOnly Property EndOffset As Integer
        Get
            Expand()
            Return miEndOffset
        End Get
    End Property
    ''' <summary>
    ''' Clears every child, the signature and EndOffset so nothing from an earlier buffer survives.
    ''' An empty buffer becomes Nothing with InvalidBuffer, which keeps Expand from running.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length > 0 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Unchecked
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.InvalidBuffer
        End If
        moVuIdentification = Nothing
        moSensorPaired = Nothing
        moVuCalibrationData = Nothing
        moSensorExternalGNSS = Nothing
        moSignature = Nothing
        miEndOffset = 0
    End Sub

    Private Sub Expand()
        'nur Prüfen, wenn Status = 1

        If meStatus = Enumerations.Status.Unchecked Then
            ' Any exception while slicing or building children sets Invalid, and children built
            ' before the failure stay assigned.
            Try
                If miTrepID = Enumerations.DigitalTREP.TechnicalDataGen1 Then
                    ' The fixed layout skips two leading bytes and starts at offset 2.
                    Dim iOffset As Integer = 2
                    Dim iLength As Integer
                    'VuIdentification
                    iLength = 116
                    ' VuIdentification spans bytes 2 to 117 and SensorPaired the next 20 bytes,
                    ' 118 to 137, so the calibration count byte sits at offset 138.
                    moVuIdentification = New VuIdentification(SubArray(myBuffer, iOffset, iLength))
                    iOffset = iOffset + iLength

                    'SensorPaired
                    iLength = 20
                    moSensorPaired = New SensorPaired(SubArray(myBuffer, iOffset, iLength))
                    iOffset = iOffset + iLength

                    'VuCalibrationData
                    'Feststellen wieviele Kalibrierdaten vorhanden sind 167 Bytes pro Record, 1 Byte Anzahl
                    Dim iNumberOfCalibrationRecords As Integer = ToInt32(SubArray(myBuffer, iOffset, 1))
                    'Gesamtlänge der Kalibrierdaten (inkl. Anzahlbyte)
                    iLength = 1 + iNumberOfCalibrationRecords * 167
                    ' The length includes the count byte. With 2 records this is 1 + 2*167 = 335
                    ' bytes at offsets 138 to 472, so the signature would start at 473.
                    moVuCalibrationData = New VuCalibrationData(SubArray(myBuffer, iOffset, iLength))
                    iOffset = iOffset + iLength

                    ' The signature is attached only if cn_Signature_Length bytes remain. A
                    ' shorter buffer still ends as Parsed, but Check then reports NoSignature.
                    If iOffset + cn_Signature_Length <= myBuffer.Length Then
                        moSignature = New Signature(SubArray(myBuffer, iOffset, cn_Signature_Length))
                    End If
                    meStatus = Enumerations.Status.Parsed
                Else
                    ExpandTrep25()
                End If
            Catch ex As Exception
                meStatus = Enumerations.Status.Invalid
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reads consecutive record arrays through VU2, and each read returns the offset after what it
    ''' consumed. The buffer must therefore hold them in this order: identification, sensor paired,
    ''' external GNSS, calibration, the three skipped arrays, then the signature.
    ''' </summary>
    Private Sub ExpandTrep25()
        Dim iOffset As Integer = 0
        Dim oVU2 As New VU2(myBuffer)
        Dim myData As Byte() = Nothing

        Try

            iOffset = oVU2.FindTrepOffset(miTrepID, Enumerations.RecordType.VUIdentification)

            ' An offset that is not positive counts as not found and marks the data Invalid
            ' without reading anything.
            If iOffset > 0 Then
                miStartSignData = iOffset
                'Lesen der VuIdentification-Records, einfacher Record hier, lesento ist gleich newoffset, da nächben liegend
                iOffset = oVU2.GetDataFromRecordArray(Enumerations.RecordType.VUIdentification, iOffset, False, myData)
                moVuIdentification = New VuIdentification(myData)

                'Lesen der SensorPaired-Records, einfacher Record hier, lesento ist gleich newoffset, da nächben liegend
                iOffset = oVU2.GetDataFromRecordArray(Enumerations.RecordType.SensorPaired, iOffset, False, myData)
                moSensorPaired = New SensorPaired(myData)

                'Lesen der SensorExternalGNSSCooped-Records, einfacher Record hier
                iOffset = oVU2.GetDataFromRecordArray(Enumerations.RecordType.SensorExternalGNSSCooped, iOffset, False, myData)
                moSensorExternalGNSS = New SensorExternalGNSSCoupled(myData)

                'Lesen der VuCalibrationData-Records
                iOffset = oVU2.GetDataFromRecordArray(Enumerations.RecordType.VuCalibrationData, iOffset, True, myData)
                moVuCalibrationData = New VuCalibrationData(myData)
                ' Passing TrepID on matters: with TechnicalData, VuCalibrationData cuts 222-byte
                ' records from offset 0 instead of a count byte followed by 167-byte records.
                moVuCalibrationData.TrepID = miTrepID

                'Offset muss am Ende der CalibrationData landen.
                'Offset der VuCalibrationChacking-Records muss noch übersprungen werden, da durch nachfolgende 0er zeropadding erkannt
                iOffset = oVU2.GetOffsetOfRecordArray(Enumerations.RecordType.VuCalibrationChecking, iOffset)
                iOffset = oVU2.GetOffsetOfRecordArray(Enumerations.RecordType.DeviceRelatedData, iOffset)
                iOffset = oVU2.GetOffsetOfRecordArray(Enumerations.RecordType.SimpleCibrationData, iOffset)

                ' This holds the absolute end of the signed data.
                miEndSignData = iOffset
                ' A range of zero or negative length would give Check nothing to verify, so
                ' parsing stops as Invalid before the signature read.
                If miEndSignData - miStartSignData <= 0 Then
                    meStatus = Enumerations.Status.Invalid
                    Exit Sub
                End If
                'Lesen der Signature
                iOffset = oVU2.GetDataFromRecordArray(Enumerations.RecordType.Signature, iOffset, False, myData)
                moSignature = New Signature(myData)
                meStatus = Enumerations.Status.Parsed
                ' Set only after the signature was read, as the first offset this block did not
                ' consume.
                miEndOffset = iOffset
            Else
                meStatus = Enumerations.Status.Invalid
            End If

        Catch ex As Exception
            meStatus = Enumerations.Status.Invalid
        End Try
    End Sub

    Public ReadOnly Property VuIdentification As VuIdentification
        Get
            Expand()
            Return moVuIdentification
        End Get
    End Property

    Public ReadOnly Property SensorPaired As SensorPaired
        Get
            Expand()
            Return moSensorPaired
        End Get
    End Property

    Public ReadOnly Property SensorExternalGNSS As SensorExternalGNSSCoupled
        Get
            Expand()
            Return moSensorExternalGNSS
        End Get
    End Property

    Public ReadOnly Property VuCalibrationData As VuCalibrationData
        Get
            Expand()
            Return moVuCalibrationData
        End Get
    End Property

    ''' <summary>
    ''' The getter parses first so the signature from the buffer is returned. The setter overrides
    ''' it until the next SetBuffer.
    ''' </summary>
    Public Overrides Property Signature() As Signature
        Get
            Expand()
            Return MyBase.Signature
        End Get
        Set(ByVal Value As Signature)
            moSignature = Value
        End Set
    End Property

    ''' <summary>
    ''' Parses first, then verifies the signature and sets the status to Checked, CheckFailed or
    ''' NoSignature.
    ''' </summary>
    Public Overrides Sub Check(ByVal MemberStateCertificate As Certificate, ByVal EquipmentCertificate As Certificate)
        Dim mySignData() As Byte
        Dim bResult As Boolean = False

        Expand()
        If moSignature Is Nothing Then
            meStatus = Enumerations.Status.NoSignature
        Else
            ' Only TechnicalData uses the offsets that ExpandTrep25 stored. Every other TrepID is
            ' verified over the fixed range, even if ExpandTrep25 parsed it.
            If miTrepID = Enumerations.DigitalTREP.TechnicalData Then
                'Signaturdaten bestimmen
                If myBuffer.Length > 1 Then
                    ' Verifies from the start of the VuIdentification array up to, but not
                    ' including, the signature record.
                    mySignData = SubArray(myBuffer, miStartSignData, miEndSignData - miStartSignData)
                    'Prüfroutine aufrufen
                    bResult = moSignature.Check2Gen(mySignData, MemberStateCertificate, EquipmentCertificate)
                End If
            Else
                ' Verifies from offset 2 up to the last cn_Signature_Length bytes. This matches
                ' where Expand read the signature only when nothing follows it.
                mySignData = SubArray(myBuffer, 2, myBuffer.Length - cn_Signature_Length - 2)
                'Prüfroutine aufrufen
                bResult = moSignature.Check(mySignData, MemberStateCertificate, EquipmentCertificate)
            End If

            If bResult Then
                meStatus = Enumerations.Status.Checked
            Else
                meStatus = Enumerations.Status.CheckFailed
            End If
        End If
    End Sub
End Class

''' <summary>
''' Reads a fixed-offset identification record from 116 or 126 bytes. Both forms share the first 108
''' bytes and differ only in the approval number width and the generation byte.
''' </summary>
Public Class VuIdentification
    Private myBuffer As Byte()
    Private meStatus As Enumerations.Status
    Sub New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.Empty
    End Sub

    Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub

    Public Property Buffer As Byte()
        Get
            Return myBuffer
        End Get
        Set(value As Byte())
            SetBuffer(value)
        End Set
    End Property
    Public ReadOnly Property Status As Enumerations.Status
        Get
            Return meStatus
        End Get
    End Property
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        ' Any other length stores Nothing with InvalidBuffer, so Expand does nothing and every
        ' property returns Nothing.
        If Buffer.Length = 116 Or Buffer.Length = 126 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Unchecked
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.InvalidBuffer
        End If
        moVuManufacturerName = Nothing
        moVuManufacturerAddress = Nothing
        moVuPartNumber = Nothing
        moVuSerialNumber = Nothing
        moVuSoftwareIdentification = Nothing
        moVuManufacturingDate = Nothing
        moVuApprovalNumber = Nothing
        moVuGeneration = Nothing

    End Sub
    ''' <summary>
    ''' Offsets used: name 0 to 35, address 36 to 71, part number 72 to 87, serial 88 to 95,
    ''' software identification 96 to 103, manufacturing date 104 to 107.
    ''' </summary>
    Private Sub Expand()
        If meStatus = Enumerations.Status.Unchecked Then
            moVuManufacturerName = New Name(SubArray(myBuffer, 0, 36))
            moVuManufacturerAddress = New Address(SubArray(myBuffer, 36, 36))
            moVuPartNumber = New VuPartNumber(SubArray(myBuffer, 72, 16))
            moVuSerialNumber = New ExtendedSerialNumber(SubArray(myBuffer, 88, 8))
            moVuSoftwareIdentification = New VuSoftwareIdentification(SubArray(myBuffer, 96, 8))
            moVuManufacturingDate = New TimeReal(SubArray(myBuffer, 104, 4))

            ' For 116 bytes the approval number is 8 bytes at 108 and VuGeneration stays Nothing.
            ' For 126 bytes it is 16 bytes at 108, followed by one generation byte at 124.
            If Buffer.Length = 116 Then
                moVuApprovalNumber = New ApprovalNumber(SubArray(myBuffer, 108, 8))
            Else
                moVuApprovalNumber = New ApprovalNumber(SubArray(myBuffer, 108, 16))
                moVuGeneration = New Generation(SubArray(myBuffer, 124, 1))
            End If
        End If
    End Sub

    Private moVuManufacturerName As Name
    Public ReadOnly Property VuManufacturerName As Name
        Get
            Expand()
            Return moVuManufacturerName
        End Get
    End Property

    Private moVuManufacturerAddress As Address
    Public ReadOnly Property VuManufacturerAddress As Address
        Get
            Expand()
            Return moVuManufacturerAddress
        End Get
    End Property

    Private moVuPartNumber As VuPartNumber
    Public ReadOnly Property VuPartNumber As VuPartNumber
        Get
            Expand()
            Return moVuPartNumber
        End Get
    End Property

    Private moVuSerialNumber As ExtendedSerialNumber
    Public ReadOnly Property VuSerialNumber As ExtendedSerialNumber
        Get
            Expand()
            Return moVuSerialNumber
        End Get
    End Property

    Private moVuSoftwareIdentification As VuSoftwareIdentification
    Public ReadOnly Property VuSoftwareIdentification As VuSoftwareIdentification
        Get
            Expand()
            Return moVuSoftwareIdentification
        End Get
    End Property

    Private moVuManufacturingDate As TimeReal
    Public ReadOnly Property VuManufacturingDate As TimeReal
        Get
            Expand()
            Return moVuManufacturingDate
        End Get
    End Property

    Private moVuApprovalNumber As ApprovalNumber
    Public ReadOnly Property VuApprovalNumber As ApprovalNumber
        Get
            Expand()
            Return moVuApprovalNumber
        End Get
    End Property

    Private moVuGeneration As Generation
    Public ReadOnly Property VuGeneration As Generation
        Get
            Expand()
            Return moVuGeneration
        End Get
    End Property
End Class

''' <summary>
''' Splits 8 bytes into a 4-byte VuSoftwareVersion and a 4-byte installation TimeReal.
''' </summary>
Public Class VuSoftwareIdentification
    Private myBuffer As Byte()
    Private meStatus As Enumerations.Status
    Sub New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.Empty
    End Sub

    Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub

    Public Property Buffer As Byte()
        Get
            Return myBuffer
        End Get
        Set(value As Byte())
            SetBuffer(value)
        End Set
    End Property

    Public ReadOnly Property Status As Enumerations.Status
        Get
            Return meStatus
        End Get
    End Property
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        ' Only exactly 8 bytes are accepted, and any other length leaves both properties Nothing.
        If Buffer.Length = 8 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Unchecked
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.InvalidBuffer
        End If
        moVuSoftwareVersion = Nothing
        moVuSoftInstallationDate = Nothing
    End Sub
    Private Sub Expand()
        If meStatus = Enumerations.Status.Unchecked Then
            moVuSoftwareVersion = New VuSoftwareVersion(SubArray(myBuffer, 0, 4))
            moVuSoftInstallationDate = New TimeReal(SubArray(myBuffer, 4, 4))
        End If
    End Sub

    Private moVuSoftwareVersion As VuSoftwareVersion
    Public ReadOnly Property VuSoftwareVersion As VuSoftwareVersion
        Get
            Expand()
            Return moVuSoftwareVersion
        End Get
    End Property

    Private moVuSoftInstallationDate As TimeReal
    Public ReadOnly Property VuSoftInstallationDate As TimeReal
        Get
            Expand()
            Return moVuSoftInstallationDate
        End Get
    End Property
End Class

''' <summary>
''' Turns a 4-byte buffer into version text on the first ToString call.
''' </summary>
Public Class VuSoftwareVersion
    Private myBuffer As Byte()
    Private meStatus As Enumerations.Status
    Sub New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.Empty
    End Sub

    Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub

    Public Property Buffer As Byte()
        Get
            Return myBuffer
        End Get
        Set(value As Byte())
            SetBuffer(value)
        End Set
    End Property

    Public ReadOnly Property Status As Enumerations.Status
        Get
            Return meStatus
        End Get
    End Property
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length = 4 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Unchecked
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.InvalidBuffer
        End If
        msVuSoftwareVersion = Nothing
    End Sub
    Private Sub Expand()
        If meStatus = Enumerations.Status.Unchecked Then
            ' The text is the ByteConverter string form of the 4 bytes, lowercased.
            msVuSoftwareVersion = ByteConverter.ToString(myBuffer).ToLower()
            meStatus = Enumerations.Status.Parsed
        End If
    End Sub

    Private msVuSoftwareVersion As String
    ''' <summary>
    ''' Returns Nothing when the buffer was not exactly 4 bytes, because Expand then never sets the
    ''' string.
    ''' </summary>
    Public Overrides Function ToString() As String
        Expand()
        Return msVuSoftwareVersion
    End Function
End Class

''' <summary>
''' Reads a paired-sensor record from 20 or 28 bytes. The serial number is 8 bytes in both, and the
''' approval number is 8 or 16 bytes.
''' </summary>
Public Class SensorPaired
    Private myBuffer As Byte()
    Private meStatus As Enumerations.Status
    Sub New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.Empty
    End Sub

    Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub

    Public Property Buffer As Byte()
        Get
            Return myBuffer
        End Get
        Set(value As Byte())
            SetBuffer(value)
        End Set
    End Property
    Public ReadOnly Property Status As Enumerations.Status
        Get
            Return meStatus
        End Get
    End Property

    Private Sub SetBuffer(ByVal Buffer() As Byte)
        ' Any other length stores Nothing with InvalidBuffer, so all three properties return
        ' Nothing.
        If Buffer.Length = 20 Or Buffer.Length = 28 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Unchecked
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.InvalidBuffer
        End If
        moSensorSerialNumber = Nothing
        moSensorApprovalNumber = Nothing
        moSensorPairingDateFirst = Nothing
    End Sub
    Private Sub Expand()
        If meStatus = Enumerations.Status.Unchecked Then
            moSensorSerialNumber = New ExtendedSerialNumber(SubArray(myBuffer, 0, 8))
            ' For 20 bytes the layout is serial 0 to 7, approval 8 to 15 and pairing date 16 to
            ' 19. For 28 bytes it is serial 0 to 7, approval 8 to 23 and pairing date 24 to 27.
            If myBuffer.Length = 20 Then
                moSensorApprovalNumber = New ApprovalNumber(SubArray(myBuffer, 8, 8))
                moSensorPairingDateFirst = New TimeReal(SubArray(myBuffer, 16, 4))
            Else
                moSensorApprovalNumber = New ApprovalNumber(SubArray(myBuffer, 8, 16))
                moSensorPairingDateFirst = New TimeReal(SubArray(myBuffer, 24, 4))
            End If
        End If
    End Sub

    Private moSensorSerialNumber As ExtendedSerialNumber
    Public ReadOnly Property SensorSerialNumber As ExtendedSerialNumber
        Get
            Expand()
            Return moSensorSerialNumber
        End Get
    End Property

    Private moSensorApprovalNumber As ApprovalNumber
    Public ReadOnly Property SensorApprovalNumber As ApprovalNumber
        Get
            Expand()
            Return moSensorApprovalNumber
        End Get
    End Property

    Private moSensorPairingDateFirst As TimeReal
    Public ReadOnly Property SensorPairingDateFirst As TimeReal
        Get
            Expand()
            Return moSensorPairingDateFirst
        End Get
    End Property
End Class

''' <summary>
''' Reads an externally coupled GNSS sensor record from exactly 28 bytes: serial 0 to 7, approval
''' number 8 to 23, coupling date 24 to 27.
''' </summary>
Public Class SensorExternalGNSSCoupled
    Private myBuffer As Byte()
    Private meStatus As Enumerations.Status
    Sub New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.Empty
    End Sub

    Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub

    Public Property Buffer As Byte()
        Get
            Return myBuffer
        End Get
        Set(value As Byte())
            SetBuffer(value)
        End Set
    End Property
    Public ReadOnly Property Status As Enumerations.Status
        Get
            Return meStatus
        End Get
    End Property
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length = 28 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Unchecked
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.InvalidBuffer
        End If
        moSensorSerialNumber = Nothing
        moSensorApprovalNumber = Nothing
        moSensorGNSSCouplingDate = Nothing
    End Sub
    Private Sub Expand()
        If meStatus = Enumerations.Status.Unchecked AndAlso myBuffer.Length > 1 Then
            moSensorSerialNumber = New ExtendedSerialNumber(SubArray(myBuffer, 0, 8))
            ' The approval number uses SensorExternalGNSSApprovalNumber, a different type from the
            ' ApprovalNumber in SensorPaired.
            moSensorApprovalNumber = New SensorExternalGNSSApprovalNumber(SubArray(myBuffer, 8, 16))
            moSensorGNSSCouplingDate = New TimeReal(SubArray(myBuffer, 24, 4))

            ' Marking Parsed here stops later property reads from rebuilding the three objects.
            meStatus = Enumerations.Status.Parsed
        End If
    End Sub

    Private moSensorSerialNumber As ExtendedSerialNumber
    Public ReadOnly Property SensorSerialNumber As ExtendedSerialNumber
        Get
            Expand()
            Return moSensorSerialNumber
        End Get
    End Property

    Private moSensorApprovalNumber As SensorExternalGNSSApprovalNumber
    Public ReadOnly Property SensorApprovalNumber As SensorExternalGNSSApprovalNumber
        Get
            Expand()
            Return moSensorApprovalNumber
        End Get
    End Property

    Private moSensorGNSSCouplingDate As TimeReal
    Public ReadOnly Property SensorGNSSCouplingDate As TimeReal
        Get
            Expand()
            Return moSensorGNSSCouplingDate
        End Get
    End Property
End Class

''' <summary>
''' Cuts its buffer into 11-byte SealRecord items. For example, 55 bytes give offsets 0, 11, 22, 33
''' and 44, which makes five records.
''' </summary>
Public Class SealDataVU
    Private myBuffer As Byte()
    Private meStatus As Enumerations.Status
    Sub New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.Empty
    End Sub

    Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub

    Public Property Buffer As Byte()
        Get
            Return myBuffer
        End Get
        Set(value As Byte())
            SetBuffer(value)
        End Set
    End Property
    Public ReadOnly Property Status As Enumerations.Status
        Get
            Return meStatus
        End Get
    End Property
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length > 0 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Unchecked
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.InvalidBuffer
        End If
        moSealRecords = Nothing
    End Sub
    Private Sub Expand()
        If meStatus = Enumerations.Status.Unchecked Then
            moSealRecords = New SealRecords()
            ' A one-byte buffer yields an empty SealRecords that is still marked Parsed.
            If myBuffer.Length > 1 Then
                For iOffset As Integer = 0 To myBuffer.Length - 1 Step 11
                    Dim moSealRecord As New SealRecord(SubArray(myBuffer, iOffset, 11))
                    moSealRecords.Add(moSealRecord)
                Next
            End If
            meStatus = Enumerations.Status.Parsed
        End If
    End Sub

    Private moSealRecords As SealRecords
    Public ReadOnly Property SealRecords As SealRecords
        Get
            Expand()
            Return moSealRecords
        End Get
    End Property

End Class

''' <summary>
''' Holds calibration bytes and splits them into VuCalibrationRecord items. The record size and
''' start offset depend on TrepID.
''' </summary>
Public Class VuCalibrationData
    Private myBuffer As Byte()
    Private meStatus As Enumerations.Status
    Private miTrepID As Enumerations.DigitalTREP 'TREP 05 oder TREP 25

    Sub New()
        myBuffer = Nothing
        meStatus = Enumerations.Status.Empty
    End Sub

    Sub New(ByVal Buffer() As Byte)
        SetBuffer(Buffer)
    End Sub

    Public Property Buffer As Byte()
        Get
            Return myBuffer
        End Get
        Set(value As Byte())
            SetBuffer(value)
        End Set
    End Property
    Public Property TrepID As Enumerations.DigitalTREP
        Get
            Return miTrepID
        End Get
        Set(value As Enumerations.DigitalTREP)
            miTrepID = value
        End Set
    End Property
    Public ReadOnly Property Status As Enumerations.Status
        Get
            Return meStatus
        End Get
    End Property
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length > 0 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Unchecked
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.InvalidBuffer
        End If
        moVuCalibrationRecords = Nothing
    End Sub
    Private Sub Expand()
        If meStatus = Enumerations.Status.Unchecked Then
            moVuCalibrationRecords = New VuCalibrationRecords()

            ' TechnicalData selects 222-byte records starting at offset 0. Any other TrepID
            ' selects a leading count byte followed by 167-byte records.
            If miTrepID = Enumerations.DigitalTREP.TechnicalData Then
                If myBuffer.Length > 1 Then
                    'Grundeinstellung 222 Bytes
                    For iOffset As Integer = 0 To myBuffer.Length - 1 Step 222
                        ' A 444-byte buffer gives offsets 0 and 222, which makes two records.
                        Dim moVuCalibrationRecord As New VuCalibrationRecord(SubArray(myBuffer, iOffset, 222))

                        moVuCalibrationRecords.Add(moVuCalibrationRecord)
                    Next


                End If
            Else
                'Grundeinstellung 167 Bytes
                'erster Byte: Anzahl der CalibrationRecords
                For iOffset As Integer = 1 To myBuffer.Length - 1 Step 167
                    ' The count byte is skipped, not used, so the loop runs to the buffer end. For
                    ' example, 335 bytes give offsets 1 and 168, which makes two records.
                    Dim moVuCalibrationRecord As New VuCalibrationRecord(SubArray(myBuffer, iOffset, 167))
                    moVuCalibrationRecords.Add(moVuCalibrationRecord)
                Next
            End If

            ' Parsed is set even when no record was built, so Expand runs once per buffer.
            meStatus = Enumerations.Status.Parsed
        End If
    End Sub

    Private moVuCalibrationRecords As VuCalibrationRecords
    Public ReadOnly Property VuCalibrationRecords As VuCalibrationRecords
        Get
            Expand()
            Return moVuCalibrationRecords
        End Get
    End Property
End Class

''' <summary>
''' Backed by a Visual Basic Collection, so Item is 1-based: Item(1) is the first record and Item(0)
''' is out of range.
''' </summary>
Public Class VuCalibrationRecords
    Private moVuCalibrationRecords As New Collection
    Public Sub Add(ByVal VuCalibrationRecord As VuCalibrationRecord)
        moVuCalibrationRecords.Add(VuCalibrationRecord)
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return moVuCalibrationRecords.Count
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal Index As Integer) As VuCalibrationRecord
        Get
            Return DirectCast(moVuCalibrationRecords.Item(Index), VuCalibrationRecord)
        End Get
    End Property
End Class
