Imports GARTENIA.Strings

' - 1 (simple status)
' DATA 1 byte (bit field), Boolean, Only bit 5 is used
' b5: Printing Flag (bit d of the 2nd received byte in Table 4)
'     0 = No action
'     1 = Ask driver card to deliver a printing performed after last execution of the function "VuActivation"
' b0-4, 6-7: Not used
Public Class Printing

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
            ' Only bit 5 is kept. And &H20 leaves 0 or 32, and \ &H20 turns that into 0 or 1.
            Return (ByteConverter.ToInt32(myBuffer) And &H20) \ &H20
        Else
            Return 0
        End If
    End Function

    Public Overrides Function ToString() As String
        If meStatus > Status.Unset Then
            Dim mnValue As Integer = ToInt32()
            Select Case mnValue
                Case 0 To 1
                    ' The key is the prefix plus the value as two hex digits, so Printing_00
                    ' or Printing_01.
                    Return foStrings.GetString("Printing_" & mnValue.ToString("X2"))
                Case Else
                    Return foStrings.GetString("Printing_Else")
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
