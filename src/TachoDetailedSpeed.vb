' Parses a detailed-speed buffer on demand into a tree of objects. DetailedSpeed splits the buffer
' into VuDetailedSpeedData and a Signature. VuDetailedSpeedData cuts its bytes into 64-byte
' VuDetailedSpeedBlock items kept in VuDetailedSpeedBlocks, and each block splits into a 4-byte
' TimeReal and a 60-byte SpeedsPerSecond. Every class keeps its raw buffer, is marked Unchecked
' when it gets a usable buffer, and builds its children in Expand on the first property read.
' TrepID must be set before that first read, because Expand picks the first-generation or the
' record-array layout from it.
Imports GARTENIA.Tacho.ByteConverter

Public Class DetailedSpeed
    Inherits TachoSignature
    Private moVuDetailedSpeedData As VuDetailedSpeedData
    Private miStartSignData As Integer = 0
    Private miEndSignData As Integer = 0
    ''' <summary>
    ''' Offset just past the signature record in the record-array layout. It stays 0 for
    ''' first-generation buffers and whenever ExpandTrep24 stops before the signature.
    ''' </summary>
    Private miEndOffset As Integer = 0
    ''' <summary>
    ''' Without a buffer the status is Empty, so Expand does nothing and every parsed property
    ''' returns Nothing until Buffer is assigned.
    ''' </summary>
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

    ''' <summary>
    ''' Parses first, so the value belongs to the current buffer. A caller gets 0 unless the
    ''' record-array parse read the signature.
    ''' </summary>
    Public ReadOnly Property EndOffset As Integer
        Get
            Expand()
            Return miEndOffset
        End Get
    End Property

    ''' <summary>
    ''' A zero-length buffer is stored as Nothing with status InvalidBuffer, which keeps Expand from
    ''' parsing. Any non-empty buffer is accepted without a length check. Earlier parse results, the
    ''' signature and EndOffset are dropped so the next read parses again.
    ''' </summary>
    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length > 0 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Unchecked
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.InvalidBuffer
        End If
        moVuDetailedSpeedData = Nothing
        moSignature = Nothing
        miEndOffset = 0
    End Sub

    ''' <summary>
    ''' Parses only while the status is Unchecked, so repeated property reads parse once. Any
    ''' exception sets status Invalid, and objects built before the failure stay assigned.
    ''' </summary>
    Private Sub Expand()
        Try
            If meStatus = Enumerations.Status.Unchecked Then
                If miTrepID = Enumerations.DigitalTREP.DetailedSpeedGen1 Then
                    ' The first-generation layout skips two leading bytes, and the 2-byte block
                    ' count sits at offset 2.
                    Dim iOffset As Integer = 2
                    Dim iNumberOfBlocks As Integer = ToInt32(SubArray(myBuffer, iOffset, 2))
                    ' The length counts the 2-byte count plus 64 bytes per block. For example, 3
                    ' blocks give 2 + 3*64 = 194 bytes read from offset 2, so the signature would
                    ' start at offset 196.
                    Dim iVuDetailedSpeedLengthData As Integer = 2 + iNumberOfBlocks * 64
                    moVuDetailedSpeedData = New VuDetailedSpeedData(
                                                SubArray(myBuffer, iOffset, iVuDetailedSpeedLengthData))
                    iOffset += iVuDetailedSpeedLengthData
                    ' The signature is attached only when the full cn_Signature_Length bytes
                    ' follow the data. Otherwise the status still becomes Parsed, but Check
                    ' reports NoSignature.
                    If iOffset + cn_Signature_Length <= myBuffer.Length Then
                        moSignature = New Signature(SubArray(myBuffer, iOffset, cn_Signature_Length))
                    End If
                    meStatus = Enumerations.Status.Parsed
                Else
                    ExpandTrep24()
                End If
            End If
        Catch ex As Exception
            meStatus = Enumerations.Status.Invalid
        End Try
    End Sub

    ''' <summary>
    ''' Reads the second-generation layout. miStartSignData keeps the absolute start of the
    ''' records. miEndSignData keeps the absolute offset after them, and Check
    ''' signs the range between the two.
    ''' </summary>
    Private Sub ExpandTrep24()
        Dim iOffset As Integer = 0
        Dim oVU2 As New VU2(myBuffer)
        Dim myData As Byte() = Nothing

        Try
            ' The offset returned here is both where record reading begins and the start of the
            ' signed range.
            iOffset = oVU2.FindTrepOffset(Enumerations.DigitalTREP.DetailedSpeed, Enumerations.RecordType.DetailedSpeedData)

            miStartSignData = iOffset

            'Lesen der VuDetailedSpeedData-Records, einfacher Record hier, lesento ist gleich newoffset, da nächben liegend
            iOffset = oVU2.GetDataFromRecordArray(Enumerations.RecordType.DetailedSpeedData, iOffset, True, myData)
            moVuDetailedSpeedData = New VuDetailedSpeedData(myData)
            ' With TrepID DetailedSpeed, VuDetailedSpeedData cuts 64-byte blocks from offset 0
            ' instead of skipping two bytes as it does for first-generation data.
            moVuDetailedSpeedData.TrepID = Enumerations.DigitalTREP.DetailedSpeed
            miEndSignData = iOffset

            ' A range of zero or negative length leaves nothing to sign, so parsing stops as
            ' Invalid before any signature is read.
            If miEndSignData - miStartSignData <= 0 Then
                meStatus = Enumerations.Status.Invalid
                Exit Sub
            End If

            'Lesen der Signature
            iOffset = oVU2.GetDataFromRecordArray(Enumerations.RecordType.Signature, iOffset, False, myData)
            ' The signature record is read from the offset returned by the speed-record read, so
            ' it must follow those records directly.
            moSignature = New Signature(myData)

            meStatus = Enumerations.Status.Parsed
            ' Set only on success, after the signature has been read.
            miEndOffset = iOffset

        Catch ex As Exception
            meStatus = Enumerations.Status.Invalid
        End Try
    End Sub


    Public ReadOnly Property VuDetailedSpeedData As VuDetailedSpeedData
        Get
            Expand()
            Return moVuDetailedSpeedData
        End Get
    End Property

    ''' <summary>
    ''' The getter parses before delegating to the base property, so it reflects the buffer. The
    ''' setter replaces the signature without touching the status, and a later SetBuffer clears it
    ''' again.
    ''' </summary>
    Public Overrides Property Signature As Signature
        Get
            Expand()
            Return MyBase.Signature
        End Get
        Set(ByVal Value As Signature)
            moSignature = Value
        End Set
    End Property

    ''' <summary>
    ''' Parses first, then verifies the signature over the range that the layout signs, and records
    ''' the result as Checked, CheckFailed or NoSignature in the status.
    ''' </summary>
    Public Overrides Sub Check(ByVal MemberStateCertificate As Certificate, ByVal EquipmentCertificate As Certificate)
        Dim mySignData() As Byte
        Dim bResult As Boolean = False

        Expand()
        If moSignature Is Nothing Then
            meStatus = Enumerations.Status.NoSignature
        Else
            ' If the buffer has one byte or fewer, bResult stays False and the status ends as
            ' CheckFailed.
            ' Every TrepID but DetailedSpeedGen1 was parsed by ExpandTrep24.
            If miTrepID <> Enumerations.DigitalTREP.DetailedSpeedGen1 Then
                'Signaturdaten bestimmen, wenn Signaturdaten vorhanden sind
                If myBuffer.Length > 1 Then
                    ' Uses the absolute offsets that ExpandTrep24 stored, so exactly the speed
                    ' records are verified and the signature after them is left out.
                    mySignData = SubArray(myBuffer, miStartSignData, miEndSignData - miStartSignData)
                    'Prüfroutine aufrufen
                    bResult = moSignature.Check2Gen(mySignData, MemberStateCertificate, EquipmentCertificate)
                End If
            Else
                ' Verifies from offset 2 up to the last cn_Signature_Length bytes. This matches
                ' where Expand read the signature only when nothing follows the signature in the
                ' buffer.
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
''' Holds the raw speed records and turns them into VuDetailedSpeedBlocks on the first read of that
''' property.
''' </summary>
Public Class VuDetailedSpeedData
    Private myBuffer As Byte()
    Private meStatus As Enumerations.Status
    ''' <summary>
    ''' Selects the block layout: DetailedSpeed starts blocks at offset 0, and any other value skips
    ''' a 2-byte count.
    ''' </summary>
    Private miTrepID As Enumerations.DigitalTREP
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
        ' Clearing the blocks forces Expand to rebuild them from the new buffer.
        moVuDetailedSpeedBlocks = Nothing
    End Sub
    Private Sub Expand()
        If meStatus = Enumerations.Status.Unchecked Then
            moVuDetailedSpeedBlocks = New VuDetailedSpeedBlocks()
            If miTrepID = Enumerations.DigitalTREP.DetailedSpeed Then
                ' A one-byte buffer gives an empty block collection that is still marked Parsed.
                If myBuffer.Length > 1 Then
                    ' Blocks are cut every 64 bytes, so 128 bytes give offsets 0 and 64, which
                    ' makes two blocks.
                    For iOffset As Integer = 0 To myBuffer.Length - 1 Step 64
                        Dim moVuDetailedSpeedBlock As New VuDetailedSpeedBlock(SubArray(myBuffer, iOffset, 64))
                        moVuDetailedSpeedBlocks.Add(moVuDetailedSpeedBlock)
                    Next
                End If
            Else
                ' Starts at 2 to skip the count bytes. For example, 194 bytes give offsets 2, 66
                ' and 130, which makes three blocks.
                For iOffset As Integer = 2 To myBuffer.Length - 1 Step 64
                    Dim moVuDetailedSpeedBlock As New VuDetailedSpeedBlock(SubArray(myBuffer, iOffset, 64))
                    moVuDetailedSpeedBlocks.Add(moVuDetailedSpeedBlock)
                Next
            End If
            meStatus = Enumerations.Status.Parsed
        End If
    End Sub


    Private moVuDetailedSpeedBlocks As VuDetailedSpeedBlocks
    Public ReadOnly Property VuDetailedSpeedBlocks As VuDetailedSpeedBlocks
        Get
            Expand()
            Return moVuDetailedSpeedBlocks
        End Get
    End Property
