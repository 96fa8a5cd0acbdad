Imports GARTENIA.Strings

' - 1 (simple status)
' DATA 1 byte (bit field), Boolean, Only bit 4 is used
' b4: Display Flag (bit f of the 2nd received byte in Table 4)
'     0 = No action
'     1 = Ask driver card to write the data on VuDisplay structure
' b0-3, 5-7: Not used
Public Class Display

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
    ''' Accepts exactly one byte and sets Parital. Any other length clears the buffer and sets
    ''' InvalidLength. A Nothing buffer throws here because Length is read directly.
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

    ''' <summary>See rule above.</summary>
    Public Function ToInt32() As Integer
        If meStatus > Status.Unset Then
            ' Only bit 4 is kept. And &H10 leaves 0 or 16, and \ &H10 turns that into 0 or 1.
            Return (ByteConverter.ToInt32(myBuffer) And &H10) \ &H10
        Else
            Return 0
        End If
    End Function

    Public Overrides Function ToString() As String
        If meStatus > Status.Unset Then
            Dim mnValue As Integer = ToInt32()
            Select Case mnValue
                Case 0 To 1
                    ' The key is the prefix plus the value as two hex digits, so Display_00 or
                    ' Display_01.
                    Return foStrings.GetString("Display_" & mnValue.ToString("X2"))
                Case Else
                    Return foStrings.GetString("Display_Else")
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
