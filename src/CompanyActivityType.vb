Imports GARTENIA.Strings

' - unsigned (1 byte) (Company Activity Type)
'   00: “generate card” session closure
'   01: “generate card” session opening
'   02: “download card” request
'   03: digital signature on one block of downloading data package
'   04: generate “end of downloading” script
'   05-FF: RFU
Public Class CompanyActivityType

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

    ''' <summary>Returns the company activity type as Int32.</summary>
    ''' <returns>Company Activity Type as Int32.</returns>
    Public Function ToInt32() As Integer
        If meStatus > Status.Unset Then
            ' Returns the raw byte with no mapping. An Unset status also returns 0, the same
            ' value as "generate card" session closure.
            Return myBuffer(0)
        Else
            Return 0
        End If
    End Function

    ''' <summary>Returns the string representation of the company activity type.</summary>
    ''' <returns>String value.</returns>
    Public Overrides Function ToString() As String
        If meStatus > Status.Unset Then
            Select Case myBuffer(0)
                ' Bytes 00 to 04 each have their own key, such as CompanyActivity_03. Every
                ' byte from 05 to FF shares CompanyActivity_Else.
                Case &H0 To &H4
                    Return foStrings.GetString("CompanyActivity_" & myBuffer(0).ToString("X2"))
                Case Else
                    Return foStrings.GetString("CompanyActivity_Else")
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
