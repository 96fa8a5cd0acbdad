''' <summary>
''' Parses a card's driver-activity area into a CardActivityDailyRecords list. The area is a 4-byte
''' header of oldest and newest record offsets followed by a cyclic area of variable-length daily
''' records. SetBuffer stores the raw bytes and drops earlier results. Expand runs once, on the
''' first read of ActivityDailyRecords or on Check, and sets the status to StatusExpanded or
''' StatusMissing. Check then overwrites that status with the signature result, so the status after
''' Check no longer shows whether parsing succeeded.
''' </summary>
Public Class CardDriverActivity
    Inherits GARTENIA.Tacho.TachoSignature

    Private moActivityDailyRecords As CardActivityDailyRecords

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
    ''' Any non-empty buffer is accepted here; the check against the 4-byte header is left to
    ''' Expand.
    ''' </summary>
    Private Overloads Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length > 0 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.StatusOK
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.StatusMissing
        End If

        moActivityDailyRecords = Nothing
        moSignature = Nothing
    End Sub

    Private Overloads Sub Expand()
        If meStatus = Enumerations.Status.StatusOK Then

            ' Fewer than 4 bytes cannot hold both header offsets.
            If myBuffer.Length < 4 Then
                meStatus = Enumerations.Status.StatusMissing
                Exit Sub
            End If

            ' The cyclic area is copied twice back to back, so a record that wraps past its end
            ' can be read as one contiguous slice. VB sizes the array by its upper bound, so it
            ' holds 2*iBytes+1 bytes: with a 100-byte buffer, iBytes is 96 and the array holds 193
            ' bytes.
            Dim aCyclicData((myBuffer.Length - 4) * 2) As Byte
            Dim iBytes As Integer = myBuffer.Length - 4
            Array.Copy(myBuffer, 4, aCyclicData, 0, iBytes)
            Array.Copy(myBuffer, 4, aCyclicData, iBytes, iBytes)

            ' Both offsets count from the start of the cyclic area, not from the start of the
            ' whole buffer.
            Dim iOldestRecord As Integer = GARTENIA.Tacho.ByteConverter.ToInt32(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, 0, 2))
            Dim iNewestRecord As Integer = GARTENIA.Tacho.ByteConverter.ToInt32(GARTENIA.Tacho.ByteConverter.SubArray(myBuffer, 2, 2))
            ' Offsets outside the cyclic area mark the data missing before any slice is taken.
            If iOldestRecord < 0 OrElse iNewestRecord < 0 OrElse iOldestRecord >= iBytes OrElse iNewestRecord >= iBytes OrElse iOldestRecord + 4 > aCyclicData.Length Then
                meStatus = Enumerations.Status.StatusMissing
                Exit Sub
            End If
            ' Equal offsets with a zero length field at that record mean there is nothing to read.
            ' The status becomes StatusExpanded while ActivityDailyRecords stays Nothing.
            If iOldestRecord = iNewestRecord Then
                If GARTENIA.Tacho.ByteConverter.ToInt32(GARTENIA.Tacho.ByteConverter.SubArray(aCyclicData, iOldestRecord + 2, 2)) = 0 Then
                    meStatus = Enumerations.Status.StatusExpanded
                    Exit Sub
                End If
            End If

            ' When the newest record lies before the oldest, it is moved into the second copy.
            ' With a 100-byte area, iOldestRecord = 80 and iNewestRecord = 20, iNewestRecord
            ' becomes 120.
            If iNewestRecord < iOldestRecord Then iNewestRecord = iNewestRecord + iBytes
            moActivityDailyRecords = New CardActivityDailyRecords
            Dim i As Integer = iOldestRecord
            ' The newest offset is where the last record starts, so the loop uses <= to include
            ' that record.
            Do While i <= iNewestRecord
                If i + 4 > aCyclicData.Length Then
                    meStatus = Enumerations.Status.StatusMissing
                    Exit Sub
                End If
                ' Bytes 2-3 of each record give its total length, which is also the distance to
                ' the next record.
                Dim iRecordLength As Integer = GARTENIA.Tacho.ByteConverter.ToInt32(GARTENIA.Tacho.ByteConverter.SubArray(aCyclicData, i + 2, 2))
                If iRecordLength < 0 OrElse i + iRecordLength > aCyclicData.Length Then
                    meStatus = Enumerations.Status.StatusMissing
                    Exit Sub
                End If
                ' A zero length would never advance i, so the loop steps 2 bytes past it instead.
                If iRecordLength = 0 Then
                    i = i + 2
                Else
                    Try
                        Dim oCardActivityDailyRecord As New CardActivityDailyRecord(GARTENIA.Tacho.ByteConverter.SubArray(aCyclicData, i, iRecordLength))
                        moActivityDailyRecords.Add(oCardActivityDailyRecord)
                        i = i + iRecordLength
                    Catch ex As Exception
                        meStatus = Enumerations.Status.StatusMissing
                        Exit Sub
                    End Try
                End If
            Loop
            meStatus = Enumerations.Status.StatusExpanded

        End If
    End Sub

    Public ReadOnly Property ActivityDailyRecords() As CardActivityDailyRecords
        Get
            Call Expand()
            Return moActivityDailyRecords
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
            If MemberStateCertificate.Buffer.Length > cn_Certificate_Length Then
                bCheck = moSignature.Check2Gen(myBuffer, MemberStateCertificate, EquipmentCertificate)
            Else
                bCheck = moSignature.Check(myBuffer, MemberStateCertificate, EquipmentCertificate)
            End If
            If bCheck Then meStatus = Enumerations.Status.SignatureOK Else meStatus = Enumerations.Status.SignatureFault
        End If
    End Sub

End Class
