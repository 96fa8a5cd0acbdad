''' <summary>
''' Plain holder of public fields. Nothing in this class parses Body or sets Valid, so callers
''' fill in every field.
''' </summary>
Public Class ECCertificate

    Public Body As Byte()
    Public ProfileID As UInt16
    Public sAuthorityRef As String
    Public HolderAuthorisation As String
    Public PublicKey As String
    Public DomainParameters As String
    Public PublicPoint As String
    Public sHolderRef As String
    Public DateBegin As DateTime
    Public DateExpiration As DateTime
    Public SignData As String
    Public Signature As String
    Public Valid As Boolean

    Public Sub New()
    End Sub

End Class
