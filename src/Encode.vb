''' <summary>
''' Lengths of the fixed parts of a first-generation VU download (Annex 1B, Appendix 7).
''' </summary>
Public Module Encode
  Public Const cn_Certificate_Length As Integer = 194
  Public Const cn_Signature_Length As Integer = 128
  Public Const cn_VehicleIdentificationNumber_Length As Integer = 17
  Public Const cn_VehicleRegistrationIdentificationStructure_Length As Integer = 15
  Public Const cn_TimeReal_Length As Integer = 4
  Public Const cn_VuDownloadablePeriod_Length As Integer = 8
  Public Const cn_CardSlotsStatus_Length As Integer = 1
  Public Const cn_VuDownloadActivityData_Length As Integer = 58
  Public Const cn_VuCompanyLocksRecord_Length As Integer = 98
  Public Const cn_VuControlActivityRecord_Length As Integer = 31
End Module