End Class
''' <summary>
''' Backed by a Visual Basic Collection, so Item is 1-based: Item(1) is the first block and Item(0)
''' is out of range.
''' </summary>
Public Class VuDetailedSpeedBlocks
    Private moVuDetailedSpeedBlocks As New Collection
    Public Sub Add(ByVal VuDetailedSpeedBlock As VuDetailedSpeedBlock)
        moVuDetailedSpeedBlocks.Add(VuDetailedSpeedBlock)
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return moVuDetailedSpeedBlocks.Count
        End Get
    End Property
    Default Public ReadOnly Property Item(ByVal Index As Integer) As VuDetailedSpeedBlock
        Get
            Return DirectCast(moVuDetailedSpeedBlocks.Item(Index), VuDetailedSpeedBlock)
        End Get
    End Property
End Class
''' <summary>
''' A block is a 4-byte TimeReal at offset 0 followed by 60 one-byte Speed entries at offsets 4 to
''' 63.
''' </summary>
Public Class VuDetailedSpeedBlock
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
        ' Only exactly 64 bytes are accepted. With any other length Expand never runs, so both
        ' properties return Nothing.
        If Buffer.Length = 64 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Unchecked
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.InvalidBuffer
        End If
        moSpeedBlockBeginDate = Nothing
        moSpeedsPerSecond = Nothing
    End Sub
    Private Sub Expand()
        If meStatus = Enumerations.Status.Unchecked Then
            moSpeedBlockBeginDate = New TimeReal(SubArray(myBuffer, 0, 4))
            moSpeedsPerSecond = New SpeedsPerSecond(SubArray(myBuffer, 4, 60))
            meStatus = Enumerations.Status.Parsed
        End If
    End Sub
    Private moSpeedBlockBeginDate As TimeReal
    Public ReadOnly Property SpeedBlockBeginDate As TimeReal
        Get
            Expand()
            Return moSpeedBlockBeginDate
        End Get
    End Property
    Private moSpeedsPerSecond As SpeedsPerSecond
    Public ReadOnly Property SpeedsPerSecond As SpeedsPerSecond
        Get
            Expand()
            Return moSpeedsPerSecond
        End Get
    End Property
End Class
''' <summary>
''' Holds the 60 speed bytes of one block and builds Speed objects from them on request.
''' </summary>
Public Class SpeedsPerSecond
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
        ' Only a 60-byte buffer is kept. Any other length stores Nothing and sets status
        ' InvalidBuffer.
        If Buffer.Length = 60 Then
            myBuffer = Buffer
            meStatus = Enumerations.Status.Unchecked
        Else
            myBuffer = Nothing
            meStatus = Enumerations.Status.InvalidBuffer
        End If
    End Sub
    ''' <summary>
    ''' Index is a zero-based byte position, so 0 to 59 address the 60 bytes. Each call builds a new
    ''' Speed from one byte instead of caching it.
    ''' </summary>
    Public Default ReadOnly Property Item(ByVal Index As Integer) As Speed
        Get
            If meStatus > 0 Then
                Return New Speed(SubArray(myBuffer, Index, 1))
            Else
                Return Nothing
            End If
        End Get
    End Property
End Class
