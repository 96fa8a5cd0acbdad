Imports GARTENIA.Strings

' - enumeration (1 byte) (simple status)
'   00: Out of scope begin
'   01: Out of scope end
'   02: Ferry/train crossing
'   03-FD: Reserved
'   FE: Error indication
'   FF: Not available
Public Class SpecificConditionType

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

    ''' <summary>
    ''' Accepts exactly one byte. Any other length clears the buffer and sets InvalidLength.
    ''' </summary>
    Private Sub SetBuffer(Buffer As Byte())
        If Buffer.Length = 1 Then
            Me.myBuffer = Buffer
            meStatus = Status.Parital
        Else
            Me.myBuffer = Nothing
            meStatus = Tacho.Status.InvalidLength
        End If
    End Sub

    ''' <summary>Returns the Integer value of specific condition type.</summary>
    ''' <returns>Integer</returns>
    Public Function ToInt32() As Integer
        If meStatus > Status.Unset Then
            ' Returns the raw byte, 0 to 255, with no mapping. An Unset status also returns 0,
            ' so 0 alone does not prove that a byte was read.
            Return myBuffer(0)
        Else
            Return 0
        End If
    End Function

    ''' <summary>Returns the String representation of the specific condition type.</summary>
    ''' <returns>String value.</returns>
    Public Overrides Function ToString() As String
        If meStatus > Status.Unset Then
            ' Bytes 00 to 04 each have their own key, ConditionType_00 to ConditionType_04.
            ' Every other byte, including FE and FF, shares the key ConditionType.
            Select Case myBuffer(0)
                Case &H0 To &H4
                    Return foStrings.GetString("ConditionType_" & myBuffer(0).ToString("X2"))
                Case Else
                    Return foStrings.GetString("ConditionType")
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
