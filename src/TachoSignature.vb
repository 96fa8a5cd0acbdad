''' <summary>
''' Base of every record that can carry a signature: the buffer, its status, the signature and the
''' block it belongs to.
''' </summary>
Public MustInherit Class TachoSignature
  Protected myBuffer As Byte()
  Protected meStatus As Enumerations.Status
  Protected moSignature As Signature
  Protected miTrepID As Enumerations.DigitalTREP

  Public Overridable Property Signature As Signature
    Get
      Return moSignature
    End Get
    Set(value As Signature)
      moSignature = value
    End Set
  End Property

  Public ReadOnly Property Status As Enumerations.Status
    Get
      Return meStatus
    End Get
  End Property

  ''' <summary>
  ''' Checks the signature against the member-state certificate and the card's or VU's
  ''' certificate, and leaves the result in the status.
  ''' </summary>
  Public MustOverride Sub Check(MemberStateCertificate As Certificate, EquipmentCertificate As Certificate)
End Class
