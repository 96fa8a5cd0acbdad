Imports GARTENIA.Strings

' - unsigned (1 byte) (Calibration Purpose)
'   00: Activation
'   01: First installation
'   02: Installation
'   03: Periodic inspection
'   04: Fault repair: component replaced
'   05: Re-calibration
'   06: Fault repair, other reason
'   07-7F: RFU
'   80-FF: Manufacturer specific
Public Class CalibrationPurpose

    Private myBuffer As Byte() = Nothing
    Private meStatus As Status = Status.Unset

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

    Private Sub SetBuffer(Buffer As Byte())
        ' Accepts exactly one byte. Any other length clears the buffer and sets InvalidLength.
        If Buffer.Length = 1 Then
            Me.myBuffer = Buffer
            meStatus = Status.Parital
        Else
            Me.myBuffer = Nothing
            meStatus = Tacho.Status.InvalidLength
        End If
    End Sub

    ''' <summary>Returns the calibration purpose as Int32.</summary>
    ''' <returns>Calibration purpose as Int32.</returns>
    Public Function ToInt32() As Integer
        If meStatus > Status.Unset Then
            ' Returns the raw byte with no mapping. An Unset status also returns 0, the same
            ' value as Activation.
            Return myBuffer(0)
        Else
            Return 0
        End If
    End Function

    ''' <summary>Returns the string representation of the calibration purpose.</summary>
    ''' <returns>String value.</returns>
    Public Overrides Function ToString() As String
        If meStatus > Status.Unset Then
            ' Select Case takes the first branch that matches, so 07 falls into the first
            ' range. Bytes 08 to 7F share one key, and 80 to FF share another.
            Select Case myBuffer(0)
                Case &H0 To &H7
                    ' The suffix is the byte as two hex digits, so 03 gives
                    ' CalibrationPurpose_03 and 07 gives CalibrationPurpose_07.
                    Return foStrings.GetString("CalibrationPurpose_" & myBuffer(0).ToString("X2"))
                Case &H7 To &H7F
                    Return foStrings.GetString("CalibrationPurpose_70")
                Case &H80 To &HFF
                    Return foStrings.GetString("CalibrationPurpose_80")
                Case Else
                    Return foStrings.GetString("CalibrationPurpose_Else")
            End Select
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>Returns value for a different language.</summary>
    ''' <returns>String representation of value.</returns>
    Public Overloads Function ToString(Language As String) As String
        ' Sets foStrings.Language for this one call, then puts the previous language back
        ' before returning.
        Dim msManageLanguage As String = foStrings.Language
        foStrings.Language = Language
        Dim msValue As String = ToString()
        foStrings.Language = msManageLanguage
        Return msValue
    End Function

End Class
