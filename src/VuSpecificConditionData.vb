' Splits a vehicle unit's specific condition bytes into 5-byte SpecificConditionRecord items. The
' collection is built on the first read of SpecificConditionRecords. TrepID decides whether
' records start at offset 0 or after two leading bytes.
Option Strict On

Imports GARTENIA.Tacho.Enumerations

Public Class VuSpecificConditionData

    Private myBuffer() As Byte
    Private meStatus As Enumerations.Status
    Private miTrepID As DigitalTREP

    Private moSpecificConditionRecords As SpecificConditionRecords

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

    Public Property TrepID() As DigitalTREP
        Get
            Return miTrepID
        End Get
        Set(ByVal Value As DigitalTREP)
            miTrepID = Value
        End Set
    End Property

    Public ReadOnly Property Status() As Status
        Get
            Status = meStatus
        End Get
    End Property

    Private Sub SetBuffer(ByVal Buffer() As Byte)
        If Buffer.Length > 0 Then
            myBuffer = Buffer
            meStatus = Status.SetBuffer
        Else
            myBuffer = Nothing
            meStatus = Status.Error_BufferLength
        End If
        moSpecificConditionRecords = Nothing
    End Sub

    Private Sub Expand()

        If meStatus = Status.SetBuffer Then

            ' A buffer over 502 bytes raises SpecificConditionRecordException out of the property
            ' getter. The status stays SetBuffer, so every later read raises the exception again.
            If myBuffer.Length > 502 Then
                Throw New SpecificConditionRecordException(String.Format("Suspicion of corrupt SpecificConditionRecord date, Buffer length = {0}", myBuffer.Length))
            End If

            moSpecificConditionRecords = New SpecificConditionRecords

            ' Second-generation activity data starts at offset 0 and is parsed only when longer
            ' than one byte.
            If miTrepID = DigitalTREP.VU_2ndGen_Activities Then

                If myBuffer.Length > 1 Then
                    For liOffset As Integer = 0 To myBuffer.Length - 1 Step 5
                        moSpecificConditionRecords.Add(New SpecificConditionRecord(ByteConverter.SubArray(myBuffer, liOffset, 5)))
                    Next
                End If

            Else

                ' Other TrepIDs skip two leading bytes. Example: a 17-byte buffer gives records at
                ' offsets 2, 7 and 12, and at the 502-byte limit this layout yields 100 records.
                For liOffset As Integer = 2 To myBuffer.Length - 1 Step 5
                    moSpecificConditionRecords.Add(New SpecificConditionRecord(ByteConverter.SubArray(myBuffer, liOffset, 5)))
                Next

            End If

            meStatus = Status.Expand

        End If

    End Sub


    Public ReadOnly Property SpecificConditionRecords() As SpecificConditionRecords
        Get
            Call Expand()
            Return moSpecificConditionRecords
        End Get
    End Property

End Class
